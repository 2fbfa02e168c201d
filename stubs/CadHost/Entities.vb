' Stand-in for the CAD host's entities (ZwSoft.ZwCAD.DatabaseServices): lines, polylines with
' arcs, block references, raster images and the spatial clip, with real bounds and transforms,
' only the members the plug-in calls. Not the host's library.
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.DatabaseServices.Filters

Namespace ZwSoft.ZwCAD.DatabaseServices

    ''' <summary>What a late-bound call on Entity.ZcadObject reaches.</summary>
    Public Class ZcadEntity
        Public Property Highlighted As Boolean
        Public Sub highlight(flag As Boolean)
            Highlighted = flag
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Visible As Boolean = True
        Public Property ColorIndex As Integer = 256
        Public Property XData As ResultBuffer
        Public ReadOnly Property ZcadObject As Object = New ZcadEntity
        Public Sub SetDatabaseDefaults()
            ' Only the colour is reset to 256 here, while the host's method takes colour, layer,
            ' linetype and the other common properties from the database's current settings.
            ColorIndex = 256
        End Sub
        Friend MustOverride ReadOnly Property DxfName As String
        Public MustOverride Sub TransformBy(m As Matrix3d)
        ''' <summary>World points of what the entity shows: a sampled curve or a picture's corners.</summary>
        Friend MustOverride Function Outline() As List(Of Point3d)
        ''' <summary>World points of the clip boundary, or Nothing when unclipped.</summary>
        Friend Overridable Function ClipOutline() As List(Of Point3d)
            Return Nothing
        End Function
        ''' <summary>Extents of the outline, within the clip boundary's extents when clipped.</summary>
        Public ReadOnly Property Bounds As Extents3d?
            Get
                Dim e As Extents3d? = Extents3d.Around(Outline())
                Dim clip As List(Of Point3d) = ClipOutline()
                If e.HasValue AndAlso clip IsNot Nothing Then
                    Dim c As Extents3d = Extents3d.Around(clip).Value
                    e = New Extents3d(New Point3d(Math.Max(e.Value.MinPoint.X, c.MinPoint.X), Math.Max(e.Value.MinPoint.Y, c.MinPoint.Y), e.Value.MinPoint.Z),
                                      New Point3d(Math.Min(e.Value.MaxPoint.X, c.MaxPoint.X), Math.Min(e.Value.MaxPoint.Y, c.MaxPoint.Y), e.Value.MaxPoint.Z))
                End If
                Return e
            End Get
        End Property
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                If Not Bounds.HasValue Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
                Return Bounds.Value
            End Get
        End Property
        Public Overridable Sub Explode(result As DBObjectCollection)
            Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
        End Sub
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        Public MustOverride ReadOnly Property StartParam As Double
        Public MustOverride ReadOnly Property EndParam As Double
        Public MustOverride Function GetPointAtParameter(param As Double) As Point3d
        Public MustOverride Function GetParameterAtPoint(pt As Point3d) As Double
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return GetPointAtParameter(StartParam)
            End Get
        End Property
        Public ReadOnly Property EndPoint As Point3d
            Get
                Return GetPointAtParameter(EndParam)
            End Get
        End Property
        ''' <summary>Length along the curve, summed over 64 chords a unit of parameter.</summary>
        Public Function GetDistanceAtParameter(param As Double) As Double
            Dim n As Integer = Math.Max(1, CInt(Math.Ceiling((param - StartParam) * 64)))
            Dim d As Double = 0
            For i As Integer = 1 To n
                d += GetPointAtParameter(StartParam + (param - StartParam) * (i - 1) / n).DistanceTo(GetPointAtParameter(StartParam + (param - StartParam) * i / n))
            Next
            Return d
        End Function
        ''' <summary>
        ''' Sixty halvings of the parameter range stand in for the host's direct lookup. A distance
        ''' below zero or beyond the curve's length settles at the start or end parameter here,
        ''' where the host rejects it as invalid input.
        ''' </summary>
        Public Function GetParameterAtDistance(dist As Double) As Double
            Dim lo As Double = StartParam, hi As Double = EndParam
            For i As Integer = 1 To 60
                Dim m As Double = (lo + hi) / 2
                If GetDistanceAtParameter(m) < dist Then lo = m Else hi = m
            Next
            Return (lo + hi) / 2
        End Function
        ''' <summary>The stand-in has no spline geometry: this always throws, as the host does for a curve it can't convert.</summary>
        Public ReadOnly Property Spline As Spline
            Get
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End Get
        End Property
        Friend Overrides Function Outline() As List(Of Point3d)
            Dim pts As New List(Of Point3d)
            Dim n As Integer = Math.Max(1, CInt(Math.Ceiling((EndParam - StartParam) * 16)))
            For i As Integer = 0 To n
                pts.Add(GetPointAtParameter(StartParam + (EndParam - StartParam) * i / n))
            Next
            Return pts
        End Function
    End Class

    ''' <summary>Never made by the stand-in; see Curve.Spline.</summary>
    Public NotInheritable Class Spline
        Private Sub New()
        End Sub
        Public Function ToPolyline() As Polyline
            Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
        End Function
    End Class

    Public Class Line
        Inherits Curve
        Private p1, p2 As Point3d
        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            p1 = startPoint : p2 = endPoint
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "LINE"
        Public Overrides ReadOnly Property StartParam As Double = 0
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return p1.DistanceTo(p2)
            End Get
        End Property
        Public Overrides Function GetPointAtParameter(param As Double) As Point3d
            Return If(EndParam = 0, p1, p1 + p1.GetVectorTo(p2) * (param / EndParam))
        End Function
        Public Overrides Function GetParameterAtPoint(pt As Point3d) As Double
            Return If(EndParam = 0, 0, p1.GetVectorTo(pt).DotProduct(p1.GetVectorTo(p2)) / EndParam)
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            p1 = p1.TransformBy(m) : p2 = p2.TransformBy(m)
        End Sub
    End Class

    ''' <summary>A lightweight polyline in the XY plane; segment i runs over parameters i..i+1.</summary>
    Public Class Polyline
        Inherits Curve
        Private ReadOnly verts As New List(Of Point2d)
        Private ReadOnly bulges As New List(Of Double)
        Public Property Closed As Boolean
        Public Property Elevation As Double
        Public Sub New()
        End Sub
        Public Sub New(vertices As Integer)
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "LWPOLYLINE"
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return verts.Count
            End Get
        End Property
        ''' <summary>
        ''' The start and end widths are dropped here; the host keeps them for each vertex.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            verts.Insert(index, pt) : bulges.Insert(index, bulge)
        End Sub
        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return verts(index)
        End Function
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(verts(index).X, verts(index).Y, Elevation)
        End Function
        Public Function GetBulgeAt(index As Integer) As Double
            Return bulges(index)
        End Function
        Private ReadOnly Property Segments As Integer
            Get
                Return If(verts.Count < 2, 0, If(Closed, verts.Count, verts.Count - 1))
            End Get
        End Property
        Public Function GetSegmentType(index As Integer) As SegmentType
            If index >= Segments Then Return If(verts.Count = 1, SegmentType.Point, SegmentType.Empty)
            If verts(index) = verts((index + 1) Mod verts.Count) Then Return SegmentType.Coincident
            Return If(bulges(index) <> 0, SegmentType.Arc, SegmentType.Line)
        End Function
        Public ReadOnly Property IsOnlyLines As Boolean
            Get
                For i As Integer = 0 To Segments - 1
                    If GetSegmentType(i) = SegmentType.Arc Then Return False
                Next
                Return True
            End Get
        End Property
        ''' <summary>Centre, radius, start angle and signed sweep of arc segment index.</summary>
        Private Sub ArcOf(index As Integer, ByRef center As Point2d, ByRef radius As Double, ByRef startAng As Double, ByRef sweep As Double)
            Dim a As Point2d = verts(index), b As Point2d = verts((index + 1) Mod verts.Count), k As Double = bulges(index)
            Dim d As Vector2d = a.GetVectorTo(b)
            Dim s As Double = (1 - k * k) / (4 * k)
            center = New Point2d((a.X + b.X) / 2 - s * d.Y, (a.Y + b.Y) / 2 + s * d.X)
            radius = center.GetDistanceTo(a)
            startAng = Math.Atan2(a.Y - center.Y, a.X - center.X)
            sweep = 4 * Math.Atan(k)
        End Sub
        Public Function GetArcSegment2dAt(index As Integer) As CircularArc2d
            If GetSegmentType(index) <> SegmentType.Arc Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
            Dim c As Point2d, r, a, sw As Double
            ArcOf(index, c, r, a, sw)
            Return New CircularArc2d(c, r, 0, Math.Abs(sw), c.GetVectorTo(verts(index)), sw < 0)
        End Function
        Public Overrides ReadOnly Property StartParam As Double = 0
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return Segments
            End Get
        End Property
        Public Overrides Function GetPointAtParameter(param As Double) As Point3d
            If Segments = 0 Then Return GetPoint3dAt(0)
            Dim i As Integer = Math.Max(0, Math.Min(CInt(Math.Floor(param)), Segments - 1))
            Dim f As Double = param - i
            Dim a As Point2d = verts(i), b As Point2d = verts((i + 1) Mod verts.Count)
            If GetSegmentType(i) <> SegmentType.Arc Then Return New Point3d(a.X + (b.X - a.X) * f, a.Y + (b.Y - a.Y) * f, Elevation)
            Dim c As Point2d, r, st, sw As Double
            ArcOf(i, c, r, st, sw)
            Return New Point3d(c.X + r * Math.Cos(st + sw * f), c.Y + r * Math.Sin(st + sw * f), Elevation)
        End Function
        ''' <summary>The parameter of a point on the polyline; a point off it throws InvalidInput.</summary>
        Public Overrides Function GetParameterAtPoint(pt As Point3d) As Double
            Dim p As New Point2d(pt.X, pt.Y)
            For i As Integer = 0 To verts.Count - 1
                If verts(i) = p Then Return i
            Next
            For i As Integer = 0 To Segments - 1
                Dim f As Double
                If GetSegmentType(i) = SegmentType.Arc Then
                    Dim c As Point2d, r, st, sw As Double
                    ArcOf(i, c, r, st, sw)
                    Dim a As Double = (Math.Atan2(p.Y - c.Y, p.X - c.X) - st) * Math.Sign(sw)
                    f = (a - 2 * Math.PI * Math.Floor(a / (2 * Math.PI))) / Math.Abs(sw)
                Else
                    Dim d As Vector2d = verts(i).GetVectorTo(verts((i + 1) Mod verts.Count))
                    f = ((p.X - verts(i).X) * d.X + (p.Y - verts(i).Y) * d.Y) / (d.X * d.X + d.Y * d.Y)
                End If
                If f >= 0 AndAlso f <= 1 AndAlso GetPointAtParameter(i + f).DistanceTo(pt) < 0.000001 Then Return i + f
            Next
            Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
        End Function
        ''' <summary>
        ''' The polyline has no Normal in this stub. A transform that tilts it out of the XY plane
        ''' projects each vertex onto world XY, whereas the host keeps the vertices in the
        ''' polyline's own plane and turns its Normal.
        ''' </summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim mirrored As Boolean = Vector3d.XAxis.TransformBy(m).CrossProduct(Vector3d.YAxis.TransformBy(m)).Z < 0
            For i As Integer = 0 To verts.Count - 1
                Dim p As Point3d = GetPoint3dAt(i).TransformBy(m)
                verts(i) = New Point2d(p.X, p.Y)
                If mirrored Then bulges(i) = -bulges(i)
            Next
            Elevation = New Point3d(0, 0, Elevation).TransformBy(m).Z
        End Sub
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public Property Rotation As Double
        Public ReadOnly Property BlockTableRecord As ObjectId
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position : Me.BlockTableRecord = blockTableRecord
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "INSERT"
        Private ReadOnly Property Definition As BlockTableRecord
            Get
                Return DirectCast(BlockTableRecord.Obj, BlockTableRecord)
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property
        ''' <summary>From the definition's coordinates to the world: base point, scale, rotation, position.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim scale As New Matrix3d(New Double(,) {{ScaleFactors.X, 0, 0, 0}, {0, ScaleFactors.Y, 0, 0}, {0, 0, ScaleFactors.Z, 0}, {0, 0, 0, 1}})
                Return Matrix3d.Displacement(Point3d.Origin.GetVectorTo(Position)) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin) *
                    scale * Matrix3d.Displacement(Definition.Origin.GetVectorTo(Point3d.Origin))
            End Get
        End Property
        ''' <summary>
        ''' The new scale factors are lengths of the transformed axes, so they always come out
        ''' positive. A mirroring transform gives no negative factor here, unlike the host, where
        ''' the mirror shows as a negative scale.
        ''' </summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim x As Vector3d = New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(m)
            Dim y As Vector3d = New Vector3d(-Math.Sin(Rotation), Math.Cos(Rotation), 0).TransformBy(m)
            ScaleFactors = New Scale3d(ScaleFactors.X * x.Length, ScaleFactors.Y * y.Length, ScaleFactors.Z * Vector3d.ZAxis.TransformBy(m).Length)
            Rotation = New Vector2d(x.X, x.Y).Angle
            Position = Position.TransformBy(m)
        End Sub
        Public Overrides Sub Explode(result As DBObjectCollection)
            For Each defId In Definition
                Dim e As Entity = DirectCast(defId.Obj.Clone(), Entity)
                e.TransformBy(BlockTransform)
                result.Add(e)
            Next
        End Sub
        Friend Overrides Function Outline() As List(Of Point3d)
            Dim parts As New DBObjectCollection
            Explode(parts)
            Return parts.SelectMany(Function(e) DirectCast(e, Entity).Outline()).ToList()
        End Function
        ''' <summary>The polygon of the SPATIAL filter in ACAD_FILTER of the extension dictionary.</summary>
        Friend Overrides Function ClipOutline() As List(Of Point3d)
            If ExtensionDictionary.IsNull Then Return Nothing
            Dim ext = DirectCast(ExtensionDictionary.Obj, DBDictionary)
            If Not ext.Contains("ACAD_FILTER") Then Return Nothing
            Dim filters = DirectCast(ext.GetAt("ACAD_FILTER").Obj, DBDictionary)
            If Not filters.Contains("SPATIAL") Then Return Nothing
            Dim def As SpatialFilterDefinition = DirectCast(filters.GetAt("SPATIAL").Obj, SpatialFilter).Definition
            If def Is Nothing OrElse Not def.Enabled Then Return Nothing
            Return def.GetPoints().Select(Function(p) New Point3d(p.X, p.Y, def.Elevation).TransformBy(BlockTransform)).ToList()
        End Function
    End Class

    Public Class RasterImageDef
        Inherits DBObject
        Public Property SourceFileName As String
        Public ReadOnly Property Size As Vector2d
        Public ReadOnly Property ResolutionMMPerPixel As Vector2d
        ''' <summary>Reads the picture's size and resolution; a file that can't be read throws.</summary>
        Public Sub Load()
            Try
                Using img = System.Drawing.Image.FromFile(SourceFileName)
                    _Size = New Vector2d(img.Width, img.Height)
                    _ResolutionMMPerPixel = New Vector2d(25.4 / img.HorizontalResolution, 25.4 / img.VerticalResolution)
                End Using
            Catch ex As System.Exception
                Throw New Runtime.Exception(Runtime.ErrorStatus.FileNotFound)
            End Try
        End Sub
        Public Shared Function GetImageDictionary(db As Database) As ObjectId
            Dim nod = DirectCast(db.NamedObjectsDictionaryId.Obj, DBDictionary)
            Return If(nod.Contains("ACAD_IMAGE_DICT"), nod.GetAt("ACAD_IMAGE_DICT"), ObjectId.Null)
        End Function
        Public Shared Function CreateImageDictionary(db As Database) As ObjectId
            Return DirectCast(db.NamedObjectsDictionaryId.Obj, DBDictionary).SetAt("ACAD_IMAGE_DICT", New DBDictionary)
        End Function
    End Class

    ''' <summary>A picture on the plane of Orientation: U spans its width, V its height.</summary>
    Public Class RasterImage
        Inherits Entity
        Private ReadOnly clip As New List(Of Point2d)
        Public Property ImageDefId As ObjectId
        Public Property Orientation As New CoordinateSystem3d(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis)
        Public Property IsClipped As Boolean
        Friend Overrides ReadOnly Property DxfName As String = "IMAGE"
        Private ReadOnly Property Size As Vector2d
            Get
                Return DirectCast(ImageDefId.Obj, RasterImageDef).Size
            End Get
        End Property
        Public ReadOnly Property ImageWidth As Integer
            Get
                Return CInt(Size.X)
            End Get
        End Property
        Public ReadOnly Property ImageHeight As Integer
            Get
                Return CInt(Size.Y)
            End Get
        End Property
        ''' <summary>The angle of U; setting it turns the picture about Orientation's origin.</summary>
        Public Property Rotation As Double
            Get
                Return New Vector2d(Orientation.Xaxis.X, Orientation.Xaxis.Y).Angle
            End Get
            Set(value As Double)
                Dim r As Matrix3d = Matrix3d.Rotation(value - Rotation, Vector3d.ZAxis, Orientation.Origin)
                Orientation = New CoordinateSystem3d(Orientation.Origin, Orientation.Xaxis.TransformBy(r), Orientation.Yaxis.TransformBy(r))
            End Set
        End Property
        ''' <summary>Pixel (0,0) is the top left corner, y runs down.</summary>
        Public ReadOnly Property PixelToModelTransform As Matrix3d
            Get
                Dim u As Vector3d = Orientation.Xaxis / Size.X, v As Vector3d = Orientation.Yaxis / Size.Y, o As Point3d = Orientation.Origin + Orientation.Yaxis
                Return New Matrix3d(New Double(,) {{u.X, -v.X, 0, o.X}, {u.Y, -v.Y, 0, o.Y}, {u.Z, -v.Z, 1, o.Z}, {0, 0, 0, 1}})
            End Get
        End Property
        ''' <summary>The clip polygon in pixels; it shows once IsClipped is set.</summary>
        Public Sub SetClipBoundary(type As ClipBoundaryType, points As Point2dCollection)
            clip.Clear()
            clip.AddRange(points)
        End Sub
        Public Overrides Sub TransformBy(m As Matrix3d)
            Orientation = New CoordinateSystem3d(Orientation.Origin.TransformBy(m), Orientation.Xaxis.TransformBy(m), Orientation.Yaxis.TransformBy(m))
        End Sub
        Friend Overrides Function Outline() As List(Of Point3d)
            Dim o As Point3d = Orientation.Origin
            Return New List(Of Point3d) From {o, o + Orientation.Xaxis, o + Orientation.Xaxis + Orientation.Yaxis, o + Orientation.Yaxis}
        End Function
        Friend Overrides Function ClipOutline() As List(Of Point3d)
            If Not IsClipped OrElse clip.Count = 0 Then Return Nothing
            Return clip.Select(Function(p) New Point3d(p.X, p.Y, 0).TransformBy(PixelToModelTransform)).ToList()
        End Function
    End Class

End Namespace

Namespace ZwSoft.ZwCAD.DatabaseServices.Filters

    Public Class SpatialFilterDefinition
        Private ReadOnly points As Point2dCollection
        Public ReadOnly Property Normal As Vector3d
        Public ReadOnly Property Elevation As Double
        Public ReadOnly Property FrontClip As Double
        Public ReadOnly Property BackClip As Double
        Public ReadOnly Property Enabled As Boolean
        ''' <summary>points are in the reference's own (block definition) coordinates.</summary>
        Public Sub New(points As Point2dCollection, normal As Vector3d, elevation As Double, frontClip As Double, backClip As Double, enabled As Boolean)
            Me.points = points : Me.Normal = normal : Me.Elevation = elevation
            Me.FrontClip = frontClip : Me.BackClip = backClip : Me.Enabled = enabled
        End Sub
        Public Function GetPoints() As Point2dCollection
            Return points
        End Function
    End Class

    ''' <summary>The spatial clip of a block or xref reference.</summary>
    Public Class SpatialFilter
        Inherits DBObject
        Public Property Definition As SpatialFilterDefinition
    End Class

End Namespace
