Imports System.IO

''' <summary>The conversion engine, frmGRP.Start, run as frmZSelect.ConvertToGRP runs it.</summary>
Public Class ConversionTests

    ''' <summary>A layered drawing with one of each kind of entity, at real-world coordinates.</summary>
    Private Shared Function WriteDrawing(ByVal d As String) As String
        WriteDrawing = d & "\roads.VDF"
        WriteLines(WriteDrawing,
            "# a layered drawing",
            "PROPERTY|Source|C:\WF\User\Project\job.JOB",
            "BLOCK|TREE", "CIRCLE|0|0,0|1|", "LINE|0|-1,0 1,0||", "ENDBLOCK",
            "POLYLINE|ROADS|400000,300000 400100,300050 400500,300050|0",
            "POLYLINE|BUILDINGS|400010,300010 400030,300010 400030,300030 400010,300030|1",
            "LINE|ROADS|400200,300200 400250,300260||",
            "POINT|SPOTS|400300,300300||",
            "INSERT|TREES|400400,300400|TREE,2|",
            "TEXT|NAMES|400050,300080|2.5,0,0,0,High Street|",
            "CIRCLE|TREES|400600,300600|5|",
            "ARC|TREES|400700,300700|10,0,1.5707963|")
    End Function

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

End Class
