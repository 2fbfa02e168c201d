' Stand-in for the CAD host's geometry API (ZwSoft.ZwCAD.Geometry): plain points, vectors and
' matrices with real math, only the members the plug-in calls. Not the host's library.
Namespace ZwSoft.ZwCAD.Geometry

    Public Structure Point2d
        Public ReadOnly X As Double, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Shared ReadOnly Property Origin As Point2d
            Get
                Return New Point2d(0, 0)
            End Get
        End Property
        Public Function GetVectorTo(p As Point2d) As Vector2d
            Return New Vector2d(p.X - X, p.Y - Y)
        End Function
        Public Function GetDistanceTo(p As Point2d) As Double
            Return GetVectorTo(p).Length
        End Function
        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            Return a.GetDistanceTo(b) <= Tol.EqualPoint
        End Operator
        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a = b
        End Operator
        Public Shared Operator +(a As Point2d, v As Vector2d) As Point2d
            Return New Point2d(a.X + v.X, a.Y + v.Y)
        End Operator
        Public Shared Operator -(a As Point2d, b As Point2d) As Vector2d
            Return b.GetVectorTo(a)
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format("({0},{1})", X, Y)
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(X, Y, Z, 1)
        End Function
        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p.X - X, p.Y - Y, p.Z - Z)
        End Function
        Public Function DistanceTo(p As Point3d) As Double
            Return GetVectorTo(p).Length
        End Function
        ''' <summary>Drops Z; only the XY plane is supported.</summary>
        Public Function Convert2d(pl As Plane) As Point2d
            ' The plane argument is ignored here, unlike the host's Convert2d, which gives the
            ' point's coordinates in that plane's own system; the two agree only for the XY plane
            ' through the origin.
            Return New Point2d(X, Y)
        End Function
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.DistanceTo(b) <= Tol.EqualPoint
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Shared Operator +(a As Point3d, v As Vector3d) As Point3d
            Return New Point3d(a.X + v.X, a.Y + v.Y, a.Z + v.Z)
        End Operator
        Public Shared Operator -(a As Point3d, v As Vector3d) As Point3d
            Return New Point3d(a.X - v.X, a.Y - v.Y, a.Z - v.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return b.GetVectorTo(a)
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format("({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector2d
        Public ReadOnly X As Double, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y)
            End Get
        End Property
        ''' <summary>Angle from +X, counter-clockwise, in 0..2pi.</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim a As Double = Math.Atan2(Y, X)
                Return If(a < 0, a + 2 * Math.PI, a)
            End Get
        End Property
        ''' <summary>Unsigned angle between the two vectors, in 0..pi.</summary>
        Public Function GetAngleTo(v As Vector2d) As Double
            Return Math.Abs(Math.Atan2(X * v.Y - Y * v.X, X * v.X + Y * v.Y))
        End Function
        Public Shared Operator *(v As Vector2d, d As Double) As Vector2d
            Return New Vector2d(v.X * d, v.Y * d)
        End Operator
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        Public Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Public Function GetNormal() As Vector3d
            Return Me / Length
        End Function
        ''' <summary>Applies the matrix without its translation.</summary>
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Dim p As Point3d = m.Apply(X, Y, Z, 0)
            Return New Vector3d(p.X, p.Y, p.Z)
        End Function
        Public Shared Operator *(v As Vector3d, d As Double) As Vector3d
            Return New Vector3d(v.X * d, v.Y * d, v.Z * d)
        End Operator
        Public Shared Operator *(d As Double, v As Vector3d) As Vector3d
            Return v * d
        End Operator
        Public Shared Operator /(v As Vector3d, d As Double) As Vector3d
            Return New Vector3d(v.X / d, v.Y / d, v.Z / d)
        End Operator
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return a * -1
        End Operator
    End Structure

    ''' <summary>A 4x4 affine matrix acting on column vectors; Nothing is the identity.</summary>
    Public Structure Matrix3d
        Private ReadOnly m As Double(,)
        Public Sub New(values As Double(,))
            m = values
        End Sub
        Default Public ReadOnly Property Item(r As Integer, c As Integer) As Double
            Get
                If m Is Nothing Then Return If(r = c, 1.0, 0.0)
                Return m(r, c)
            End Get
        End Property
        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(Nothing)
            End Get
        End Property
        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Point3d
            Return New Point3d(Me(0, 0) * x + Me(0, 1) * y + Me(0, 2) * z + Me(0, 3) * w,
                               Me(1, 0) * x + Me(1, 1) * y + Me(1, 2) * z + Me(1, 3) * w,
                               Me(2, 0) * x + Me(2, 1) * y + Me(2, 2) * z + Me(2, 3) * w)
        End Function
        ''' <summary>The matrix whose columns are the axes and the origin.</summary>
        Private Shared Function FromAxes(o As Point3d, x As Vector3d, y As Vector3d, z As Vector3d) As Matrix3d
            Return New Matrix3d(New Double(,) {{x.X, y.X, z.X, o.X}, {x.Y, y.Y, z.Y, o.Y}, {x.Z, y.Z, z.Z, o.Z}, {0, 0, 0, 1}})
        End Function
        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return FromAxes(New Point3d(v.X, v.Y, v.Z), Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis)
        End Function
        Public Shared Function Scaling(s As Double, center As Point3d) As Matrix3d
            Dim c As Vector3d = Point3d.Origin.GetVectorTo(center)
            Return Displacement(c) * FromAxes(Point3d.Origin, Vector3d.XAxis * s, Vector3d.YAxis * s, Vector3d.ZAxis * s) * Displacement(-c)
        End Function
        ''' <summary>Turns by angle radians about the axis through center (right-hand rule).</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u As Vector3d = axis.GetNormal()
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim r As New Matrix3d(New Double(,) {
                {t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0},
                {t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0},
                {t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0},
                {0, 0, 0, 1}})
            Dim cv As Vector3d = Point3d.Origin.GetVectorTo(center)
            Return Displacement(cv) * r * Displacement(-cv)
        End Function
        ''' <summary>Maps the first coordinate system onto the second.</summary>
        Public Shared Function AlignCoordinateSystem(fromOrigin As Point3d, fromX As Vector3d, fromY As Vector3d, fromZ As Vector3d,
                                                     toOrigin As Point3d, toX As Vector3d, toY As Vector3d, toZ As Vector3d) As Matrix3d
            Return FromAxes(toOrigin, toX, toY, toZ) * FromAxes(fromOrigin, fromX, fromY, fromZ).Inverse()
        End Function
        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(Point3d.Origin.TransformBy(Me), Vector3d.XAxis.TransformBy(Me), Vector3d.YAxis.TransformBy(Me))
            End Get
        End Property
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim r(3, 3) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        r(i, j) += a(i, k) * b(k, j)
                    Next
                Next
            Next
            Return New Matrix3d(r)
        End Operator
        ''' <summary>Gauss-Jordan inverse; a singular matrix throws the host's InvalidInput.</summary>
        Public Function Inverse() As Matrix3d
            Dim a(3, 7) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    a(i, j) = Me(i, j)
                Next
                a(i, i + 4) = 1
            Next
            For c As Integer = 0 To 3
                Dim p As Integer = c
                For r As Integer = c + 1 To 3
                    If Math.Abs(a(r, c)) > Math.Abs(a(p, c)) Then p = r
                Next
                If Math.Abs(a(p, c)) < 1.0E-300 Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
                For j As Integer = 0 To 7
                    Dim t As Double = a(c, j) : a(c, j) = a(p, j) : a(p, j) = t
                Next
                Dim d As Double = a(c, c)
                For j As Integer = 0 To 7
                    a(c, j) /= d
                Next
                For r As Integer = 0 To 3
                    If r <> c AndAlso a(r, c) <> 0 Then
                        Dim f As Double = a(r, c)
                        For j As Integer = 0 To 7
                            a(r, j) -= f * a(c, j)
                        Next
                    End If
                Next
            Next
            Dim inv(3, 3) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    inv(i, j) = a(i, j + 4)
                Next
            Next
            Return New Matrix3d(inv)
        End Function
    End Structure

    Public Structure CoordinateSystem3d
        Public ReadOnly Origin As Point3d, Xaxis As Vector3d, Yaxis As Vector3d
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.Origin = origin : Me.Xaxis = xAxis : Me.Yaxis = yAxis
        End Sub
        Public ReadOnly Property Zaxis As Vector3d
            Get
                Return Xaxis.CrossProduct(Yaxis)
            End Get
        End Property
    End Structure

    ''' <summary>Only the XY plane through the origin is supported.</summary>
    Public Class Plane
    End Class

    Public Structure Scale3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure Extents3d
        Public MinPoint As Point3d, MaxPoint As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min : MaxPoint = max
        End Sub
        Friend Shared Function Around(pts As IEnumerable(Of Point3d)) As Extents3d?
            Dim e As Extents3d? = Nothing
            For Each p As Point3d In pts
                If e.HasValue Then
                    e = New Extents3d(New Point3d(Math.Min(e.Value.MinPoint.X, p.X), Math.Min(e.Value.MinPoint.Y, p.Y), Math.Min(e.Value.MinPoint.Z, p.Z)),
                                      New Point3d(Math.Max(e.Value.MaxPoint.X, p.X), Math.Max(e.Value.MaxPoint.Y, p.Y), Math.Max(e.Value.MaxPoint.Z, p.Z)))
                Else
                    e = New Extents3d(p, p)
                End If
            Next
            Return e
        End Function
        Public Shared Operator =(a As Extents3d, b As Extents3d) As Boolean
            Return a.MinPoint = b.MinPoint AndAlso a.MaxPoint = b.MaxPoint
        End Operator
        Public Shared Operator <>(a As Extents3d, b As Extents3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    ''' <summary>An arc of a polyline: StartAngle is 0 at the reference vector, EndAngle the sweep.</summary>
    Public Class CircularArc2d
        Public ReadOnly Property Center As Point2d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property StartAngle As Double
        Public ReadOnly Property EndAngle As Double
        Public ReadOnly Property ReferenceVector As Vector2d
        Public ReadOnly Property IsClockWise As Boolean
        Public Sub New(center As Point2d, radius As Double, startAngle As Double, endAngle As Double, referenceVector As Vector2d, isClockWise As Boolean)
            Me.Center = center : Me.Radius = radius : Me.StartAngle = startAngle : Me.EndAngle = endAngle
            Me.ReferenceVector = referenceVector : Me.IsClockWise = isClockWise
        End Sub
    End Class

    Public Class Point3dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point3d)
    End Class

    Public Class Point2dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point2d)
    End Class

    Friend Module Tol
        Public Const EqualPoint As Double = 0.000000001
    End Module

End Namespace
