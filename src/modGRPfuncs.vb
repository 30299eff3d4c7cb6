Imports System.Runtime.InteropServices

Module modGRPfuncs
    Public iQuiet As Boolean
    ''' <summary>
    ''' Header at the start of a PMM file, from which ReBuildMMGroup reads the tile extent.
    ''' </summary>
    Structure mmFileHeader_type
        Dim Version As Byte
        Dim min As pt2d
        Dim max As pt2d
        Dim dCellSize As Double
    End Structure

    ''' <summary>
    ''' Group file record. Record 1 holds the extent of the whole group, and each later record is
    ''' one member. This module fills only x and y.
    ''' </summary>
    Structure PMPgroup
        <VBFixedString(40)> Public wszName As String
        Public type As Short
        <VBFixedString(6)> Public unused As String
        Dim min As pt3d 'x,y,z 
        Dim max As pt3d 'x,y,z
    End Structure
    ''' <summary>
    ''' Appends one record with the given extent and type to grpfile and widens the total in record
    ''' 1 to cover it.
    ''' </summary>
    Public Sub AddGROUPInfo(ByRef grpfile As String, ByRef pmpfile As String, ByRef minE As Double, ByRef minN As Double, ByRef maxE As Double, ByRef maxN As Double, ByRef itype As Short, Optional ByRef strSubFolder As String = "")

        'extended for MapMaker version of .GRP file for MMcommand
        '
        Dim gf As String
        Dim gfIndex As Short
        Dim tempPMP As PMPgroup
        Dim finPMP As PMPgroup

        Dim sName As String

        Debug.Print("limits " & filenameonly(pmpfile) & " " & minE & "," & minN & " to " & maxE & "," & maxN)
        gf = grpfile
        gfIndex = PBOpen(gf, pbBINWR, True)
        ' A new group file first gets record 1 with inverted extents, so the first real extent
        ' replaces them. Record 1 always holds the group total, and entries follow from record 2.
        If LOF(gfIndex) = 0 Then
            'write first structure to file (just in case you can add to the end of it)
            With finPMP
                .min.x = 9999999999.0#
                .min.y = 9999999999.0#
                .max.x = -9999999999.0#
                .max.y = -9999999999.0#
                .type = 0
                .wszName = ""
            End With
            FilePut(gfIndex, finPMP)
        End If
        'get the name of this pmp area
        sName = filenameonly(pmpfile)

        With tempPMP    'get data from .PMP top level 
            .min.x = minE
            .min.y = minN
            .max.x = maxE
            .max.y = maxN
            .type = itype
        End With

        Seek(gfIndex, LOF(gfIndex) + 1)
        FilePut(gfIndex, tempPMP)
        '

        Seek(gfIndex, 1)
        FileGet(gfIndex, finPMP)
        '
        'make new totals best fit to visible leafs
        If tempPMP.min.x < finPMP.min.x Then finPMP.min.x = tempPMP.min.x
        If tempPMP.min.y < finPMP.min.y Then finPMP.min.y = tempPMP.min.y
        If tempPMP.max.x > finPMP.max.x Then finPMP.max.x = tempPMP.max.x
        If tempPMP.max.y > finPMP.max.y Then finPMP.max.y = tempPMP.max.y
        'save to group file the whole group stuff, not specific to this format
        Seek(gfIndex, 1)
        FilePut(gfIndex, finPMP)


        FileClose(gfIndex)
    End Sub
    Public Function ReBuildMMGroup(ByRef DestinDir As String, Optional ByRef subFolder As String = "") As String
        'create a maptech group file for any directory without reference to it's parent group file
        'store the item in the directory, and store the name of the group file in .TEMPLATES\FOLDGRP.GRP
        'add the information for this group to the top group file.

        Dim destgrp As String
        Dim sTestFile As String
        Dim gf As String
        Dim sf As String
        Dim sDestinFolder As String
        Dim sFname As String = ""
        Dim iErr As Short
        Dim iPass As Short
        Dim sGrpdtl As mmFileHeader_type
        Dim sPMPgrp As PMPgroup
        Dim iSlashPos As Short
        Dim gfIndex As Short
        Dim sLatestDirectory As String
        Dim sPrefix As String

        iPass = 0

        ' A dot means DestinDir already names the group file. Otherwise the file is named after
        ' the last folder in upper case, or LandLine when there is no backslash.
        If InStr(DestinDir, ".") > 0 Then
            destgrp = DestinDir
            DestinDir = directorynameonly(DestinDir)
        Else
            sDestinFolder = "LandLine"
            iSlashPos = InStrRev(DestinDir, "\")
            If iSlashPos > 0 Then
                sDestinFolder = UCase(Mid(DestinDir, iSlashPos + 1))
            End If

            If subFolder <> "" Then
                ' With a subFolder, the group file goes inside it as subFolder\subFolder.GRP.
                sDestinFolder = subFolder & "\" & subFolder
            End If
            destgrp = DestinDir & "\" & sDestinFolder & ".GRP"

        End If

        ' Remove any old group file so AddGROUPInfo starts a fresh total record.
        PBkill(destgrp)
        For iPass = 1 To 3
            'get the info in the A.PMM file

            sLatestDirectory = DestinDir
            If subFolder <> "" Then
                sLatestDirectory = DestinDir & "\" & subFolder
            End If
            sf = Dir(sLatestDirectory & "\*.*", FileAttribute.Normal)
            Do While sf <> ""
                sTestFile = UCase(sLatestDirectory) & "\" & UCase(sf)
                ' Three passes order the entries: A, then T, then L and R. InStr matches anywhere
                ' in the uppercased path, so a name such as DATA.PMM also matches the A.PMM pass.
                If (iPass = 1 And InStr(sTestFile, "A.PMM") > 0) Or (iPass = 2 And InStr(sTestFile, "T.PMM") > 0) Or (iPass = 3 And (InStr(sTestFile, "L.PMM") > 0 Or InStr(sTestFile, "R.PMM") > 0)) Then
                    'addgroup into group file
                    gfIndex = PBOpen(sLatestDirectory & "\" & sf, pbBINRD, True)
                    FileGet(gfIndex, sGrpdtl)
                    FileClose(gfIndex)
                    With sGrpdtl
                        ' A max.x of -1 in the header marks a tile with no extent, and that tile
                        ' is left out of the group.
                        If .max.x <> -1.0# Then
                            AddGROUPInfo(destgrp, sf, .min.x, .min.y, .max.x, .max.y, 5)
                        End If
                    End With
                    iErr = iErr + 1
                End If
                sf = Dir()
            Loop
        Next

        ' If a BME file sits beside the group file, fields 0 to 3 of its first line replace the
        ' accumulated total as min x, min y, max x and max y.
        If PBfileexist(ExtensionChange(destgrp, "BME")) > 0 Then
            gfIndex = PBOpen(ExtensionChange(destgrp, "BME"), pbRDONLY, True)
            If gfIndex <> -1 Then
                sFname = LineInput(gfIndex)
                FileClose(gfIndex)
                gfIndex = PBOpen(destgrp, pbBINWR, True)
                If gfIndex <> -1 Then
                    FileGet(gfIndex, sPMPgrp)
                    With sPMPgrp.min
                        .x = nef(0, sFname)
                        .y = nef(1, sFname)
                    End With
                    With sPMPgrp.max
                        .x = nef(2, sFname)
                        .y = nef(3, sFname)
                    End With
                    Seek(gfIndex, 1)
                    FilePut(gfIndex, sPMPgrp)
                    FileClose(gfIndex)

                End If
            End If

        End If

        Return destgrp
    End Function
    Private Function FixLongPaths(ByRef FullFilePath As String) As String
        Dim infilename As String
        Dim newFile As String = ""
        Dim minifilename As String

        infilename = jfn(FullFilePath)
        ' Names over 15 characters are shortened. A name with exactly two dashes keeps dash field
        ' 1, plus underscore field 1 if it has exactly one underscore. Otherwise, a name whose
        ' seventh character is an underscore keeps field 0 split on underscores.
        If Len(infilename) > 15 Then
            If GetCharCount(infilename, "-") = 2 Then
                minifilename = GenericExtractField(1, infilename, "-")
                If GetCharCount(infilename, "_") = 1 Then
                    minifilename = minifilename & "_" & GenericExtractField(1, infilename, "_")
                End If
                newFile = directorynameonly(FullFilePath) & "\" & minifilename & ".GRP"
            Else
                If Mid(infilename, 7, 1) = "_" Then
                    minifilename = GenericExtractField(0, infilename, "_")
                    newFile = directorynameonly(FullFilePath) & "\" & minifilename & ".GRP"
                End If
            End If
            ' A long name matching neither rule is left alone, and the function returns Nothing.
            If newFile <> "" Then
                ' Rename the files before the folder, because their paths still run through the
                ' old folder name.
                PBrename(ExtensionChange(FullFilePath, "BAG"), ExtensionChange(newFile, "BAG"))
                PBrename(ExtensionChange(FullFilePath, "LAY"), ExtensionChange(newFile, "LAY"))
                PBrename(ExtensionChange(FullFilePath, "GRP"), ExtensionChange(newFile, "GRP"))
                PBrename(directorynameonly(FullFilePath), directorynameonly(directorynameonly(FullFilePath)) & "\" & minifilename)
                FixLongPaths = newFile
            End If

        Else

            FixLongPaths = FullFilePath
        End If
    End Function

    Private Sub CleanPaths(ByRef strPath As String)
        Dim sf As String

        sf = Dir(strPath & "\*.*", FileAttribute.Directory)
        Do While sf <> ""
            Debug.Print(sf)
            ' And is bitwise here. The comparison gives -1 or 0, so the test is nonzero only for
            ' directories whose name does not start with a dot.
            If GetAttr(strPath & "\" & sf) And FileAttribute.Directory And Mid(sf, 1, 1) <> "." Then
                FixLongPaths(strPath & "\" & sf & "\" & sf & ".GRP")
            End If
            sf = Dir()
        Loop
    End Sub
    Public Function ReBuildMMGroupOfGroups(ByRef DestinDir As String, Optional ByRef bMMonly As Boolean = False) As String
        'create a maptech group file for any directory without reference to it's parent group file
        'store the item in the directory, and store the name of the group file in .TEMPLATES\FOLDGRP.GRP
        'add the information for this group to the top group file.


        Dim destgrp As String
        Dim sTestFile As String
        Dim sf As String
        Dim sDestinFolder As String
        Dim iErr As Short
        Dim tmp As Short
        Dim sGrpdtl As PMPgroup
        Dim iSlashPos As Short
        Dim gfIndex As Short

        tmp = 0

        If InStr(DestinDir, ".") > 0 Then
            destgrp = DestinDir
            DestinDir = directorynameonly(DestinDir)
        Else
            sDestinFolder = "LandLine"
            iSlashPos = InStrRev(DestinDir, "\")
            If iSlashPos > 0 Then
                sDestinFolder = UCase(Mid(DestinDir, iSlashPos + 1))
            End If

            destgrp = DestinDir & "\" & sDestinFolder & ".GRP"

        End If

        PBkill(destgrp)
        ' Long subfolder names are shortened first so the listing below finds the renamed folders.
        CleanPaths(directorynameonly(destgrp))
        sTestFile = DestinDir
        If bMMonly Then
            ' bMMonly limits the listing to names starting with mm.
            sf = Dir(sTestFile & "\mm*.*", FileAttribute.Directory)
        Else

            sf = Dir(sTestFile & "\*.*", FileAttribute.Directory)
        End If
        Do While sf <> ""
            If GetAttr(DestinDir & "\" & sf) And FileAttribute.Directory And Mid(sf, 1, 1) <> "." Then
                ' Each subfolder is expected to hold a group file named after it. That file's
                ' record 1 total becomes one entry of type 6.
                sTestFile = DestinDir & "\" & sf & "\" & sf & ".GRP"
                If PBfileexist(sTestFile) > 0 Then
                    'addgroup into group file
                    gfIndex = PBOpen(sTestFile, pbBINRD, True)
                    FileGet(gfIndex, sGrpdtl)
                    FileClose(gfIndex)

                    AddGROUPInfo(destgrp, sf & ".GRP", sGrpdtl.min.x, sGrpdtl.min.y, sGrpdtl.max.x, sGrpdtl.max.y, 6)
                    iErr = iErr + 1
                End If
            End If
            sf = Dir()
        Loop

        Return destgrp
    End Function

    Public Sub CutDownGRPfile(ByRef strGRP As String)

        'remove all the PMMs from a GRPfile that are not listed in the dir
        'add together totals for all that ARE listed in the dir

        Dim gfIndex As Short
        Dim pmpgp As PMPgroup
        Dim newGPtot As PMPgroup
        Dim sPmmName As String
        Dim sPmmPath As String
        Dim sCshFile As String
        Dim index As Integer
        Dim iNullPos As Short
        Dim gfindexout As Short
        Dim strTempFile As String
        Dim i As Integer

        strTempFile = ExtensionChange(strGRP, "TMP")
        ' The group file is rebuilt from a TMP copy. The header record is copied first and
        ' overwritten with the new totals at the end.
        PBcopy(strGRP, strTempFile)
        PBkill(strGRP)

        sPmmPath = directorynameonly(strGRP)
        gfIndex = PBOpen(strTempFile, pbBINWR, True)
        gfindexout = PBOpen(strGRP, pbBINWR, True)
        'get new GRP totals by adding the .GRP to a record
        'add togther the totals for the stuced PMM files
        FileGet(gfIndex, newGPtot)
        FilePut(gfindexout, newGPtot)
        'reset the coord total for the GRP file to 0
        With newGPtot
            .min.x = 0.0#
            .min.y = 0.0#
            .max.x = 0.0#
            .max.y = 0.0#
        End With

        Do
            FileGet(gfIndex, pmpgp)
            sPmmName = pmpgp.wszName
            ' Records whose 40-char name has no Chr(0) are skipped.
            iNullPos = InStr(sPmmName, Chr(0))
            If iNullPos > 0 Then
                sPmmName = Mid(sPmmName, 1, iNullPos - 1)
                sCshFile = sPmmPath & "\" & ExtensionChange(sPmmName, "CSH")

                'check if the file exists, if so, write to the new grp file
                'if not then skip it
                If PBfileexist(sCshFile) > 0 Then     'the .CSH file createat the same time as the pmm....bud
                    PBrename(sCshFile, sPmmPath & "\" & sPmmName)
                    FilePut(gfindexout, pmpgp)

                    'decide new coords again
                    If pmpgp.min.x < newGPtot.min.x Or newGPtot.min.x = 0.0# Then newGPtot.min.x = pmpgp.min.x
                    If pmpgp.min.y < newGPtot.min.y Or newGPtot.min.y = 0.0# Then newGPtot.min.y = pmpgp.min.y
                    If pmpgp.max.x > newGPtot.max.x Then newGPtot.max.x = pmpgp.max.x
                    If pmpgp.max.y > newGPtot.max.y Then newGPtot.max.y = pmpgp.max.y
                    i = i + 1
                End If
            End If
            index = index + 1
        Loop Until EOF(gfIndex)

        'get overall totals from the GPfile and apply to the gp total
        Seek(gfindexout, 1)
        FilePut(gfindexout, newGPtot)
        FileClose(gfIndex)
        FileClose(gfindexout)
        PBkill(ExtensionChange(strGRP, "TMP"))
        ' i counts the kept records, and index counts all records read after the header.
        If Not iQuiet Then MsgBox(strGRP & " " & i & "/" & index & " Files Sent")
    End Sub
    ''' <summary>
    ''' Bag directory record holding a Chr(0)-terminated name, a zero-based data offset and a byte
    ''' length. A bag holds all these records first, then the file data.
    ''' </summary>
    Structure binBag_type
        <VBFixedString(20)> Dim strFile As String
        Dim fStart As Integer
        Dim fLen As Integer
    End Structure
    Private Function GetBagName(ByRef strfolder As String) As String
        Dim sf As String

        ' The bag is named after the first GRP file found in the folder. With no GRP file this
        ' gives "", and no bag is made.
        sf = Dir(strfolder & "\*.GRP", FileAttribute.Normal)
        If sf = "" Then
            Return ""
        Else
            Return strfolder & "\" & jfn(sf) & ".BAG"

        End If

    End Function
    Private Function IsPlainFileName(ByVal sName As String) As Boolean
        sName = Trim(sName)
        If sName = "" OrElse sName = "." OrElse sName = ".." Then Return False
        Return sName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0
    End Function
    Private Function isBagContent(ByRef sFile As String) As Boolean

        isBagContent = False
        If UCase(extensiononly(sFile)) = "PMM" Then isBagContent = True
        If UCase(extensiononly(sFile)) = "PMP" Then isBagContent = True

    End Function
    Public Function GetBagContentFileCount(ByRef strWild As String) As Short
        Dim sAdd As String

        ' Any error, including a count past the Short range, returns 0.
        On Error GoTo lb
        sAdd = Dir(strWild & "\*.*", FileAttribute.Normal)
        Do While sAdd <> ""
            If isBagContent(sAdd) Then
                GetBagContentFileCount = GetBagContentFileCount + 1

            End If
            sAdd = Dir()
        Loop
        Exit Function
lb:
        GetBagContentFileCount = 0
    End Function
    Public Sub CreateGroupBag(ByRef strfolder As String, ByRef bDelete As Boolean)
        'find the group file in the folder
        'create a bag file with the same name in the same folder
        'find all the files in the same folder 
        '  for each file, find it's start point and length and store it in the bag begining with the name

        Dim strFileToAdd As String
        Dim strBagName As String
        Dim buffer As String
        Dim index As Integer
        Dim FileIndex As Short
        Dim BagIndex As Short
        Dim Bagdtl As binBag_type
        Dim i As Integer
        Dim j As Integer

        'find out where the .BAG file needs to be written
        strBagName = GetBagName(strfolder)
        'kill the .BAG file in the destination folder
        If strBagName = "" Then Exit Sub
        PBkill(strBagName)
        ' This count sets how many directory slots are reserved. It must match the files the loop
        ' below packs, or directory records would be written over file data.
        i = GetBagContentFileCount(strfolder)

        'write the .BAG
        BagIndex = PBOpen(strBagName, pbBINWR, True)
        ' Reserve the empty directory slots first so the first packed file starts right after the
        ' directory.
        For j = 0 To i - 1
            FilePut(BagIndex, Bagdtl)
        Next
        strFileToAdd = Dir(strfolder & "\*.*", FileAttribute.Normal)
        index = 0
        Do While strFileToAdd <> ""
            If isBagContent(strFileToAdd) Then
                FileIndex = PBOpen(strfolder & "\" & strFileToAdd, pbBINRD, True)

                ' The Chr(0) lets UnGroupBag find where the name ends inside the 20-char field.
                Bagdtl.strFile = Mid(strFileToAdd, 1, Len(strFileToAdd)) & Chr(0)
                ' fStart is a zero-based byte offset, taken as the bag length before appending.
                ' UnGroupBag adds 1 because Seek is one-based.
                Bagdtl.fStart = LOF(BagIndex)
                Bagdtl.fLen = LOF(FileIndex)
                'add the file now to the .BAG file
                If Bagdtl.fLen > 0 Then
                    buffer = Space(Bagdtl.fLen)
                    FileGet(FileIndex, buffer)
                    Seek(BagIndex, LOF(BagIndex) + 1)
                    FilePut(BagIndex, buffer)
                End If
                FileClose(FileIndex)
                If bDelete Then
                    PBkill(strfolder & "\" & strFileToAdd)
                End If
                ' Slot n starts at byte n * Len(Bagdtl) + 1. It is written after the data has been
                ' appended, so fStart and fLen are final.
                Seek(BagIndex, index * Len(Bagdtl) + 1)
                FilePut(BagIndex, Bagdtl)
                index = index + 1
            End If
            strFileToAdd = Dir()
        Loop
        FileClose(BagIndex)
    End Sub

    Public Sub UnGroupBag(ByRef strfolder As String, ByRef bDelete As Boolean)
        Dim strFileToAdd As String
        Dim buffer As String
        Dim index As Integer
        Dim FileIndex As Short
        Dim BagIndex As Short
        Dim Bagdtl As binBag_type
        Dim iNullPos As Short


        strFileToAdd = GetBagName(strfolder)
        BagIndex = PBOpen(strFileToAdd, pbBINRD, True)
        ' There is no stored entry count: the directory runs up to the first file's data, whose
        ' offset the first record holds. A record whose name is empty or has no Chr(0) also ends it.
        Dim lDirEnd As Integer
        Do
            Seek(BagIndex, index * Len(Bagdtl) + 1)
            FileGet(BagIndex, Bagdtl)
            If index = 0 Then lDirEnd = Bagdtl.fStart
            iNullPos = InStr(Bagdtl.strFile, Chr(0))
            If iNullPos < 2 Then Exit Do
            If iNullPos > 0 Then
                Bagdtl.strFile = Mid(Bagdtl.strFile, 1, iNullPos - 1)
            End If
            Seek(BagIndex, Bagdtl.fStart + 1)
            buffer = Space(Bagdtl.fLen)
            FileGet(BagIndex, buffer)
            ' Names holding path separators or other invalid characters are skipped, so every
            ' extracted file is written directly in strfolder. index still moves past them.
            If IsPlainFileName(Bagdtl.strFile) Then
                FileIndex = PBOpen(Trim(strfolder & "\" & Bagdtl.strFile), pbBINWR, True)
                FilePut(FileIndex, buffer)
                FileClose(FileIndex)
            End If
            index = index + 1
        Loop Until index * Len(Bagdtl) >= lDirEnd
        FileClose(BagIndex)
        If bDelete Then PBkill(strFileToAdd)
    End Sub
    Public Sub CreateSubFolderBags(ByRef strMainFolder As String, ByRef bPrompt As Boolean, ByRef bDelete As Boolean)
        ' this sub will run create / ungroup bag command with the following agrumnets for all subfolders under given filder.
        'if you need to add additional comand for this sub add routine with the comand agruments inside this for success / fail condition

        Dim strFolderstring As String
        Dim strSubFolder As String
        Dim index As Short

        strFolderstring = GetFolderList(strMainFolder)
        If bPrompt Then
            If MsgBox(strFolderstring, MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub

        End If
        index = 0
        Do
            strSubFolder = ef(index, strFolderstring)
            ' An empty field from ef ends the run.
            If strSubFolder = "" Then Exit Sub
            CreateGroupBag(strMainFolder & "\" & strSubFolder, bDelete)
            index = index + 1
        Loop Until strSubFolder = ""

    End Sub

End Module
