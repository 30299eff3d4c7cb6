' Lets the user pick a source file and a target .GRP path, then converts that source, or every
' file in its folder with the same extension, into background groups. btnGo_Click drives a run.
' MXD, LYR and SWD sources go first to an external converter started by RunAndPauseEsriConvertor,
' and the VDF files it leaves in the target folder are then fed one by one through ConvertToGRP.
' Other sources go through ConvertGISFiles, which gets a VDF from ConvertGIStoVDF and hands it to
' a new frmGRP. The list lstFiles, filled by LoadMatchingFiles, is shared state that the batch
' loops index into, so it is refreshed before each loop. A command line starting with GO, captured
' on load, starts the run on its own, and the process ends itself once the run finishes.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Friend Class frmZSelect
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Command line captured in frmZSelect_Load; frmZSelect_Activated checks it for a leading GO
	''' and clears it so the run starts only once.
	''' </summary>
	Private gsCommand As String
    ''' <summary>
    ''' Win32 sleep import; its argument is in milliseconds.
    ''' </summary>
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Int32)

	''' <summary>
	''' Shows the open dialog when bOpen is True and the save dialog otherwise, and returns the
	''' chosen path, or an empty string when nothing is chosen. Both dialogs get the same filter and
	''' folder, and each result is copied into the other dialog, so the two stay in step between
	''' calls.
	''' </summary>
	Public Function SelectFile(ByRef strFilter As String, ByRef strInit As String, ByRef bOpen As Boolean) As String
		' Sets the Filters
		CommonDialogOpen.Filter = strFilter
		CommonDialogSave.Filter = strFilter
		
		' Specifies the Titles
        CommonDialogOpen.Title = "Select File"
		CommonDialogSave.Title = "Save File"

        CommonDialogOpen.InitialDirectory = strInit
		CommonDialogSave.InitialDirectory = strInit
		
		' In open mode a cancelled dialog leaves FileName empty, so the result is an empty string
		' without any error handler.
		If bOpen Then
			CommonDialogOpen.FileName = ""
			CommonDialogSave.FileName = ""
			
			CommonDialogOpen.ShowDialog()
			
			CommonDialogSave.FileName = CommonDialogOpen.FileName
			' return the file name showing, with the "\" the program's paths use (Mono's dialogs give "/")
			SelectFile = Replace(CommonDialogOpen.FileName, "/", "\")
		Else
			' A dot in the initial value is taken to mean it names a file, so it is split into
			' folder and file name; that way the save dialog opens on the current target with its
			' name filled in.
			If PBInStr(CommonDialogOpen.InitialDirectory, ".") > 0 Then
				CommonDialogOpen.InitialDirectory = directorynameonly(strInit)
				CommonDialogSave.InitialDirectory = directorynameonly(strInit)
				CommonDialogOpen.FileName = filenameonly(strInit)
				CommonDialogSave.FileName = filenameonly(strInit)
			Else
				CommonDialogOpen.FileName = ""
				CommonDialogSave.FileName = ""
			End If
			' The handler covers only the save dialog; a failure there returns an empty string
			' from CancelClicked, the same as a cancel.
			On Error GoTo CancelClicked
			CommonDialogSave.ShowDialog()
			CommonDialogOpen.FileName = CommonDialogSave.FileName
			On Error GoTo 0
			CommonDialogOpen.FileName = CommonDialogOpen.FileName
			CommonDialogSave.FileName = CommonDialogOpen.FileName
			SelectFile = Replace(CommonDialogOpen.FileName, "/", "\")
		End If
		
		Exit Function
CancelClicked: 
		SelectFile = ""
	End Function
	
	
	''' <summary>
	''' Lets the user choose a new target .GRP, starting in the current target's folder. An empty
	''' result leaves the target unchanged.
	''' </summary>
	Private Sub btnBrowseSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnBrowseSave.Click
		Dim strFilter As String
		Dim strInit As String
		Dim bOpen As Boolean
		Dim strFile As String
		' Set the Filters
        strFilter = "FastMap GRP|*.GRP"
        strInit = directorynameonly(txttarget.Text)
		bOpen = False
		strFile = SelectFile(strFilter, strInit, bOpen)

        If strFile = "" Then Exit Sub
        txttarget.Text = strFile
	End Sub

    ''' <summary>
    ''' Prepares the form for a wildcard image source: all matches are listed and the target is
    ''' fixed rather than edited by the user.
    ''' </summary>
    Public Sub ResetToJPGlist(ByRef sWild As String)
        txtSource.Text = sWild
        chkAll.CheckState = System.Windows.Forms.CheckState.Checked
        ' The target goes inside the source folder and is named from that folder's filenameonly
        ' part with "_files" removed, plus .GRP.
        txttarget.Text = directorynameonly(txtSource.Text) & "\" & Replace(filenameonly(directorynameonly(txtSource.Text)), "_files", "") & ".GRP"
        txttarget.Enabled = False
        LoadMatchingFiles(txtSource.Text)
    End Sub
	
	Private Sub btnBrowseSelect_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnBrowseSelect.Click
        Dim strFilter As String
        Dim strInit As String
        Dim bOpen As Boolean
        Dim strFile As String
        Dim bImageOnly As Boolean
        Dim sIMageType As String
        Dim sExt As String

        ' Set the Filters
        strFilter = "All Known Files|*.shp;*.mif;*.tab;*.job;*.mxd;*.lyr;*.swd;*.jpg;*.bmp;*.ecw;*.dxf;*.dwg;*.dgn;*.gz;*.gml;*.pdf;*.ntf" & _
            "|GIS Files|*.shp;*.mif;*.tab;*.job;*.mxd;*.lyr;*.swd|" & _
            "Raster Files|*.jpg;*.bmp;*.ecw|" & _
            "CAD Files|*.dxf;*.dwg;*.dgn;*.vdf|" & _
            "Raster Files|*.jpg;*.ecw|" & _
            "MasterMap Files|*.gz;*.gml|" & _
            "OS NTF Files|*.ntf|" & _
            "Kadaster PDF Files|*.pdf;*.pdf"
        strInit = directorynameonly(txtSource.Text)
        bOpen = True

        strFile = SelectFile(strFilter, strInit, bOpen)
        If strFile = "" Then Exit Sub
        txtSource.Text = strFile
        ' Every source choice first resets the controls to the non-image state; the extension
        ' checks below then switch off what does not apply.
        bImageOnly = False
        chkAll.Enabled = True
        txttarget.Enabled = True
        btnGeo.Visible = False
        chkApplyMMCOU.Visible = False
        ' Determine extension only
        sExt = UCase(extensiononly(txtSource.Text))
        ' Set a default .GRP name
        If sExt = "JPG" Or sExt = "ECW" Or sExt = "BMP" Then txttarget.Text = directorynameonly(txtSource.Text) & "\" & filenameonly(directorynameonly(txtSource.Text)) & ".GRP" : txttarget.Enabled = False : bImageOnly = True : If sExt = "JPG" Or sExt = "BMP" Then btnGeo.Visible = True
        If sExt = "GZ" Or sExt = "GML" Then chkApplyMMCOU.Visible = True
        ' Specify a folder?
        If sExt = "PDF" Then chkAll.CheckState = System.Windows.Forms.CheckState.Unchecked : chkAll.Enabled = False
        ' The browse, clear and styling controls follow the target box, so locking the target for
        ' images also locks these; a disabled clear option is unchecked so it cannot act unseen.
        btnBrowseSave.Enabled = txttarget.Enabled
        chkClear.Enabled = txttarget.Enabled
        txtStyling.Enabled = txttarget.Enabled
        If chkClear.Enabled = False Then chkClear.CheckState = System.Windows.Forms.CheckState.Unchecked
        If sExt = "PDF" Then txtStyling.Enabled = False
        If chkAll.CheckState = System.Windows.Forms.CheckState.Checked Then LoadMatchingFiles(txtSource.Text)
        If bImageOnly Then Exit Sub

        AdjustTargetFolder(txtSource.Text)
    End Sub

    ''' <summary>
    ''' Moves the target up two directorynameonly steps from the current target and rebuilds it as
    ''' &lt;folder&gt;\&lt;jfn&gt;\&lt;jfn&gt;.GRP, giving each source its own subfolder. A
    ''' Style.BSF file beside the source, if present, becomes the styling file.
    ''' </summary>
    Private Sub AdjustTargetFolder(ByRef sSource As String)
        Dim sGRPFOLD As String
        Dim sGRPFOLDparent As String
        Dim sSTYL As String
        sGRPFOLDparent = directorynameonly(txttarget.Text)
        sGRPFOLD = directorynameonly(sGRPFOLDparent)
        txttarget.Text = sGRPFOLD & "\" & jfn(sSource) & "\" & jfn(sSource) & ".GRP"

        sSTYL = directorynameonly(sSource) & "\Style.BSF"
        If PBfileexist(sSTYL) > 0 Then txtStyling.Text = sSTYL

    End Sub

    ''' <summary>
    ''' Runs the external DWG converter and returns True only if the output file exists afterwards.
    ''' </summary>
    Public Function ConvertDWGtoVDF(ByRef strdxf As String, ByRef strVDF As String) As Boolean
        ConvertDWGtoVDF = False
        Dim sEXE As String, sPARAMS As String
        sEXE = FindVDCONVEXE()
        If PBfileexist(sEXE) <= 0 Then MsgBox("No VDCONV application located") : Exit Function

        ' The old output is deleted first so a file left by an earlier run cannot pass for
        ' success.
        PBkill(strVDF)
        sPARAMS = "? " & strdxf & " ? " & strVDF & " ? 500 ? 1024 ? 768 ? 0 ? 0 ? " & 0 & " ? 1"
        ShellAndWait((sEXE & " " & sPARAMS), AppWinStyle.NormalFocus, False)
        ' A fixed 5 second pause follows the wait for the converter, giving its output time to
        ' appear before the check.
        PauseForSecs(5)
        If PBfileexist(strVDF) <= 0 Then
            MsgBox("No Converted File Located")
            Exit Function
        End If
        ConvertDWGtoVDF = True
    End Function

    ''' <summary>
    ''' Builds a command line for the background converter, runs it and waits until it writes its
    ''' log or exits. Mode 1 asks for a VDF file at strVDF; any other mode asks for a GRP there,
    ''' with grid size and entity limit read from the INI file (defaults 1000 and 100000).
    ''' </summary>
    Friend Sub RunAndPauseEsriConvertor(ByRef strFile As String, ByRef strVDF As String, ByRef iMode As Short)
        Dim strCmd As String = ""
        Dim strEXE As String = ""
        Dim sLogFile As String
        Dim sLimit As String
        Dim sMAX As String
        Dim sExt As String
        Const ESRI_MODULE As String = "ESRI"
        ' The ARC10 INI value picks the converter build folder: 0, 1, 2 and 5 map to the four
        ' folders below, and any other value leaves strEXE empty, so the existence check that
        ' follows fails.
        If GetINI(ESRI_MODULE, "ARC10", "") = "0" Then
            strEXE = gstrAppExePath & "\ESRIbkgnd\FM_ESRI_Bkgnd.exe"
        ElseIf GetINI(ESRI_MODULE, "ARC10", "") = "1" Then
            strEXE = gstrAppExePath & "\ESRIbkgnd10\FM_ESRI_Bkgnd.exe"
        ElseIf GetINI(ESRI_MODULE, "ARC10", "") = "2" Then
            strEXE = gstrAppExePath & "\ESRIbkgnd10.2\FM_ESRI_Bkgnd.exe"
        ElseIf GetINI(ESRI_MODULE, "ARC10", "") = "5" Then
            strEXE = gstrAppExePath & "\ESRIbkgnd10.5\FM_ESRI_Bkgnd.exe"
        End If
        ' When the configured build is missing, a fixed fallback path is tried before giving up.
        If PBfileexist(strEXE) <= 0 Then
            ' Let's try/test the latest version
            Dim stest As String
            stest = "C:\GitHub\Miscellaneous\ExternalGISIntegration\FM_ESRI_Bkgnd 10.5\FM_ESRI_Bkgnd\bin\Debug\FM_ESRI_Bkgnd.exe"
            If PBfileexist(stest) > 0 Then strEXE = stest
        End If
        If PBfileexist(strEXE) <= 0 Then MsgBox("ESRI Bkgnd App Missing" & vbNewLine & strEXE) : Exit Sub
        If iMode = 1 Then
            strCmd = "MXD " & Chr(34) & strFile & Chr(34) & " VDF " & Chr(34) & strVDF & Chr(34)
        Else
            sLimit = GetINI("GRP", "GRIDSIZE", "") : If sLimit = "" Then sLimit = "1000"
            sMAX = GetINI("GRP", "MAXENTITIES", "") : If sMAX = "" Then sMAX = "100000"
            strCmd = "MXD " & Chr(34) & strFile & Chr(34) & " GRP " & Chr(34) & strVDF & Chr(34) & " GRID " & sLimit & " MAXENTITIES " & sMAX
        End If
        If InDbg() Then strCmd = strCmd & " DEBUG " & Chr(34) & "c:\temp\debug.txt" & Chr(34)
        ' The log file shares the output's path with a LOG extension. It and the output are
        ' deleted before the run, so the log's appearance in the loop below can only come from
        ' this run.
        sLogFile = ExtensionChange(strVDF, "LOG")
        PBkill(sLogFile)
        PBkill(strVDF)
        sExt = UCase(extensiononly(strFile))
        ' SWD sources are run in a separate mode, with the licence string added when the licence
        ' global is not empty; all other sources run in the default mode.
        If sExt = "SWD" Then
            Text = "CadCorp Read.."
            strCmd = strCmd & " " & "MODE CADCORP"
            If gsCadCorpLic <> "" Then strCmd = strCmd & " CCLIC " & gsCadCorpLic
        Else
            Text = "ESRI Read.."
            strCmd = strCmd & " " & "MODE ESRI"
        End If
        If InDbg() Then MsgBox(strCmd)
        Dim bAsync As Boolean = False
        ' When not interactive the child process is started asynchronously, so the polling loop
        ' below is what waits for it.
        If chkInteractive.CheckState = System.Windows.Forms.CheckState.Unchecked Then bAsync = True

        Call AddLogEntry("Starting ChildProcess")
        Dim pConverter As Process = StartNewApp(strEXE, strCmd, True, False, bAsync)

        Call AddLogEntry("Start Monitoring:" & sLogFile)
        Dim sMsg As String
        ' Polls every 5 seconds until the converter writes its log file or ends without one.
        ' Progress is traced through AddLogEntry, so the report file shows how long each wait took.
        Do
            Call AddLogEntry("Sleep")
            PauseForSecs(5)
            Call AddLogEntry("Wake")
        Loop While Not (IO.File.Exists(sLogFile)) And Not pConverter.HasExited
        Call AddLogEntry("Continue")

        strCmd = strCmd
    End Sub


    ''' <summary>
    ''' Returns the path of a VDF for strFile, or an empty string when none could be made. A VDF
    ''' source is returned as it is, and MXD, LYR and SWD sources are converted into the temp
    ''' folder.
    ''' </summary>
    Public Function ConvertGIStoVDF(ByRef strFile As String) As String
        ConvertGIStoVDF = ""

        Dim strVDF As String
        strVDF = TMPdir & "\" & jfn(strFile) & ".VDF"
        ' When running under the debugger, an existing temp VDF can be reused instead of
        ' converting again.
        If InDbg() Then
            If PBfileexist(strVDF) > 0 Then
                If MsgBox("Load Cached?", vbYesNo) = vbYes Then ConvertGIStoVDF = strVDF : Exit Function
            End If
        End If
        Text = "VDF Write"
        Select Case UCase(extensiononly(strFile))
            Case "VDF" : strVDF = strFile
            Case "MXD", "LYR", "SWD" : RunAndPauseEsriConvertor(strFile, strVDF, 1)
        End Select
        ' For any other extension nothing is run, so the result is non-empty only if a VDF with
        ' the expected temp name already exists.
        If PBfileexist(strVDF) > 0 Then ConvertGIStoVDF = strVDF
    End Function

    ''' <summary>
    ''' Appends a time-stamped line to VDFreport.txt in the temp folder. The file is opened and
    ''' closed on each call, so every entry is written at once and entries from earlier runs stay in
    ''' place.
    ''' </summary>
    Private Sub AddLogEntry(ByRef sMsg As String)
        Dim sLogFile As String, iFile As Short
        sLogFile = TMPdir & "\VDFreport.txt"
		iFile = PBOpen(sLogFile, pbAPPEND, True)
        PrintLine(iFile, ShortTime(Now) & " " & sMsg)
		FileClose(iFile)
    End Sub

    ''' <summary>
    ''' Gets a VDF for the source and, if one is returned, has a new frmGRP write it to strGRPFolder
    ''' using the current styling file. The form is shown only in interactive mode and is closed
    ''' once Start returns.
    ''' </summary>
    Private Sub ConvertToGRP(ByRef strdxf As String, ByRef strGRPFolder As String)
        Dim sVDF As String
        sVDF = ConvertGIStoVDF(strdxf)
        If sVDF = "" Then Exit Sub

        Dim show As Boolean
        Dim i As Integer
        ' The parent of the GRP path is created first so frmGRP has a folder to write into.
        PBmkdir(directorynameonly(strGRPFolder))
        Text = "GRP Write"
        Dim frmGRP1 As New frmGRP
        If chkInteractive.CheckState = System.Windows.Forms.CheckState.Checked Then frmGRP1.Show()
        Call AddLogEntry("Loading" & sVDF)
        frmGRP1.Start(sVDF, strGRPFolder, txtStyling.Text)
        frmGRP1.Close()
        PauseForSecs(1)

    End Sub

    ''' <summary>
    ''' Converts one source or every listed match into GRP output. Both strSource and ball are
    ''' ByRef, so the caller's variables can be changed here.
    ''' </summary>
    Private Sub ConvertCADFiles(ByRef strSource As String, ByRef ball As Boolean, ByRef bDelAfterConv As Boolean)
        Dim strSourceFile As String
        Dim strGRPFolder As String
        Dim ilist As Short
        LoadMatchingFiles(strSource)
        ' ilist has not been assigned yet, so index 0 is read: a batch with a single match is
        ' converted as one file, straight to the target path.
        If (ball And lstFiles.Items.Count = 1) Then
            strSource = directorynameonly(strSource) & "\" & VB6.GetItemString(lstFiles, ilist)
            ' added to mitigate PDF 1 file forcing to 1 file problem
            ball = False
        End If
        If ball = False Then
            strSourceFile = strSource : strGRPFolder = txttarget.Text : ConvertToGRP(strSourceFile, strGRPFolder)
        Else
            Call AddLogEntry(lstFiles.Items.Count & "Files To Convert")
            ' Each match gets its own subfolder <target folder>\<jfn> holding <jfn>.GRP, and the
            ' source is deleted after conversion when bDelAfterConv is set.
            For ilist = 0 To lstFiles.Items.Count - 1
                Call AddLogEntry("Converting " & ilist & "=" & VB6.GetItemString(lstFiles, ilist))
                lstFiles.TopIndex = ilist
                lstFiles.SelectedIndex = ilist
                strSourceFile = directorynameonly(strSource) & "\" & VB6.GetItemString(lstFiles, ilist)
                strGRPFolder = directorynameonly(txttarget.Text) & "\" & jfn(VB6.GetItemString(lstFiles, ilist))
                PBmkdir(strGRPFolder)
                strGRPFolder = strGRPFolder & "\" & jfn(VB6.GetItemString(lstFiles, ilist)) & ".GRP"
                ConvertToGRP(strSourceFile, strGRPFolder)
                If bDelAfterConv Then PBkill(strSourceFile)
            Next ilist
            ' Once all files are done, the group of groups is rebuilt from the target path.
            ReBuildMMGroupOfGroups(txttarget.Text, False)
        End If
    End Sub

    ''' <summary>
    ''' Lists every file in the source's folder that has the source's extension, so the source's own
    ''' name is ignored. For a source such as C:\d\a.shp the pattern becomes C:\d\*.shp. Later calls
    ''' to Dir elsewhere would reset this enumeration, so the loop must finish before any other Dir
    ''' use.
    ''' </summary>
    Private Sub LoadMatchingFiles(ByRef strSource As String)
        Dim sfile As String
        lstFiles.Items.Clear()
        sfile = Dir(directorynameonly(strSource) & "\*." & extensiononly(strSource))
        Do While sfile <> ""
            lstFiles.Items.Add(sfile)
            sfile = Dir()
        Loop
    End Sub

	''' <summary>
	''' Converts the source alone when chkAll is unchecked, or else every listed match. Each batch
	''' file goes to a folder named by jfn under the target's folder. The list is reloaded first
	''' because the batch loop indexes into it.
	''' </summary>
	Private Sub ConvertGISFiles()
		Dim strSource As String
		Dim strGRPFolder As String
		Dim ilist As Short
        LoadMatchingFiles(txtSource.Text)

		If chkAll.CheckState = System.Windows.Forms.CheckState.Unchecked Then
            ' The single target is passed with its extension changed to an empty one.
            ConvertToGRP(txtSource.Text, ExtensionChange(txttarget.Text, ""))

		Else
			For ilist = 0 To lstFiles.Items.Count - 1
				lstFiles.TopIndex = ilist
				lstFiles.SelectedIndex = ilist
                strSource = directorynameonly(txtSource.Text) & "\" & VB6.GetItemString(lstFiles, ilist)
				strGRPFolder = directorynameonly(txttarget.Text) & "\" & jfn(VB6.GetItemString(lstFiles, ilist))
                ConvertToGRP(strSource, strGRPFolder)
            Next ilist
            ' Unlike ConvertCADFiles, the rebuild here is given the target's folder instead of the
            ' target path.
            ReBuildMMGroupOfGroups(directorynameonly(txttarget.Text), False)
        End If

	End Sub

    ''' <summary>
    ''' Returns the full path of the first file matching strWild, or an empty string when none
    ''' match. It starts a new Dir enumeration, which would upset any Dir loop still in progress.
    ''' </summary>
    Public Function GetFirstMatchingFile(ByRef strWild As String) As String
        Dim sBaseName As String: GetFirstMatchingFile = ""
        sBaseName = Dir(strWild)
        If sBaseName <> "" Then GetFirstMatchingFile = directorynameonly(strWild) & "\" & sBaseName
    End Function
    ''' <summary>
    ''' Runs CreateWorldFile.exe on the XML, PNG list and page folder, then reads Log.txt in that
    ''' folder. It returns True only when that file's single line is "OK".
    ''' </summary>
    Private Function WellatroPNGcombiner(ByVal strXML As String, ByVal strPNGlist As String, ByVal strPageFolder As String) As Boolean
        Dim bOK As Boolean = False
        Dim sSTAT As String
        Dim sSTATfile As String
        Dim iTRIES As Short
        sSTATfile = strPageFolder & "\" & "Log.txt"
        ' The paths are quoted so that spaces survive on the command line; the page folder keeps a
        ' trailing backslash inside its quotes.
        strXML = Chr(34) & strXML & Chr(34)
        strPNGlist = Chr(34) & strPNGlist & Chr(34)
        strPageFolder = Chr(34) & strPageFolder & "\" & Chr(34)


        sSTAT = "source " & strXML & " target " & strPageFolder & " FileList " & strPNGlist
        sSTAT = sSTAT & " CARVE 400"
        If InDbg() Then sSTAT = sSTAT & " debugfile " & Chr(34) & "c:\temp\WellatroLog.txt" & Chr(34)

        If InDbg() Then MsgBox(sSTAT)

        Dim sEXE As String
        sEXE = gstrAppExePath & "\PDF\CreateWorldFile.exe"
        If PBfileexist(sEXE) <= 0 Then MsgBox("CreateWorldFile.exe Not Found") : Exit Function
        ' The old status file is deleted so the wait below sees only this run's result.
        PBkill(sSTATfile)
        Shell(sEXE & " " & sSTAT, AppWinStyle.NormalFocus)

        ' Polls every 2 seconds for up to 15 tries, about 30 seconds, for the status file to
        ' appear.
        Do
            PauseForSecs(2)
            iTRIES = iTRIES + 1
        Loop Until (PBfileexist(sSTATfile) > 0) Or iTRIES >= 15
        If iTRIES = 15 Then MsgBox("Failed Image Manipulation!")

        sSTAT = ReadSingleLineFile(sSTATfile)
        If (sSTAT = "OK") Then bOK = True

        Return bOK

    End Function


    ''' <summary>
    ''' Reads a layer list of the form name=tag,tag\name=tag and creates one subfolder per layer
    ''' name under the GRP folder. For each tag it looks for exactly one &lt;tag&gt;*.PNG beside the
    ''' XML.
    ''' </summary>
    Private Function ProcessPNGCombiner(ByRef strXML As String, ByRef strImageDefList As String, ByRef strGRP As String) As Boolean
        Dim strXMLFolder As String
        Dim strGRPFolder As String
        Dim iMatches As Short
        Dim iLayerCts As Short
        Dim ilayer As Short
        Dim iTag As Short
        Dim iTagCts As Short
        Dim strLayerdef As String
        Dim strName As String
        Dim strTags As String
        Dim strWild As String
        Dim strTag As String
        Dim strJustAltName As String
        Dim strPNGfile As String
        Dim sPROBLEM As String
        Dim sPAGES As String
        strXMLFolder = directorynameonly(strXML)
        strGRPFolder = directorynameonly(strGRP)
        PBmkdir(strGRPFolder)
        ' The count is of separators, so the loop runs one more time than it: "A=x,y\B=z" holds
        ' one "\" and yields layers 0 and 1.
        iLayerCts = GetCharCount(strImageDefList, "\")
        For ilayer = 0 To iLayerCts
            strLayerdef = GenericExtractField(ilayer, strImageDefList, "\")
            strName = GenericExtractField(0, strLayerdef, "=")
            strTags = GenericExtractField(1, strLayerdef, "=")
            iTagCts = GetCharCount(strTags, ",")
            ' Target Backgroundset create
            strJustAltName = strGRPFolder & "\" & strName
            PBmkdir(strJustAltName)
            sPAGES = ""
            For iTag = 0 To iTagCts
                strTag = ef(iTag, strTags)
                strWild = strXMLFolder & "\" & strTag & "*.PNG"
                iMatches = GetFileCount(strWild, FileAttribute.Normal)
                ' Only a tag with exactly one PNG match adds to the page list, as the file name
                ' followed by "*"; zero or several matches record a problem text instead.
                If iMatches = 1 Then strPNGfile = GetFirstMatchingFile(strWild) : sPAGES = sPAGES & filenameonly(strPNGfile) & "*" Else sPROBLEM = "Problem Processing:" & strLayerdef & vbNewLine & "at section:" & strTag & vbNewLine & "Non unique Matches:" & iMatches & vbNewLine
            Next iTag
            If sPAGES <> "" Then
            End If

        Next ilayer
        Return True
    End Function
    ''' <summary>
    ''' Builds a layer list from every LG_*.PNG beside the XML. Each file gives an entry of a
    ''' running number, "+", the name's field 1 split on "_", "=", its jfn name and ",GB\". strcat
    ''' is applied to the result before it is returned.
    ''' </summary>
    Private Function AutoBuildPNGlist(ByRef strXML As String) As String
        Dim sortedList As String
        Dim sfile As String
        Dim iCts As Short
        iCts = 1
        sfile = Dir(directorynameonly(strXML) + "\" + "LG_*.PNG")
        Dim sLongList As String
        sLongList = ""

        Do Until sfile = ""
            sLongList = sLongList & iCts & "+" & GenericExtractField(1, sfile, "_") & "=" & jfn(sfile) & ",GB\"

            sfile = Dir()
            iCts = iCts + 1
        Loop
        If sLongList <> "" Then sLongList = strcat(sLongList, -1)
        If InDbg() Then MsgBox(sLongList)
        Return sLongList
    End Function
    ''' <summary>
    ''' Finds the XML for a PDF and returns the result of ProcessPNGCombiner on it. The layer list
    ''' comes from the PDFlayers INI value, or is built from the PNG files when that value is empty.
    ''' </summary>
    Private Function PDFtoGRP(ByRef strPDF As String, ByRef strGRP As String) As Boolean
        Dim strXML As String
        Dim strImageDefList As String
        PDFtoGRP = False

        ' An XML with the PDF's own name is preferred; otherwise the folder must hold exactly one
        ' XML, and the user is told which one is assumed.
        If PBfileexist(ExtensionChange(strPDF, "XML")) > 0 Then
            strXML = ExtensionChange(strPDF, "XML")
        Else
            If GetFileCount(directorynameonly(strPDF) & "\" & "*.XML", FileAttribute.Normal) <> 1 Then MsgBox("No Corresponding XML") : Exit Function
            strXML = GetFirstMatchingFile(directorynameonly(strPDF) & "\" & "*.XML")
            MsgBox("Assuming XML:" & strXML)
        End If

        strImageDefList = GetINI("GRP", "PDFlayers", "")
        If strImageDefList = "" Then
            strImageDefList = AutoBuildPNGlist(strXML)
        End If

        If ProcessPNGCombiner(strXML, strImageDefList, strGRP) = True Then PDFtoGRP = True
        
    End Function
    ''' <summary>
    ''' Deletes files with each known background extension from one folder. Kill raises an error
    ''' when nothing matches a pattern, so errors are ignored so that every pattern is tried.
    ''' </summary>
    Private Sub KillAllKnownBackgroundFiles(ByRef sFolder As String)
        On Error Resume Next
        Kill(sFolder & "\" & "*.GRP")
        Kill(sFolder & "\" & "*.BAG")
        Kill(sFolder & "\" & "*.LAY")
        Kill(sFolder & "\" & "*.GAZ")
        Kill(sFolder & "\" & "*.PMM")
        Kill(sFolder & "\" & "*.PMP")
        Kill(sFolder & "\" & "*.BME")
        Kill(sFolder & "\" & "*.DAT")
        Kill(sFolder & "\" & "*.TXT")
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Clears and removes each subfolder of strfolder. With vbDirectory, Dir also returns plain
    ''' files, so GetAttr keeps only folders, and names starting with "." skip the current and
    ''' parent entries.
    ''' </summary>
    Private Sub KillMMsubfolders(ByRef strfolder As String)
        Dim sSubFolder As String
        sSubFolder = Dir(strfolder & "\" & "*.", vbDirectory)   ' Retrieve the first entry.
        Do While sSubFolder <> "" ' Start the loop.
            If (GetAttr(strfolder & "\" & sSubFolder) And FileAttribute.Directory) = FileAttribute.Directory Then
                On Error Resume Next
                If Mid(sSubFolder, 1, 1) <> "." Then KillAllKnownBackgroundFiles(strfolder & "\" & sSubFolder) : PBRMDir(strfolder & "\" & sSubFolder)
                On Error GoTo 0

            End If
            sSubFolder = Dir()  ' Get next entry.
        Loop
    End Sub
    ''' <summary>
    ''' Subfolders are emptied and removed before the top folder's own files are deleted.
    ''' </summary>
    Private Sub ClearTargetFolder(ByRef strTargetFolder As String)
        KillMMsubfolders(strTargetFolder)
        KillAllKnownBackgroundFiles(strTargetFolder)
        If InDbg() Then MsgBox("Cleared!")
    End Sub

	''' <summary>
	''' Runs the whole conversion for the current source and target, then ends the process. iQuiet
	''' is set so the run is not stopped by prompts that honour it.
	''' </summary>
	Private Sub btnGo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnGo.Click
		Dim strSourceExt As String
        Dim sTFWfile As String
        Dim sTFWtarget As String
        Dim sEXE As String
        Dim sVDF As String
        iQuiet = True
		' The DONTEXPLODE setting is the inverse of the checkbox: checked writes "0".
		If chkExplode.CheckState = System.Windows.Forms.CheckState.Checked Then
            SetINI("GRP", "DONTEXPLODE", "0", "")
        Else
            SetINI("GRP", "DONTEXPLODE", "1", "")
        End If
        ' A source that does not exist is accepted only as a wildcard; it is then replaced by the
        ' first match, and the run stops when nothing matches or there is no wildcard.
        If PBfileexist(txtSource.Text) <= 0 Then
            If InStr(txtSource.Text, "*") > 0 Then
                LoadMatchingFiles(txtSource.Text)
                If lstFiles.Items.Count <= 0 Then
                    Exit Sub
                Else
                    txtSource.Text = directorynameonly(txtSource.Text) & "\" & VB6.GetItemString(lstFiles, 0)
                End If
            Else
                Exit Sub
            End If
        End If
        strSourceExt = UCase(extensiononly(txtSource.Text))
        PBmkdir2(directorynameonly(txttarget.Text))
        If chkClear.CheckState = System.Windows.Forms.CheckState.Checked Then
            ClearTargetFolder(directorynameonly(txttarget.Text))
        End If
        ' When CopyCoordSys is "1", the transformation file named in the INI file is copied into
        ' the target folder, keeping its name.
        If GetINI("GPS", "CopyCoordSys", "") = "1" Then
            sTFWfile = GetINI("GPS", "TRANSFORMATION", "")
            If PBfileexist(sTFWfile) > 0 Then
                sTFWtarget = directorynameonly(txttarget.Text) & "\" & filenameonly(sTFWfile)
                PBcopy(sTFWfile, sTFWtarget)

            End If
        End If

		' MXD, LYR and SWD sources go through the ESRI converter; any other source (a VDF passes
		' straight through) is converted by ConvertGISFiles.
		If strSourceExt = "MXD" Or strSourceExt = "LYR" Or strSourceExt = "SWD" Then
            ' In mode 2 the converter writes to the target path. The VDF files it leaves in the
            ' target folder are then converted one by one and deleted, since ConvertCADFiles is
            ' called with both flags True.
            RunAndPauseEsriConvertor(txtSource.Text, txttarget.Text, 2)
            If Me.WindowState = System.Windows.Forms.FormWindowState.Normal Then
                Me.Width = lstFiles.Left + 300
            End If
            sVDF = ExtensionChange(txttarget.Text, "VDF")
            ConvertCADFiles(sVDF, True, True)
        Else
            ConvertGISFiles()
        End If
        Text = "Complete"
        PauseForSecs(1)
        Call AddLogEntry("Force Close")
        ' The process ends itself once converting finishes, so a command-line GO run performs one
        ' conversion and exits.
        Dim MyProc As System.Diagnostics.Process
        MyProc = System.Diagnostics.Process.GetCurrentProcess()
        MyProc.Kill()
        Me.Close()
        End
    End Sub


	''' <summary>
	''' Widens the form to show the file list when batch mode is on; turning it off clears the list
	''' and narrows the form to the browse button. Width is changed only in the normal window state.
	''' </summary>
	Private Sub chkAll_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAll.CheckStateChanged
        If chkAll.CheckState = System.Windows.Forms.CheckState.Checked Then
            If Me.WindowState = System.Windows.Forms.FormWindowState.Normal Then
                Me.Width = lstFiles.Left + lstFiles.Width + 300
            End If
        Else
            lstFiles.Items.Clear()
            If Me.WindowState = System.Windows.Forms.FormWindowState.Normal Then
                Me.Width = btnBrowseSave.Left + btnBrowseSave.Width + 300
            End If
        End If
    End Sub
	Private Sub chkAll_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles chkAll.MouseUp
        ' These map WinForms values onto the older numeric codes: Left (&H100000) gives 1 and
        ' Right (&H200000) gives 2; Shift, Control and Alt modifier values give 1, 2 and 4.
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)
        ' The list is refreshed on every release over the checkbox, whether it ends up checked or
        ' not.
        LoadMatchingFiles(txtSource.Text)

	End Sub
	
	Private Sub chkClear_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles chkClear.MouseUp
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)

	End Sub
	
	
	Private Sub Command2_Click()
	End Sub
	
	Private Sub frmZSelect_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated, Me.Shown


        ' A command line starting with GO runs the conversion on first activation, or on first
        ' showing where no window manager activates the form. gsCommand is cleared first so that
        ' later activations do not repeat it.
        If Mid(gsCommand, 1, 2) = "GO" Then
            gsCommand = ""
            iQuiet = True
			btnGo_Click(btnGo, New System.EventArgs())
        End If
	End Sub
	
	Private Function VerStr() As String
        ' Major and minor version, then the revision as formatted by dfn, are added to the title
        ' in frmZSelect_Load.
        VerStr = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & dfn(My.Application.Info.Version.Revision, 3, 0)
    End Function
	
	''' <summary>
	''' The three path boxes are restored from the OPTION section of the INI file, with empty
	''' strings when a key is absent.
	''' </summary>
	Private Sub FormZRestoreDialogState()
        txtSource.Text = GetINI("OPTION", "txtSource", "")
        txttarget.Text = GetINI("OPTION", "txttarget", "")
        txtStyling.Text = GetINI("OPTION", "txtStyling", "")

	End Sub
	
	Private Sub frmZSelect_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim sExt As String
        FormZRestoreDialogState()
        ' The handler is called directly so the form width matches the restored checkbox state
        ' before the list is filled.
        chkAll_CheckStateChanged(chkAll, New System.EventArgs())
        If chkAll.CheckState = System.Windows.Forms.CheckState.Checked Then
            Call LoadMatchingFiles(txtSource.Text)
        End If
        sExt = UCase(extensiononly(txtSource.Text))
        If sExt = "JPG" Or sExt = "BMP" Then btnGeo.Visible = True
        If sExt = "GZ" Or sExt = "GML" Then chkApplyMMCOU.Visible = True
		' Load runs before the form is activated or shown, so gsCommand is set before
		' frmZSelect_Activated checks it.
		gsCommand = Command()
		Text = Text & " " & VerStr()


	End Sub
	
	''' <summary>
	''' Returns the value after strParam= in strCommand. A value that starts with a quote runs to
	''' the next quote; otherwise it runs to the next space or to the end.
	''' </summary>
	Private Function ExtractCommandLineArgument(ByRef strParam As String, ByRef strCommand As String) As String
		Dim iPtr As Short
		Dim strBuild As String
		Dim strTail As String
		
		strBuild = ""
        iPtr = PBInStr(strCommand, strParam & "=")
        If iPtr < 0 Then GoTo quit
        iPtr = iPtr + Len(strParam) + 1
		strTail = Mid(strCommand, iPtr)
		
		' For a tail of "C:\a b.shp" X the closing quote is at 12, so Mid(tail, 2, 10) gives C:\a
		' b.shp without its quotes.
		If Mid(strTail, 1, 1) = Chr(34) Then
			iPtr = InStr(2, strTail, Chr(34))
            If iPtr > 0 Then
                strBuild = Mid(strTail, 2, iPtr - 2) : GoTo quit
            End If
		End If
		' For a tail of OUT.GRP MORE the space is at 8, so the first 7 characters give OUT.GRP.
		iPtr = InStr(2, strTail, " ")
        If iPtr > 0 Then
            strBuild = Mid(strTail, 1, iPtr - 1)
        Else
            strBuild = strTail
		End If
quit: 
		
		ExtractCommandLineArgument = strBuild
		
	End Function

    ''' <summary>
    ''' Picks a styling file in open mode, starting in the current styling file's folder; a cancel
    ''' keeps the old value.
    ''' </summary>
    Private Sub btnStyleSerach_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnStyleSerach.Click
        Dim strFile As String
        strFile = SelectFile("Background Styling|*.BSF", directorynameonly(txtStyling.Text), True)
        If strFile = "" Then Exit Sub
        txtStyling.Text = strFile
    End Sub

    ''' <summary>
    ''' Writes a test line to the report file, which confirms the temp folder can be written.
    ''' </summary>
    Private Sub tstLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tstLog.Click
        Call AddLogEntry("Test")
    End Sub
End Class
