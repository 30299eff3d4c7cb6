''' <summary>
''' Reads and writes the program's INI settings files ([section] headers and key=value lines),
''' matching sections and keys whatever their case.
''' </summary>
Module INIutils
    Public LocalIniFileName As String 'fm.ini, used wherever no other file is named

    Public Function GetApplicationINI(ByVal strName As String) As String
        GetApplicationINI = My.Application.Info.DirectoryPath & "\" & strName
    End Function

    Private Function ReadINILines(ByRef strFile As String) As List(Of String)
        If strFile = "" Then strFile = LocalIniFileName
        ReadINILines = New List(Of String)
        If IO.File.Exists(strFile) Then ReadINILines.AddRange(IO.File.ReadAllLines(strFile))
    End Function

    ''' <summary>
    ''' The line of the key in the section, or -1; iInsert is the line after the section's last
    ''' entry, or -1 when there is no such section.
    ''' </summary>
    Private Function FindINIEntry(ByVal sLines As List(Of String), ByVal strSection As String, ByVal strKey As String, ByRef iInsert As Integer) As Integer
        Dim bInSection As Boolean
        Dim iEq As Integer
        iInsert = -1
        For i As Integer = 0 To sLines.Count - 1
            Dim s As String = Trim(sLines(i))
            If Mid(s, 1, 1) = "[" Then
                bInSection = (UCase(s) = "[" & UCase(strSection) & "]")
                If bInSection Then iInsert = i + 1
            ElseIf bInSection Then
                If s <> "" Then iInsert = i + 1
                iEq = InStr(s, "=")
                If iEq > 1 AndAlso UCase(Trim(Mid(s, 1, iEq - 1))) = UCase(strKey) Then Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>The value, or "" when the file, the section or the key is missing.</summary>
    Public Function GetINI(ByVal strSection As String, ByVal strKey As String, Optional ByVal strFile As String = "") As String
        Dim sLines As List(Of String) = ReadINILines(strFile)
        Dim iLine As Integer = FindINIEntry(sLines, strSection, strKey, 0)
        GetINI = ""
        If iLine >= 0 Then GetINI = Trim(Mid(sLines(iLine), InStr(sLines(iLine), "=") + 1))
    End Function

    Public Sub SetINI(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String, ByVal strFile As String)
        Dim sLines As List(Of String) = ReadINILines(strFile)
        Dim iInsert As Integer
        Dim iLine As Integer = FindINIEntry(sLines, strSection, strKey, iInsert)
        If iLine >= 0 Then
            sLines(iLine) = strKey & "=" & strValue
        ElseIf iInsert >= 0 Then
            sLines.Insert(iInsert, strKey & "=" & strValue)
        Else
            sLines.Add("[" & strSection & "]")
            sLines.Add(strKey & "=" & strValue)
        End If
        IO.File.WriteAllLines(strFile, sLines)
    End Sub

    ''' <summary>
    ''' Replaces the file name's extension: "" drops it and its dot, and a name without one gets
    ''' it added.
    ''' </summary>
    Public Function ExtensionChange(ByVal strPath As String, ByVal strExt As String) As String
        Dim iDot As Integer = InStrRev(strPath, ".")
        If iDot > InStrRev(strPath, "\") Then strPath = Mid(strPath, 1, iDot - 1)
        ExtensionChange = strPath
        If strExt <> "" Then ExtensionChange = strPath & "." & strExt
    End Function
End Module
