' Stand-in for the ESRI background converter FM_ESRI_Bkgnd.exe, a host program that is not to be had
' here. It reads the source as a drawing in the plain-text format of the README. Called as
'   MXD "<src>[|<layer>]" VDF "<out>" ...            it writes the drawing to <out>;
'   MXD "<src>[|<layer>]" GRP "<target>" GRID n ...  it writes it to <target> with .VDF;
' with a layer named, only that layer's records are kept. The .LOG beside the output comes last.
Module FM_ESRI_Bkgnd

    Sub Main()
        Dim sArgs() As String = Environment.GetCommandLineArgs()
        Dim sSource As String = sArgs(2), sOut As String = sArgs(4)
        Dim sLayer As String = ""
        If sSource.Contains("|") Then sLayer = sSource.Substring(sSource.IndexOf("|") + 1) : sSource = sSource.Substring(0, sSource.IndexOf("|"))
        If sArgs(3) = "GRP" Then sOut = IO.Path.ChangeExtension(sOut, "VDF")
        Dim bInBlock As Boolean
        Using w As New IO.StreamWriter(sOut)
            For Each sLine As String In IO.File.ReadAllLines(sSource)
                Dim f() As String = sLine.Split("|"c)
                If f(0) = "BLOCK" Then bInBlock = True
                If f(0) = "ENDBLOCK" Then bInBlock = False
                ' Blocks, properties and comments stay; layers and entities only on the named layer.
                If sLayer = "" Or bInBlock Or f.Length < 2 Or f(0) = "PROPERTY" Or f(0) = "ENDBLOCK" OrElse
                    String.Equals(f(1), sLayer, StringComparison.OrdinalIgnoreCase) Then w.WriteLine(sLine)
            Next
        End Using
        IO.File.WriteAllText(IO.Path.ChangeExtension(sOut, "LOG"), "Converted " & sSource & vbCrLf)
    End Sub

End Module
