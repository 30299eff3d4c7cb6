Imports System.IO

''' <summary>The conversion engine, frmGRP.Start, run as frmZSelect.ConvertToGRP runs it.</summary>
Public Class ConversionTests

    Private Shared Function Near(ByVal p As Double(), ByVal x As Double, ByVal y As Double) As Boolean
        Return Math.Abs(p(0) - x) < 0.05 And Math.Abs(p(1) - y) < 0.05
    End Function

    <Fact>
    Public Sub ConvertsADrawingIntoAPackage()
        Dim d As String = NewFolder()
        UseSettings(d)
        Convert(WriteDrawing(d), d & "\out\roads.GRP")

        Assert.Equal({"0", "ROADS", "BUILDINGS", "SPOTS", "TREES", "NAMES"}, File.ReadAllLines(d & "\out\roads.LAY"))
        Dim tiles As List(Of Tile) = ReadTiles(d & "\out")
        ' Whole again: each tile as long as the bag's directory says, opening with its header,
        ' which covers its records.
        Dim bag As Byte() = File.ReadAllBytes(d & "\out\roads.BAG")
        Assert.Equal(tiles.Count, BitConverter.ToInt32(bag, 20) \ 28)
        For i As Integer = 0 To tiles.Count - 1
            Dim sName As String = Text.Encoding.ASCII.GetString(bag, i * 28, 20).Split(Chr(0))(0)
            Assert.Equal(tiles.Single(Function(t) t.Name = sName).Length, CLng(BitConverter.ToInt32(bag, i * 28 + 24)))
        Next
        For Each t As Tile In tiles
            Assert.Equal(2, CInt(t.Version))
            For Each p As Double() In t.Records.SelectMany(Function(r) r.Points)
                Assert.InRange(p(0), t.MinX - 0.05, t.MaxX + 0.05)
                Assert.InRange(p(1), t.MinY - 0.05, t.MaxY + 0.05)
            Next
        Next
        ' Record 1 of the GRP covers all the tiles.
        Dim grp As List(Of Double()) = ReadGroup(d & "\out\roads.GRP")
        Assert.Equal(tiles.Count + 1, grp.Count)
        Assert.Equal({tiles.Min(Function(t) t.MinX), tiles.Min(Function(t) t.MinY), tiles.Max(Function(t) t.MaxX), tiles.Max(Function(t) t.MaxY)}, grp(0).Take(4))

        Dim recs As List(Of TileRecord) = AllRecords(tiles)
        ' Layered: ID2 is the layer's line in the LAY.
        Assert.Contains(recs, Function(r) r.ID2 = 1 And Near(r.Points(0), 400000, 300000) And Near(r.Points.Last, 400500, 300050))
        Assert.Contains(recs, Function(r) r.ID2 = 2 And r.Points.Count = 5 And Near(r.Points.Last, 400010, 300010))
        Assert.Contains(recs, Function(r) r.ID2 = 3 And r.Points.Count = 1 And Near(r.Points(0), 400300, 300300))
        Assert.Contains(recs, Function(r) r.ID2 = 5 And r.Text = "High Street" And r.Height = 25)
        ' Exploded insert: the block's line, scaled by 2 at the insertion point; no point for it.
        Assert.Contains(recs, Function(r) r.ID2 = 4 And Near(r.Points(0), 400398, 300400) And Near(r.Points.Last, 400402, 300400))
        Assert.DoesNotContain(recs, Function(r) r.Points.Count = 1 And Near(r.Points(0), 400400, 300400))
        ' Circle and arc as polylines along them.
        Assert.Contains(recs, Function(r) r.Points.Count > 20 And Near(r.Points(0), 400605, 300600) And Near(r.Points.Last, 400605, 300600))
        Assert.Contains(recs, Function(r) r.Points.Count > 20 And Near(r.Points(0), 400710, 300700) And Near(r.Points.Last, 400700, 300710))
    End Sub

    <Fact>
    Public Sub KeepsInsertsAsPointsWhenNotExploding()
        Dim d As String = NewFolder()
        UseSettings(d, "[GRP]", "DONTEXPLODE=1")
        Convert(WriteDrawing(d), d & "\out\roads.GRP")
        Dim recs As List(Of TileRecord) = AllRecords(ReadTiles(d & "\out"))
        Assert.Contains(recs, Function(r) r.Points.Count = 1 And Near(r.Points(0), 400400, 300400))
        Assert.DoesNotContain(recs, Function(r) Near(r.Points(0), 400398, 300400))
        Assert.Contains(recs, Function(r) r.Points.Count > 20 And Near(r.Points(0), 400605, 300600))
        Assert.Contains(recs, Function(r) r.Points.Count > 20 And Near(r.Points(0), 400710, 300700))
    End Sub

    <Fact>
    Public Sub WritesAttributeRowsForAnAttributedDrawing()
        Dim d As String = NewFolder()
        UseSettings(d)
        WriteLines(d & "\pipes.VDF",
            "POLYLINE|PIPES|400000,300000 400010,300000|0|NAME=Main|SIZE=150",
            "POINT|VALVES|400020,300020||NAME=V1",
            "POINT|VALVES|400030,300030||")
        Convert(d & "\pipes.VDF", d & "\out\pipes.GRP")
        Assert.Equal({"NAME:Main,SIZE:150", "NAME:V1"}, File.ReadAllLines(d & "\out\pipes.LAY"))
        Dim recs As List(Of TileRecord) = AllRecords(ReadTiles(d & "\out"))
        Assert.Equal(0, recs.Single(Function(r) Near(r.Points(0), 400000, 300000)).ID2)
        Assert.Equal(1, recs.Single(Function(r) Near(r.Points(0), 400020, 300020)).ID2)
    End Sub

    <Fact>
    Public Sub TakesThemeMakeCodeAndIdsFromMasterMapProperties()
        Dim d As String = NewFolder()
        UseSettings(d)
        WriteLines(d & "\mm.VDF",
            "POLYLINE|TOPO|400000,300000 400040,300000 400040,300040 400000,300040|1|TOID=1000000041355|THEME=Buildings|MAKE=Manmade|DESCGROUP=Building|MPOLY=1",
            "POLYLINE|TOPO|400010,300010 400020,300010 400020,300020 400010,300020|1|TOID=1000000041356|THEME=Buildings|MAKE=Manmade|DESCGROUP=Building|ISHOLE=1",
            "POLYLINE|TOPO|400100,300000 400150,300000|0|TOID=5|THEMES=Water|MAKE=Natural|DESCGROUP=Inland Water",
            "POLYLINE|TOPO|400200,300000 400250,300000|0|TOID=6|DESCGROUP=Minor Road")
        Convert(d & "\mm.VDF", d & "\out\mm.GRP")
        Dim tiles As List(Of Tile) = ReadTiles(d & "\out")
        Dim recs As List(Of TileRecord) = AllRecords(tiles)
        Dim building As TileRecord = recs.First(Function(r) r.Type = 2 And Near(r.Points(0), 400000, 300000))
        Assert.Equal({10000, 41355, 3, 0, 4}, {building.ID1, building.ID2, building.Theme, building.Make, building.FeatureCode})
        Dim water As TileRecord = recs.First(Function(r) Near(r.Points(0), 400100, 300000))
        Assert.Equal({0, 5, 5, 1, 9}, {water.ID1, water.ID2, water.Theme, water.Make, water.FeatureCode})
        Assert.Equal(25, CInt(recs.First(Function(r) Near(r.Points(0), 400200, 300000)).FeatureCode))
        ' Closed shapes become areas: the outline a multipolygon with one hole, and the hole in
        ' the same area tile; the open line is no area.
        Dim areas As List(Of Tile) = tiles.FindAll(Function(t) t.Name.EndsWith("A.PMM"))
        Assert.Single(areas)
        Assert.Equal({11, 4}, areas(0).Records.Select(Function(r) CInt(r.Type)))
    End Sub

    <Fact>
    Public Sub StyleRowsGiveMakeAndFeatureCodeAndSkipLayers()
        Dim d As String = NewFolder()
        WriteLines(d & "\mobile.txt", "Wood=1,2,3", "Orchard=4,5,6")
        UseSettings(d, "[MOBILESTYLING]", "FILE=" & d & "\mobile.txt")
        WriteLines(d & "\Style.BSF", "[LAYERS]", "1=LAYER,INSERT,LINE,AREA,HATCHED,SPOT,SKIP",
            "2=ROADS,Red,Green,Blue,-1,0,0", "3=buildings,Red,Green,Cyan,0,-1,0", "4=SPOTS,Black,Black,Black,0,0,-1",
            "5=TREES,Orchard,Orchard,Orchard,0,0,0")
        Convert(WriteDrawing(d), d & "\out\roads.GRP", d & "\Style.BSF")
        Dim recs As List(Of TileRecord) = AllRecords(ReadTiles(d & "\out"))
        ' Open lines take the line colour (Green 3) plus 16 for hatched; closed ones the area
        ' colour (Cyan 5) plus 32 for spot; an unknown colour is make 1 with the mobile styling
        ' entry's number as feature code; a skipped layer is left out; a layer with no row takes
        ' the DEFAULT one (Blue 4, spot).
        Assert.Equal(19, CInt(recs.Single(Function(r) Near(r.Points(0), 400000, 300000)).Make))
        Assert.Equal(19, CInt(recs.Single(Function(r) Near(r.Points(0), 400200, 300200)).Make))
        Assert.Equal(37, CInt(recs.Single(Function(r) Near(r.Points(0), 400010, 300010)).Make))
        Dim tree As TileRecord = recs.Single(Function(r) Near(r.Points(0), 400398, 300400))
        Assert.Equal({1, 2}, {CInt(tree.Make), CInt(tree.FeatureCode)})
        Assert.DoesNotContain(recs, Function(r) Near(r.Points(0), 400300, 300300))
        Assert.Equal(36, CInt(recs.Single(Function(r) r.Text = "High Street").Make))
    End Sub

    <Fact>
    Public Sub AnnotatesTickedFieldsAtTheFixedHeight()
        Dim d As String = NewFolder()
        UseSettings(d)
        WriteLines(d & "\Style.BSF", "[ANNOTATIONS]", "1=NAME,True", "2=SIZE,True", "3=OWNER,False", "[FIXEDANNO]", "HGT=4")
        WriteLines(d & "\pipes.VDF",
            "POLYLINE|PIPES|400000,300000 400100,300000|0|NAME=Main|SIZE=150|OWNER=Us",
            "POINT|VALVES|400200,300200||NAME=V1|SIZE=20.50|OWNER=Us")
        Convert(d & "\pipes.VDF", d & "\out\pipes.GRP", d & "\Style.BSF")
        Dim texts As List(Of TileRecord) = AllRecords(ReadTiles(d & "\out")).FindAll(Function(r) r.Type = 3)
        ' A line gets one text of both fields along it; a point one text a field, each a line lower.
        Assert.Equal({"20.5", "Main,150", "V1"}, texts.Select(Function(r) r.Text).OrderBy(Function(t) t))
        Assert.All(texts, Sub(r) Assert.Equal(40, CInt(r.Height)))
        Assert.Equal(4, texts.Single(Function(r) r.Text = "V1").Points(0)(1) - texts.Single(Function(r) r.Text = "20.5").Points(0)(1), 3)
    End Sub

    <Fact>
    Public Sub OptimisesTheMajorLayersAttributesAndRelayersOnAField()
        Dim d As String = NewFolder()
        UseSettings(d)
        WriteLines(d & "\Style.BSF", "[MOBILEATTRIBS]", "1=NAME,True", "2=SIZE,True", "3=KIND,False",
            "[LAYERON]", "FIELD=KIND", "[LAYERS]", "1=LAYER,INSERT,LINE,AREA,HATCHED,SPOT,SKIP", "2=Gas,Red,Red,Red,0,0,0")
        WriteLines(d & "\pipes.VDF",
            "POLYLINE|PIPES|400000,300000 400100,300000|0|NAME=Main|SIZE=150|KIND=Gas",
            "POLYLINE|PIPES|400000,300100 400100,300100|0|NAME=Spur|KIND=Water")
        Convert(d & "\pipes.VDF", d & "\out\pipes.GRP", d & "\Style.BSF")
        Assert.Equal({"***," & "64,NAME,SIZE,".PadRight(58), "Main,150".PadRight(62), "Spur".PadRight(62)}, File.ReadAllLines(d & "\out\pipes.LAY"))
        Dim recs As List(Of TileRecord) = AllRecords(ReadTiles(d & "\out"))
        Assert.Equal(2, CInt(recs.Single(Function(r) Near(r.Points(0), 400000, 300000)).Make))
        Assert.Equal(36, CInt(recs.Single(Function(r) Near(r.Points(0), 400000, 300100)).Make))
    End Sub

    <Fact>
    Public Sub WritesAreasForEveryPolylineWhenAskedOrMarked()
        Dim d As String = NewFolder()
        UseSettings(d, "[GRP]", "GENFULLPOLYS=1")
        Convert(WriteDrawing(d), d & "\full\roads.GRP")
        UseSettings(d)
        WriteLines(d & "\roads.info", "holes")
        Convert(d & "\roads.VDF", d & "\info\roads.GRP")
        For Each sOut As String In {d & "\full", d & "\info"}
            ' The polylines: the road, the building, the circle of the tree's block, the circle and
            ' the arc; lines are no areas.
            Dim tiles As List(Of Tile) = ReadTiles(sOut)
            Assert.Equal(5, AllRecords(tiles.FindAll(Function(t) t.Name.EndsWith("A.PMM"))).Where(Function(r) r.Type = 4).Count())
        Next
    End Sub

    <Fact>
    Public Sub WritesADxfOfTheDrawingBesideThePackage()
        Dim d As String = NewFolder()
        UseSettings(d, "[GRP]", "CREATEDXF=1")
        ' The converter is found through the registry first (the test host is not beside it).
        Dim sKey As String = "SOFTWARE\VectorDraw\UserValues"
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKey).SetValue("DrawingConvertAppPath", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vdconv.exe"))
        Try
            Convert(WriteDrawing(d), d & "\out\roads.GRP")
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\VectorDraw")
        End Try
        Dim dxf As String() = File.ReadAllLines(d & "\out\roads.DXF")
        Assert.Equal({"LWPOLYLINE", "LWPOLYLINE", "LINE", "POINT", "INSERT", "TEXT", "CIRCLE", "ARC"},
            Enumerable.Range(0, dxf.Length \ 2).Where(Function(i) dxf(2 * i) = "0" And dxf(2 * i + 1) <> "SECTION" And dxf(2 * i + 1) <> "ENDSEC" And dxf(2 * i + 1) <> "EOF").Select(Function(i) dxf(2 * i + 1)))
        Assert.True(File.Exists(d & "\out\roads.BAG"))
    End Sub

    <Fact>
    Public Sub PutsEachFeatureInTheTileOfItsCell()
        Dim d As String = NewFolder()
        UseSettings(d)
        ' MasterMap data keeps the 250 cell; features wider than half a cell take cells ten
        ' times larger, wider than two cells a hundred times; the file is named by the cell.
        Const MM As String = "|TOID=1|THEME=Land|MAKE=Natural"
        WriteLines(d & "\mm.VDF",
            "POLYLINE|L|400000,300000 400200,300000|0" & MM,
            "POLYLINE|L|400000,300500 401000,300500|0" & MM,
            "POINT|L|400100,300100||" & MM)
        Convert(d & "\mm.VDF", d & "\mm\mm.GRP")
        Assert.Equal({"160001200L.PMM 250", "1600120L.PMM 2500", "16012L.PMM 25000"},
            ReadTiles(d & "\mm").Select(Function(t) t.Name & " " & t.CellSize).OrderBy(Function(t) t, StringComparer.Ordinal))
        ' Other data takes a cell as wide as the drawing's extents when it has under 100 entities.
        WriteLines(d & "\two.VDF", "POINT|P|400000,300000||", "POINT|P|400450,300100||")
        Convert(d & "\two.VDF", d & "\two\two.GRP")
        Assert.Equal({"88800666L.PMM 450", "88900666L.PMM 450"},
            ReadTiles(d & "\two").Select(Function(t) t.Name & " " & t.CellSize).OrderBy(Function(t) t, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub SplitsStepsLongerThan320()
        Dim d As String = NewFolder()
        UseSettings(d)
        WriteLines(d & "\long.VDF", "POLYLINE|P|400000,300000 400100,300100 401100,300500|0")
        Convert(d & "\long.VDF", d & "\out\long.GRP")
        ' The long axis goes 320 a step, the other in proportion, and the rest last.
        Dim pts As List(Of Double()) = AllRecords(ReadTiles(d & "\out")).Single().Points
        Assert.Equal({400000, 300000, 400100, 300100, 400420, 300228, 400740, 300356, 401060, 300484, 401100, 300500},
            pts.SelectMany(Function(p) p).Select(Function(v) CInt(Math.Round(v))))
    End Sub

    <Fact>
    Public Sub AnchorsTextsByTheirJustification()
        Dim d As String = NewFolder()
        UseSettings(d)
        WriteLines(d & "\text.VDF",
            "TEXT|T|400000,300000|2.5,0,6,100,ABCD|",
            "TEXT|T|400100,300000|2.5,0,0,0,ABCD|",
            "TEXT|T|400200,300000|2.5,1.5707963267949,0,0,ABCD|")
        Convert(d & "\text.VDF", d & "\out\text.GRP")
        Dim texts As List(Of TileRecord) = AllRecords(ReadTiles(d & "\out")).OrderBy(Function(r) r.Points(0)(0)).ToList()
        ' Left baseline (6, 100) moves back half the estimated length (0.65 of the height a
        ' character); any other keeps its point and, like all, moves up one height across the line.
        Assert.Equal({399996.75, 300000, 400100, 300002.5, 400197.5, 300000}, texts.SelectMany(Function(r) r.Points(0)).Select(Function(v) Math.Round(v, 3)))
        Assert.Equal({0, 0, 900}, texts.Select(Function(r) CInt(r.Orientation)))
    End Sub

End Class
