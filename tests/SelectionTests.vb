Imports System.IO
Imports System.Reflection

''' <summary>Background Selection: the dialog, its conversion, the GO batch and the log.</summary>
Public Class SelectionTests

    ''' <summary>Runs a step of the dialog that no field or button reaches from outside.</summary>
    Private Shared Sub RunStep(ByVal frm As GISinterpreter.frmZSelect, ByVal sName As String, ParamArray args() As Object)
        ' GetMethod finds a private instance method by name, and Invoke passes the arguments in
        ' order; a misspelt name leaves GetMethod with Nothing, so Invoke fails.
        GetType(GISinterpreter.frmZSelect).GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, args)
    End Sub

    <Fact>
    Public Sub GoSavesTheTagsConvertsAndEnds()
        ' Each pass gets a fresh folder, once with the plain GO command and once with ",runmin=1",
        ' so both must give the same files; the assert messages carry the pass's suffix.
        For Each sRunMin As String In {"", ",runmin=1"}
            Dim d As String = NewFolder()
            WriteDrawing(d)
            WriteLines(d & "\coords.TFW", "1.0")
            ' The GO command is comma-separated field=value pairs with no spaces, so RunProgram
            ' passes it as one quoted word; the returned program folder plus "\fm.ini" is where
            ' the run saved its fields.
            Dim sIni As String = RunProgram("GO,txtSource=" & d & "\roads.VDF,txttarget=" & d & "\bg\roads\roads.GRP,txtmobilestyle=" & d & "\mobile.txt" & sRunMin,
                Settings(d, "[GPS]", "CopyCoordSys=1", "TRANSFORMATION=" & d & "\coords.TFW")) & "\fm.ini"
            Assert.Equal(d & "\roads.VDF", GISinterpreter.INIutils.GetINI("OPTION", "txtSource", sIni))
            Assert.Equal(d & "\bg\roads\roads.GRP", GISinterpreter.INIutils.GetINI("OPTION", "txttarget", sIni))
            Assert.Equal(d & "\mobile.txt", GISinterpreter.INIutils.GetINI("MOBILESTYLING", "FILE", sIni))
            ' The GO line never ticks explode, so the saved flag reads 1; ticking it saves 0, as
            ' LeavesWithoutConvertingAMissingSource shows.
            Assert.Equal("1", GISinterpreter.INIutils.GetINI("GRP", "DONTEXPLODE", sIni))
            For Each sExt As String In {"GRP", "LAY", "BAG"}
                ' For the target bg\roads\roads.GRP, the package is looked for one folder deeper,
                ' in bg\roads\roads.
                Assert.True(File.Exists(d & "\bg\roads\roads\roads." & sExt), sExt & sRunMin)
            Next
            ' With CopyCoordSys=1, the TRANSFORMATION file is expected in the target's folder.
            Assert.True(File.Exists(d & "\bg\roads\coords.TFW"))
            ' The report is written to the TempDirectory that Settings gives, d\temp.
            Dim sLog As String = File.ReadAllText(d & "\temp\VDFreport.txt")
            Assert.Contains("Loading" & d & "\roads.VDF", sLog)
            Assert.Contains("Starting" & d & "\roads.VDF", sLog)
            Assert.Contains("Force Close", sLog)
        Next
    End Sub

    <Fact>
    Public Sub ConvertsAnMxdThroughTheEsriConverter()
        ' The copied drawing stands in as the MXD, so the expected VDF must match it line for
        ' line.
        Dim d As String = NewFolder()
        File.Copy(WriteDrawing(d), d & "\roads.MXD")
        RunProgram("GO,txtSource=" & d & "\roads.MXD,txttarget=" & d & "\bg\roads.GRP", Settings(d))
        Assert.Equal(File.ReadAllLines(d & "\roads.MXD"), File.ReadAllLines(d & "\bg\roads.VDF"))
        For Each sExt As String In {"LOG", "GRP", "LAY", "BAG"}
            Assert.True(File.Exists(d & "\bg\roads." & sExt), sExt)
        Next
    End Sub

    <Fact>
    Public Sub OpensWithTheSavedFieldsAndLogsTheTestButton()
        Dim d As String = NewFolder()
        ' The saved [OPTION] fields are what the form's text boxes should open with.
        UseSettings(d, "[OPTION]", "txtSource=" & d & "\roads.VDF", "txttarget=" & d & "\bg\roads.GRP", "txtStyling=" & d & "\Style.BSF")
        Using frm As New GISinterpreter.frmZSelect
            frm.Show()
            Assert.StartsWith("Background Selection", frm.Text)
            Assert.Equal({d & "\roads.VDF", d & "\bg\roads.GRP", d & "\Style.BSF"}, {frm.txtSource.Text, frm.txttarget.Text, frm.txtStyling.Text})
            frm.tstLog.PerformClick()
        End Using
        ' UseSettings set the program's temp folder to d, so the button's line is looked for in
        ' d's report.
        Assert.EndsWith(" Test", File.ReadAllLines(d & "\VDFreport.txt").Last())
    End Sub

    <Fact>
    Public Sub ConvertsEveryFileOfTheFolderShowingTheEngine()
        Dim d As String = NewFolder()
        UseSettings(d)
        File.Copy(WriteDrawing(d), d & "\a.VDF")
        ' After the copy and the move, the folder holds a.VDF and b.VDF and no roads.VDF.
        File.Move(d & "\roads.VDF", d & "\b.VDF")
        Using frm As New GISinterpreter.frmZSelect
            frm.txtSource.Text = d & "\a.VDF"
            frm.txttarget.Text = d & "\bg\all.GRP"
            frm.chkAll.Checked = True
            ' With chkAll ticked, every VDF of the source's folder is converted. The expected
            ' "Load frmGRP" report line comes with chkInteractive ticked.
            frm.chkInteractive.Checked = True
            RunStep(frm, "ConvertGISFiles")
        End Using
        For Each sName As String In {"a", "b"}
            Assert.True(File.Exists(d & "\bg\" & sName & "\" & sName & ".BAG"), sName)
        Next
        ' The group of groups, named after the folder, has a record for each package.
        Assert.Equal(3, ReadGroup(d & "\bg\BG.GRP").Count)
        Assert.Contains("Load frmGRP", File.ReadAllText(d & "\VDFreport.txt"))
    End Sub

    <Fact>
    Public Sub LeavesWithoutConvertingAMissingSource()
        Dim d As String = NewFolder()
        UseSettings(d)
        Using frm As New GISinterpreter.frmZSelect
            frm.txtSource.Text = d & "\none.VDF"
            frm.txttarget.Text = d & "\bg\none.GRP"
            ' Ticking explode before Go shows the settings are saved even though the conversion
            ' stops.
            frm.chkExplode.Checked = True
            frm.Show()
            frm.btnGo.PerformClick()
        End Using
        ' With no path given, GetINI reads the fm.ini that UseSettings named.
        Assert.Equal("0", GISinterpreter.INIutils.GetINI("GRP", "DONTEXPLODE"))
        Assert.False(Directory.Exists(d & "\bg"))
    End Sub

    ''' <summary>Clicks the ".." button and answers the file dialog it opens as a user would.</summary>
    Private Shared Sub ChooseFile(ByVal btn As Button, ByVal sFile As String)
        ' The timer is started before the click because the file dialog is modal and PerformClick
        ' waits until it closes; the Tick handler runs while the dialog is open and polls every
        ' 300 ms.
        Dim tmr As New Timer With {.Interval = 300}
        AddHandler tmr.Tick, Sub()
                                 Dim dlg As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Text = "Select File" Or f.Text = "Save File")
                                 If dlg Is Nothing Then Exit Sub
                                 ' Stopping first makes the handler answer the dialog only once.
                                 tmr.Stop()
                                 Dim ctls As New List(Of Control)(dlg.Controls.Cast(Of Control))
                                 ' This walks the control tree breadth first: ctls grows as each
                                 ' control's children are added, so an indexed loop is needed
                                 ' where For Each would fail on the changing list.
                                 For i As Integer = 0 To Integer.MaxValue
                                     If i >= ctls.Count Then Exit For
                                     ctls.AddRange(ctls(i).Controls.Cast(Of Control))
                                 Next
                                 ' The file name box is taken to be the first ComboBox whose text
                                 ' is empty.
                                 ctls.First(Function(c) c.GetType() Is GetType(ComboBox) And c.Text = "").Text = sFile
                                 ctls.OfType(Of Button).First(Function(b) b.Text = "Open" Or b.Text = "Save").PerformClick()
                             End Sub
        tmr.Start()
        btn.PerformClick()
    End Sub

    <Fact>
    Public Sub BrowseButtonsFillTheirFields()
        Dim d As String = NewFolder()
        UseSettings(d)
        WriteLines(d & "\src\Style.BSF", "[LAYERS]")
        WriteLines(d & "\src\a.VDF") : WriteLines(d & "\src\b.VDF") : WriteLines(d & "\src\c.DXF")
        WriteLines(d & "\other.BSF", "[LAYERS]")
        Directory.CreateDirectory(d & "\bg")
        Using frm As New GISinterpreter.frmZSelect
            frm.Show()
            frm.txttarget.Text = d & "\bg\old\old.GRP"
            frm.chkAll.Checked = True
            ' The dialogs answer with the machine's "/" paths.
            ChooseFile(frm.btnBrowseSelect, (d & "\src\a.VDF").Replace("\", "/"))
            Assert.Equal(d & "\src\a.VDF", frm.txtSource.Text)
            ' The target keeps the old package's parent folder (d\bg) but takes a folder and name
            ' from the chosen source: a.VDF gives bg\a\a.GRP.
            Assert.Equal(d & "\bg\a\a.GRP", frm.txttarget.Text)
            ' The Style.BSF beside the chosen source fills the styling field.
            Assert.Equal(d & "\src\Style.BSF", frm.txtStyling.Text)
            ' Only the VDF files of the source's folder are listed, so c.DXF is left out. The
            ' items are sorted first because the listing order is not fixed.
            Assert.Equal({"a.VDF", "b.VDF"}, frm.lstFiles.Items.Cast(Of String).OrderBy(Function(s) s))
            ChooseFile(frm.btnBrowseSave, (d & "\bg\new.GRP").Replace("\", "/"))
            Assert.Equal(d & "\bg\new.GRP", frm.txttarget.Text)
            ChooseFile(frm.btnStyleSerach, (d & "\other.BSF").Replace("\", "/"))
            Assert.Equal(d & "\other.BSF", frm.txtStyling.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ClearingRemovesThePackagesThatWereThere()
        Dim d As String = NewFolder()
        UseSettings(d)
        WriteLines(d & "\bg\old\old.GRP") : WriteLines(d & "\bg\old\old.BAG")
        WriteLines(d & "\bg\bg.GRP") : WriteLines(d & "\bg\1L.PMM") : WriteLines(d & "\bg\keep.VDF")
        Using frm As New GISinterpreter.frmZSelect
            RunStep(frm, "ClearTargetFolder", d & "\bg")
        End Using
        ' Only keep.VDF remains: the old package folder, the GRP and the PMM go. Mono joins the
        ' entry with "/".
        Assert.Equal({d & "\bg/keep.VDF"}, Directory.GetFileSystemEntries(d & "\bg"))
    End Sub

End Class
