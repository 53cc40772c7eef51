' The host's part: starts the add-in, reads typed lines and prints the drawing, the running
' command's parameters and the snap settings after each. See README.md for the lines.

Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms
Imports RCAddInEditPolylineVB
Imports RootPro
Imports RootPro.RCEntities
Imports RootPro.RootProCAD
Imports RootPro.RootProCAD.Command
Imports RootPro.RootProCAD.Geometry

Module Program
    ''' <summary>
    ''' Loaded before the first line and unloaded after the loop; every handler reaches the command
    ''' manager, document and settings through it.
    ''' </summary>
    ReadOnly AddIn As New AppAddIn
    ''' <summary>
    ''' Filled by the reader thread, and drained by Main's loop or, while a dialog is open, by the
    ''' timer in ShowDialogCommand.
    ''' </summary>
    ReadOnly Lines As New BlockingCollection(Of String)
    Dim LastCommand As IRCCommand
    ''' <summary>
    ''' Set only by the dialog timer on a quit line, so Main stops once Execute returns.
    ''' </summary>
    Dim Quitting As Boolean

    ''' <summary>
    ''' Windows Forms dialogs and their timer run on this thread, and Windows Forms expects a
    ''' single-threaded apartment.
    ''' </summary>
    <STAThread()>
    Sub Main()
        Console.InputEncoding = New Text.UTF8Encoding(False)
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        ' A separate reader leaves this thread free for the dialog's message loop; IsBackground
        ' lets the process exit while ReadLine still waits.
        Dim reader As New Thread(Sub()
                                     Dim typed As String = Console.ReadLine()
                                     Do While typed IsNot Nothing
                                         Lines.Add(typed)
                                         typed = Console.ReadLine()
                                     Loop
                                     ' Completing the collection makes TryTake in Main return
                                     ' False and lets the dialog timer see IsCompleted.
                                     Lines.CompleteAdding()
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        AddIn.Load()
        Print()
        Dim line As String = Nothing
        ' Ends on a quit line, at the end of input, or after Quitting was set; a quit line is not
        ' echoed.
        Do While Not Quitting AndAlso Lines.TryTake(line, Timeout.Infinite) AndAlso line.Trim() <> "quit"
            Handle(line)
        Loop
        AddIn.Unload()
        Console.WriteLine("Add-in shut down.")
    End Sub

    Sub Handle(ByVal line As String)
        Console.WriteLine("> " & line)
        ' A blank line yields no words and returns before the state is printed.
        Dim words() As String = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        ' A missing word throws IndexOutOfRangeException and a bad number throws FormatException;
        ' both are caught below.
        Dim n As Func(Of Integer, Double) = Function(i) Double.Parse(words(i), CultureInfo.InvariantCulture)
        Dim command As Command = AddIn.CommandManager.ActiveCommand
        Dim shapes As Shapes = AddIn.ActiveDocument.CurrentDrawing.Shapes
        Dim accepted As Boolean = True
        Try
            Select Case words(0)
                Case "line"
                    shapes.AddLine(New Point2d(n(1), n(2)), New Point2d(n(3), n(4)))
                Case "polyline"
                    ' The words after the first pair up as x,y and an odd last one is dropped, so
                    ' "polyline 0 0 4 0 9" gives (0,0) (4,0).
                    shapes.AddPolyline(Enumerable.Range(0, (words.Length - 1) \ 2).Select(Function(i) New Point2d(n(2 * i + 1), n(2 * i + 2))).ToArray())
                Case "macro"
                    accepted = AddIn.CommandManager.RunMacro(words(1))
                Case "list", "int"
                    ' CInt rounds half to even, so 2.5 passes 2.
                    accepted = command.Input(CInt(n(1)), CInt(n(2)))
                Case "pick"
                    Dim shape As Shape = Nothing
                    ' Picks the n(2)-th line or polyline in drawing order, the order Print numbers
                    ' them in; a count of 0 leaves Nothing and the line is refused.
                    For i As Integer = 1 To CInt(n(2))
                        shape = shapes.GetNextShape(shape, ShapeTypeFilters.Line Or ShapeTypeFilters.Polyline)
                    Next
                    accepted = shape IsNot Nothing AndAlso command.Input(CInt(n(1)), New SelectedShape(shape, New Point2d(n(3), n(4))))
                Case "point"
                    accepted = command.Input(CInt(n(1)), New Point2d(n(2), n(3)))
                Case "end"
                    AddIn.CommandManager.EndActiveCommand()
                Case "create", "edit"
                    Dim points() As Triple = Enumerable.Range(0, (words.Length - 1) \ 2).Select(Function(i) New Triple(n(2 * i + 1), n(2 * i + 2))).ToArray()
                    Dim app As New RCApplication(points)
                    If words(0) = "create" Then
                        LastCommand = Module1.GetCreatePolylineCommand()
                        LastCommand.Execute(app)
                        Console.WriteLine("Created: " & If(app.Drawing.Count = 0, "nothing", String.Join(" ", CType(app.Drawing(0), RCPolyline).Select(Function(p) Format(p.X, p.Y)))))
                    Else
                        LastCommand = Module1.GetEditPolylineCommand()
                        ShowDialogCommand(app)
                    End If
                Case "cancel"
                    ' Before any create or edit line LastCommand is Nothing, so this is reported
                    ' as not understood.
                    LastCommand.Cancel()
                Case Else
                    Console.WriteLine("Unknown line; see README.md.")
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is NullReferenceException
            Console.WriteLine("Not understood: " & ex.Message)
        End Try
        If Not accepted Then Console.WriteLine("Refused.")
        Print()
    End Sub

    ''' <summary>Runs the command's modal dialog; typed lines go on being handled while it is open.</summary>
    Sub ShowDialogCommand(ByVal app As RCApplication)
        ' This timer ticks on the thread running the message loop, here the modal dialog's loop
        ' inside Execute, so Handle runs without locks.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        Dim shown As Boolean = False
        AddHandler timer.Tick, Sub()
                                   ' Only the first tick prints each open form's first combo box,
                                   ' with the selected entry in brackets, as in a | [b] | c.
                                   If Not shown Then
                                       shown = True
                                       For Each form As Form In Application.OpenForms
                                           Dim combo As ComboBox = form.Controls.OfType(Of ComboBox)().First()
                                           Console.WriteLine("Dialog """ & form.Text & """: " & String.Join(" | ", combo.Items.Cast(Of String)().Select(Function(s) If(s = CStr(combo.SelectedItem), "[" & s & "]", s))))
                                       Next
                                   End If
                                   Dim line As String = Nothing
                                   ' TryTake without a timeout returns at once on an empty queue,
                                   ' so a tick never stalls the dialog.
                                   If Lines.TryTake(line) AndAlso line.Trim() <> "quit" Then
                                       Handle(line)
                                   ElseIf line IsNot Nothing OrElse Lines.IsCompleted Then
                                       ' A quit line or the end of the input closes the dialog.
                                       Quitting = line IsNot Nothing
                                       ' Quitting is true only for a quit line, since at the end
                                       ' of input Main's TryTake returns False anyway.
                                       LastCommand.Cancel()
                                   End If
                               End Sub
        ' Started before Execute, which returns only once the dialog closes.
        timer.Start()
        LastCommand.Execute(app)
        ' Disposing stops the ticks, so later lines go back to Main's loop.
        timer.Dispose()
        Console.WriteLine("Dialog closed.")
    End Sub

    Sub Print()
        Dim shapes As Shapes = AddIn.ActiveDocument.CurrentDrawing.Shapes
        Console.WriteLine("Drawing:")
        Dim shape As Shape = shapes.GetNextShape(Nothing, ShapeTypeFilters.Line Or ShapeTypeFilters.Polyline)
        ' Shapes can only add lines and polylines, so the filter passes all Count of them.
        For number As Integer = 1 To shapes.Count
            Console.WriteLine("  " & number & " " & Describe(shape))
            shape = shapes.GetNextShape(shape, ShapeTypeFilters.Line Or ShapeTypeFilters.Polyline)
        Next
        Dim command As Command = AddIn.CommandManager.ActiveCommand
        If command IsNot Nothing Then
            Console.WriteLine("Command " & command.Name & ":")
            For i As Integer = 0 To command.ParameterGroups.Count - 1
                Dim items = command.ParameterGroups(i).Items.Select(Function(item) item.Name.Trim() & " (ID " & item.ID & ") = " & Value(item))
                ' The current group is marked "  > " and the others are indented to the same
                ' width.
                Console.WriteLine(If(i = command.CurrentParameterGroupIndex, "  > ", "    ") & i & ": " & String.Join("; ", items))
            Next
        End If
        Console.WriteLine("Snap: " & If(AddIn.Settings.EnableShapeSnap, "on", "off") & ", " & AddIn.Settings.ShapeSnapTypes.ToString())
    End Sub

    Function Value(ByVal item As ParameterItem) As String
        ' Checked first because the typed getters give fallbacks on empty items: a list would
        ' index -1, and a point reads (0,0).
        If item.IsEmpty Then Return "empty"
        If TypeOf item Is ListParameterItem Then Return CType(item, ListParameterItem).Items(CType(item, ListParameterItem).SelectedIndex)
        If TypeOf item Is IntegerParameterItem Then Return CType(item, IntegerParameterItem).Value.ToString()
        If TypeOf item Is PointParameterItem Then Return Format(CType(item, PointParameterItem).Point.X, CType(item, PointParameterItem).Point.Y)
        Dim picked As ShapeParameterItem = CType(item, ShapeParameterItem)
        Return Describe(picked.Shape.Shape) & " picked at " & Format(picked.PickPoint.X, picked.PickPoint.Y)
    End Function

    Function Describe(ByVal shape As Shape) As String
        If TypeOf shape Is LineShape Then
            Return "line " & Format(CType(shape, LineShape).StartPoint.X, CType(shape, LineShape).StartPoint.Y) & " " & Format(CType(shape, LineShape).EndPoint.X, CType(shape, LineShape).EndPoint.Y)
        End If
        Dim polyline As PolylineShape = CType(shape, PolylineShape)
        Return "polyline " & String.Join(" ", Enumerable.Range(0, polyline.PointCount).Select(Function(i) Format(polyline.Points(i).X, polyline.Points(i).Y)))
    End Function

    Function Format(ByVal x As Double, ByVal y As Double) As String
        ' The invariant culture keeps "." as the decimal point, so Format(1.5, -2) gives
        ' "(1.5,-2)".
        Return String.Format(CultureInfo.InvariantCulture, "({0},{1})", x, y)
    End Function
End Module
