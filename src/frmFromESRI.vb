''' <summary>
''' IMPORT of an ESRI source: brings it (only the named layer, when there is one) through the ESRI
''' background converter into a VDF named after it in its folder, and shows the converter's progress
''' in its title as the Background Selection dialog does.
''' </summary>
Friend Class frmFromESRI
    Inherits System.Windows.Forms.Form

    Public Sub Start(ByRef strFile As String, ByRef strFolder As String, ByRef strElementType As String)
        Dim frmRun As New frmZSelect
        AddHandler frmRun.TextChanged, Sub() Text = frmRun.Text
        frmRun.RunAndPauseEsriConvertor(strFile & strElementType, strFolder & "\" & jfn(strFile) & ".VDF", 1)
    End Sub
End Class
