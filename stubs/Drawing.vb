' Stand-in for the CAD host's API: the document, its drawing and the shapes in it, with real
' point-to-segment geometry.

Namespace RootPro.RootProCAD

    Public Class Document
        Public ReadOnly Property CurrentDrawing As New Drawing
        Public ReadOnly Property UndoManager As New UndoManager
    End Class

    ''' <summary>Counts open undo units; the stand-in keeps no history.</summary>
    Public Class UndoManager
        Private mOpenUnits As Integer

        Public Sub BeginUndoUnit()
            mOpenUnits += 1
        End Sub

        Public Sub EndUndoUnit()
            If mOpenUnits = 0 Then Throw New InvalidOperationException("No undo unit is open.")
            mOpenUnits -= 1
        End Sub
    End Class

    Public Class Drawing
        Public ReadOnly Property Shapes As New Shapes
    End Class

    <Flags()>
    Public Enum ShapeTypeFilters
        Line = 1
        Polyline = 2
    End Enum

    ''' <summary>The shapes of a drawing, in drawing order.</summary>
    Public Class Shapes
        Private ReadOnly mShapes As New List(Of Shape)

        Public ReadOnly Property Count As Integer
            Get
                Return mShapes.Count
            End Get
        End Property

        Public Function AddPolyline(ByVal ParamArray points() As Geometry.Point2d) As PolylineShape
            Return CType(Add(New PolylineShape(points)), PolylineShape)
        End Function

        Public Function AddLine(ByVal startPoint As Geometry.Point2d, ByVal endPoint As Geometry.Point2d) As LineShape
            Return CType(Add(New LineShape(startPoint, endPoint)), LineShape)
        End Function

        ''' <summary>The first shape after the given one (Nothing: from the start) that the filter lets through.</summary>
        Public Function GetNextShape(ByVal shape As Shape, ByVal filter As ShapeTypeFilters) As Shape
            For i As Integer = mShapes.IndexOf(shape) + 1 To mShapes.Count - 1
                If (mShapes(i).TypeFilter And filter) <> 0 Then Return mShapes(i)
            Next
            Return Nothing
        End Function

        Private Function Add(ByVal shape As Shape) As Shape
            shape.Owner = Me
            mShapes.Add(shape)
            Return shape
        End Function

        Friend Sub Remove(ByVal shape As Shape)
            mShapes.Remove(shape)
        End Sub
    End Class

    Public MustInherit Class Shape
        Friend Owner As Shapes

        Friend MustOverride ReadOnly Property TypeFilter As ShapeTypeFilters

        Public MustOverride Function IsPointOnShape(ByVal point As Geometry.Point2d) As Boolean

        Public Sub Delete()
            If Owner IsNot Nothing Then Owner.Remove(Me)
            Owner = Nothing
        End Sub
    End Class

    Public Class LineShape
        Inherits Shape

        Friend Sub New(ByVal startPoint As Geometry.Point2d, ByVal endPoint As Geometry.Point2d)
            Me.StartPoint = startPoint
            Me.EndPoint = endPoint
        End Sub

        Public ReadOnly Property StartPoint As Geometry.Point2d
        Public ReadOnly Property EndPoint As Geometry.Point2d

        Friend Overrides ReadOnly Property TypeFilter As ShapeTypeFilters
            Get
                Return ShapeTypeFilters.Line
            End Get
        End Property

        Public Overrides Function IsPointOnShape(ByVal point As Geometry.Point2d) As Boolean
            Return Geometry.Point2d.Distance(point, Geometry.Point2d.ClosestOnSegment(point, StartPoint, EndPoint)) <= Geometry.Point2d.Tolerance
        End Function
    End Class

    Public Class PolylineShape
        Inherits Shape

        Private ReadOnly mPoints As List(Of Geometry.Point2d)

        Friend Sub New(ByVal points() As Geometry.Point2d)
            mPoints = New List(Of Geometry.Point2d)(points)
        End Sub

        Public ReadOnly Property Points(ByVal index As Integer) As Geometry.Point2d
            Get
                Return mPoints(index)
            End Get
        End Property

        Public ReadOnly Property PointCount As Integer
            Get
                Return mPoints.Count
            End Get
        End Property

        Friend Overrides ReadOnly Property TypeFilter As ShapeTypeFilters
            Get
                Return ShapeTypeFilters.Polyline
            End Get
        End Property

        ''' <summary>Inserts before Points(index); index = PointCount appends.</summary>
        Public Sub InsertPoint(ByVal index As Integer, ByVal point As Geometry.Point2d)
            mPoints.Insert(index, point)
        End Sub

        Public Sub RemovePoint(ByVal index As Integer)
            mPoints.RemoveAt(index)
        End Sub

        Public Overrides Function IsPointOnShape(ByVal point As Geometry.Point2d) As Boolean
            Return Geometry.Point2d.Distance(point, GetClosestPoint(point).Point) <= Geometry.Point2d.Tolerance
        End Function

        Public Function GetClosestPoint(ByVal point As Geometry.Point2d) As Geometry.PointOnShape
            Dim closest As Geometry.Point2d = mPoints(0)
            For i As Integer = 0 To mPoints.Count - 2
                Dim candidate As Geometry.Point2d = Geometry.Point2d.ClosestOnSegment(point, mPoints(i), mPoints(i + 1))
                If Geometry.Point2d.Distance(point, candidate) < Geometry.Point2d.Distance(point, closest) Then closest = candidate
            Next
            Return New Geometry.PointOnShape(closest)
        End Function
    End Class

    Public NotInheritable Class ShapeFactory
        Private Sub New()
        End Sub

        ''' <summary>A line that belongs to no drawing.</summary>
        Public Shared Function CreateLine(ByVal startPoint As Geometry.Point2d, ByVal endPoint As Geometry.Point2d) As LineShape
            Return New LineShape(startPoint, endPoint)
        End Function
    End Class

End Namespace

Namespace RootPro.RootProCAD.Geometry

    Public Structure Point2d
        Friend Const Tolerance As Double = 0.000001

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is Point2d AndAlso CType(obj, Point2d).X = X AndAlso CType(obj, Point2d).Y = Y
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode() Xor Y.GetHashCode()
        End Function

        Friend Shared Function Distance(ByVal a As Point2d, ByVal b As Point2d) As Double
            Return Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2)
        End Function

        ''' <summary>The point of the segment a-b closest to p.</summary>
        Friend Shared Function ClosestOnSegment(ByVal p As Point2d, ByVal a As Point2d, ByVal b As Point2d) As Point2d
            Dim dx As Double = b.X - a.X
            Dim dy As Double = b.Y - a.Y
            Dim lengthSquared As Double = dx * dx + dy * dy
            If lengthSquared = 0 Then Return a
            Dim t As Double = Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / lengthSquared))
            Return New Point2d(a.X + t * dx, a.Y + t * dy)
        End Function
    End Structure

    Public Class PointOnShape
        Friend Sub New(ByVal point As Point2d)
            Me.Point = point
        End Sub

        Public ReadOnly Property Point As Point2d
    End Class

End Namespace
