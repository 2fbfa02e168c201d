' Stand-in for the CAD host's editor (ZwSoft.ZwCAD.EditorInput): it reads typed answers line by
' line from Console.In like the host's command line, and writes prompts and messages to
' Console.Out. A point is typed "x,y" or "x,y,z" in the current UCS, an angle in degrees; an
' empty line is Enter, and "*Cancel*" or the end of input is Cancel. Jigs get the typed answer
' as the host would feed the cursor, in World coordinates. Not the host's library.
Imports System.Globalization
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.GraphicsInterface

Namespace ZwSoft.ZwCAD.EditorInput

    Public Enum PromptStatus
        None = 5000
        OK = 5100
        [Error] = -5001
        Cancel = -5002
    End Enum

    Public Class PromptOptions
        Public Property Message As String
        Public Property AllowNone As Boolean
        Public Property AppendKeywordsToMessage As Boolean
        Public ReadOnly Property Keywords As New KeywordCollection
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptKeywordOptions
        Inherits PromptOptions
        Public Property AllowArbitraryInput As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptDoubleOptions
        Inherits PromptOptions
        Public Property DefaultValue As Double
        Public Property UseDefaultValue As Boolean
        Public Property AllowZero As Boolean = True
        Public Property AllowNegative As Boolean = True
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptAngleOptions
        Inherits PromptDoubleOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class Keyword
        Public Property GlobalName As String
        Public Property LocalName As String
        Public Property DisplayName As String
    End Class

    Public Class KeywordCollection
        Inherits System.Collections.ObjectModel.Collection(Of Keyword)
        Public Property [Default] As String
        Public Overloads Sub Add(globalName As String, localName As String, displayName As String)
            Add(New Keyword With {.GlobalName = globalName, .LocalName = localName, .DisplayName = displayName})
        End Sub
    End Class

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
        Friend Sub New(status As PromptStatus, text As String)
            Me.Status = status : StringResult = text
        End Sub
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public ReadOnly Property Value As Point3d
        Friend Sub New(status As PromptStatus, value As Point3d)
            MyBase.New(status, "")
            Me.Value = value
        End Sub
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult
        Public ReadOnly Property Value As Double
        Friend Sub New(status As PromptStatus, value As Double)
            MyBase.New(status, "")
            Me.Value = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()
        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub
        Public Function GetObjectIds() As ObjectId()
            Return ids
        End Function
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            MyBase.New(status, "")
            Me.Value = value
        End Sub
    End Class

    Public Class SelectionFilter
        Private ReadOnly values As TypedValue()
        Public Sub New(values As TypedValue())
            Me.values = values
        End Sub
        Public Function GetFilter() As TypedValue()
            Return values
        End Function
    End Class

    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    Public Class JigPromptPointOptions
        Inherits PromptOptions
        Public Property BasePoint As Point3d
        Public Property UseBasePoint As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>BasePoint is World; a typed point gives its distance from it.</summary>
    Public Class JigPromptDistanceOptions
        Inherits JigPromptPointOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>BasePoint is World; a typed point gives the angle from it.</summary>
    Public Class JigPromptAngleOptions
        Inherits JigPromptPointOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>What a jig's Sampler asks through; the answers are typed.</summary>
    Public Class JigPrompts
        Private ReadOnly ed As Editor
        Friend Status As PromptStatus = PromptStatus.OK
        Friend Sub New(ed As Editor)
            Me.ed = ed
        End Sub
        Public Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            Dim v As Object = Nothing
            Status = ed.Ask(options.Message, False, AddressOf Editor.ParsePoint, v)
            Return New PromptPointResult(Status, If(v Is Nothing, Point3d.Origin, ed.ToWorld(CType(v, Point3d))))
        End Function
        Public Function AcquireDistance(options As JigPromptDistanceOptions) As PromptDoubleResult
            Dim v As Object = Nothing
            Status = ed.Ask(options.Message, False, AddressOf Editor.ParseNumberOrPoint, v)
            If TypeOf v Is Point3d Then v = options.BasePoint.DistanceTo(ed.ToWorld(CType(v, Point3d)))
            Return New PromptDoubleResult(Status, If(v Is Nothing, 0, CDbl(v)))
        End Function
        Public Function AcquireAngle(options As JigPromptAngleOptions) As PromptDoubleResult
            Dim v As Object = Nothing
            Status = ed.Ask(options.Message, False, AddressOf Editor.ParseNumberOrPoint, v)
            If TypeOf v Is Point3d Then
                Dim w As Point3d = ed.ToWorld(CType(v, Point3d))
                v = New Vector2d(w.X - options.BasePoint.X, w.Y - options.BasePoint.Y).Angle
            ElseIf v IsNot Nothing Then
                v = CDbl(v) * Math.PI / 180
            End If
            Return New PromptDoubleResult(Status, If(v Is Nothing, 0, CDbl(v)))
        End Function
    End Class

    Public MustInherit Class Jig
        Protected Friend MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
    End Class

    Public MustInherit Class EntityJig
        Inherits Jig
        Public ReadOnly Property Entity As Entity
        Protected Sub New(entity As Entity)
            Me.Entity = entity
        End Sub
        Protected Friend MustOverride Function Update() As Boolean
    End Class

    Public MustInherit Class DrawJig
        Inherits Jig
        Protected Friend MustOverride Function WorldDraw(draw As WorldDraw) As Boolean
    End Class

    Public Class Editor
        Private ReadOnly doc As ApplicationServices.Document
        Private ucs As Matrix3d = Matrix3d.Identity
        Friend Sub New(doc As ApplicationServices.Document)
            Me.doc = doc
        End Sub

        ''' <summary>Setting it also sets the database's UCSORG, UCSXDIR and UCSYDIR.</summary>
        Public Property CurrentUserCoordinateSystem As Matrix3d
            Get
                Return ucs
            End Get
            Set(value As Matrix3d)
                ucs = value
                doc.Database.Ucsorg = Point3d.Origin.TransformBy(value)
                doc.Database.Ucsxdir = Vector3d.XAxis.TransformBy(value)
                doc.Database.Ucsydir = Vector3d.YAxis.TransformBy(value)
            End Set
        End Property
        Friend Function ToWorld(p As Point3d) As Point3d
            Return p.TransformBy(ucs)
        End Function

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Out.Write(If(parameter.Length > 0, String.Format(message, parameter), message))
        End Sub

        Friend Shared Function ParsePoint(s As String) As Object
            Dim n = s.Split(","c)
            Dim v(2) As Double
            If n.Length < 2 OrElse n.Length > 3 Then Return Nothing
            For i As Integer = 0 To n.Length - 1
                If Not Double.TryParse(n(i), NumberStyles.Float, CultureInfo.InvariantCulture, v(i)) Then Return Nothing
            Next
            Return New Point3d(v(0), v(1), v(2))
        End Function
        Private Shared Function ParseNumber(s As String) As Object
            Dim d As Double
            Return If(Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d), CObj(d), Nothing)
        End Function
        Friend Shared Function ParseNumberOrPoint(s As String) As Object
            Return If(ParseNumber(s), ParsePoint(s))
        End Function

        ''' <summary>Prompts until parse takes the typed line; an empty line is None only when allowNone.</summary>
        Friend Function Ask(message As String, allowNone As Boolean, parse As Func(Of String, Object), ByRef value As Object) As PromptStatus
            Do
                Console.Out.Write(message)
                Dim s As String = Console.In.ReadLine()
                If s Is Nothing OrElse s.Trim() = "*Cancel*" Then
                    Console.Out.WriteLine("*Cancel*")
                    Return PromptStatus.Cancel
                End If
                s = s.Trim()
                If s = "" AndAlso allowNone Then Return PromptStatus.None
                If s <> "" Then value = parse(s)
                If value IsNot Nothing Then Return PromptStatus.OK
                Console.Out.WriteLine("Invalid input.")
            Loop
        End Function

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Dim v As Object = Nothing
            ' Keywords in the options are ignored here, so typed keyword text is treated as
            ' invalid and asked again. The host's GetPoint accepts keywords and answers with a
            ' keyword status.
            Dim st As PromptStatus = Ask(options.Message, options.AllowNone, AddressOf ParsePoint, v)
            Return New PromptPointResult(st, If(v Is Nothing, Point3d.Origin, CType(v, Point3d)))
        End Function

        ''' <summary>Enter gives the default keyword when there is one.</summary>
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Dim kws = options.Keywords
            ' The keyword list is always appended to the prompt, whatever AppendKeywordsToMessage
            ' says. AllowArbitraryInput is also ignored, so text that matches no keyword is
            ' refused and asked again, while the host passes it back to the caller.
            Dim msg As String = options.Message & " [" & String.Join("/", kws.Select(Function(k) k.DisplayName)) & "]" & If(String.IsNullOrEmpty(kws.Default), "", " <" & kws.Default & ">") & ": "
            Dim v As Object = Nothing
            Dim st As PromptStatus = Ask(msg, options.AllowNone OrElse Not String.IsNullOrEmpty(kws.Default),
                Function(s) kws.Where(Function(k) {k.GlobalName, k.LocalName, k.DisplayName}.Any(Function(n) n.StartsWith(s, StringComparison.OrdinalIgnoreCase))).Select(Function(k) k.GlobalName).FirstOrDefault(), v)
            If st = PromptStatus.None AndAlso Not String.IsNullOrEmpty(kws.Default) Then Return New PromptResult(PromptStatus.OK, kws.Default)
            Return New PromptResult(st, If(CStr(v), ""))
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Return GetNumber(options, 1)
        End Function

        ''' <summary>The angle is typed in degrees and returned in radians.</summary>
        Public Function GetAngle(options As PromptAngleOptions) As PromptDoubleResult
            Return GetNumber(options, Math.PI / 180)
        End Function

        Private Function GetNumber(options As PromptDoubleOptions, unit As Double) As PromptDoubleResult
            Dim v As Object = Nothing
            Dim st As PromptStatus = Ask(options.Message, options.AllowNone OrElse options.UseDefaultValue,
                Function(s)
                    Dim d As Object = ParseNumber(s)
                    If d Is Nothing OrElse (Not options.AllowZero AndAlso CDbl(d) = 0) OrElse (Not options.AllowNegative AndAlso CDbl(d) < 0) Then Return Nothing
                    Return d
                End Function, v)
            If st = PromptStatus.None AndAlso options.UseDefaultValue Then Return New PromptDoubleResult(PromptStatus.OK, options.DefaultValue)
            Return New PromptDoubleResult(st, If(v Is Nothing, 0, CDbl(v) * unit))
        End Function

        ''' <summary>Feeds one typed answer to the jig's Sampler, then lets it update or draw.</summary>
        Public Function Drag(jig As Jig) As PromptResult
            ' A single Sampler call decides the result, and its typed answer is final, whereas the
            ' host keeps sampling as the cursor moves until a pick. NoChange is treated like OK
            ' here.
            Dim prompts As New JigPrompts(Me)
            Dim st As SamplerStatus = jig.Sampler(prompts)
            If prompts.Status <> PromptStatus.OK OrElse st = SamplerStatus.Cancel Then Return New PromptResult(PromptStatus.Cancel, "")
            If TypeOf jig Is EntityJig Then DirectCast(jig, EntityJig).Update() Else DirectCast(jig, DrawJig).WorldDraw(New WorldDraw)
            Return New PromptResult(PromptStatus.OK, "")
        End Function

        Private ReadOnly Property SpaceEntities As IEnumerable(Of Entity)
            Get
                Dim space = DirectCast(doc.Database.CurrentSpaceId.Obj, BlockTableRecord)
                Return space.Select(Function(id) DirectCast(id.Obj, Entity))
            End Get
        End Property

        Private Shared Function Inside(poly As List(Of Point3d), x As Double, y As Double) As Boolean
            Dim c As Boolean = False
            For i As Integer = 0 To poly.Count - 1
                Dim a As Point3d = poly(i), b As Point3d = poly((i + 1) Mod poly.Count)
                If (a.Y > y) <> (b.Y > y) AndAlso x < a.X + (y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then c = Not c
            Next
            Return c
        End Function

        ''' <summary>The smallest closed polyline of the current space around the point, as a new entity.</summary>
        Public Function TraceBoundary(seedPoint As Point3d, detectIslands As Boolean) As DBObjectCollection
            ' detectIslands is ignored here, and only existing closed polylines are candidates,
            ' compared by the absolute shoelace area of their outlines. The host instead builds a
            ' new boundary from whatever geometry encloses the point. A seed inside no closed
            ' polyline gives an empty collection.
            Dim result As New DBObjectCollection
            Dim best As Polyline = Nothing, bestArea As Double = Double.MaxValue
            For Each pl In SpaceEntities.OfType(Of Polyline)()
                If Not (pl.Closed OrElse (pl.NumberOfVertices > 2 AndAlso pl.StartPoint = pl.EndPoint)) Then Continue For
                Dim pts = pl.Outline()
                If Not Inside(pts, seedPoint.X, seedPoint.Y) Then Continue For
                Dim area As Double = 0
                For i As Integer = 0 To pts.Count - 1
                    area += pts(i).X * pts((i + 1) Mod pts.Count).Y - pts((i + 1) Mod pts.Count).X * pts(i).Y
                Next
                If Math.Abs(area) < bestArea Then best = pl : bestArea = Math.Abs(area)
            Next
            If best IsNot Nothing Then result.Add(DirectCast(best.Clone(), DBObject))
            Return result
        End Function

        ''' <summary>Entities of the current space whose extents cross or lie in the polygon (UCS points), kept by the filter's start names.</summary>
        Public Function SelectCrossingPolygon(polygon As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            ' Each entity is tested by its extents rectangle, so an entity whose box crosses the
            ' polygon is selected even where its own geometry stays outside. The host tests the
            ' geometry itself and only what is on screen. Only the filter's DxfCode.Start entries
            ' are used here.
            Dim poly = polygon.Select(Function(p) ToWorld(p)).ToList()
            Dim names = filter.GetFilter().Where(Function(t) t.TypeCode = DxfCode.Start).Select(Function(t) CStr(t.Value).ToUpperInvariant()).ToList()
            Dim ids As New List(Of ObjectId)
            For Each e In SpaceEntities
                If names.Count > 0 AndAlso Not names.Contains(e.DxfName) OrElse Not e.Bounds.HasValue Then Continue For
                Dim b As Extents3d = e.Bounds.Value
                Dim rect As New List(Of Point3d) From {b.MinPoint, New Point3d(b.MaxPoint.X, b.MinPoint.Y, 0), b.MaxPoint, New Point3d(b.MinPoint.X, b.MaxPoint.Y, 0)}
                If rect.Any(Function(p) Inside(poly, p.X, p.Y)) OrElse poly.Any(Function(p) Inside(rect, p.X, p.Y)) OrElse
                    Enumerable.Range(0, poly.Count).Any(Function(i) Enumerable.Range(0, 4).Any(Function(j) Cross(poly(i), poly((i + 1) Mod poly.Count), rect(j), rect((j + 1) Mod 4)))) Then
                    ids.Add(e.ObjectId)
                End If
            Next
            Return New PromptSelectionResult(If(ids.Count > 0, PromptStatus.OK, PromptStatus.Error), New SelectionSet(ids.ToArray()))
        End Function

        Private Shared Function Cross(a As Point3d, b As Point3d, c As Point3d, d As Point3d) As Boolean
            Dim s = Function(p As Point3d, q As Point3d, r As Point3d) Math.Sign((q.X - p.X) * (r.Y - p.Y) - (q.Y - p.Y) * (r.X - p.X))
            Return s(a, b, c) * s(a, b, d) < 0 AndAlso s(c, d, a) * s(c, d, b) < 0
        End Function
    End Class

End Namespace
