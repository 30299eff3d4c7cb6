' Converts the entities of an open VDProLib5 drawing into binary .PMM cell files in an output
' folder, then hands the result to modGRPfuncs to build a group and a bag. Start opens the
' drawing, reads INI and style settings, clears old output files and calls ConvertToGRP.
' ConvertToGRP picks a data mode, writes the .LAY file and walks the entities in
' ConvertLayerToGRP. Each polyline, line, point, insert or text is written by mmWritePolygon,
' mmWritePoint or mmWriteText into the cell file that OpenNewOutputFile picks from the feature's
' centre, and closed shapes may also get an area record from mmWriteDumyAreaFeature. Callers fill
' the shared mmHeader, mmLine and mmText before each write, and each file's header extents are
' read, widened and rewritten on every write.
#Region "Imports"

Imports Microsoft.VisualBasic.Compatibility
Imports VDProLib5
Imports PButils

#End Region

Friend Class frmGRP

#Region "Variables"

    ''' <summary>
    ''' Set from DecideDataMode in ConvertToGRP. In ConvertLayerToGRP, mode 1 puts the entity's
    ''' layer label into mmHeader.ID2 and mode 2 puts the entity's own label there;
    ''' CalcNewLayerNames or ExportAttribData number these labels beforehand.
    ''' </summary>
    Private giDataMode As Short   '1 For Layered DATA  2 For Attribute Data  3 For MasterMap Real Attributes
    ''' <summary>
    ''' Holds entries of the form {layer,def}. It is read from the GRP AttributeList INI key and
    ''' replaced by BuildOptimisedAttibuteList when a style supplies checked attributes;
    ''' isOptimisedLayer scans it brace by brace.
    ''' </summary>
    Private gstrOptimisedAttibuteList As String
    ''' <summary>
    ''' Field name read from the style's LAYERON section; when not empty, ConvertToGRP passes it to
    ''' modGRPstyling.RelayerVDFonXprop before any entity is written.
    ''' </summary>
    Private gstrReLayer As String
    ''' <summary>
    ''' When True, ConvertLayerToGRP adds an area record for every polyline it writes, open ones
    ''' included; Start sets it from GENFULLPOLYS=1 or from an .info file next to the drawing.
    ''' </summary>
    Private gbAlwaysUseFullPolys As Boolean
    ''' <summary>
    ''' Tab-separated style rows loaded by modGRPstyling.LoadLayers. More than one row tells
    ''' ConvertLayerToGRP that layer styles were supplied, so it does not probe entities for real
    ''' feature attributes.
    ''' </summary>
    Dim lstStyles As New List(Of String)

    ''' <summary>
    ''' Start sets this to 250, which doubles as a marker: ConvertLayerToGRP calls
    ''' ReDefineDefaultCellSize while it still equals 250, and the recomputed size is at least 300,
    ''' so the recalculation happens once per run.
    ''' </summary>
    Private DEFCELLSIZE As Double
    ''' <summary>
    ''' Record header written before every line, point, text or area record. type is 2 for lines and
    ''' points, 3 for text, 4 for a single area and 10 plus the hole count for a multi-polygon area;
    ''' ilen is filled for text records.
    ''' </summary>
    Private Structure mmHeader_type
        Dim type As Byte
        Dim ID1 As Integer
        Dim ID2 As Integer
        Dim ilen As Short
        Dim inxTheme As Byte
        Dim inxFeatureCode As Byte
        Dim inxMake As Byte
    End Structure
    ''' <summary>
    ''' Shared between the Set* helpers, which fill its theme, make, feature code and IDs, and the
    ''' writers, which FilePut it as it stands; ConvertLayerToGRP resets type and make for each
    ''' entity before filling the rest.
    ''' </summary>
    Private mmHeader As mmHeader_type
    ''' <summary>
    ''' NumNodes is the count of node records that follow this struct in the file. Callers set it
    ''' before mmWritePolygon, which may rewrite it on disk with a larger count and then restores
    ''' the in-memory value.
    ''' </summary>
    Private Structure mmLine_type
        Dim NumNodes As Short
    End Structure
    Private mmLine As mmLine_type
    ''' <summary>
    ''' Extent box and polygon count of one area feature; mmWriteDumyAreaFeature rereads and
    ''' rewrites it in place each time it adds a polygon.
    ''' </summary>
    Private Structure mmArea_type
        Dim min As pt2d
        Dim max As pt2d
        Dim PolygonCount As Short
    End Structure
    Private mmArea As mmArea_type
    ''' <summary>
    ''' First record of every .PMM file. It is read and rewritten at position 1 whenever a record is
    ''' added, so min and max enclose every point written; dCellSize keeps the cell size that
    ''' produced the file's number.
    ''' </summary>
    Private Structure mmFileHeader_type
        Dim Version As Byte
        Dim min As pt2d
        Dim max As pt2d
        Dim dCellSize As Double
    End Structure
    ''' <summary>
    ''' Holds Version 2 and the whole drawing's extents, set by ConvertToGRP. New file headers copy
    ''' its Version, and ReDefineDefaultCellSize sizes cells from its extents; mmWritePolygon and
    ''' the area writer use same-named locals instead.
    ''' </summary>
    Private mmFileHeader As mmFileHeader_type
    ''' <summary>
    ''' Locates a record by the number of the file it sits in and its zero-based byte offset there.
    ''' </summary>
    Private Structure mmIndex_type
        Dim ID1 As Integer
        Dim ID2 As Integer
        Dim fpos As Integer  'Offset within file .. ie seek(1,fpos)
        Dim FileNum As Integer
    End Structure
    Private mmIndexArea As mmIndex_type
    Private mmIndex As mmIndex_type
    Private mmIndexText As mmIndex_type
    ''' <summary>
    ''' Height is stored in tenths of a drawing unit and orientation in tenths of a degree, so a
    ''' text 2.5 high at 90 degrees is stored as 25 and 900.
    ''' </summary>
    Private Structure mmText_type
        Dim Position As pt2d
        Dim iHgt As Short
        Dim iOrien As Short
    End Structure
    Private mmText As mmText_type

    ''' <summary>
    ''' File number of the open .PMM output, or -1 when none is open. OpenNewOutputFile swaps it
    ''' when a feature falls in a different cell or file type, and ConvertToGRP closes it at the
    ''' end.
    ''' </summary>
    Private o As Short
    ''' <summary>
    ''' Cell number of the file open in o; together with strcurrFileType it lets consecutive
    ''' features in the same cell and type reuse the open file.
    ''' </summary>
    Private lcurrFileNum As Integer
    Private gstrFolder As String
    Private strcurrFileType As String
    Private strGazField As String
    ''' <summary>
    ''' Multiplier applied to entity coordinates before they are written; ConvertToGRP sets it to 1.
    ''' </summary>
    Private sf As Double

    ''' <summary>
    ''' Whole mobile styling file text with a vbCrLf in front, so FindMobileStyleEntry can find the
    ''' first entry with the same vbCrLf &amp; name &amp; "=" pattern as the rest.
    ''' </summary>
    Private gstrMobileStylingData As String
    ''' <summary>
    ''' Annotation text height from the style's FIXEDANNO HGT; -1 lets AnnoFeatureDirectly derive a
    ''' height per entity.
    ''' </summary>
    Private gdHgt As Double
    ''' <summary>
    ''' Set for entities carrying an ISHOLE property and cleared before each entity. While it is
    ''' set, CalcCentre returns the previous outer polygon's centre and size, so the hole is written
    ''' to the same cell file.
    ''' </summary>
    Private gbProcessingHole As Boolean

#End Region

#Region "Subroutines"

    ''' <summary>
    ''' Returns the named layer of the active document, adding it when FindName finds none, and
    ''' makes it the active layer as a side effect.
    ''' </summary>
    Private Function SafeLayer(ByRef strLayername As String) As VDProLib5.vdLayer
        SafeLayer = VD.ActiveDocument.Layers.FindName(strLayername)
        If IsNothing(SafeLayer) Then
            SafeLayer = VD.ActiveDocument.Layers.Add(strLayername)
        End If
        VD.ActiveDocument.ActiveLayer = strLayername
    End Function


    ''' <summary>
    ''' Returns the mean of the first cc points, not the centre of their box, and sets dSize to the
    ''' larger side of their bounding box. For (0,0), (10,0) and (10,4) the result is (6.67, 1.33)
    ''' with dSize 10. Static maxsize and centre keep the last result so a hole polygon reuses its
    ''' outer polygon's values. A cc of zero would divide by zero; mmWritePolygon rejects that
    ''' before calling.
    ''' </summary>
    Private Function CalcCentre(ByRef pt() As pt2d, ByRef cc As Short, ByRef dSize As Double) As pt2d

        Dim c As Short
        Dim asx, asy As Double
        Static maxsize As Double
        Static centre As pt2d
        Dim mx, mn As pt2d

        ' The hole case returns before pt is read, so the hole's own points play no part in
        ' choosing its file.
        If gbProcessingHole Then
            dSize = maxsize
            Return centre
        End If
        asx = 0
        asy = 0
        mn = pt(0)
        mx = pt(0)
        For c = 0 To cc - 1
            asx = asx + pt(c).x
            asy = asy + pt(c).y

            If pt(c).x < mn.x Then
                mn.x = pt(c).x
            End If
            If pt(c).x > mx.x Then
                mx.x = pt(c).x
            End If
            If pt(c).y < mn.y Then
                mn.y = pt(c).y
            End If
            If pt(c).y > mx.y Then
                mx.y = pt(c).y
            End If

        Next c
        dSize = max(mx.x - mn.x, mx.y - mn.y)
        CalcCentre.x = asx / cc
        CalcCentre.y = asy / cc
        maxsize = dSize
        centre = CalcCentre
    End Function

    Private Function OpenFileNum(ByRef lFileNum As Integer, ByRef strFileType As String) As Short
        Dim strFileName As String
        Dim inx As Short
        strFileName = gstrFolder + "\" + VB6.Format(lFileNum, "") + strFileType & ".PMM"
        inx = 0
Retry:

        OpenFileNum = PButils.PBOpen(strFileName, pbBINWR, False)
        If OpenFileNum = -1 Then
            PauseForSecs(1)
            inx = inx + 1
            If inx <= 3 Then GoTo Retry
        End If
    End Function

    ''' <summary>
    ''' Picks the output file for a feature centred at cpt. The cell size starts at DEFCELLSIZE and
    ''' grows tenfold when eSize exceeds half a cell, or a hundredfold when it exceeds two cells, so
    ''' big features go into coarser files: with 250 and an eSize of 200 the cell is 2500. Coarser
    ''' cells use a smaller flen (5, then 4 above 999, then 3 above 9999). The x and y cell indexes
    ''' Int(cpt/CellSize) go with flen to PButils.dfn, and the two results are joined and read back
    ''' with Val as the file number.
    ''' </summary>
    Private Sub OpenNewOutputFile(ByRef cpt As pt2d, ByRef strType As String, Optional ByRef CellSize As Double = 0, Optional ByRef eSize As Double = 0)
        Dim fileNum As Integer
        Dim xstr As String
        Dim ystr As String
        If CellSize = 0 Then
            CellSize = DEFCELLSIZE
        End If
        Dim flen As Short
        If eSize > CellSize * 2 Then
            CellSize = CellSize * 100
        ElseIf eSize > CellSize / 2 Then
            CellSize = CellSize * 10
        End If

        flen = 5
        If CellSize > 9999 Then
            flen = 3
        ElseIf CellSize > 999 Then
            flen = 4
        End If

        Dim newHeader As mmFileHeader_type
        xstr = PButils.dfn(Int(cpt.x / CellSize), flen, 0)
        ystr = PButils.dfn(Int(cpt.y / CellSize), flen, 0)
        fileNum = Val(xstr & ystr)

        ' For the same cell and type as the last call, o stays open and already positioned at the
        ' end, so nothing is done.
        If fileNum = lcurrFileNum And strcurrFileType = strType Then Exit Sub
        lcurrFileNum = fileNum : strcurrFileType = strType
        ' Closing before reopening keeps a single line or text output open at a time; the area
        ' writer opens its own file separately.
        If o <> -1 Then FileClose(o) : o = -1
        o = OpenFileNum(lcurrFileNum, strType)
        ' A new, empty file gets its header first, with extents collapsed onto cpt; the writers
        ' widen them as points arrive.
        If LOF(o) = 0 Then
            newHeader.Version = mmFileHeader.Version
            newHeader.dCellSize = CellSize
            newHeader.min = cpt
            newHeader.max = cpt
            FilePut(o, newHeader)
        End If
        ' Positions are one-based, so LOF+1 is just past the last byte and the next FilePut
        ' appends.
        Seek(o, LOF(o) + 1)  'append odd in VB6 not QB

    End Sub

    ''' <summary>
    ''' Writes a single-node type 2 record from the first two elements of v, scaled by sf; a point
    ''' lying exactly at (0,0) is dropped. mmHeader.type is set even when nothing is written.
    ''' </summary>
    Private Sub mmWritePoint(ByRef v As Object)
        Dim pt(1) As pt2d
        mmHeader.type = 2
        If v(0) = 0 And v(1) = 0 Then Exit Sub

        pt(0).x = v(0) * sf
        pt(0).y = v(1) * sf
        mmLine.NumNodes = 1
        mmWritePolygon(pt)
    End Sub


    '********************************************************************************
    'n.b.  this does note change the currently selected record pointer. must be restored before rtn
    '********************************************************************************
    Private Function mmWritePolygon(ByRef pt() As pt2d) As Integer
        ' Writes mmHeader, mmLine and the nodes of pt to the L file for the polygon's centre. It
        ' returns the zero-based offset of the header, which mmWriteDumyAreaFeature stores as the
        ' area's link to this line. The first node is an absolute pt2d; each later node is a cpt2d
        ' holding the difference from the previous node times 100. The static LINEMAX keeps the
        ' largest node count seen.
        Static LINEMAX As Integer
        Dim n As Short
        Dim cpt As pt2d
        Dim dSize As Double
        Dim ci As cpt2d
        Dim fposextent1 As Integer
        Dim fpospolystart As Integer
        Dim ftemp As Integer
        Dim mmFileHeader As frmGRP.mmFileHeader_type
        Dim oforgin As Integer
        Dim bFill As Boolean

        ' A record with no nodes is refused with a message and offset 0.
        If mmLine.NumNodes <= 0 Then
            MsgBox("LOW Element Line " & mmLine.NumNodes)
            Return 0
        End If
        ' dSize from CalcCentre lets OpenNewOutputFile move large shapes into coarser cells.
        cpt = CalcCentre(pt, mmLine.NumNodes, dSize)
        OpenNewOutputFile(cpt, "L", 0, dSize)

        ' The file header is read into the local copy at position 1 and the write position is
        ' restored to the end, so the extents can be widened while the nodes are written.
        fposextent1 = Seek(o)
        Seek(o, 1)  'fix for vb6 again
        FileGet(o, mmFileHeader)
        Seek(o, fposextent1)

        mmIndex.FileNum = lcurrFileNum
        'Not a good method, relies on file pointer,not random file access
        mmIndex.fpos = Seek(o) - 1
        If mmIndex.fpos < 30 Then MsgBox("err")
        FilePut(o, mmHeader)
        oforgin = mmIndex.fpos
        ' fpospolystart remembers where mmLine sits, so its NumNodes can be rewritten once long
        ' segments add nodes.
        fpospolystart = Seek(o)
        FilePut(o, mmLine)
        ftemp = mmLine.NumNodes
        ' The For bound is evaluated once, so raising mmLine.NumNodes inside the loop does not
        ' change how many input points are visited.
        For n = 0 To mmLine.NumNodes - 1

            If n = 0 Then
                FilePut(o, pt(n))
            Else
                ' When both offsets are under 320, each scaled delta stays below 32000 in
                ' magnitude. For example, the step from (1000, 2000) to (1012.34, 1995) is written
                ' as (1234, -500).
                If Math.Abs(pt(n).x - pt(n - 1).x) < 320 And Math.Abs(pt(n).y - pt(n - 1).y) < 320 Then
                    ci.x = (pt(n).x - pt(n - 1).x) * 100
                    ci.y = (pt(n).y - pt(n - 1).y) * 100
                    FilePut(o, ci)
                Else
                    Dim p1 As pt2d
                    Dim p2 As pt2d
                    Dim d1 As Double
                    Dim d2 As Double
                    Dim di1 As Integer
                    Dim di2 As Integer
                    Dim cnum1 As Integer
                    d1 = pt(n).x - pt(n - 1).x
                    d2 = pt(n).y - pt(n - 1).y

                    ' Long segments are cut into steps whose larger axis is exactly 320 and whose
                    ' other axis keeps the segment's slope. For an offset of (1000, 100) the step
                    ' is (320, 32): three steps leave (40, 4), which is written as the last delta,
                    ' so the segment gains three nodes.
                    If Math.Abs(d1) > Math.Abs(d2) Then
                        di1 = 320 * (d1 / Math.Abs(d1))
                        di2 = di1 * (d2 / d1)
                    Else
                        di2 = 320 * (d2 / Math.Abs(d2))
                        di1 = di2 * (d1 / d2)
                    End If
                    p1 = pt(n - 1)
                    ' cnum1 starts from the current NumNodes, so extra nodes from earlier long
                    ' segments in the same shape are carried forward.
                    cnum1 = mmLine.NumNodes
                    Do Until Math.Abs(d1) <= 320 And Math.Abs(d2) <= 320
                        p2.x = p1.x + di1
                        p2.y = p1.y + di2
                        ci.x = (p2.x - p1.x) * 100
                        ci.y = (p2.y - p1.y) * 100
                        FilePut(o, ci)
                        p1 = p2
                        d1 = d1 - di1
                        d2 = d2 - di2
                        cnum1 = cnum1 + 1
                    Loop
                    ci.x = (pt(n).x - p1.x) * 100
                    ci.y = (pt(n).y - p1.y) * 100
                    FilePut(o, ci)
                    mmLine.NumNodes = cnum1

                    ' The updated count is written back over the mmLine record saved at
                    ' fpospolystart, and writing then resumes at the end.
                    fposextent1 = Seek(o)
                    Seek(o, fpospolystart)
                    FilePut(o, mmLine)
                    Seek(o, fposextent1)
                    'never write but do adjust line struct position :-))
                End If
            End If
            ' Extents are widened from the input points; the inserted nodes lie on the straight
            ' steps between them, so the box already covers them.
            If pt(n).x < mmFileHeader.min.x Then mmFileHeader.min.x = pt(n).x
            If pt(n).y < mmFileHeader.min.y Then mmFileHeader.min.y = pt(n).y

            If pt(n).x > mmFileHeader.max.x Then mmFileHeader.max.x = pt(n).x
            If pt(n).y > mmFileHeader.max.y Then mmFileHeader.max.y = pt(n).y
        Next n
        ' The widened header is written back at position 1 and the position restored for the next
        ' record.
        fposextent1 = Seek(o)
        Seek(o, 1)  'fix for vb6 again
        FilePut(o, mmFileHeader)
        Seek(o, fposextent1)
        'Maintain some statistics
        If mmLine.NumNodes > LINEMAX Then LINEMAX = mmLine.NumNodes
        ' Callers see the node count they set; the larger count exists only on disk.
        mmLine.NumNodes = ftemp
        Return oforgin
    End Function

    ''' <summary>
    ''' Widens the open file's header extents to take in pt, then returns the write position to
    ''' where it was. A max of -1 on an axis is taken as not yet set, so min is replaced outright in
    ''' that case. mmWriteText calls this after each text record.
    ''' </summary>
    Private Sub IncreaseFileHeaderExtentsPerPoint(ByRef pt As pt2d)
        Dim ftemp As Integer
        Dim mmFileHeader As mmFileHeader_type
        ftemp = Seek(o)
        Seek(o, 1)
        FileGet(o, mmFileHeader)
        If pt.x < mmFileHeader.min.x Or mmFileHeader.max.x = -1 Then
            mmFileHeader.min.x = pt.x
        End If
        If pt.y < mmFileHeader.min.y Or mmFileHeader.max.y = -1 Then
            mmFileHeader.min.y = pt.y
        End If

        If pt.x > mmFileHeader.max.x Then mmFileHeader.max.x = pt.x
        If pt.y > mmFileHeader.max.y Then mmFileHeader.max.y = pt.y
        Seek(o, 1)
        FilePut(o, mmFileHeader)
        Seek(o, ftemp)
    End Sub


    ''' <summary>
    ''' Records a closed polygon in the A file named after lAreaFileNum and returns the position of
    ''' its mmArea record. With fposExtend -1 a new area is started: a copy of mmHeader with type 4,
    ''' or 10 plus iHoleCnt for multi-polygons (12 for two holes), then a fresh mmArea. Any other
    ''' fposExtend rereads the mmArea stored there so the polygon is added to it. Each call raises
    ''' the polygon count, widens the area and file extents, and appends a flag of 1 and an index
    ''' pointing at line record fposLine in file lcurrFileNum.
    ''' </summary>
    Private Function mmWriteDumyAreaFeature(ByRef fposLine As Integer, ByRef pt() As pt2d, ByVal fposExtend As Integer, ByRef bIsMultiPoly As Boolean, ByRef iHoleCnt As Short) As Integer
        Static lAreaFileNum As Integer
        Dim n As Short
        Dim bbox As cpt2d
        Dim mma As mmArea_type, mmFileHeader As mmFileHeader_type
        Dim ftemp1 As Integer, rc As Integer
        Dim f As Short
        Dim ID As mmIndex_type
        Dim tmmHeader As mmHeader_type
        Dim dSize As Double
        Dim mn As pt2d = pt(0)
        Dim mx As pt2d = pt(0)

        ' The box uses mmLine.NumNodes, which mmWritePolygon has restored to the caller's count.
        For n = 0 To mmLine.NumNodes - 1
            If pt(n).x < 1 Then MsgBox("suspicious 1 VSmall min made")
            If pt(n).x < mn.x Then mn.x = pt(n).x
            If pt(n).y < mn.y Then mn.y = pt(n).y
            If pt(n).x > mx.x Then mx.x = pt(n).x
            If pt(n).y > mx.y Then mx.y = pt(n).y
        Next n
        dSize = max(mx.x - mn.x, mx.y - mn.y)
        ' A new area takes the cell number of the line just written, so an area and its line share
        ' a file number; the Static keeps it for later extensions.
        If fposExtend = -1 Then
            lAreaFileNum = lcurrFileNum
        End If
        f = OpenFileNum(lAreaFileNum, "A")
        ' An empty area file gets a header. Its cell size is raised tenfold when the shape is
        ' bigger than half the default cell, the same first step that OpenNewOutputFile uses.
        If LOF(f) = 0 Then
            Dim tcs As Double
            tcs = DEFCELLSIZE
            If dSize > tcs / 2 Then
                tcs = tcs * 10
            End If

            mmFileHeader.Version = Me.mmFileHeader.Version
            mmFileHeader.dCellSize = tcs
            mmFileHeader.max = mx
            mmFileHeader.min = mn
            FilePut(f, mmFileHeader)
        End If
        ' Rereading at position 1 picks up the extents of a file that already existed.
        Seek(f, 1)
        FileGet(f, mmFileHeader)    'ok now we know the current extents

        'OK add POlygon to area feature 
        If fposExtend = -1 Then
            'only increment
            tmmHeader = mmHeader
            tmmHeader.type = 4
            If bIsMultiPoly Then tmmHeader.type = 10 + iHoleCnt
            mmIndexArea.FileNum = lAreaFileNum
            ' mmIndexArea.fpos is the zero-based offset of the new header; rc, taken after the
            ' header is written, is the one-based position where mmArea goes.
            mmIndexArea.fpos = LOF(f)
            Seek(f, LOF(f) + 1)
            FilePut(f, tmmHeader)
            mma.PolygonCount = 0
            mma.max = mx : mma.min = mn
            rc = LOF(f) + 1
        Else
            rc = fposExtend
            Seek(f, fposExtend)
            FileGet(f, mma)
        End If
        If mn.x < mma.min.x Then mma.min.x = mn.x
        If mn.y < mma.min.y Then mma.min.y = mn.y
        If mx.x > mma.max.x Then mma.max.x = mx.x
        If mx.y > mma.max.y Then mma.max.y = mx.y
        If mn.x < mmFileHeader.min.x Then mmFileHeader.min.x = mn.x
        If mn.y < mmFileHeader.min.y Then mmFileHeader.min.y = mn.y

        If mx.x > mmFileHeader.max.x Then mmFileHeader.max.x = mx.x
        If mx.y > mmFileHeader.max.y Then mmFileHeader.max.y = mx.y

        If mma.min.x < 1 Or mma.max.x < 1 Then
            MsgBox("suspicious 2 VSmall min made")
        End If
        Seek(f, 1)
        FilePut(f, mmFileHeader)    'writeback extents

        ' The count rises once per call, so the first polygon of a new area leaves it at 1.
        mma.PolygonCount = mma.PolygonCount + 1
        Seek(f, rc)
        FilePut(f, mma)
        ID.FileNum = lcurrFileNum
        ID.fpos = fposLine
        ID.ID1 = mmHeader.ID1
        ID.ID2 = mmHeader.ID2

        'Not a good method, relies on file pointer,not random
        Seek(f, LOF(f) + 1)
        ' Each polygon entry is the flag followed by the index record, appended after whatever the
        ' file already holds.
        Dim iControlFlag As Short
        iControlFlag = 1 'Control flag value 
        FilePut(f, iControlFlag)
        FilePut(f, ID)
        ' The file is closed on every call, so the next call reopens it by number.
        FileClose(f)
        Return rc

    End Function


    ''' <summary>
    ''' Moves mmText.Position from the anchor point given by iAnchor to the point the file format
    ''' expects; ang turns the stored tenths of a degree back into radians. Offsets along the
    ''' baseline use (cos, sin) with a text length guessed as 0.65 times the height per character,
    ''' and offsets across it use (sin, -cos) times fractions of the height th. Every case ends with
    ''' a shift of th towards the top of the text. For anchor 3, text "Hello", height 1 and angle 0,
    ''' the point moves 1.625 left and then 1 up.
    ''' </summary>
    Private Sub AdjustTextOrigin(ByRef iAnchor As Short, ByRef txt As String)
        'Try a real kludge here,since we lost the text anchor. The starting point for text is now at the
        'left vertical extent of the character ie the bottomish left .. its like an extension to the ascent line
        Dim th As Double
        Dim ang As Double
        Dim txloc As pt2d
        Dim dtxtLen As Double
        th = mmText.iHgt / 10

        ang = mmText.iOrien / 10 / RADIAN
        txloc = mmText.Position
        ' Anchor -1, which ConvertLayerToGRP uses for most text, takes only the final shift;
        ' anchor 2 moves down by th, which the final shift cancels.
        Select Case iAnchor
            Case -1   'bottom  usually from SMX
            Case 0   'bottom
                txloc.x = txloc.x - Math.Sin(ang) * th * 0.25
                txloc.y = txloc.y + Math.Cos(ang) * th * 0.25
            Case 1
                txloc.x = txloc.x + Math.Sin(ang) * th * 0.75
                txloc.y = txloc.y - Math.Cos(ang) * th * 0.75
            Case 2
                txloc.x = txloc.x + Math.Sin(ang) * th
                txloc.y = txloc.y - Math.Cos(ang) * th
            Case 3
                dtxtLen = Len(txt) * 0.65 * th / 2      'may look at this again later
                txloc.x = txloc.x - Math.Cos(ang) * dtxtLen
                txloc.y = txloc.y - Math.Sin(ang) * dtxtLen
            Case 4
                dtxtLen = Len(txt) * 0.65 * th / 2      'may look at this again later
                txloc.x = txloc.x - Math.Cos(ang) * dtxtLen
                txloc.y = txloc.y - Math.Sin(ang) * dtxtLen
                txloc.x = txloc.x + Math.Sin(ang) * th
                txloc.y = txloc.y - Math.Cos(ang) * th
            Case 5
                dtxtLen = Len(txt) * 0.65 * th / 2      'may look at this again later
                txloc.x = txloc.x - Math.Cos(ang) * dtxtLen
                txloc.y = txloc.y - Math.Sin(ang) * dtxtLen
                txloc.x = txloc.x + Math.Sin(ang) * th * 1.25
                txloc.y = txloc.y - Math.Cos(ang) * th * 1.25
            Case 6
                dtxtLen = Len(txt) * 0.65 * th
                txloc.x = txloc.x - Math.Cos(ang) * dtxtLen
                txloc.y = txloc.y - Math.Sin(ang) * dtxtLen
                txloc.x = txloc.x - Math.Sin(ang) * th * 0.25
                txloc.y = txloc.y + Math.Cos(ang) * th * 0.25
            Case 7
                dtxtLen = Len(txt) * 0.65 * th
                txloc.x = txloc.x - Math.Cos(ang) * dtxtLen
                txloc.y = txloc.y - Math.Sin(ang) * dtxtLen
                txloc.x = txloc.x + Math.Sin(ang) * th * 0.75
                txloc.y = txloc.y - Math.Cos(ang) * th * 0.75
            Case 8
                dtxtLen = Len(txt) * 0.65 * th
                txloc.x = txloc.x - Math.Cos(ang) * dtxtLen
                txloc.y = txloc.y - Math.Sin(ang) * dtxtLen
                txloc.x = txloc.x + Math.Sin(ang) * th
                txloc.y = txloc.y - Math.Cos(ang) * th
            Case 9
                dtxtLen = Len(txt) * 0.65 * th / 2
                txloc.x = txloc.x - Math.Cos(ang) * dtxtLen
                txloc.y = txloc.y - Math.Sin(ang) * dtxtLen
                txloc.x = txloc.x + Math.Sin(ang) * th
                txloc.y = txloc.y - Math.Cos(ang) * th

            ' An unknown anchor shows a message but still gets the final shift.
            Case Else
                MsgBox("unk Digi Pos " & iAnchor)

        End Select
        txloc.x = txloc.x - Math.Sin(ang) * th
        txloc.y = txloc.y + Math.Cos(ang) * th
        mmText.Position = txloc

    End Sub


    ''' <summary>
    ''' Shifts the text origin, picks the T file for that shifted position, records the offset in
    ''' mmIndex, and writes mmHeader, mmText and the characters. It then widens the file's extents
    ''' by the position. mmHeader.ilen is the text length plus the byte size of mmText, and TEXTMAX
    ''' keeps the largest such value. Callers fill mmHeader.type and mmText first; the call changes
    ''' the position in mmText.
    ''' </summary>
    Private Sub mmWriteText(ByRef strText As String, ByRef iAnchor As Short)
        Static TEXTMAX As Integer

        'Try a real kludge here,since we lost the text anchor. The starting point for text is now at the
        'left vertical extent of the character ie the bottomish left .. its like an extension to the ascent line
        AdjustTextOrigin(iAnchor, strText)
        ' No element size is passed, so text goes into cells of the default size.
        OpenNewOutputFile(mmText.Position, "T")
        mmIndex.FileNum = lcurrFileNum
        mmIndex.fpos = Seek(o) - 1
        mmHeader.ilen = Len(strText) + Len(mmText)
        If mmHeader.ilen > TEXTMAX Or TEXTMAX <= Len(mmText) Then TEXTMAX = mmHeader.ilen

        FilePut(o, mmHeader)
        FilePut(o, mmText)
        FilePut(o, strText, -1, False)
        IncreaseFileHeaderExtentsPerPoint(mmText.Position)
    End Sub

    ''' <summary>
    ''' Explodes myFig and gives every entity from the old entity count onward myFig's layer; bKeep
    ''' is passed to Explode unchanged.
    ''' </summary>
    Private Sub NiceExplode(ByRef myFig As VDProLib5.vdFigure, ByRef bKeep As Boolean)
        Dim inx2 As Integer, inx As Integer
        Dim strLayer As String
        inx2 = VD.ActiveDocument.Entities.Count
        strLayer = myFig.LayerName
        myFig.Explode(bKeep)
        For inx = inx2 To VD.ActiveDocument.Entities.Count - 1
            VD.ActiveDocument.Entities(inx).LayerName = strLayer
        Next inx
    End Sub

    ''' <summary>
    ''' Replaces a curve with a polyline through points from VD.Utility.geomDivide, asking for one
    ''' segment per 0.25 units of length, so a length of 10 gives 40. When that rounds to 0 for very
    ''' short curves, 20 is used. The new polyline takes the curve's layer and is returned, or
    ''' Nothing if AddPolyLine gave none.
    ''' </summary>
    Private Function ExplodeFig(ByRef fig As VDProLib5.vdFigure) As VDProLib5.vdPolyline
        Dim dSegLength As Double = 0.25
        Dim aapn As Integer, tplineverts As Object


        Dim temp1 As vdPolyline
        aapn = fig.Length / dSegLength
        If aapn = 0 Then aapn = 20
        tplineverts = VD.Utility.geomDivide(fig, aapn)
        temp1 = VD.ActiveDocument.ActiveLayOutEntities.AddPolyLine(tplineverts)
        If Not IsNothing(temp1) Then
            temp1.LayerName = fig.LayerName
        End If
        Return temp1
    End Function


    ''' <summary>
    ''' Sets mmHeader.inxTheme from the theme name, ignoring case. The numbers are not in case order
    ''' (heritage is 8, road network 7), and an unlisted name leaves the previous value.
    ''' </summary>
    Private Sub SetTheme(ByRef strTheme As String)
        Select Case LCase(strTheme)
            Case "administrative boundaries"
                mmHeader.inxTheme = 0
            Case "terrain and height"
                mmHeader.inxTheme = 1
            Case "land"
                mmHeader.inxTheme = 2
            Case "buildings"
                mmHeader.inxTheme = 3
            Case "roads tracks and paths"
                mmHeader.inxTheme = 4
            Case "water"
                mmHeader.inxTheme = 5
            Case "structures"
                mmHeader.inxTheme = 6
            Case "heritage and antiquities"
                mmHeader.inxTheme = 8
            Case "road network"
                mmHeader.inxTheme = 7
        End Select
    End Sub

    ''' <summary>
    ''' Sets mmHeader.inxMake to a value from 0 to 3 in the same way, ignoring case and leaving the
    ''' value unchanged for unlisted text.
    ''' </summary>
    Private Sub SetMake(ByRef strMake As String)
        Select Case LCase(strMake)
            Case "manmade"
                mmHeader.inxMake = 0
            Case "natural"
                mmHeader.inxMake = 1
            Case "multiple"
                mmHeader.inxMake = 2
            Case "unknown"
                mmHeader.inxMake = 3
        End Select
    End Sub

    ''' <summary>
    ''' Sets inxFeatureCode from 0 to 31 from the descriptive group text. Unlisted text leaves the
    ''' value unchanged, which ExtractRealMMinfo has already reset to 0.
    ''' </summary>
    Private Sub SetFeatType(ByRef strDesc As String)
        Select Case LCase(strDesc)
            Case "political or administrative"
                mmHeader.inxFeatureCode = 0
            Case "terrain and height"
                mmHeader.inxFeatureCode = 1
            Case "landform"
                mmHeader.inxFeatureCode = 2
            Case "height control"
                mmHeader.inxFeatureCode = 3
            Case "building"
                mmHeader.inxFeatureCode = 4
            Case "general feature"
                mmHeader.inxFeatureCode = 5
            Case "network or polygon closing geometry"
                mmHeader.inxFeatureCode = 6
            Case "general surface"
                mmHeader.inxFeatureCode = 7
            Case "road or track"
                mmHeader.inxFeatureCode = 8
            Case "inland water"
                mmHeader.inxFeatureCode = 9
            Case "structure"
                mmHeader.inxFeatureCode = 10
            Case "roadside"
                mmHeader.inxFeatureCode = 11
            Case "natural environment"
                mmHeader.inxFeatureCode = 12
            Case "glasshouse"
                mmHeader.inxFeatureCode = 13
            Case "provisional or unverified"
                mmHeader.inxFeatureCode = 14
            Case "rail"
                mmHeader.inxFeatureCode = 15
            Case "path"
                mmHeader.inxFeatureCode = 16
            Case "buildings or structure"
                mmHeader.inxFeatureCode = 17
            Case "historic interest"
                mmHeader.inxFeatureCode = 18
            Case "unclassified"
                mmHeader.inxFeatureCode = 19
            Case "built environment"
                mmHeader.inxFeatureCode = 20
            Case "tidal water"
                mmHeader.inxFeatureCode = 21
            Case "road topology"
                mmHeader.inxFeatureCode = 22
            Case "motorway"
                mmHeader.inxFeatureCode = 23
            Case "a road"
                mmHeader.inxFeatureCode = 24
            Case "minor road"
                mmHeader.inxFeatureCode = 25
            Case "local street"
                mmHeader.inxFeatureCode = 26
            Case "private road - publicly accessible"
                mmHeader.inxFeatureCode = 27
            Case "private road - restricted access"
                mmHeader.inxFeatureCode = 28
            Case "b road"
                mmHeader.inxFeatureCode = 29
            Case "alley"
                mmHeader.inxFeatureCode = 30
            Case "pedestrianised street"
                mmHeader.inxFeatureCode = 31
        End Select
    End Sub

    ''' <summary>
    ''' Splits an identifier into two numbers. It is left-padded with zeros to 16 characters, or cut
    ''' to its last 16, and Val is applied to each half of 8. "123456789012" becomes
    ''' "0000123456789012", giving ID1 1234 and ID2 56789012.
    ''' </summary>
    Private Sub SetID(ByRef strID As String)
        Dim str As String
        str = Strings.Right(New String("0"c, 16) & strID, 16)
        mmHeader.ID1 = Val(Mid(str, 1, 8))
        mmHeader.ID2 = Val(Mid(str, 9, 8))
    End Sub

    ''' <summary>
    ''' Looks up sFeat_Code in section NIFEATURES of NImastermap.ini beside the application, and
    ''' sets sTheme, sMake and sGroup from what ef gives for 1, 2 and 3 of the entry. No entry
    ''' returns False and leaves the outputs untouched.
    ''' </summary>
    Private Function ExtractNIParamters(ByVal sFeat_Code As String, ByRef sTheme As String, ByRef sMake As String, ByRef sGroup As String) As Boolean
        Dim s As String = INIutils.GetINI("NIFEATURES", sFeat_Code, My.Application.Info.DirectoryPath & "\NImastermap.ini")
        If s = "" Then Return False
        sTheme = PButils.ef(1, s)
        sMake = PButils.ef(2, s)
        sGroup = ef(3, s)

        Return True
    End Function

    ''' <summary>
    ''' Resets the mmHeader classification to make 0, feature code 0, theme 255 and zero IDs, then
    ''' fills it from the entity's extended properties, matched by name without case. It returns
    ''' True if a theme, make, descriptive group, TOID, or a FEAT_CODE found in the INI file was
    ''' seen; FEATURE_ID sets the IDs without counting. When a name occurs more than once, the last
    ''' one wins. A Nothing figure returns False after the reset.
    ''' </summary>
    Private Function ExtractRealMMinfo(ByRef myFig As VDProLib5.vdFigure) As Boolean
        Dim xp As vdXProperty
        Dim b As Boolean
        b = False
        mmHeader.inxFeatureCode = 0
        mmHeader.inxMake = 0
        mmHeader.inxTheme = 255   'UNknown
        mmHeader.ID1 = 0
        mmHeader.ID2 = 0
        If IsNothing(myFig) Then Return b
        For Each xp In myFig.XProperties
            If UCase(xp.Name) = "THEME" Or UCase(xp.Name) = "THEMES" Then
                SetTheme(CStr(xp.Value))
                b = True
            End If
            If UCase(xp.Name) = "MAKE" Then SetMake(CStr(xp.Value)) : b = True
            If UCase(xp.Name) = "DESCGROUP" Or UCase(xp.Name) = "DESCRIPTIVEGROUP" Or UCase(xp.Name) = "DESCRIPTIVEGROUPS" Or UCase(xp.Name) = "DESCRIPTIVE_GROUPS" Then SetFeatType(CStr(xp.Value)) : b = True
            If UCase(xp.Name) = "TOID" Then SetID(CStr(xp.Value)) : b = True
            If UCase(xp.Name) = "FEATURE_ID" Then SetID(CStr(xp.Value))
            If UCase(xp.Name) = "FEAT_CODE" Then
                Dim st, sm, sg As String
                If ExtractNIParamters(xp.Value, st, sm, sg) Then
                    SetTheme(st)
                    SetMake(sm)
                    SetFeatType(sg)
                    b = True
                End If
            End If

        Next
        Return b

    End Function

    ''' <summary>
    ''' Aims at about 100 entities per cell. cellct is the entity count over 100, at least 1, and
    ''' the cell size is the larger side of the drawing extents over its square root, truncated and
    ''' held at 300 or more. With 40000 entities and extents of 20000 by 12000, cellct is 400 and
    ''' the cell is 20000/20 = 1000. An empty document keeps the old size, and the result is shown
    ''' in lblCell.
    ''' </summary>
    Private Sub ReDefineDefaultCellSize()

        Dim cellct As Double
        Dim mxe, mne As Double
        cellct = VD.ActiveDocument.Entities.Count / 100
        If cellct <= 0 Then Exit Sub

        If cellct < 1 Then cellct = 1

        mxe = mmFileHeader.max.x - mmFileHeader.min.x
        mne = mmFileHeader.max.y - mmFileHeader.min.y
        Dim A As Double, C As Double
        A = max(mxe, mne)
        C = System.Math.Sqrt(cellct)
        DEFCELLSIZE = A / C
        DEFCELLSIZE = Int(DEFCELLSIZE)
        If DEFCELLSIZE < 300 Then DEFCELLSIZE = 300
        lblCell.Text = fn(DEFCELLSIZE)
        Beep()
    End Sub

    ''' <summary>
    ''' Brings an angle into range by whole turns of 2π: positive values end in (0, 2π], and zero or
    ''' negative ones in [-2π, 0]. Because the parameter is ByRef, the caller's variable changes
    ''' too.
    ''' </summary>
    Private Function NormaliseRotation(ByRef dRot As Double) As Double
        If dRot > 0 Then
            Do Until dRot <= 6.28318530717958 : dRot = dRot - 6.28318530717958 : Loop
        Else
            Do Until dRot >= -6.28318530717958 : dRot = dRot + 6.28318530717958 : Loop
        End If
        Return dRot
    End Function

    ''' <summary>
    ''' True for a single character that is not in style DGN_32 and that isdigit does not report as
    ''' a digit.
    ''' </summary>
    Private Function isReallyASymbol(ByRef myText As VDProLib5.vdText) As Boolean
        isReallyASymbol = False
        If myText.StyleName = "DGN_32" Then Exit Function
        If Len(myText.TextString) > 1 Then Exit Function
        If isdigit((myText.TextString)) Then Exit Function
        isReallyASymbol = True
    End Function

    ''' <summary>
    ''' Maps colour names, matched with case, to codes. Any other name returns 255, which
    ''' SetupMakeAndFeatureCode treats as a signal to look the text up in the mobile styling file
    ''' instead.
    ''' </summary>
    Private Function strTocolinx(ByRef strCol As String) As Short
        Select Case strCol
            Case "Black"
                Return 0
            Case "Red"
                Return 2
            Case "Green"
                Return 3
            Case "Blue"
                Return 4
            Case "Cyan"
                Return 5
            Case "Purple"
                Return 6
            Case "Yellow"
                Return 11
            Case "Gray"
                Return 12
        End Select
        Return 255   'error
    End Function

    ''' <summary>
    ''' Writes the values of the checked annotation fields as text records near myFig, with position
    ''' and height set by the entity type. A point uses its insertion point and height 1. An insert
    ''' uses its insertion point moved right by Xscale, with height Xscale/3. An open polyline takes
    ''' point and angle from vdGetPolyCentrePoint, and a closed one uses its bounding-box centre,
    ''' five times higher when its area exceeds 1000. A dDefTextHgt other than -1 replaces these
    ''' heights. Empty text or other entity types write nothing.
    ''' </summary>
    Public Sub AnnoFeatureDirectly(ByRef myFig As VDProLib5.vdFigure, ByRef lstAnnotationFields As ListBox, ByRef dDefTextHgt As Double)

        Dim v As Object
        Dim bb As Object
        Dim bOK As Boolean, hgt As Double
        Dim pnt As vdPoint, ins As vdInsert, poly As vdPolyline
        Dim bGot As Boolean
        Dim dOrien As Double, bgotorien As Boolean

        Dim sTxt As String

        bGot = False : sTxt = GetXpropValues(myFig, lstAnnotationFields)
        If sTxt <> "" Then

            bgotorien = True : dOrien = 0
            Select Case myFig.Type
                Case "VDPOINT"
                    pnt = myFig
                    v = pnt.InsertionPoint
                    bGot = True
                    If dDefTextHgt = -1 Then
                        hgt = 1
                    Else
                        hgt = dDefTextHgt
                    End If
                Case "VDINSERT"
                    ins = myFig
                    v = ins.InsertionPoint
                    v(0) = v(0) + ins.Xscale
                    If dDefTextHgt = -1 Then
                        hgt = ins.Xscale / 3
                    Else
                        hgt = dDefTextHgt
                    End If
                    bGot = True
                Case "VDPOLYLINE"
                    poly = myFig
                    If poly.Flag = 0 Then
                        v = poly.getVertexAt(poly.getNumVerticies - 1)
                        bGot = True : bgotorien = False
                        v = vdGetPolyCentrePoint(poly, dOrien, bOK)
                        ' The returned angle a becomes π/2 − a, normalised; values strictly
                        ' between 90 and 270 degrees are turned back a quarter turn. For a = -1
                        ' this gives 2.57, which becomes 1.0.
                        dOrien = 1.570796326794895 - dOrien
                        dOrien = NormaliseRotation(dOrien)
                        If dOrien > 1.570796326794895 And dOrien < 4.712388980384685 Then
                            dOrien = dOrien - 1.570796326794895
                            dOrien = NormaliseRotation(dOrien)
                        End If
                    Else
                        'For closed poly add txt to centre of the extents
                        v = poly.getVertexAt(0)
                        bb = myFig.GetBoundingBox
                        v(0) = (bb(0) + bb(2)) / 2
                        v(1) = (bb(1) + bb(3)) / 2
                        bGot = True : bgotorien = True
                        ' The bOK set here only feeds the fivefold height below.
                        If poly.Area > 1000 Then
                            bOK = True
                        Else
                            bOK = False
                        End If
                    End If
                    If dDefTextHgt = -1 Then
                        hgt = 1
                    Else
                        hgt = dDefTextHgt
                    End If
                    If bOK And dDefTextHgt = -1 Then hgt = hgt * 5
            End Select
        End If

        Dim p1 As pt2d
        If bGot Then
            Dim dHgt As Double
            Dim cnt As Short
            cnt = GetCharCount(sTxt, ",")

            ' Height goes in as tenths and orientation as tenths of a degree, as for drawn text.
            mmHeader.type = 3
            mmText.Position.x = CDbl(v(0))
            mmText.Position.y = CDbl(v(1))
            mmText.iHgt = Int(hgt * 10)
            mmText.iOrien = dOrien * RADIAN * 10

            ' With a fixed orientation and comma-separated values, each of the cnt+1 values goes
            ' on its own line, one height lower than the last. An open polyline's text stays on
            ' one line along its angle.
            If bgotorien And cnt > 0 Then
                For n As Short = 0 To cnt
                    p1 = mmText.Position

                    mmWriteText(ef(n, sTxt), 3)
                    ' mmWriteText moves mmText.Position, so the unshifted start is restored before
                    ' stepping down.
                    mmText.Position = p1
                    mmText.Position.y = mmText.Position.y - hgt

                Next n
            Else
                mmWriteText(sTxt, 3)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Reorders every entity whose property sXpropName equals sXpropVal, ignoring case, passing
    ''' ChangeOrder 1 when bBack is True and 0 otherwise.
    ''' </summary>
    Private Sub SendToBackXprops(ByRef sXpropName As String, ByRef sXpropVal As String, ByRef bBack As Boolean)
        'sends any of these entities to the back of the file
        Dim myFig As VDProLib5.vdFigure
        Dim xp As vdXProperty
        For Each myFig In VD.ActiveDocument.Entities
            xp = myFig.XProperties.FindName(sXpropName)
            If Not IsNothing(xp) Then
                If UCase(xp.Value) = UCase(sXpropVal) Then
                    If bBack Then
                        VD.ActiveDocument.Entities.ChangeOrder(myFig, 1)
                    Else
                        VD.ActiveDocument.Entities.ChangeOrder(myFig, 0)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the one-based line number of the entry sStyleName= in gstrMobileStylingData, or 0
    ''' when it is absent. The vbCrLf that ReadMobileStylingFile prepends is counted, so an entry on
    ''' the file's first line gives 1 and one on the second line gives 2.
    ''' </summary>
    Private Function FindMobileStyleEntry(ByRef sStyleName As String) As Short
        FindMobileStyleEntry = 0
        Dim x As Short = PButils.PBInStr(gstrMobileStylingData, vbCrLf & sStyleName & "=")

        If x > 0 Then
            Dim tstr As String = Mid(gstrMobileStylingData, 1, x)
            FindMobileStyleEntry = PButils.GetCharCount(tstr, vbCrLf) + 1

        End If

    End Function

    ''' <summary>
    ''' A style row is one [LAYERS] entry of the styling, split by tab: layer, insert colour, line
    ''' colour, area colour, hatched, spot, skip. Rows are lstStyles indexes.
    ''' </summary>
    Private Function GetStyleCell(ByVal iRow As Integer, ByVal iCol As Integer) As String
        ' A negative row, such as -1 from FindStyleRow, reads as an empty cell.
        If iRow < 0 Or iRow >= lstStyles.Count Then Return ""
        Return GenericExtractField(iCol, lstStyles(iRow), vbTab)
    End Function

    ''' <summary>
    ''' The first row from iRow whose column iCol holds sLayer (the whole text, or its start), or -1.
    ''' </summary>
    Private Function FindStyleRow(ByVal sLayer As String, ByVal iRow As Integer, ByVal iCol As Integer, ByVal bMatchCase As Boolean, ByVal bWholeText As Boolean) As Integer
        Dim sCell As String
        For i As Integer = iRow To lstStyles.Count - 1
            sCell = GetStyleCell(i, iCol)
            ' Without case matching, both sides are compared in upper case.
            If Not bMatchCase Then sCell = UCase(sCell) : sLayer = UCase(sLayer)
            ' A prefix match lets "ROADS" find "ROADS_A"; an empty sLayer matches the first row
            ' examined.
            If sCell = sLayer Or (Not bWholeText And Mid(sCell, 1, Len(sLayer)) = sLayer) Then Return i
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Fills make and feature code from style row inxBKStyle. The colour column is 3 for polylines
    ''' with Flag 1, 2 for other polylines and lines, and 1 otherwise. A known colour name becomes
    ''' the make with feature code 0. An unknown one gives make 1 and, as feature code, the line
    ''' number of that text in the mobile styling file. A -1 in column 4 adds 16 and in column 5
    ''' adds 32, so a red hatched style gives 18. A -1 in column 6 sets bSkip; ConvertLayerToGRP
    ''' passes its bIsClosed here, and a True value then keeps the entity from being written.
    ''' </summary>
    Private Sub SetupMakeAndFeatureCode(ByRef myFig As VDProLib5.vdFigure, ByVal inxBKStyle As Integer, ByRef mmHeader As mmHeader_type, ByRef bSkip As Boolean)
        Dim col As Short

        col = 1 'Insert
        If myFig.Type = "VDINSERT" Then
            col = 1
        ElseIf myFig.Type = "VDPOLYLINE" Then
            Dim poly As vdPolyline
            poly = myFig
            If poly.Flag() = 1 Then
                col = 3
            Else
                col = 2
            End If
        ElseIf myFig.Type = "VDLINE" Then
            col = 2
        End If
        mmHeader.inxMake = strTocolinx(GetStyleCell(inxBKStyle, col))

        If mmHeader.inxMake = 255 Then   'unk col lookup table in LAY file
            mmHeader.inxMake = 1 'natural is the current default MM L1 file
            mmHeader.inxFeatureCode = FindMobileStyleEntry(GetStyleCell(inxBKStyle, col))
        Else
            mmHeader.inxFeatureCode = 0
        End If
        If Val(GetStyleCell(inxBKStyle, 4)) = -1 Then
            mmHeader.inxMake = mmHeader.inxMake + 16    'Under CE/Hatched
        End If
        If Val(GetStyleCell(inxBKStyle, 5)) = -1 Then
            mmHeader.inxMake = mmHeader.inxMake + 32    'SPOT CE
        End If
        If Val(GetStyleCell(inxBKStyle, 6)) = -1 Then
            bSkip = True
        End If
    End Sub

    ''' <summary>
    ''' Removes every second vertex from index cnt2-2 down to 2, working backwards so the indexes
    ''' still to be removed do not shift. The first two vertices and the last stay: vertices 0 to 6
    ''' lose 4 and 2, leaving 0, 1, 3, 5 and 6. ConvertLayerToGRP calls it for polylines with more
    ''' than 16000 vertices.
    ''' </summary>
    Private Sub SimplyPolygon(ByRef myPoly As VDProLib5.vdPolyline)
        Dim n As Integer
        Dim cnt2 As Integer

        cnt2 = myPoly.getNumVerticies

        For n = cnt2 - 2 To 2 Step -2
            myPoly.removeVertex(n)
        Next n
    End Sub

    ''' <summary>
    ''' Writes every visible entity of the document to the output files. Supplied styles, or a probe
    ''' of the first polyline for real feature attributes, decide how each record is classified.
    ''' When inserts are exploded, the loop keeps taking entity 0 and erasing it after processing,
    ''' so pieces appended by exploding come round later and the loop ends when the document is
    ''' empty. Otherwise it walks by index ln and erases nothing. Circles and arcs become polylines,
    ''' and unlisted types are exploded.
    ''' </summary>
    Private Sub ConvertLayerToGRP(ByRef MyLayer As VDProLib5.vdLayer)
        Dim myFig As VDProLib5.vdFigure
        Dim myPoly As VDProLib5.vdPolyline
        Dim myLine As VDProLib5.vdLine
        Dim myText As VDProLib5.vdText
        Dim myPoint As VDProLib5.vdPoint
        Dim myIns As VDProLib5.vdInsert
        Dim pt() As pt2d
        Dim cnt As Integer
        Dim vert As Object
        Dim flt As VDProLib5.vdFilterObject
        Dim selSet As VDProLib5.vdSelection
        Dim st As Integer
        Dim ln As Integer
        Dim ii As Integer
        Dim bWasPolypolyline As Boolean
        Dim bExtractRealMMdata As Boolean
        Dim bNotDoneMMValues As Boolean
        bNotDoneMMValues = True
        Dim bIsClosed As Boolean
        Dim bDone As Boolean
        Dim bInsertWasComplex As Boolean
        Dim iStyleInx As Integer
        Dim iHoleCount As Short
        Dim xp As vdXProperty
        gbProcessingHole = False
        ' More than one style row means styles were supplied, so real attribute extraction is not
        ' attempted.
        If lstStyles.Count > 1 Then bNotDoneMMValues = False   'We was given layer styles

        Dim bExplodeInserts As Boolean = INIutils.GetINI("GRP", "DONTEXPLODE") <> "1"

        ' The first polyline decides for the whole run: if it carries real feature attributes,
        ' each entity is then classified from its own properties.
        For Each myFig In VD.ActiveDocument.Entities
            If myFig.Type = "VDPOLYLINE" Then
                If bNotDoneMMValues And ExtractRealMMinfo(myFig) Then bExtractRealMMdata = True
                Exit For
            End If
        Next

        lblTotal.Text = VD.ActiveDocument.Entities.Count
        If bExplodeInserts Then bInsertWasComplex = True
        Do
            gbProcessingHole = False
            If bInsertWasComplex Then
                If VD.ActiveDocument.Entities.Count = 0 Then Exit Do
                myFig = VD.ActiveDocument.Entities(0)
            Else
                If ln >= VD.ActiveDocument.Entities.Count Then Exit Do

                myFig = VD.ActiveDocument.Entities(ln)
            End If
            ' Invisible entities are skipped but, in erase mode, still removed at skiprec.
            If Not myFig.Visible Then GoTo skiprec  'Obsolete rubbish, just delete em or ignore


            Dim str As String


            ' Row 0 is not used as a style: a match there skips both the DEFAULT fallback and
            ' SetupMakeAndFeatureCode.
            iStyleInx = FindStyleRow(myFig.LayerName, 0, 0, False, True)  'note we've fiddled this to set if both typein and typein+nostyle are found
            ' A matched row with no colour in columns 1 to 3 and no skip flag counts as no match
            ' and falls back to the DEFAULT row.
            If iStyleInx > 0 Then
                '23/12/04 ... we must match empty records to stop screens from clashing in GRPSms
                '                if BOTH empty refs on one side or the other side is NULL (or has sreensize=2(guide type record))
                '   ie if the specific entity has some style info but not the layerNo.Its a None of the Above NoStyle.

                'wheeze , the mix of Find if Qbf exists or Find if not Qbfattrib exists gets messy if you extract on a revised query
                'for below we just say

                If GetStyleCell(iStyleInx, 1) = "" And GetStyleCell(iStyleInx, 2) = "" And GetStyleCell(iStyleInx, 3) = "" And Val(GetStyleCell(iStyleInx, 6)) <> -1 Then iStyleInx = -1
            End If
            If iStyleInx = -1 Then
                iStyleInx = FindStyleRow("DEFAULT", 0, 0, False, True)
            End If
            ' Reset for each entity so the previous entity's type and make do not carry into this
            ' header.
            mmHeader.type = 0  'try a fail .. most likely cause of streams off problem???
            mmHeader.inxMake = 0
            bIsClosed = False
            bWasPolypolyline = False
            iHoleCount = 0

            If bExtractRealMMdata Then
                ExtractRealMMinfo(myFig)    'For new imports from MASTERMAP DATA or any other data thaty puts the correct ao33 data into entity xprops

            Else
                ' Checked on each entity, but the new size is at least 300, so the recalculation
                ' runs once.
                If DEFCELLSIZE = 250 Then ReDefineDefaultCellSize()
                mmHeader.inxTheme = 255  'unknown (ie no longer define theme by layer)

                ' These labels were numbered by CalcNewLayerNames (mode 1) or ExportAttribData
                ' (mode 2) before this loop.
                If giDataMode = 1 Then
                    mmHeader.ID2 = myFig.LayerEntity.Label
                ElseIf giDataMode = 2 Then
                    mmHeader.ID2 = Val(myFig.Label)
                End If
                ' bIsClosed doubles as the skip flag here, so a skip row bypasses the writing
                ' block below.
                If iStyleInx > 0 Then SetupMakeAndFeatureCode(myFig, iStyleInx, mmHeader, bIsClosed)  'furnish implied -1's

            End If
            xp = myFig.XProperties.FindName("MPOLY")
            ' MPOLY's value is the hole count used for the area type; ISHOLE makes CalcCentre
            ' reuse the outer polygon's cell.
            If Not IsNothing(xp) Then bWasPolypolyline = True : iHoleCount = Val(xp.Value) : lblFeature.Text = "MultiPoly" : lblFeature.Refresh()
            xp = myFig.XProperties.FindName("ISHOLE")
            If Not IsNothing(xp) Then gbProcessingHole = True

            xp = myFig.XProperties.FindName("TOID")
            If Not IsNothing(xp) Then
                str = xp.Value
                If str = "1000000041355" Then
                    str = str
                End If
            End If
            If IsNothing(xp) Then 'we probably used our local stype import ie FIND ML ADDRESS WHERE toid = ...
                xp = myFig.XProperties.FindName("HA_ID")
                If Not IsNothing(xp) Then
                    str = xp.Value
                    If str = "9" Then
                        str = str
                    End If
                End If
            End If


            If Not bIsClosed Then  'could be closed and an area but we maybe pass it to find symboll
                If myFig.Type = "VDPOLYLINE" Then
                    Dim ll As Short
                    myPoly = myFig
                    ' Above 16000 vertices, one pass of SimplyPolygon roughly halves the count
                    ' before the points are copied.
                    If myPoly.getNumVerticies > 16000 Then SimplyPolygon(myPoly)
                    ll = myPoly.getNumVerticies
                    mmHeader.type = 2
                    bIsClosed = False
                    ' Filled or flagged polylines count as closed, and so do those whose ends lie
                    ' within 0.01 of each other.
                    If myPoly.FillMode = 1 Then bIsClosed = True
                    If myPoly.Flag = 1 Then bIsClosed = True
                    If ll > 0 Then  'not previsouly a coord
                        ' ReDim pt(ll) gives ll+1 slots, leaving room for the closing point added
                        ' below.
                        vert = myPoly.VertexList : ReDim pt(ll)
                        For m As Short = 0 To ll - 1
                            pt(m).x = vert(m, 0) * sf
                            pt(m).y = vert(m, 1) * sf
                        Next
                        If dist(pt(ll - 1).x, pt(ll - 1).y, pt(0).x, pt(0).y) < 0.01 Then bIsClosed = True
                        If bIsClosed Then
                            'always  close mm polys
                            If dist(pt(0).x, pt(0).y, pt(ll - 1).x, pt(ll - 1).y) > 0.01 Then
                                ' A closed ring is written with its first point repeated at the
                                ' end.
                                pt(ll) = pt(0) : ll = ll + 1
                            End If
                        End If
                        mmLine.NumNodes = ll
                        ' The returned offset of the line record is what links the area record to
                        ' it.
                        ii = mmWritePolygon(pt)   'n.b. if bCreate includes polygonised line
                        ' And binds tighter than Or. In full-polygon mode every polyline with
                        ' points gets an area, open or closed; otherwise only closed ones get one,
                        ' and only in real attribute mode.
                        If bIsClosed And bExtractRealMMdata Or gbAlwaysUseFullPolys Then
                            mmWriteDumyAreaFeature(ii, pt, -1, bWasPolypolyline, iHoleCount)
                        End If
                    End If

                    If lstAnnotationFields.CheckedIndices.Count > 0 Then
                        AnnoFeatureDirectly(myFig, lstAnnotationFields, gdHgt)
                    End If
                    cnt = cnt + 1
                ElseIf myFig.Type = "VDLINE" Then
                    myLine = myFig

                    mmHeader.type = 2
                    ' ReDim pt(2) gives three slots, of which two are used.
                    ReDim pt(2)
                    vert = myLine.StartPoint
                    pt(0).x = vert(0) * sf
                    pt(0).y = vert(1) * sf
                    vert = myLine.EndPoint
                    pt(1).x = vert(0) * sf
                    pt(1).y = vert(1) * sf
                    mmLine.NumNodes = 2
                    mmWritePolygon(pt)
                    cnt = cnt + 1

                ElseIf myFig.Type = "VDINSERT" Then
                    ' Exploded pieces are appended and, in erase mode, processed on later passes;
                    ' without exploding, only the insertion point is written.
                    If bExplodeInserts Then
                        bDone = True
                        NiceExplode(myFig, bDone)
                    Else
                        myIns = myFig
                        vert = myIns.InsertionPoint
                        mmWritePoint(vert)
                    End If
                    If lstAnnotationFields.CheckedIndices.Count > 0 Then
                        AnnoFeatureDirectly(myFig, lstAnnotationFields, gdHgt)
                    End If
                    cnt = cnt + 1
                ElseIf myFig.Type = "VDTEXT" Then
                    ' Text with no recognised justification keeps anchor -1; horizontal 6 with
                    ' vertical 100 becomes anchor 9.
                    Dim iAnchor As Short = -1
                    Dim dRot As Double
                    myText = myFig
                    mmHeader.type = 3
                    mmText.Position.x = CDbl(myText.InsertionPoint(0))
                    mmText.Position.y = CDbl(myText.InsertionPoint(1))
                    mmText.iHgt = Int(myText.Height * 10)
                    ' Rotation is brought within ±2π before the tenths-of-a-degree conversion, so
                    ' a full turn is stored as 3600.
                    dRot = NormaliseRotation(myText.Rotation)
                    mmText.iOrien = dRot * RADIAN * 10   'MM uses degree*10
                    If myText.HorJustify = 6 And myText.VerJustify = 100 Then iAnchor = 9    'Assume Left Bykt
                    mmWriteText((myText.TextString), iAnchor)
                ElseIf myFig.Type = "VDPOINT" Then
                    myPoint = myFig
                    vert = myPoint.InsertionPoint
                    mmWritePoint(vert)

                    If lstAnnotationFields.CheckedIndices.Count > 0 Then
                        AnnoFeatureDirectly(myFig, lstAnnotationFields, gdHgt)
                    End If
                    cnt = cnt + 1
                ElseIf myFig.Type = "VDCIRCLE" Then
                    ' The returned polyline is not written here.
                    ExplodeFig(myFig)
                ElseIf myFig.Type = "VDARC" Then
                    ExplodeFig(myFig)
                Else
                    bDone = True
                    NiceExplode(myFig, bDone)
                End If
            End If

skiprec:
            ' In erase mode the processed entity is removed, so entity 0 is the next one.
            If bInsertWasComplex Then myFig.Erase()


            ' ln counts processed entities in erase mode and is the walk index otherwise.
            ln = ln + 1
            ' Every two seconds the labels are refreshed and DoEvents lets the form repaint during
            ' the long loop.
            If PButils.GetTickCount() > st + 2000 Then
                st = PButils.GetTickCount
                If Not IsNothing(myFig) Then
                    lblFeature.Text = myFig.LayerName
                    lblCnt.Text = myFig.Handle & " " & myFig.Type
                    If bInsertWasComplex Then
                        lblTotal.Text = VD.ActiveDocument.Entities.Count
                    Else
                        lblRemain.Text = ln
                    End If
                End If
                System.Windows.Forms.Application.DoEvents()
            End If
        Loop
        lblRemain.Text = ln
    End Sub

    ''' <summary>
    ''' Walks the entities by index and leaves polylines, lines and text alone. Inserts are exploded
    ''' and their new entities are put on the insert's layer; any other type is exploded as it is.
    ''' The index advances after each entity whatever happened, and progress is shown every second.
    ''' </summary>
    Private Sub ExplodeInserts()
        Dim myFig As VDProLib5.vdFigure
        Dim n As Integer
        Dim cnt As Integer
        Dim str As String
        Dim inx As Integer
        Dim st As Integer

        Do Until inx >= VD.ActiveDocument.Entities.Count
            myFig = VD.ActiveDocument.Entities(inx)
            If myFig.Type = "VDPOLYLINE" Or myFig.Type = "VDLINE" Or myFig.Type = "VDTEXT" Then
            ElseIf myFig.Type = "VDINSERT" Then
                str = myFig.LayerName
                cnt = VD.ActiveDocument.Entities.Count
                myFig.Explode(False)
                For n = cnt To VD.ActiveDocument.Entities.Count - 1
                    VD.ActiveDocument.Entities(n).LayerName = str
                Next n
            Else
                myFig.Explode(False)
            End If
            inx = inx + 1
            If PButils.GetTickCount > st + 1000 Then
                st = PButils.GetTickCount
                lblCnt.Text = inx & "/" & VD.ActiveDocument.Entities.Count
                System.Windows.Forms.Application.DoEvents()
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Writes each layer name on its own line of the .LAY file beside strGRP, truncating the file
    ''' first. It numbers each layer's Label from 0 in the same order, so layer label n names line
    ''' n+1. ConvertLayerToGRP copies these labels into mmHeader.ID2 in data mode 1.
    ''' </summary>
    Private Sub CalcNewLayerNames(ByRef strGRP As String)
        Dim myLay As vdLayer
        Dim tf As Short, inx As Short
        Dim str As String = ExtensionChange(strGRP, "LAY")
        tf = PBOpen(str, pbTRUNC, True)
        For Each myLay In VD.ActiveDocument.Layers
            PrintLine(tf, myLay.LayerName)
            myLay.Label = inx : inx = inx + 1
        Next
        FileClose(tf)
        Debug.Print(inx & " Layers")
    End Sub

    ''' <summary>
    ''' Joins all extended properties as Name:Value pairs separated by commas, for example
    ''' "NAME:A,CODE:5". Properties of types 1010 and 1011 keep their name with an empty value, and
    ''' no properties give "".
    ''' </summary>
    Private Function ExtractDBLine(ByRef myXprops As vdXProperties) As String

        Dim n As Short
        Dim xv, dbl As String
        dbl = ""
        For n = 0 To myXprops.Count - 1
            xv = ""
            If Not myXprops(n).Type = 1011 And Not myXprops(n).Type = 1010 Then xv = myXprops(n).Value
            dbl = dbl & myXprops(n).Name & ":" & xv & ","
        Next n
        If Len(dbl) > 0 Then dbl = Mid(dbl, 1, Len(dbl) - 1)
        ExtractDBLine = dbl
    End Function

    ''' <summary>
    ''' Builds the compact attribute line for an optimised layer from strOptimisedDef, the text
    ''' isOptimisedLayer returns after the layer name. Names are taken with ef for n from 1 to the
    ''' number of commas, looked up, and the found values are joined by commas. Names the entity
    ''' lacks are left out without a placeholder, so later values move up. The joined text then goes
    ''' through strcat and then fixedstr, with nef of the definition minus 2.
    ''' </summary>
    Private Function ExtractOptimisedDBLine(ByRef myXprops As vdXProperties, ByRef strOptimisedDef As String) As String
        Dim n As Short, ndx As Short
        Dim xv As String, dbl As String
        Dim xp As vdXProperty
        dbl = ""
        For n = 1 To GetCharCount(strOptimisedDef, ",")
            xv = ef(n, strOptimisedDef)
            xp = myXprops.FindName(xv)
            If Not IsNothing(xp) Then
                dbl = dbl & xp.Value & ","
            End If
        Next n
        If Len(dbl) > 0 Then dbl = strcat(dbl, -1)
        ndx = 0
        dbl = fixedstr(dbl, nef(ndx, strOptimisedDef) - 2)  'Paste out layer and bracket

        ExtractOptimisedDBLine = dbl
    End Function
    ''' <summary>
    ''' Scans gstrOptimisedAttibuteList for an entry "{layer,...}" whose layer equals strLayer,
    ''' ignoring case. On a match it returns True, with the text between the first comma and the
    ''' closing brace in strOptimisedDef: "{ROADS,64,NAME,CLASS}" and layer roads give
    ''' "64,NAME,CLASS". Each pass resumes after the previous "{"; no match returns False and leaves
    ''' strOptimisedDef unchanged.
    ''' </summary>
    Private Function isOptimisedLayer(ByRef strLayer As String, ByRef strOptimisedDef As String) As Boolean
        Dim s As Short, a As Short, b As Short, c As Short
        Dim str As String
        Dim ContinueDoLoop As Boolean
        Dim clp As String
        Dim c2 As Short, Lyr As String

        isOptimisedLayer = False
        s = 0
        Do
            a = InStr(s + 1, gstrOptimisedAttibuteList, "{")
            If a <= 0 Then Exit Do
            b = InStr(a + 1, gstrOptimisedAttibuteList, ",")
            Lyr = Mid(gstrOptimisedAttibuteList, a + 1, b - a - 1)
            If UCase(Lyr) = UCase(strLayer) Then
                c = InStr(b + 1, gstrOptimisedAttibuteList, "}")
                strOptimisedDef = Mid(gstrOptimisedAttibuteList, b + 1, c - b - 1)
                isOptimisedLayer = True
                Exit Function
            End If
            s = a
            ContinueDoLoop = True
        Loop

    End Function


    ''' <summary>
    ''' Returns "cx,cy,size" from the bounding box: the truncated centre and the larger side. A box
    ''' from (10,20) to (30,25) gives "20,22,20".
    ''' </summary>
    Private Function GetEntExtents(ByRef myFig As VDProLib5.vdFigure) As String
        Dim dx As Double, dy As Double, dsiz As Double
        Dim bb As Object
        bb = myFig.GetBoundingBox
        dx = (bb(0) + bb(2)) / 2
        dy = (bb(1) + bb(3)) / 2
        Dim a As Double, b As Double
        a = bb(2) - bb(0) : b = bb(3) - bb(1)
        dsiz = max(a, b)
        GetEntExtents = Int(dx) & "," & Int(dy) & "," & Int(dsiz)
    End Function

    ''' <summary>
    ''' Treats each "cx,cy,size" string as a square of that side about its centre, takes the box
    ''' enclosing both squares and returns its centre and larger side in the same form. "20,22,20"
    ''' and "50,22,10" span x 10 to 55 and y 12 to 32, giving "32,22,45".
    ''' </summary>
    Private Function MergeXYE(ByRef s1 As String, ByRef s2 As String) As String
        Dim ys As Object
        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double
        Dim x3 As Double, x4 As Double, y3 As Double, y4 As Double
        Dim CentX As Double, CentY As Double
        ys = nef(2, s1) / 2
        x1 = nef(0, s1) - ys
        y1 = nef(1, s1) - ys
        x2 = nef(0, s1) + ys
        y2 = nef(1, s1) + ys
        ys = nef(2, s2) / 2
        x3 = nef(0, s2) - ys
        y3 = nef(1, s2) - ys
        x4 = nef(0, s2) + ys
        y4 = nef(1, s2) + ys
        x1 = min(x1, x3)
        y1 = min(y1, y3)
        x2 = max(x2, x4)
        y2 = max(y2, y4)
        CentX = (x1 + x2) / 2
        CentY = (y1 + y2) / 2
        ys = max(x2 - x1, y2 - y1)
        MergeXYE = Int(CentX) & "," & Int(CentY) & "," & Int(CDbl(ys))
    End Function

    Private Sub SaveSortedGaz(ByRef strGRP As String)
        Dim str As String
        Dim inx, i, uu As Integer

    End Sub



    ''' <summary>
    ''' Writes one attribute line per entity to the .LAY file beside strGRP, truncating it first.
    ''' Entities on an optimised layer get the compact form, others the full Name:Value form.
    ''' Entities with a non-empty line get Label set to a running number from 0, which data mode 2
    ''' later reads back as mmHeader.ID2; the rest keep their label. A "***," header line is written
    ''' when an optimised entity is met while the file is still empty.
    ''' </summary>
    Private Sub ExportAttribData(ByRef strGRP As String)
        Dim myFig As VDProLib5.vdFigure
        Dim str As String
        Dim strHeader, strExtend As String
        Dim inx As Integer, lTf As Short
        Dim strOptimisedDef As String
        Dim xp As vdXProperty
        Dim sval As String
        lTf = PBOpen(ExtensionChange(strGRP, "LAY"), pbTRUNC, True)
        For Each myFig In VD.ActiveDocument.Entities
            If isOptimisedLayer((myFig.LayerName), strOptimisedDef) Then
                str = ExtractOptimisedDBLine(myFig.XProperties, strOptimisedDef)
                If LOF(lTf) = 0 Then PrintLine(lTf, "***," & PButils.fixedstr(strOptimisedDef & ",", nef(0, strOptimisedDef) - 6))
            Else
                str = ExtractDBLine(myFig.XProperties)
            End If

            If str <> "" Then
                PrintLine(lTf, str)
                myFig.Label = inx
                inx = inx + 1
            End If

            If strGazField <> "" Then
                xp = myFig.XProperties.FindName(strGazField)
                If Not (IsNothing(xp)) Then
                    sval = xp.Value
                    strExtend = GetEntExtents(myFig)
                End If
            End If
        Next

        FileClose(lTf)
        Debug.Print(inx & " Layers")

    End Sub

    ''' <summary>
    ''' True when the entity has TOID, THEME or THEMES, and MAKE extended properties.
    ''' </summary>
    Private Function ObjectContainsMasterMapFields(ByRef myFig As VDProLib5.vdFigure) As Boolean
        ObjectContainsMasterMapFields = False

        If IsNothing(myFig.XProperties.FindName("TOID")) Then Exit Function
        If IsNothing(myFig.XProperties.FindName("THEME")) Then
            If IsNothing(myFig.XProperties.FindName("THEMES")) Then Exit Function
        End If
        If IsNothing(myFig.XProperties.FindName("MAKE")) Then Exit Function
        Return True
    End Function

    ''' <summary>
    ''' Classifies the run from entity 0 alone: no properties give 1, the
    ''' ObjectContainsMasterMapFields set gives 3, and any other properties give 2. An empty
    ''' document returns 0, which matches no branch in ConvertToGRP, so no .LAY file is written.
    ''' </summary>
    Private Function DecideDataMode() As Short
        If VD.ActiveDocument.Entities.Count = 0 Then Exit Function
        Dim myFig As VDProLib5.vdFigure
        myFig = VD.ActiveDocument.Entities(0)
        If myFig.XProperties.Count = 0 Then Return 1

        If ObjectContainsMasterMapFields(myFig) Then Return 3
        Return 2

    End Function

    ''' <summary>
    ''' Sets up the run state and writes the .LAY file for data modes 1 and 2. This must come before
    ''' ConvertLayerToGRP, since it numbers the labels that end up in the headers. It then
    ''' optionally relayers, converts the entities and closes the last output file. sf becomes 1,
    ''' and the drawing's extents become mmFileHeader with Version 2.
    ''' </summary>
    Private Sub ConvertToGRP(ByRef strGRP As String)
        Dim vExtents As Object
        Dim ptMin As pt2d, ptMax As pt2d
        ' -1 marks no output file open, so OpenNewOutputFile does not close anything on its first
        ' call.
        o = -1
        sf = 1
        vExtents = VD.ActiveDocument.GetBoundExtends   'CURR FILE
        ptMin.x = vExtents(0) * sf : ptMin.y = vExtents(1) * sf
        ptMax.x = vExtents(2) * sf : ptMax.y = vExtents(3) * sf
        mmFileHeader.Version = 2
        mmFileHeader.min = ptMin
        mmFileHeader.max = ptMax


        giDataMode = DecideDataMode()

        If giDataMode = 1 Then
            CalcNewLayerNames(strGRP)   'FAKES LAYER NUMBER INTO LABEL FIELD
        ElseIf giDataMode = 2 Then
            ExportAttribData(strGRP) 'CONSTRUCTS NEW FAKE LAYERS
        ElseIf giDataMode = 3 Then
            'do nothing cause we want to simply do all the changes based upon raher MM  XProps like Theme Descgroup and id,
            'WHICH WE popuylate whne we import the cleaned up mastymap xfr
        End If
        Dim VDL As vdLayer
        If gstrReLayer <> "" Then
            modGRPstyling.RelayerVDFonXprop(gstrReLayer, VD)
        End If

        ConvertLayerToGRP(VDL)
        If o <> -1 Then
            FileClose(o)
            o = -1
        End If

        ' Resetting the cell number keeps a following run from matching the closed file in
        ' OpenNewOutputFile.
        lcurrFileNum = -1
        lblFeature.Text = "Completed!"
    End Sub


#End Region

    ''' <summary>
    ''' Logs the load and sets up the form backdrop and the drawing background.
    ''' </summary>
    Private Sub frmGRP_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        AddLogEntry("Load frmGRP")

        SetupBackdrop(Me, True, 1)
        SetVDBackground(VD)
    End Sub

    ''' <summary>
    ''' Returns the text from character 13 of style row 1, column 0, when that cell starts with
    ''' "***". Otherwise, or with fewer than two rows, the function ends without setting its result.
    ''' </summary>
    Private Function GetLayerProp() As String
        If lstStyles.Count < 2 Then Exit Function
        If Mid(GetStyleCell(1, 0), 1, 3) = "***" Then
            GetLayerProp = Mid(GetStyleCell(1, 0), 13)
        End If

    End Function

    ''' <summary>
    ''' Reads the whole file named by MOBILESTYLING FILE in the INI and returns it with vbCrLf
    ''' prepended, which FindMobileStyleEntry depends on. No setting or no file gives "".
    ''' </summary>
    Private Function ReadMobileStylingFile() As String
        Dim read As Short
        Dim mobstylfile As String
        Dim tString As String
        ReadMobileStylingFile = ""
        mobstylfile = INIutils.GetINI("MOBILESTYLING", "FILE")
        If mobstylfile = "" Then Exit Function
        If Not PButils.PBfileexist(mobstylfile) > 0 Then Exit Function
        read = PBOpen(mobstylfile, pbRDONLY, True)
        tString = InputString(read, LOF(read))
        FileClose(read)
        ReadMobileStylingFile = vbCrLf & tString

    End Function

    ''' <summary>
    ''' Joins the checked items of lstOptimisedXprops with commas and stores one entry
    ''' "{strMajorLayer,64,...}" in gstrOptimisedAttibuteList, replacing the INI value. With nothing
    ''' checked, the INI value stays.
    ''' </summary>
    Private Sub BuildOptimisedAttibuteList(ByRef strMajorLayer As String)
        Dim n As Short
        Dim str As String
        For n = 0 To lstOptimisedXprops.Items.Count - 1
            If lstOptimisedXprops.GetItemChecked(n) Then
                str = str & VB6.GetItemString(lstOptimisedXprops, n) & ","
            End If
        Next
        If str = "" Then Exit Sub
        str = strcat(str, -1)
        gstrOptimisedAttibuteList = "{" & strMajorLayer & ",64," & str & "}"  'Layer,64 = No Comp in Masteryap, Attributes
    End Sub

    ''' <summary>
    ''' Deletes output files by extension from sFolder before a run. OpenNewOutputFile and the area
    ''' writer append to existing .PMM files and write headers only into empty ones, so leftovers
    ''' would mix runs. On Error Resume Next lets the remaining patterns run when Kill finds no
    ''' match for one.
    ''' </summary>
    Private Sub KillAllKnownBackgroundFiles(ByRef sFolder As String)
        On Error Resume Next
        Kill(sFolder & "\*.GRP")
        Kill(sFolder & "\*.BAG")
        Kill(sFolder & "\*.LAY")
        Kill(sFolder & "\*.GAZ")
        Kill(sFolder & "\*.PMM")
        Kill(sFolder & "\*.PMP")
        Kill(sFolder & "\*.BME")
        Kill(sFolder & "\*.DAT")
        Kill(sFolder & "\*.TXT")
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Runs the converter found by FindVDCONVEXE on strVDF to write strdxf, calls ShellAndWait and
    ''' then pauses five seconds. It returns True only if strdxf exists afterwards; the target is
    ''' deleted first, so an older file cannot pass the check. A missing converter or output shows a
    ''' message and returns False.
    ''' </summary>
    Public Function ConvertVDFtoDXF(ByRef strVDF As String, ByRef strdxf As String) As Boolean
        Dim strVDCONV As String
        Dim strParams As String
        strVDCONV = FindVDCONVEXE()
        If PButils.PBfileexist(strVDCONV) <= 0 Then MsgBox("No VDCONV application located") : Exit Function
        PButils.PBkill(strdxf) 'Just double check
        strParams = "? " & strVDF & " ? " & strdxf & " ? 7 ? 1024 ? 768 ? 0 ? 0 ? " & 0 & " ? 1"
        ShellAndWait(strVDCONV & " " & strParams, AppWinStyle.NormalFocus, False)
        PauseForSecs(5)
        If Not PButils.PBfileexist(strdxf) > 0 Then
            MsgBox("No Converted File Located") : Exit Function
        End If

        ConvertVDFtoDXF = True
        Exit Function


    End Function


    ''' <summary>
    ''' Appends a line with the short time and sMsg to VDFreport.txt in TMPdir, opening and closing
    ''' the file on each call.
    ''' </summary>
    Private Sub AddLogEntry(ByRef sMsg As String)
        Dim f As Short
        Dim natostr As String
        Dim writeboot As Boolean
        f = PBOpen(TMPdir & "\VDFreport.txt", pbAPPEND, True)
        PrintLine(f, ShortTime(Now) & " " & sMsg)
        FileClose(f)
    End Sub

    ''' <summary>
    ''' True when a file with the drawing's name and extension .info exists; Start then forces full
    ''' polygons.
    ''' </summary>
    Private Function ContainsHoleMarker(ByRef strVDF As String) As Boolean
        Dim strGTFfile As String = ExtensionChange(strVDF, "info")
        If PButils.PBfileexist(strGTFfile) > 0 Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Runs the whole export of strVDF into strToFolder. It optionally writes a DXF copy, opens and
    ''' zooms the drawing, and sets the 250 default cell size and -1 annotation height. A
    ''' destination containing "." is taken as the .GRP file itself; otherwise the file is named
    ''' after the folder and placed inside it. When strStyle exists, the style's layers, attributes,
    ''' annotation fields and other settings are loaded. The folder is then created and cleared,
    ''' ConvertToGRP runs, and modGRPfuncs builds the group and bag.
    ''' </summary>
    Public Sub Start(ByRef strVDF As String, ByRef strToFolder As String, Optional ByRef strStyle As String = "")
        Dim strMajorLayer As String
        Dim strTempfile As String
        Dim strStylExpl As String
        AddLogEntry("Starting" & strVDF)
        If INIutils.GetINI("GRP", "CREATEDXF") = "1" Then
            ConvertVDFtoDXF(strVDF, ExtensionChange(strToFolder, "DXF"))
        End If

        VD.ActiveDocument.Open(strVDF, 0, 0)   'Geomedia will later supply decent xpros from relation query
        VD.CommandAction.Zoom("E", 0, 0)

        ExamineProperties(VD.ActiveDocument.FileProperties)
        PauseForSecs(0.5)

        ' 250 also marks the size as not yet recomputed; see ReDefineDefaultCellSize.
        DEFCELLSIZE = 250  'metres across
        gdHgt = -1

        If PButils.PBInStr(strToFolder, ".") > 0 Then   'was file name and not folder
            strTempfile = strToFolder
            gstrFolder = directorynameonly(strTempfile)
        Else
            gstrFolder = strToFolder
            strTempfile = gstrFolder & "\" & jfn(gstrFolder) & ".GRP"
        End If

        gstrOptimisedAttibuteList = INIutils.GetINI("GRP", "AttributeList")

        gbAlwaysUseFullPolys = False
        If INIutils.GetINI("GRP", "GENFULLPOLYS") = "1" Then gbAlwaysUseFullPolys = True
        If ContainsHoleMarker(strVDF) Then gbAlwaysUseFullPolys = True

        If PButils.PBfileexist(strStyle) > 0 Then
            modGRPstyling.LoadLayers(strStyle, lstStyles, True)
            modGRPstyling.LoadMobileAttributes(strStyle, lstOptimisedXprops)
            modGRPstyling.LoadAnnotations(strStyle, lstAnnotationFields)
            gstrReLayer = INIutils.GetINI("LAYERON", "FIELD", strStyle)
            strStylExpl = INIutils.GetINI("FIXEDANNO", "HGT", strStyle)
            If strStylExpl <> "" Then gdHgt = Val(strStylExpl)

            strMajorLayer = GetMajorLayer(VD)
            If strMajorLayer <> "" Then BuildOptimisedAttibuteList(strMajorLayer)
            strGazField = INIutils.GetINI("SEARCHON", "FIELD", strStyle)

            gstrMobileStylingData = ReadMobileStylingFile()
        Else
            'NO STYLING SO DONT KILL VDS
        End If

        PBmkdir((gstrFolder))
        ' Clearing must come before ConvertToGRP, since the writers append to any .PMM file they
        ' find.
        KillAllKnownBackgroundFiles((gstrFolder))
        ConvertToGRP(strTempfile)

        PauseForSecs(1) : lblFeature.Text = "Building GRP" : lblFeature.Refresh()
        modGRPfuncs.ReBuildMMGroup(strTempfile, "")
        PauseForSecs(1) : lblFeature.Text = "Bagging" : lblFeature.Refresh()
        modGRPfuncs.CreateGroupBag(gstrFolder, True)
        PauseForSecs(1)
    End Sub

End Class
