' Reads a command line and fm.ini settings, then either shows a selection form, passes an IMPORT
' of a GDB or MXD file to an ESRI form, or opens a VDF drawing and gathers its source path and
' photo hotlinks into an export folder. Main loads the folder settings into the shared public
' fields before the other routines use them: LoadSymbol reads SYMdir, GetATPStyling and
' mkATPfilename read ATPDir, and ExamineProperties reads WFDdir. Several helpers write ATP field
' lists as a "[26,09]" header followed by "[01,NN]name,Cnn.00" lines. ExtractHotlinks rebuilds
' gstrMissingPhotos, and Main then writes that list to a file or deletes the old list.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Module modGISexporter
    Public ATPDir As String ' The Directory where all the standard .Annotation Table Profiles are (stored as *.ATP)
    Public FMODir As String 'The directory which contains the "LOADER" program
    ''' <summary>
    ''' Folder that LoadSymbol searches for "&lt;feature&gt;.VDF" symbol drawings, with DEFAULT.VDF
    ''' as the fallback; it comes from [GENERAL] SymbolsDirectory.
    ''' </summary>
    Public SYMdir As String
    ''' <summary>
    ''' Path prefix that ExamineProperties compares without regard to case; the text of the Source
    ''' path after this prefix becomes gstrSourceUserProj.
    ''' </summary>
    Public WFDdir As String
    Public SYSdir As String
    ''' <summary>
    ''' Main sets this to c:\temp when TempDirectory is empty, and creates the folder.
    ''' </summary>
    Public TMPdir As String
    ''' <summary>
    ''' Remainder of the drawing's Source path after WFDdir and one separator character; for WFDdir
    ''' "C:\WF" and Source "C:\WF\Proj\A.vdf" this is "Proj\A.vdf".
    ''' </summary>
    Public gstrSourceUserProj As String
    Public gstrSourceFile As String
    Public gbDebug As Boolean
    Public gstrAppPath As String 'The directory from where the fm.ini file comes
    Public gstrAppExePath As String 'The directory from where the VDF to XXX.EXE comes
    Public gbAutoLaunch As Boolean
    Public gbQuiet As Boolean
    Public gbReProcessFieldNames As Boolean 'A flag that determines if the field names should match what is in the ATP
    ''' <summary>
    ''' ExtractHotlinks clears this and adds one CRLF-ended line for each photo that is not found;
    ''' Main writes it to MissingPhotos.LST when it is not empty.
    ''' </summary>
    Private gstrMissingPhotos As String
    Public gsShortenFieldValues As String
    ''' <summary>
    ''' ExtractBoxCoords sets only the x and y of these two points, from fields 0 to 3 of the ?BOX
    ''' text.
    ''' </summary>
    Public gptLL As pt3d   'LL corner of the extract box
    Public gptUR As pt3d   'UR corner of the extract box

    Private bZIPEXPORT As Boolean
    ''' <summary>
    ''' Set by "runmin=1" among the GO arguments; it makes Main run the selection form minimised
    ''' through Application.Run instead of as a modal dialog.
    ''' </summary>
    Private gbRunMin As Boolean
    ''' <summary>
    ''' Log path from [GENERICIN] INOUTLOG; AppendLog does nothing while this is empty.
    ''' </summary>
    Public gsLog As String
    Public gsCadCorpLic As String

    ''' <summary>
    ''' Tries the DrawingConvertAppPath registry value in the current-user hive first and the
    ''' machine hive second, then falls back to vdconv.exe in the program folder. The returned path
    ''' is not checked for existence.
    ''' </summary>
    Function FindVDCONVEXE() As String
        Dim strVDCONVEXE As String 'VDCONV.EXE is the one ran... like Acrobat
        strVDCONVEXE = ReadRegistry(&H80000001, "DrawingConvertAppPath", "SOFTWARE\VectorDraw\UserValues") 'HKEY_CURRENT_USER
        If Len(strVDCONVEXE) = 0 Then
            strVDCONVEXE = ReadRegistry(&H80000002, "DrawingConvertAppPath", "SOFTWARE\VectorDraw\UserValues") 'HKEY_LOCAL_MACHINE
        End If
        If Len(strVDCONVEXE) = 0 Then
            strVDCONVEXE = My.Application.Info.DirectoryPath & "\vdconv.exe"
        End If
        FindVDCONVEXE = strVDCONVEXE
    End Function

    ''' <summary>
    ''' Creates the folder, overwrites the file, and writes one field line per XProperty of the
    ''' figure, each typed C32.00. Names shorter than 10 characters are padded to 10, and longer
    ''' ones are left whole, so property 0 named "ID" gives "[01,01]ID        ,C32.00". A figure
    ''' with no XProperties gets a single HANDLE field instead.
    ''' </summary>
    Public Sub CreateATP(ByRef ATPFile As String, ByRef myFig As VDProLib5.vdFigure)
        Dim i As Short, hndle As Short
        PBmkdir(directorynameonly(ATPFile))
        hndle = PBOpen(ATPFile, pbTRUNC, True)
        PrintLine(hndle, "[26,09]")
        If myFig.XProperties.Count > 0 Then
            For i = 0 To myFig.XProperties.Count - 1
                ' Print adds no line end, so these Print calls and the PrintLine below make up a
                ' single output line.
                Print(hndle, "[01," & VB6.Format(i + 1, "00") & "]")
                Print(hndle, myFig.XProperties(i).Name)
                If Len(myFig.XProperties(i).Name) < 10 Then Print(hndle, Space(10 - Len(myFig.XProperties(i).Name)))
                PrintLine(hndle, ",C32.00")
            Next i
        Else
            PrintLine(hndle, "[01,01]HANDLE    ,C32.00")
        End If
        FileClose(hndle)
    End Sub

    ''' <summary>
    ''' Linear search that ignores case; a name already in the list is dropped, and the first
    ''' spelling is kept. ReDim to iFieldCnt leaves one spare slot at the end, so callers must use
    ''' the count and not UBound. Example: with {"ID"} and a count of 1, adding "id" changes
    ''' nothing; adding "NAME" stores it at index 1, sets the count to 2 and leaves indices 0..2.
    ''' </summary>
    Private Sub UniqueListAdd(ByRef strFieldlist() As String, ByRef iFieldCnt As Short, ByRef strVal As String)
        Dim i As Short

        For i = 0 To iFieldCnt - 1
            If UCase(strFieldlist(i)) = UCase(strVal) Then Exit Sub
        Next i
        iFieldCnt = iFieldCnt + 1
        ReDim Preserve strFieldlist(iFieldCnt)
        strFieldlist(iFieldCnt - 1) = strVal
    End Sub

    ''' <summary>
    ''' Collects the XProperty names of every figure in the selection, without duplicates and in
    ''' first-seen order, and writes them in the same line format as CreateATP. Unlike CreateATP, an
    ''' empty selection or one without properties produces only the header line.
    ''' </summary>
    Public Sub CreateATP2(ByRef ATPFile As String, ByRef mySel As VDProLib5.vdSelection)
        Dim i As Short, hndle As Short
        Dim myFld() As String
        Dim iFieldCnt As Short

        Dim myFig As VDProLib5.vdFigure
        PBmkdir(directorynameonly(ATPFile))
        hndle = PBOpen(ATPFile, pbTRUNC, True)
        PrintLine(hndle, "[26,09]")
        iFieldCnt = 0
        For Each myFig In mySel
            For i = 0 To myFig.XProperties.Count - 1
                UniqueListAdd(myFld, iFieldCnt, myFig.XProperties(i).Name)
            Next i
        Next
        ' The loop is bounded by iFieldCnt and not by the array size, because UniqueListAdd keeps
        ' a spare slot at the end; when no names were added, myFld is never allocated and the loop
        ' does not run.
        For i = 0 To iFieldCnt - 1
            Print(hndle, "[01," & VB6.Format(i + 1, "00") & "]")
            Print(hndle, myFld(i))
            If Len(myFld(i)) < 10 Then Print(hndle, Space(10 - Len(myFld(i))))
            PrintLine(hndle, ",C32.00")
        Next i
        FileClose(hndle)
    End Sub

    ''' <summary>
    ''' Returns the block name to use for a feature. A block that is already in the document is used
    ''' as it is. Otherwise the routine loads SYMdir\&lt;feature&gt;.VDF, or DEFAULT.VDF when that
    ''' file is absent, and returns jfn of the file it loaded. If neither file exists, it shows a
    ''' message and returns "". A PBfileexist result of zero or less counts as not found.
    ''' </summary>
    Public Function LoadSymbol(ByRef strFeature As String, ByRef VD As AxVDProLib5.AxVDPro) As String
        Dim myBlk As VDProLib5.vdBlock
        Dim mySYMfile As String
        ' strFeature is ByRef, so the caller's variable also becomes "default".
        If strFeature = "" Then strFeature = "default"
        myBlk = VD.ActiveDocument.Blocks.FindName(strFeature)
        If IsNothing(myBlk) Then
            mySYMfile = SYMdir & "\" & strFeature & ".VDF"
            If PBfileexist(mySYMfile) <= 0 Then
                mySYMfile = SYMdir & "\DEFAULT.VDF"
                If PBfileexist(mySYMfile) <= 0 Then
                    MsgBox("No Default Sym")
                    Return ""
                End If
            End If
            myBlk = VD.ActiveDocument.Blocks.AddFromFile(mySYMfile, True)
            LoadSymbol = jfn(mySYMfile)
        Else
            LoadSymbol = strFeature
        End If
    End Function

    ''' <summary>
    ''' v is read as alternating names and values: when an entry equals "Source", the entry after it
    ''' is taken as the path. The loop stops at UBound-1 so that reading v(i+1) stays in range.
    ''' gstrSourceUserProj is set only when the path starts with WFDdir, compared without regard to
    ''' case.
    ''' </summary>
    Public Sub ExamineProperties(ByRef v As Object)
        Dim i As Short, Val As String
        If IsNothing(v) Then Exit Sub
        For i = 0 To UBound(v) - 1
            If v(i) = "Source" Then
                Val = v(i + 1)
                gstrSourceFile = Val
                If Mid(UCase(Val), 1, Len(WFDdir)) = UCase(WFDdir) Then 'Make sure it's got the ..\FastMap WorkFlow\Projects\ in it first
                    gstrSourceUserProj = Mid(Val, Len(WFDdir) + 2)
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' For a polyline, the first character of strDelim separates the coordinates within a vertex
    ''' and the second follows each vertex. With the default ", " and iDims 2, vertices (1,2) and
    ''' (3,4) build "1,2 3,4 " before the strcat step. An iDims other than 2 or 3 adds nothing. An
    ''' insert always returns x,y,z joined by commas, whatever iDims and strDelim are. Other figure
    ''' types return "".
    ''' </summary>
    Public Function GetCoordList(ByRef myFig As VDProLib5.vdFigure, ByRef iDims As Short, Optional ByRef strDelim As String = ", ") As String
        Dim retStr As String
        Dim i As Short
        Dim V As Object
        Dim myPL As VDProLib5.vdPolyline
        Dim myInsert As VDProLib5.vdInsert

        retStr = ""
        If myFig.Type = "VDPOLYLINE" Then
            myPL = myFig
            For i = 0 To myPL.GetNumVerticies - 1
                V = myPL.GetVertexAt(i)
                If iDims = 2 Then
                    retStr = retStr & fn(V(0)) & Mid(strDelim, 1, 1) & fn(V(1)) & Mid(strDelim, 2, 1)
                End If
                If iDims = 3 Then
                    retStr = retStr & fn(V(0)) & Mid(strDelim, 1, 1) & fn(V(1)) & Mid(strDelim, 1, 1) & fn(V(2)) & Mid(strDelim, 2, 1)
                End If
            Next
            If Len(retStr) > 0 Then retStr = strcat(retStr, -1)
        ElseIf myFig.Type = "VDINSERT" Then
            myInsert = CType(myFig, VDProLib5.vdInsert)
            retStr = fn(myInsert.InsertionPoint(0)) & "," & fn(myInsert.InsertionPoint(1)) & "," & fn(myInsert.InsertionPoint(2))
        End If
        GetCoordList = retStr
    End Function

    Private Sub CopyHotlinks(ByRef strSource As String, ByRef strTarget As String)
        PBcopy(strSource & "\*.JPG", strTarget & "\*.JPG")
        PBcopy(strSource & "\*.BMP", strTarget & "\*.BMP")
    End Sub

    ''' <summary>
    ''' For each insert, point and polyline, every XProperty whose value contains .JPG or .BMP is
    ''' taken as a file name relative to the source folder. A file that is found is copied to the
    ''' target when the copy is allowed and the paths differ, and is optionally listed in the
    ''' mapping CSV. A file that is not found is added to gstrMissingPhotos, using the entity's
    ''' first XProperty value as its owner. The property value can then be rewritten to the target
    ''' path or to a FALSETARGET path.
    ''' </summary>
    Public Sub ExtractHotlinks(ByRef VD As AxVDProLib5.AxVDPro, ByRef strSourceFolder As String, ByRef strJobName As String, ByVal strTargetFolder As String)
        Dim VEnt As VDProLib5.vdFigure
        Dim Insert1 As VDProLib5.vdInsert
        Dim Point1 As VDProLib5.vdPoint
        Dim poly1 As VDProLib5.vdPolyline
        Dim iFlnm As Short
        Dim sourceStr As String, targetStr As String, xpName As String, xpValue As String
        Dim strMappingCSV As String
        Dim bFULLPATH As Boolean
        Dim bCopyIt As Boolean
        Dim iMapper As Short = -1 'File that holds information for the mapper MXD... "Field","path\xist.jpg"
        Dim strNewRoot As String = "" 'NEW Location for the images
        bCopyIt = True
        ' The INI overrides are applied in order, so DontCopy replaces a FixedExport target with
        ' the source folder. FIXEDSOURCE is applied after DontCopy, so with both set the target
        ' remains the folder that was passed in.
        If GetINI("PHOTO", "FixedExport", "") = "1" Then
            strTargetFolder = GetINI("PHOTO", "FixedExportFolder", "")
        End If
        If GetINI("PHOTO", "FullPath", "") = "1" Then bFULLPATH = True
        If GetINI("PHOTO", "DontCopy", "") = "1" Then 'Don't COPY but leave things in place so MXD can find'em
            strTargetFolder = strSourceFolder
            bCopyIt = False
        End If
        If GetINI("PHOTO", "FIXEDSOURCE", "") <> "" Then strSourceFolder = GetINI("PHOTO", "FIXEDSOURCE", "")
        If GetINI("PHOTO", "FALSETARGET", "") <> "" Then
            strNewRoot = GetINI("PHOTO", "FALSETARGET", "")
        End If

        ' This returns before gstrMissingPhotos is cleared, so an earlier list would survive; no
        ' folder is created in this case.
        If strSourceFolder = "" Then Exit Sub
        PBmkdir(strTargetFolder)

        ' With [THIRD] SSE=1, the mapping CSV "<job>.CSV" in the target folder is overwritten, and
        ' each photo that is found adds a "first property value,target path" line.
        If GetINI("THIRD", "SSE", "") = "1" Then
            strMappingCSV = strTargetFolder & "\" & strJobName & ".CSV"
            iMapper = PBOpen(strMappingCSV, pbTRUNC, True)
        End If
        gstrMissingPhotos = ""
        For Each VEnt In VD.ActiveDocument.Entities
            Select Case VEnt.Type
                Case "VDINSERT", "VDPOINT", "VDPOLYLINE"
                    For iFlnm = 0 To VEnt.XProperties.Count - 1
                        xpName = VEnt.XProperties(iFlnm).Name
                        xpValue = VEnt.XProperties(iFlnm).Value
                        If (PBInStr(xpValue, ".JPG") > 0) Or (PBInStr(xpValue, ".BMP") > 0) Then
                            sourceStr = strSourceFolder & "\" & xpValue
                            targetStr = strTargetFolder & "\" & xpValue
                            ' With DontCopy set, bCopyIt is False, so a photo that is there is
                            ' left in place; only a photo that is not there is missing.
                            If (PBfileexist(sourceStr) > 0) Then
                                If (sourceStr <> targetStr) And bCopyIt = True Then PBcopy(sourceStr, targetStr)
                                If iMapper <> -1 Then
                                    ' Index 0 always exists at this point, because the loop runs
                                    ' only when the entity has at least one XProperty.
                                    PrintLine(iMapper, VEnt.XProperties(0).Value & "," & targetStr)
                                End If
                            Else
                                gstrMissingPhotos = gstrMissingPhotos & filenameonly(sourceStr) & " missing from " & VEnt.XProperties(0).Value & vbCrLf
                            End If
                            ' Both rewrites change only the open document's properties in memory;
                            ' nothing in this module saves the drawing. FALSETARGET is applied
                            ' second, so it wins over FullPath.
                            If bFULLPATH = True Then
                                VEnt.XProperties(iFlnm).Value = targetStr
                            End If
                            If strNewRoot <> "" Then
                                VEnt.XProperties(iFlnm).Value = strNewRoot & "\" & filenameonly(targetStr)
                                If gbDebug Then MsgBox(VEnt.XProperties(iFlnm).Value)
                            End If
                        End If
                    Next
            End Select
        Next
        ' The mapping file is open only when the SSE option created it, and a handle of -1 marks
        ' that it was never opened.
        If Not (iMapper = -1) Then
            FileClose(iMapper)
            iMapper = -1
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole ATP file and returns the text after "'STYLE=" on the last such line. If the
    ''' file is missing or cannot be opened, or has no such line, the function returns Nothing.
    ''' </summary>
    Public Function GetATPStyling(ByRef strFeat As String) As String
        Dim ATPinput As String, strATPfile As String
        strATPfile = ATPDir & "\" & strFeat & ".ATP"
        If PBfileexist(strATPfile) <= 0 Then
            Exit Function
        End If
        Dim hndle As Short
        hndle = PBOpen(strATPfile, pbRDONLY, True)
        If hndle = -1 Then Exit Function
        Do
            ATPinput = LineInput(hndle)
            If Mid(ATPinput, 1, 7) = "'STYLE=" Then
                GetATPStyling = Mid(ATPinput, 8)
            End If
        Loop Until EOF(hndle)
        FileClose(hndle)
    End Function

    ''' <summary>
    ''' Runs only when the ATP does not exist yet, [GENERICIN] GenATP is "1" and the user answers
    ''' Yes. The arrays are read from index 1 to iFieldCnt. Field 3 named NAME with length 40 gives
    ''' "[01,03]" followed by fixedstr("NAME",12) and ",C40.00". Unlike CreateATP, it does not
    ''' create the folder.
    ''' </summary>
    Public Sub AutoGenerateATP(ByRef strATP As String, ByRef FieldNames() As String, ByRef FieldLens() As Short, ByRef iFieldCnt As Short)
        Dim hndle As Short, i As Short
        If PBfileexist(strATP) > 0 Then Exit Sub
        If GetINI("GENERICIN", "GenATP", "") <> "1" Then Exit Sub
        If MsgBox("Generate ATP For " & jfn(strATP), MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
        hndle = PBOpen(strATP, pbTRUNC, True)
        PrintLine(hndle, "[26,09]")
        For i = 1 To iFieldCnt
            PrintLine(hndle, "[01," & VB6.Format(i, "00") & "]" & fixedstr(FieldNames(i), 12) & ",C" & VB6.Format(FieldLens(i), "00") & ".00")
        Next i
        FileClose(hndle)
    End Sub

    ''' <summary>
    ''' Prefers a LocalATPs copy in the fm.ini folder when that file exists. Otherwise it returns
    ''' the ATPDir path, without checking that this file exists.
    ''' </summary>
    Public Function mkATPfilename(ByRef strFeat As String) As String
        Dim strATPfile As String
        strATPfile = gstrAppPath & "\LocalATPs\" & strFeat & ".ATP"
        If PBfileexist(strATPfile) > 0 Then
        Else
            strATPfile = ATPDir & "\" & strFeat & ".ATP"
        End If
        mkATPfilename = strATPfile
    End Function

    Public Sub SetVDBackground(ByRef VD As AxVDProLib5.AxVDPro)
        VD.ActiveDocument.Model.BkColorEx.ColorIndex = 7
    End Sub

    ''' <summary>
    ''' Spaces become underscores, so "Install Date" gives "Install_Date". A name equal to DATE in
    ''' any case becomes "fmDate".
    ''' </summary>
    Public Function ValidateFieldName(ByRef strFieldName As String) As String
        ValidateFieldName = Replace(strFieldName, " ", "_")
        If UCase(strFieldName) = "DATE" Then ValidateFieldName = "fmDate"
    End Function

    ''' <summary>
    ''' Opens the log for append, writes one line stamped with date and time, and closes it again on
    ''' every call.
    ''' </summary>
    Public Sub AppendLog(ByRef sLog As String, ByRef sLine As String)
        Dim hndle As Short
        If sLog = "" Then Exit Sub
        hndle = PBOpen(sLog, pbAPPEND, True)
        PrintLine(hndle, ShortDate(Now) & " " & ShortTime(Now) & ": " & sLine)
        FileClose(hndle)
    End Sub

    ''' <summary>
    ''' Finds "?BOX" and the next "?" after it; the search starts one character past the first "?"
    ''' so that it skips the "?" of the marker. If either is missing, the command is returned
    ''' unchanged and the box points are left as they were. Otherwise the four fields set the box
    ''' corners, and the whole "?BOX...?" part is cut out; only the outer ends of the result are
    ''' trimmed.
    ''' </summary>
    Private Function ExtractBoxCoords(ByRef strCommand As String) As String
        Dim i1 As Short, i2 As Short, Temp As String
        i1 = PBInStr(strCommand, "?BOX")
        i2 = InStr(i1 + 1, strCommand, "?")
        If (i1 = 0) Or (i2 = 0) Then
            ExtractBoxCoords = strCommand
            Exit Function
        End If
        ' Takes the text between "?BOX" and the closing "?": with "?BOX" at 1 and "?" at 14 this
        ' reads 9 characters from position 5.
        Temp = Mid(strCommand, i1 + 4, (i2 - i1) - 4)
        gptLL.x = nef(0, Temp)
        gptLL.y = nef(1, Temp)
        gptUR.x = nef(2, Temp)
        gptUR.y = nef(3, Temp)
        ExtractBoxCoords = Trim(Mid(strCommand, 1, i1 - 1) & Mid(strCommand, i2 + 1))
    End Function

    ''' <summary>
    ''' Looks for a .XOT file next to the ATP, and returns the ATP path unchanged if there is none.
    ''' Otherwise it overwrites a .ATX file with one "[00,00]&lt;field 0 of the line&gt;,C20.00="
    ''' line for each XOT line and returns the ATX path. If either file fails to open, the function
    ''' returns Nothing.
    ''' </summary>
    Public Function chkForDataMapping(ByRef strATPfile As String) As String 'Checks for ATP files that have been "trapped" to map data values instead of just selecting in FIELDS
        Dim sExpanded As String = strATPfile
        Dim strXOTfile As String = ExtensionChange(sExpanded, "XOT")
        Dim strATXfile As String = ExtensionChange(sExpanded, "ATX")
        If PBfileexist(strXOTfile) <= 0 Then
            chkForDataMapping = strATPfile
            Exit Function
        End If
        Dim XOThndle As Short = PBOpen(strXOTfile, pbRDONLY, True)
        If XOThndle = -1 Then Exit Function
        Dim ATXhndle As Short = PBOpen(strATXfile, pbTRUNC, True)

        If ATXhndle = -1 Then
            FileClose(XOThndle)
            Exit Function
        End If

        Dim myATPinput As String

        Do
            myATPinput = LineInput(XOThndle)
            Dim I As String = "C20.00="
            PrintLine(ATXhndle, "[00,00]" & ef(0, myATPinput) & "," & I & "")
        Loop Until EOF(XOThndle)
        FileClose(XOThndle)
        FileClose(ATXhndle)

        chkForDataMapping = strATXfile
    End Function

    ''' <summary>
    ''' The arguments are comma-separated tag=value pairs, and the loop runs once more than the
    ''' number of commas. Tags are matched without regard to case: runmin, cclic, txtmobilestyle and
    ''' arc10 are handled by name, and any other tag is stored under [OPTION]. Example:
    ''' "runmin=1,Foo=2" sets gbRunMin and writes Foo=2 to [OPTION].
    ''' </summary>
    Private Sub SetGeneralIniSettings(ByRef sArgs As String)
        Dim i As Short, sTemp As String, sTag As String, sVal As String
        For i = 0 To GetCharCount(sArgs, ",")
            sTemp = Trim(ef(i, sArgs))
            sTag = GenericExtractField(0, sTemp, "=")
            sVal = GenericExtractField(1, sTemp, "=")
            If LCase(sTag) = "runmin" Then
                If sVal = 1 Then gbRunMin = True
            ElseIf LCase(sTag) = "cclic" Then
                gsCadCorpLic = sVal
            ElseIf LCase(sTag) = "txtmobilestyle" Then
                SetINI("MOBILESTYLING", "FILE", sVal, "")
            ElseIf LCase(sTag) = "arc10" Then
                SetINI("ESRI", "ARC10", sVal, "")
            Else
                SetINI("OPTION", sTag, sVal, "")
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Entry point. An empty command outside InDbg becomes "GO", and "GO" with arguments applies
    ''' them as settings before becoming SELECT. The routine stops with a message when ATPDir or
    ''' SYMdir is empty. It then removes -QUIET, any ?BOX part and surrounding quotes before
    ''' branching to IMPORT, SELECT or a drawing path. The IMPORT and drawing branches finish with
    ''' End, which ends the program, while SELECT returns after its form closes.
    ''' </summary>
    <STAThread()>
    Public Sub Main()
        Dim Command As String, SELdfile As String, SELdir As String, SELext As String

        Command = Interaction.Command()
        gbQuiet = False
        gbReProcessFieldNames = False
        bZIPEXPORT = False
        gsShortenFieldValues = ""
        gbDebug = False

        Dim dlm As Short
        INIutils.LocalIniFileName = INIutils.GetApplicationINI("fm.ini")
        If (Command = "") And (Not (InDbg)) Then Command = "GO"
        If Mid(Command, 1, 2) = "GO" Then
            ' "GO" plus a separator and at least one character are needed, so Mid from position 4
            ' skips "GO" and the separator.
            If Len(Command) > 3 Then
                SetGeneralIniSettings(Mid(Command, 4))
            End If

            Command = "SELECT"
        End If

        gstrAppPath = directorynameonly(INIutils.LocalIniFileName) 'The folder that the fm.ini file is located in
        gstrAppExePath = My.Application.Info.DirectoryPath
        ' A program path that starts with E:\SVN or D:\SVN is replaced by the fixed install
        ' folder.
        If UCase(Mid(gstrAppExePath, 1, 6)) = "E:\SVN" Then gstrAppExePath = "d:\program files\FastMap WorkFlow"
        If UCase(Mid(gstrAppExePath, 1, 6)) = "D:\SVN" Then gstrAppExePath = "d:\program files\FastMap WorkFlow"
        ATPDir = GetINI("GENERAL", "ATPDirectory", "")
        FMODir = GetINI("GENERAL", "FMODirectory", "")
        SYMdir = GetINI("GENERAL", "SymbolsDirectory", "")
        WFDdir = GetINI("GENERAL", "WorkFlowDirectory", "")
        SYSdir = GetINI("GENERAL", "WorkFlowSystem", "")
        TMPdir = GetINI("GENERAL", "TempDirectory", "")
        If GetINI("GENERAL", "AutoLaunchExport", "") = "1" Then
            gbAutoLaunch = True
        Else
            gbAutoLaunch = False
        End If
        If GetINI("HOUSEKEEPING", "ReProcessFieldNames", "") = "1" Then gbReProcessFieldNames = True
        If GetINI("GENERICOUT", "CREATEZIP", "") = "1" Then bZIPEXPORT = True
        If GetINI("GENERAL", "VDFTOXXXDEBUG", "") = "1" Then gbDebug = True
        gsLog = GetINI("GENERICIN", "INOUTLOG", "")

        gsShortenFieldValues = GetINI("GENERICOUT", "SHORTENFIELDSON", "")
        ' ATPDir is checked before SYMdir; if either is empty, Main shows a message and does
        ' nothing else.
        If ATPDir = "" Then
            MsgBox("No ATPfolder")
        ElseIf SYMdir = "" Then
            MsgBox("No SYMfolder")
        Else
            If TMPdir = "" Then TMPdir = "c:\temp"
            If gbDebug Then MsgBox("ATP:" & ATPDir)
            If gbDebug Then MsgBox(Command)
            If PBInStr(gstrAppExePath, "geomeet") > 0 And Command = "" Then
                Command = "SELECT"
            End If
            If PBInStr(gstrAppExePath, "icapture") > 0 And Command = "" Then
                Command = "SELECT"
            End If
            PBmkdir(TMPdir)
            If PBInStr(Command, "-QUIET") > 0 Then
                gbQuiet = True
                Command = Replace(Command, "-QUIET", "")
            End If
            If PBInStr(Command, "?BOX") > 0 Then Command = ExtractBoxCoords(Command)
            ' A leading quote makes this drop both the first and the last character, whatever the
            ' last one is, so "\"C:\x.GRP\"" becomes C:\x.GRP.
            Select Case Mid(Command, 1, 1)
                Case """"
                    Command = Mid(Command, 2, Len(Command) - 2)
            End Select
            If Command = "" Then
                Command = "D:\sample data\PipeLine\MainlinePipes.GRP"
            End If
            ' "IMPORT" is followed by one separator, so Mid from position 8 skips both. Text from
            ' the "|" onward, including the "|", goes to SELelType: "IMPORT C:\d\a.GDB|Line" gives
            ' SELdfile "C:\d\a.GDB" and SELelType "|Line".
            If Mid(Command, 1, 6) = "IMPORT" Then
                Command = Mid(Command, 8)

                Dim SELelType As String
                dlm = InStr(Command, "|")
                If dlm > 0 Then
                    SELelType = Mid(Command, dlm)
                    Command = Mid(Command, 1, dlm - 1)
                End If
                SELdfile = Command

                SELdir = directorynameonly(SELdfile)
                SELext = UCase(extensiononly(SELdfile))
                ' TXT is mapped to PPS or CSV, but only GDB and MXD are routed to a form below.
                If SELext = "TXT" Then
                    If GetINI("THIRD", "CAW", "") = "1" Then
                        SELext = "PPS"
                    Else
                        SELext = "CSV"
                    End If
                End If
                ' A JOB file whose PBfileexist result is under 64, a missing file included, is
                ' replaced by the ADT file of the same name when that file exists.
                If SELext = "JOB" Then
                    If PBfileexist(SELdfile) < 64 Then 'Smaller than 64 bytes: look for the ADT file
                        Dim strADT As String
                        strADT = ExtensionChange(SELdfile, "ADT")
                        If PBfileexist(strADT) > 0 Then
                            SELext = "ADT"
                            SELdfile = ExtensionChange(SELdfile, SELext)
                        End If
                    End If
                End If

                Select Case SELext
                    Case "GDB"
                        frmFromESRI.Show()
                        frmFromESRI.Start(SELdfile, SELdir, SELelType)
                    Case "MXD"
                        frmFromESRI.Show()
                        frmFromESRI.Start(SELdfile, SELdir, SELelType)
                End Select
            ElseIf Mid(Command, 1, 6) = "SELECT" Then
                Dim frm As New frmZSelect
                If gbRunMin Then
                    frm.WindowState = FormWindowState.Minimized
                    frm.Show()
                    frm.Text = "BKGND Loading.."
                    Application.Run(frm)
                Else
                    frm.ShowDialog()
                End If
                Exit Sub
            Else
                ' Whatever the extension of the path, the .VDF of the same name is opened. SELdir
                ' is the path passed through ExtensionChange with an empty extension, and it is
                ' created as the export folder.
                SELdfile = ExtensionChange(Command, "VDF")
                SELext = UCase(extensiononly(Command))
                SELdir = ExtensionChange(Command, "")
                PBmkdir(SELdir)
                ' The drawing's file properties and photo links come through frmGRP's drawing control.
                frmGRP.VD.ActiveDocument.Open(SELdfile, 0, 0)
                ExamineProperties(frmGRP.VD.ActiveDocument.FileProperties)
                ' The photos come from the drawing's own folder, the job name is jfn of the VDF,
                ' and the export folder is the target, unless the [PHOTO] options override these.
                ExtractHotlinks(frmGRP.VD, directorynameonly(SELdfile), jfn(SELdfile), SELdir)

                If Not (gstrSourceUserProj = "") Then
                    Dim strArchDIR As String, strArchPROJ As String
                    strArchDIR = GenericExtractField(0, gstrSourceUserProj, "\")
                    strArchPROJ = GenericExtractField(1, gstrSourceUserProj, "\")
                End If

                ' The list is rewritten on each run, and an empty list deletes an old
                ' MissingPhotos.LST so that it cannot go stale.
                If Not (gstrMissingPhotos = "") Then
                    WriteSingleLineFile(SELdir & "\MissingPhotos.LST", gstrMissingPhotos)
                Else
                    PBkill(SELdir & "\MissingPhotos.LST")
                End If
            End If
            End
        End If
    End Sub
End Module
