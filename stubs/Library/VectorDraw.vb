' Stand-in for VectorDraw (VDProLib5 and the AxVDProLib5.AxVDPro control), a CAD component that is
' not to be had here. A plain in-memory drawing with only the members the program calls; Open reads
' the plain-text drawing format that the README describes.
Namespace VDProLib5

    Public Enum VdConstHorJust
        vdMidText = 4
    End Enum

    Public Enum VdConstVerJust
        VdVerMidText = 2
    End Enum

    Public Class vdXProperty
        Public Property Name As String
        Public Property Value As String
        Public Property Type As Integer = 1000
    End Class

    ''' <summary>A list of the drawing's things; For Each walks a copy, so they may change on the way.</summary>
    Public MustInherit Class vdCollection(Of T)
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                Return Items(Index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class vdXProperties
        Inherits vdCollection(Of vdXProperty)

        Public Function FindName(ByVal Name As String) As vdXProperty
            Return Items.Find(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class vdLayer
        Public Property LayerName As String
        Public Property Label As String = ""
        Public Property Frozen As Boolean
    End Class

    Public Class vdLayers
        Inherits vdCollection(Of vdLayer)

        Public Function FindName(ByVal Name As String) As vdLayer
            Return Items.Find(Function(l) String.Equals(l.LayerName, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Add(ByVal Name As String) As vdLayer
            Add = New vdLayer With {.LayerName = Name}
            Items.Add(Add)
        End Function

        Friend Function Safe(ByVal Name As String) As vdLayer
            Safe = FindName(Name)
            If Safe Is Nothing Then Safe = Add(Name)
        End Function
    End Class

    ''' <summary>Any entity of a drawing; Type tells which kind it is.</summary>
    Public MustInherit Class vdFigure
        Friend Doc As vdDocument
        Private m_LayerName As String = "0"
        Public Property Label As String = ""
        Public Property Visible As Boolean = True
        Public Property Handle As String = ""
        Public ReadOnly Property XProperties As New vdXProperties

        Public MustOverride ReadOnly Property Type As String
        ''' <summary>The points that outline the figure, for its box and its explosion.</summary>
        Friend MustOverride Function Outline() As List(Of Double())
        ''' <summary>A copy scaled by s about the origin and moved by dx, dy.</summary>
        Friend MustOverride Function Moved(ByVal s As Double, ByVal dx As Double, ByVal dy As Double) As vdFigure

        Public Property LayerName As String
            Get
                Return m_LayerName
            End Get
            Set(ByVal value As String)
                m_LayerName = value
                If Doc IsNot Nothing Then Doc.Layers.Safe(value)
            End Set
        End Property

        Public ReadOnly Property LayerEntity As vdLayer
            Get
                Return Doc.Layers.Safe(m_LayerName)
            End Get
        End Property

        Public Overridable ReadOnly Property Length As Double
            Get
                Return 0
            End Get
        End Property

        ''' <summary>The point at distance d along the figure.</summary>
        Friend Overridable Function PointAt(ByVal d As Double) As Double()
            Return Outline()(0)
        End Function

        Public Overridable Sub Explode(Optional ByVal bKeep As Boolean = True)
        End Sub

        Public Sub [Erase]()
            Doc.Entities.Items.Remove(Me)
        End Sub

        Public Function GetBoundingBox() As Object
            Dim bb() As Double = {Double.MaxValue, Double.MaxValue, Double.MinValue, Double.MinValue}
            For Each p As Double() In Outline()
                bb(0) = Math.Min(bb(0), p(0)) : bb(1) = Math.Min(bb(1), p(1))
                bb(2) = Math.Max(bb(2), p(0)) : bb(3) = Math.Max(bb(3), p(1))
            Next
            Return bb
        End Function

        Friend Function CopyTo(ByVal fig As vdFigure) As vdFigure
            fig.m_LayerName = m_LayerName
            For Each xp As vdXProperty In XProperties.Items
                fig.XProperties.Items.Add(New vdXProperty With {.Name = xp.Name, .Value = xp.Value, .Type = xp.Type})
            Next
            Return fig
        End Function

        Friend Shared Function Pt(ByVal p As Double(), ByVal s As Double, ByVal dx As Double, ByVal dy As Double) As Double()
            Return {p(0) * s + dx, p(1) * s + dy, p(2) * s}
        End Function
    End Class

    Public Class vdPolyline
        Inherits vdFigure
        Friend ReadOnly Verts As New List(Of Double())
        Public Property Flag As Integer
        Public Property FillMode As Integer

        Public Overrides ReadOnly Property Type As String
            Get
                Return "VDPOLYLINE"
            End Get
        End Property

        Public ReadOnly Property VertexList As Object
            Get
                Dim v(Verts.Count - 1, 2) As Double
                For i As Integer = 0 To Verts.Count - 1
                    For j As Integer = 0 To 2 : v(i, j) = Verts(i)(j) : Next
                Next
                Return v
            End Get
        End Property

        Public Function getNumVerticies() As Integer
            Return Verts.Count
        End Function

        Public Function getVertexAt(ByVal i As Integer) As Object
            Return Verts(i).Clone()
        End Function

        Public Sub removeVertex(ByVal i As Integer)
            Verts.RemoveAt(i)
        End Sub

        Private Function Path() As List(Of Double())
            Path = New List(Of Double())(Verts)
            If Flag = 1 And Verts.Count > 1 Then Path.Add(Verts(0))
        End Function

        Public Overrides ReadOnly Property Length As Double
            Get
                Dim p As List(Of Double()) = Path()
                For i As Integer = 1 To p.Count - 1
                    Length += Math.Sqrt((p(i)(0) - p(i - 1)(0)) ^ 2 + (p(i)(1) - p(i - 1)(1)) ^ 2)
                Next
            End Get
        End Property

        Public ReadOnly Property Area As Double
            Get
                Dim a As Double
                For i As Integer = 0 To Verts.Count - 1
                    Dim q As Double() = Verts((i + 1) Mod Verts.Count)
                    a += Verts(i)(0) * q(1) - q(0) * Verts(i)(1)
                Next
                Return Math.Abs(a) / 2
            End Get
        End Property

        Friend Overrides Function PointAt(ByVal d As Double) As Double()
            Dim p As List(Of Double()) = Path()
            For i As Integer = 1 To p.Count - 1
                Dim seg As Double = Math.Sqrt((p(i)(0) - p(i - 1)(0)) ^ 2 + (p(i)(1) - p(i - 1)(1)) ^ 2)
                If d <= seg And seg > 0 Then
                    Return {p(i - 1)(0) + (p(i)(0) - p(i - 1)(0)) * d / seg, p(i - 1)(1) + (p(i)(1) - p(i - 1)(1)) * d / seg, 0}
                End If
                d -= seg
            Next
            Return p(p.Count - 1).Clone()
        End Function

        Friend Overrides Function Outline() As List(Of Double())
            Return Verts
        End Function

        Friend Overrides Function Moved(ByVal s As Double, ByVal dx As Double, ByVal dy As Double) As vdFigure
            Dim pl As New vdPolyline With {.Flag = Flag, .FillMode = FillMode}
            For Each v As Double() In Verts : pl.Verts.Add(Pt(v, s, dx, dy)) : Next
            Return CopyTo(pl)
        End Function
    End Class

    Public Class vdLine
        Inherits vdFigure
        Friend P1, P2 As Double()

        Public Overrides ReadOnly Property Type As String
            Get
                Return "VDLINE"
            End Get
        End Property

        Public ReadOnly Property StartPoint As Object
            Get
                Return P1.Clone()
            End Get
        End Property

        Public ReadOnly Property EndPoint As Object
            Get
                Return P2.Clone()
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Double
            Get
                Return Math.Sqrt((P2(0) - P1(0)) ^ 2 + (P2(1) - P1(1)) ^ 2)
            End Get
        End Property

        Friend Overrides Function Outline() As List(Of Double())
            Return New List(Of Double()) From {P1, P2}
        End Function

        Friend Overrides Function Moved(ByVal s As Double, ByVal dx As Double, ByVal dy As Double) As vdFigure
            Return CopyTo(New vdLine With {.P1 = Pt(P1, s, dx, dy), .P2 = Pt(P2, s, dx, dy)})
        End Function
    End Class

    Public Class vdPoint
        Inherits vdFigure
        Friend Position As Double()

        Public Overrides ReadOnly Property Type As String
            Get
                Return "VDPOINT"
            End Get
        End Property

        Public ReadOnly Property InsertionPoint As Object
            Get
                Return Position.Clone()
            End Get
        End Property

        Friend Overrides Function Outline() As List(Of Double())
            Return New List(Of Double()) From {Position}
        End Function

        Friend Overrides Function Moved(ByVal s As Double, ByVal dx As Double, ByVal dy As Double) As vdFigure
            Return CopyTo(New vdPoint With {.Position = Pt(Position, s, dx, dy)})
        End Function
    End Class

    Public Class vdInsert
        Inherits vdPoint
        Friend BlockName As String
        Public Property Xscale As Double = 1

        Public Overrides ReadOnly Property Type As String
            Get
                Return "VDINSERT"
            End Get
        End Property

        ''' <summary>Appends the block's entities, scaled and moved to the insertion point.</summary>
        Public Overrides Sub Explode(Optional ByVal bKeep As Boolean = True)
            Dim blk As vdBlock = Doc.Blocks.FindName(BlockName)
            If blk Is Nothing Then Exit Sub
            For Each fig As vdFigure In blk.Entities
                Doc.Entities.Append(fig.Moved(Xscale, Position(0), Position(1)))
            Next
        End Sub

        Friend Overrides Function Moved(ByVal s As Double, ByVal dx As Double, ByVal dy As Double) As vdFigure
            Return CopyTo(New vdInsert With {.Position = Pt(Position, s, dx, dy), .BlockName = BlockName, .Xscale = Xscale * s})
        End Function
    End Class

    Public Class vdText
        Inherits vdPoint
        Public Property Height As Double
        Public Property Rotation As Double
        Public Property HorJustify As VdConstHorJust
        Public Property VerJustify As VdConstVerJust
        Public Property TextString As String
        Public Property StyleName As String = ""

        Public Overrides ReadOnly Property Type As String
            Get
                Return "VDTEXT"
            End Get
        End Property

        Friend Overrides Function Moved(ByVal s As Double, ByVal dx As Double, ByVal dy As Double) As vdFigure
            Return CopyTo(New vdText With {.Position = Pt(Position, s, dx, dy), .Height = Height * s, .Rotation = Rotation,
                .HorJustify = HorJustify, .VerJustify = VerJustify, .TextString = TextString, .StyleName = StyleName})
        End Function
    End Class

    ''' <summary>A circle, or with Sweep under a whole turn an arc from StartAngle (radians).</summary>
    Public Class vdCircle
        Inherits vdPoint
        Public Property Radius As Double
        Public Property StartAngle As Double
        Public Property Sweep As Double = 2 * Math.PI

        Public Overrides ReadOnly Property Type As String
            Get
                Return If(Sweep < 2 * Math.PI, "VDARC", "VDCIRCLE")
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Double
            Get
                Return Radius * Sweep
            End Get
        End Property

        Friend Overrides Function PointAt(ByVal d As Double) As Double()
            Dim a As Double = StartAngle + d / Radius
            Return {Position(0) + Radius * Math.Cos(a), Position(1) + Radius * Math.Sin(a), 0}
        End Function

        Friend Overrides Function Outline() As List(Of Double())
            Outline = New List(Of Double())
            For k As Integer = 0 To 64 : Outline.Add(PointAt(Length * k / 64)) : Next
        End Function

        Friend Overrides Function Moved(ByVal s As Double, ByVal dx As Double, ByVal dy As Double) As vdFigure
            Return CopyTo(New vdCircle With {.Position = Pt(Position, s, dx, dy), .Radius = Radius * s, .StartAngle = StartAngle, .Sweep = Sweep})
        End Function
    End Class

    Public Class vdEntities
        Inherits vdCollection(Of vdFigure)
        Friend Doc As vdDocument

        Friend Function Append(ByVal fig As vdFigure) As vdFigure
            fig.Doc = Doc
            fig.LayerName = fig.LayerName
            Doc.LastHandle += 1
            fig.Handle = CStr(Doc.LastHandle)
            Items.Add(fig)
            Return fig
        End Function

        ''' <summary>Order 1 sends the figure to the back (drawn first), 0 brings it to the front.</summary>
        Public Sub ChangeOrder(ByVal fig As vdFigure, ByVal Order As Integer)
            Items.Remove(fig)
            If Order = 1 Then Items.Insert(0, fig) Else Items.Add(fig)
        End Sub

        Public Function AddText(ByVal Text As String, ByVal InsertionPoint As Object, ByVal Height As Double) As vdText
            Return Append(New vdText With {.TextString = Text, .Position = {CDbl(InsertionPoint(0)), CDbl(InsertionPoint(1)), 0}, .Height = Height, .LayerName = Doc.ActiveLayer})
        End Function

        ''' <summary>A polyline through the points, each an array of x, y[, z].</summary>
        Public Function AddPolyLine(ByVal Vertices As Object) As vdPolyline
            Dim pl As New vdPolyline With {.LayerName = Doc.ActiveLayer}
            For Each v As Object In Vertices : pl.Verts.Add({CDbl(v(0)), CDbl(v(1)), 0}) : Next
            Return Append(pl)
        End Function

    End Class

    Public Class vdBlock
        Public Property Name As String
        Friend ReadOnly Entities As New List(Of vdFigure)
    End Class

    Public Class vdBlocks
        Friend Doc As vdDocument
        Friend ReadOnly Items As New List(Of vdBlock)

        Public Function FindName(ByVal Name As String) As vdBlock
            Return Items.Find(Function(b) String.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A block named after the symbol file, holding the file's entities.</summary>
        Public Function AddFromFile(ByVal FileName As String, ByVal bOverwrite As Boolean) As vdBlock
            Dim blk As New vdBlock With {.Name = IO.Path.GetFileNameWithoutExtension(FileName.Replace("\", "/"))}
            Doc.Read(FileName, blk.Entities)
            Items.Add(blk)
            Return blk
        End Function
    End Class

    Public Class vdFilterObject
        Friend LayerName As String
    End Class

    Public Class vdSelection
        Inherits vdCollection(Of vdFigure)
    End Class

    Public Class vdSelections
        Friend Doc As vdDocument

        ''' <summary>
        ''' The Codes argument is ignored and the second argument is always taken as a layer name,
        ''' matched whatever its case; VectorDraw's filter pairs each given code with its value, so
        ''' here a filter meant for anything other than the layer still selects by layer.
        ''' </summary>
        Public Function CreateFilter(ByVal Codes As Object, ByVal LayerName As String) As vdFilterObject
            Return New vdFilterObject With {.LayerName = LayerName}
        End Function

        Public Function FilterSelect(ByVal Name As String, ByVal Filter As vdFilterObject) As vdSelection
            FilterSelect = New vdSelection
            FilterSelect.Items.AddRange(Doc.Entities.Items.FindAll(Function(f) String.Equals(f.LayerName, Filter.LayerName, StringComparison.OrdinalIgnoreCase)))
        End Function
    End Class

    Public Class vdColor
        Public Property ColorIndex As Integer
    End Class

    Public Class vdModel
        Public ReadOnly Property BkColorEx As New vdColor
    End Class

    Public Class vdDocument
        Friend LastHandle As Integer
        Public ReadOnly Property Entities As vdEntities
        Public ReadOnly Property Layers As vdLayers
        Public ReadOnly Property Blocks As vdBlocks
        Public ReadOnly Property Selections As vdSelections
        Public ReadOnly Property Model As New vdModel
        Public Property ActiveLayer As String = "0"
        ''' <summary>Name, value, name, value...; Nothing when the drawing has none.</summary>
        Public Property FileProperties As Object

        Public Sub New()
            Entities = New vdEntities With {.Doc = Me}
            Layers = New vdLayers
            Layers.Add("0")
            Blocks = New vdBlocks With {.Doc = Me}
            Selections = New vdSelections With {.Doc = Me}
        End Sub

        Public ReadOnly Property ActiveLayOutEntities As vdEntities
            Get
                Return Entities
            End Get
        End Property

        ''' <summary>
        ''' This always returns True and ignores its two optional arguments; a file that cannot be
        ''' read throws from ReadAllLines rather than giving False, as VectorDraw's Open does when
        ''' it fails.
        ''' </summary>
        Public Function Open(ByVal FileName As String, Optional ByVal a As Object = Nothing, Optional ByVal b As Object = Nothing) As Boolean
            Entities.Items.Clear()
            Blocks.Items.Clear()
            FileProperties = Nothing
            Read(FileName, Entities.Items)
            Return True
        End Function

        ''' <summary>{min x, min y, max x, max y} over all the entities.</summary>
        Public Function GetBoundExtends() As Object
            Dim bb() As Double = {0, 0, 0, 0}
            For i As Integer = 0 To Entities.Count - 1
                Dim fb As Double() = Entities(i).GetBoundingBox()
                If i = 0 Then bb = fb
                bb = {Math.Min(bb(0), fb(0)), Math.Min(bb(1), fb(1)), Math.Max(bb(2), fb(2)), Math.Max(bb(3), fb(3))}
            Next
            Return bb
        End Function

        ''' <summary>Reads a drawing file's records; its entities go to target, its blocks to Blocks.</summary>
        Friend Sub Read(ByVal FileName As String, ByVal target As List(Of vdFigure))
            Dim props As New List(Of Object)
            Dim into As List(Of vdFigure) = target
            For Each sLine As String In IO.File.ReadAllLines(FileName)
                Dim f() As String = sLine.Split("|"c)
                Select Case f(0)
                    Case "PROPERTY" : props.Add(f(1)) : props.Add(f(2))
                    Case "LAYER" : Layers.Safe(f(1)).Frozen = f.Length > 2 AndAlso f(2) = "FROZEN"
                    Case "BLOCK"
                        Dim blk As New vdBlock With {.Name = f(1)}
                        Blocks.Items.Add(blk)
                        into = blk.Entities
                    Case "ENDBLOCK" : into = target
                    Case Else
                        Dim fig As vdFigure = ParseFigure(f)
                        If fig Is Nothing Then Continue For
                        For i As Integer = 4 To f.Length - 1
                            Dim iEq As Integer = f(i).IndexOf("="c)
                            If iEq > 0 Then fig.XProperties.Items.Add(New vdXProperty With {.Name = f(i).Substring(0, iEq), .Value = f(i).Substring(iEq + 1)})
                        Next
                        If into Is Entities.Items Then Entities.Append(fig) Else fig.Doc = Me : into.Add(fig)
                End Select
            Next
            If props.Count > 0 And target Is Entities.Items Then FileProperties = props.ToArray()
        End Sub

        Private Shared Function ParseFigure(ByVal f() As String) As vdFigure
            If f.Length < 3 Then Return Nothing
            Dim pts As New List(Of Double())
            For Each sPt As String In f(2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim c() As String = sPt.Split(","c)
                pts.Add({Val(c(0)), Val(c(1)), 0})
            Next
            Dim x() As String = If(f.Length > 3, f(3), "").Split(","c)
            Select Case f(0)
                Case "POLYLINE"
                    ParseFigure = New vdPolyline With {.Flag = CInt(Val(x(0)))}
                    CType(ParseFigure, vdPolyline).Verts.AddRange(pts)
                Case "LINE" : ParseFigure = New vdLine With {.P1 = pts(0), .P2 = pts(1)}
                Case "POINT" : ParseFigure = New vdPoint With {.Position = pts(0)}
                Case "INSERT" : ParseFigure = New vdInsert With {.Position = pts(0), .BlockName = x(0), .Xscale = If(x.Length > 1, Val(x(1)), 1)}
                Case "TEXT"
                    x = f(3).Split({","c}, 5)
                    ParseFigure = New vdText With {.Position = pts(0), .Height = Val(x(0)), .Rotation = Val(x(1)), .HorJustify = CInt(Val(x(2))), .VerJustify = CInt(Val(x(3))), .TextString = x(4)}
                Case "CIRCLE" : ParseFigure = New vdCircle With {.Position = pts(0), .Radius = Val(x(0))}
                Case "ARC"
                    Dim dSweep As Double = Val(x(2)) - Val(x(1))
                    If dSweep <= 0 Then dSweep += 2 * Math.PI
                    ParseFigure = New vdCircle With {.Position = pts(0), .Radius = Val(x(0)), .StartAngle = Val(x(1)), .Sweep = dSweep}
                Case Else : Return Nothing
            End Select
            ParseFigure.LayerName = f(1)
        End Function
    End Class

    Public Class vdUtility
        ''' <summary>The n + 1 points that divide the figure evenly along its length.</summary>
        Public Function geomDivide(ByVal fig As vdFigure, ByVal n As Integer) As Object
            Dim pts(n) As Object
            For k As Integer = 0 To n : pts(k) = fig.PointAt(fig.Length * k / n) : Next
            Return pts
        End Function
    End Class

    Public Class vdCommandAction
        ''' <summary>
        ''' The body is empty, so the view never changes, whereas VectorDraw's Zoom moves and scales
        ''' the control's view.
        ''' </summary>
        Public Sub Zoom(ByVal How As Object, ByVal a As Object, ByVal b As Object)
        End Sub
    End Class

    Public Class vdActions
        ''' <summary>
        ''' This only stores the flag; with nothing drawn, setting it holds back no redraw as it
        ''' would in VectorDraw.
        ''' </summary>
        Public Property DisableRedraw As Boolean
    End Class

End Namespace

Namespace AxVDProLib5

    ''' <summary>The drawing control: it holds one document and draws nothing.</summary>
    Public Class AxVDPro
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Public ReadOnly Property ActiveDocument As New VDProLib5.vdDocument
        Public ReadOnly Property Utility As New VDProLib5.vdUtility
        Public ReadOnly Property CommandAction As New VDProLib5.vdCommandAction
        Public ReadOnly Property Actions As New VDProLib5.vdActions
        ''' <summary>
        ''' This is stored but never read, so no saved control state is restored, unlike AxHost,
        ''' whose OcxState carries an ActiveX control's persisted properties.
        ''' </summary>
        Public Property OcxState As AxHost.State

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
