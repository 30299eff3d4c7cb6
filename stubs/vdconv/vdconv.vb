' Stand-in for VectorDraw's converter vdconv.exe, a host program that is not to be had here. Called
' as "vdconv ? <in> ? <out> ? ...", it writes an ASCII DXF of the entities of the drawing <in>
' (the plain-text drawing format of the README) to <out>, each on its layer.
Module vdconv

    Private Sub Pair(ByVal w As IO.StreamWriter, ByVal iCode As Integer, ByVal sValue As String)
        w.WriteLine(iCode)
        w.WriteLine(sValue)
    End Sub

    Private Sub Coords(ByVal w As IO.StreamWriter, ByVal sPoint As String, ByVal iCode As Integer)
        Dim c() As String = sPoint.Split(","c)
        Pair(w, iCode, c(0))
        Pair(w, iCode + 10, c(1))
    End Sub

    Private Function Degrees(ByVal sRadians As String) As String
        Return (Val(sRadians) * 180 / Math.PI).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Sub Main()
        Dim sArgs() As String = Command().Split("?"c)
        Dim sIn As String = Trim(sArgs(1)), sOut As String = Trim(sArgs(2))
        Dim bInBlock As Boolean
        Using w As New IO.StreamWriter(sOut)
            ' Only an ENTITIES section is written, and block contents are skipped, so INSERT
            ' entities name blocks that the output never defines; vdconv writes the drawing's
            ' blocks as well.
            Pair(w, 0, "SECTION")
            Pair(w, 2, "ENTITIES")
            For Each sLine As String In IO.File.ReadAllLines(sIn)
                Dim f() As String = sLine.Split("|"c)
                If f(0) = "BLOCK" Then bInBlock = True
                If f(0) = "ENDBLOCK" Then bInBlock = False
                If bInBlock Or f.Length < 3 Then Continue For
                Dim pts() As String = f(2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim x() As String = If(f.Length > 3, f(3), "").Split({","c}, 5)
                Select Case f(0)
                    Case "POLYLINE"
                        Pair(w, 0, "LWPOLYLINE")
                        Pair(w, 8, f(1))
                        Pair(w, 90, pts.Length.ToString())
                        Pair(w, 70, CInt(Val(x(0))).ToString())
                        For Each sPt As String In pts : Coords(w, sPt, 10) : Next
                    Case "LINE"
                        Pair(w, 0, "LINE")
                        Pair(w, 8, f(1))
                        Coords(w, pts(0), 10)
                        Coords(w, pts(1), 11)
                    Case "POINT", "INSERT", "TEXT", "CIRCLE", "ARC"
                        Pair(w, 0, f(0))
                        Pair(w, 8, f(1))
                        If f(0) = "INSERT" Then Pair(w, 2, x(0))
                        Coords(w, pts(0), 10)
                        If f(0) = "INSERT" And x.Length > 1 Then Pair(w, 41, x(1))
                        If f(0) = "TEXT" Then Pair(w, 40, x(0)) : Pair(w, 50, Degrees(x(1))) : Pair(w, 1, x(4))
                        If f(0) = "CIRCLE" Or f(0) = "ARC" Then Pair(w, 40, x(0))
                        If f(0) = "ARC" Then Pair(w, 50, Degrees(x(1))) : Pair(w, 51, Degrees(x(2)))
                End Select
            Next
            Pair(w, 0, "ENDSEC")
            Pair(w, 0, "EOF")
        End Using
    End Sub

End Module
