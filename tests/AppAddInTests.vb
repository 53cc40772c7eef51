Imports RCAddInEditPolylineVB
Imports RootPro.RootProCAD
Imports RootPro.RootProCAD.Command
Imports RootPro.RootProCAD.Geometry
Imports Xunit

''' <summary>Drives AppAddIn through the host stand-in as the example does.</summary>
Public Class AppAddInTests
    ''' <summary>
    ''' Groups are joined by "|", items in a group by ",", and each item reads as its ID and trimmed
    ''' name; in delete mode items 6 and 7 share one group.
    ''' </summary>
    Private Const AddLayout As String = "0 編集タイプ|1 図形|2 追加位置|3 頂点番号|4 追加点"
    Private Const DeleteLayout As String = "0 編集タイプ|5 図形|6 削除点,7 頂点番号"
    Private ReadOnly AddIn As New AppAddIn
    Private ReadOnly Shapes As Shapes

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test loads its own add-in and works on
    ''' that add-in's drawing.
    ''' </summary>
    Public Sub New()
        AddIn.Load()
        Shapes = AddIn.ActiveDocument.CurrentDrawing.Shapes
    End Sub

    ''' <summary>
    ''' RunMacro must report success; the command it started is then read back as the active
    ''' command.
    ''' </summary>
    Private Function Run() As Command
        Assert.True(AddIn.CommandManager.RunMacro("連続線編集"))
        Return AddIn.CommandManager.ActiveCommand
    End Function

    ''' <summary>
    ''' The vertices are Points(0) to Points(3), with Points(1)-Points(2) the vertical side at x =
    ''' 10.
    ''' </summary>
    Private Function Square() As PolylineShape
        Return Shapes.AddPolyline(P(0, 0), P(10, 0), P(10, 10), P(0, 10))
    End Function

    Private Shared Function P(ByVal x As Double, ByVal y As Double) As Point2d
        Return New Point2d(x, y)
    End Function

    Private Shared Function Pick(ByVal shape As Shape, ByVal x As Double, ByVal y As Double) As SelectedShape
        Return New SelectedShape(shape, P(x, y))
    End Function

    ''' <summary>
    ''' Each vertex becomes "(x,y)" and vertices are separated by one space; whole numbers print
    ''' without a decimal part, e.g. "(10,0)".
    ''' </summary>
    Private Shared Function Text(ByVal polyline As Shape) As String
        Dim shape As PolylineShape = CType(polyline, PolylineShape)
        Return String.Join(" ", Enumerable.Range(0, shape.PointCount).Select(Function(i) "(" & shape.Points(i).X & "," & shape.Points(i).Y & ")"))
    End Function

    Private Shared Function Layout(ByVal command As Command) As String
        Return String.Join("|", command.ParameterGroups.Select(Function(g) String.Join(",", g.Items.Select(Function(item) item.ID & " " & item.Name.Trim()))))
    End Function

    <Fact>
    Public Sub StartRegistersTheCommandAndMacro_ShutdownRemovesTheMacro()
        Dim command As Command = Run()
        Assert.Equal("連続線編集", command.Name)
        Assert.Equal(AddLayout, Layout(command))
        ' Index 0 is add and index 1 is delete, so Input(0, 1) elsewhere switches to delete mode.
        Assert.Equal({"追加", "削除"}, CType(command.GetParameterItemByID(0), ListParameterItem).Items)
        ' The add position starts at index 1, the middle.
        Assert.Equal(1, CType(command.GetParameterItemByID(2), ListParameterItem).SelectedIndex)
        AddIn.Unload()
        ' Once unloaded, the macro no longer runs.
        Assert.False(AddIn.CommandManager.RunMacro("連続線編集"))
    End Sub

    <Fact>
    Public Sub MacroRunsTheCommand_ParametersAreHandledOnlyWhileItRuns()
        Dim command As Command = Run()
        command.Input(0, 1)
        Assert.Equal(DeleteLayout, Layout(command))
        AddIn.CommandManager.EndActiveCommand()
        Assert.False(AddIn.Settings.EnableShapeSnap)

        ' The command has ended, so this input leaves the groups as they were.
        command.Input(0, 0)
        Assert.Equal(DeleteLayout, Layout(command))
        command.Input(0, 1)
        ' Beginning in delete mode saves and forces snap; ending restores it.
        Run()
        Assert.True(AddIn.Settings.EnableShapeSnap)
        AddIn.CommandManager.EndActiveCommand()
        Assert.False(AddIn.Settings.EnableShapeSnap)
        ' Ending restores EndPoint only, the value the settings start with in the later switching
        ' test.
        Assert.Equal(ShapeSnapTypes.EndPoint, AddIn.Settings.ShapeSnapTypes)
    End Sub

    <Theory>
    <InlineData(0, 0, "(5,-5) (0,0) (10,0) (10,10) (0,10)")>
    <InlineData(2, 0, "(0,0) (10,0) (10,10) (0,10) (5,-5)")>
    <InlineData(1, 0, "(0,0) (10,0) (5,-5) (10,10) (0,10)")>
    <InlineData(1, 9, "(0,0) (10,0) (10,10) (5,-5) (0,10)")>
    Public Sub AddsAVertexToAPolyline(ByVal position As Integer, ByVal vertexNumber As Integer, ByVal expected As String)
        Dim polyline As PolylineShape = Square()
        Dim command As Command = Run()
        ' Position 0 is the start, 1 the middle and 2 the end; 1 is already selected, so it is
        ' only given when it differs.
        If position <> 1 Then command.Input(2, position)
        ' Picked on the segment Points(1)-Points(2): in the middle this gives the vertex number 2.
        command.Input(1, Pick(polyline, 10, 5))
        ' A vertexNumber of 0 in the data keeps the number derived from the pick; 9 is clamped to
        ' 3, so (5,-5) goes in as Points(3) instead of Points(2).
        If vertexNumber > 0 Then command.Input(3, vertexNumber)
        command.Input(4, P(5, -5))
        Assert.Equal(expected, Text(polyline))
    End Sub

    <Theory>
    <InlineData(0, "(5,5) (0,0) (10,0)")>
    <InlineData(1, "(0,0) (5,5) (10,0)")>
    <InlineData(2, "(0,0) (10,0) (5,5)")>
    Public Sub AddingAVertexToALineReplacesItWithAPolyline(ByVal position As Integer, ByVal expected As String)
        Dim line As LineShape = Shapes.AddLine(P(0, 0), P(10, 0))
        Dim command As Command = Run()
        If position <> 1 Then command.Input(2, position)
        command.Input(1, Pick(line, 5, 0))
        command.Input(4, P(5, 5))
        ' One shape left means the line was removed and the polyline took its place.
        Assert.Equal(1, Shapes.Count)
        ' With Nothing as the starting shape, GetNextShape returns the first line or polyline in
        ' the drawing.
        Assert.Equal(expected, Text(Shapes.GetNextShape(Nothing, ShapeTypeFilters.Line Or ShapeTypeFilters.Polyline)))
    End Sub

    <Fact>
    Public Sub DeletesAVertexByNumberAndByPoint()
        Dim polyline As PolylineShape = Shapes.AddPolyline(P(0, 0), P(10, 0), P(10, 10), P(5, 15), P(0, 10))
        Dim command As Command = Run()
        command.Input(0, 1)
        command.Input(5, Pick(polyline, 5, 0))
        ' Vertex numbers count from 0 here, so 1 removes (10,0).
        command.Input(7, 1)
        Assert.Equal("(0,0) (10,10) (5,15) (0,10)", Text(polyline))
        ' 9 is past the end and removes the last vertex, (0,10).
        command.Input(7, 9)
        Assert.Equal("(0,0) (10,10) (5,15)", Text(polyline))
        ' A point deletes the vertex it lies on.
        command.Input(6, P(10, 10))
        Assert.Equal("(0,0) (5,15)", Text(polyline))
    End Sub

    <Fact>
    Public Sub AddRefusesVertexNumberUnderOneAndClearsAPointOnANeighbour()
        Dim polyline As PolylineShape = Square()
        Dim command As Command = Run()
        command.Input(1, Pick(polyline, 10, 5))
        ' The refused number leaves the value derived from the pick, 2, in place.
        Assert.False(command.Input(3, 0))
        Assert.Equal(2, CType(command.GetParameterItemByID(3), IntegerParameterItem).Value)
        ' (10,0) is Points(1), a neighbour of the new vertex at 2, so the point is cleared and
        ' nothing is added.
        command.Input(4, P(10, 0))
        Assert.True(command.GetParameterItemByID(4).IsEmpty)
        ' A number past the end is clamped to 3, whose neighbours are Points(2) and Points(3).
        command.Input(3, 9)
        command.Input(4, P(10, 10))
        Assert.True(command.GetParameterItemByID(4).IsEmpty)
        ' Both points were refused, so the square keeps its 4 vertices.
        Assert.Equal(4, polyline.PointCount)
    End Sub

    <Fact>
    Public Sub DeleteRefusesBadNumbersPointsAndPolylines()
        ' Three vertices, but (0,0) repeats, so only two are distinct.
        Dim folded As PolylineShape = Shapes.AddPolyline(P(0, 0), P(20, 0), P(0, 0))
        Dim polyline As PolylineShape = Square()
        Dim command As Command = Run()
        command.Input(0, 1)
        ' Negative vertex numbers are refused.
        Assert.False(command.Input(7, -1))
        ' No polyline picked yet: the point must be a vertex of some polyline.
        Assert.False(command.Input(6, P(5, 0)))
        ' Fewer than 3 distinct vertices.
        Assert.False(command.Input(5, Pick(folded, 5, 0)))
        Assert.True(command.GetParameterItemByID(5).IsEmpty)
        Assert.True(command.Input(5, Pick(polyline, 5, 0)))
        ' A vertex of another polyline, not of the picked one.
        Assert.False(command.Input(6, P(20, 0)))
        Assert.True(command.GetParameterItemByID(6).IsEmpty)
        Assert.Equal(4, polyline.PointCount)
    End Sub

    <Fact>
    Public Sub SwitchingTheEditTypeRebuildsGroupsAndForcesThenRestoresSnap()
        Dim command As Command = Run()
        command.Input(0, 1)
        Assert.Equal(DeleteLayout, Layout(command))
        Assert.True(AddIn.Settings.EnableShapeSnap)
        ' Delete mode turns snapping on and adds PointOnShape to EndPoint.
        Assert.Equal(ShapeSnapTypes.EndPoint Or ShapeSnapTypes.PointOnShape, AddIn.Settings.ShapeSnapTypes)
        command.Input(0, 0)
        Assert.Equal(AddLayout, Layout(command))
        Assert.False(AddIn.Settings.EnableShapeSnap)
        Assert.Equal(ShapeSnapTypes.EndPoint, AddIn.Settings.ShapeSnapTypes)
    End Sub

    <Fact>
    Public Sub SwitchingThePositionRebuildsTheVertexNumberAndPointGroups()
        Dim command As Command = Run()
        ' No shape is picked yet.
        InputShowsNoErrorBox(command, 2, 0)
        ' Away from the middle the vertex number group 3 is dropped.
        Assert.Equal("0 編集タイプ|1 図形|2 追加位置|4 追加点", Layout(command))
        InputShowsNoErrorBox(command, 4, P(5, -5))
        command.Input(2, 1)
        ' Back in the middle, group 3 returns.
        Assert.Equal(AddLayout, Layout(command))
    End Sub

    ''' <summary>Gives the input; an error box that the add-in shows is closed and fails the test instead of hanging it.</summary>
    Private Shared Sub InputShowsNoErrorBox(ByVal command As Command, ByVal id As Integer, ByVal value As Object)
        ' A WinForms timer only ticks while a message loop runs; a modal box shown inside Input
        ' runs one, so the tick sees it, closes every open form and records that one was shown.
        Dim shown As Boolean = False
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   ' The forms are copied first because closing a form changes
                                   ' OpenForms.
                                   For Each form As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
                                       shown = True
                                       form.Close()
                                   Next
                               End Sub
        timer.Start()
        command.Input(id, value)
        ' Disposing stops the timer before the next input.
        timer.Dispose()
        Assert.False(shown)
    End Sub
End Class
