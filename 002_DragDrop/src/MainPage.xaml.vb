' Lets the user copy a node from the diagram named diagram into ddtarget by dragging. A press on a
' node's small top-left handle starts the drag: it sets the shared dragging flag, captures the
' mouse, and shows the test element on ddplane, sized to the node and centred on the cursor. Each
' MouseMove shifts test by the pointer's change since the last event, stored in mouse. On release,
' test fades out and is collapsed, and a node of the same size is created in ddtarget when the
' drop point lies over it.
Imports System.Windows.Controls
Imports MindFusion.Diagramming
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Media


Partial Public Class MainPage
    Inherits UserControl

    Public Sub New()
        InitializeComponent()

        ' New nodes are drawn as a 100×100 outline with a blue square decoration spanning 2 to 20
        ' on each axis. That is the 2%–20% band the mouse-down handler tests as the drag handle.
        diagram.DefaultShape = New Shape(
            New ElementTemplate() {
                New LineTemplate(0, 0, 100, 0),
                New LineTemplate(100, 0, 100, 100),
                New LineTemplate(100, 100, 0, 100),
                New LineTemplate(0, 100, 0, 0)
            }, Nothing, FillRule.EvenOdd, "draggableShape", New ShapeDecoration() {
               New ShapeDecoration(New ElementTemplate() {
                                           New LineTemplate(2, 2, 20, 2),
                                           New LineTemplate(20, 2, 20, 20),
                                           New LineTemplate(20, 20, 2, 20),
                                           New LineTemplate(2, 20, 2, 2)
               }, Brushes.Blue, FillRule.EvenOdd, New Pen(Brushes.Black, 1))
           })
    End Sub

    ''' <summary>
    ''' Shared by all the handlers; only a press on the handle sets it, and only the button-up
    ''' handler clears it.
    ''' </summary>
    Private dragging As Boolean = False
    ''' <summary>
    ''' The last pointer position in ddplane coordinates, used as the reference for the next move
    ''' delta.
    ''' </summary>
    Private mouse As New Point()
    Private Sub diagram_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles diagram.MouseLeftButtonDown

        Dim node As ShapeNode
        node = diagram.GetNodeAt(e.GetPosition(diagram))
        If node Is Nothing Then Return

        Dim r As Rect = node.GetBounds()
        Dim rclick As New Rect()

        ' For bounds X=10, Width=50, the handle spans X 11 to 20, matching the decoration's 2%–20%
        ' band.
        rclick.X = r.X + r.Width * 0.02
        rclick.Y = r.Y + r.Height * 0.02
        rclick.Width = r.Width * 0.18
        rclick.Height = r.Height * 0.18

        If (Not rclick.Contains(e.GetPosition(diagram))) Then Return


        dragging = True
        'Capture mouse input
        diagram.CaptureMouse()

        'Set position of drag object
        mouse = e.GetPosition(ddplane)

        test.Width = node.Width
        test.Height = node.Height

        Canvas.SetLeft(test, mouse.X - test.Width / 2)
        Canvas.SetTop(test, mouse.Y - test.Height / 2)

        ' Opacity is reset because the previous drop's animation left it at 0.
        test.Opacity = 1
        test.Visibility = Windows.Visibility.Visible

    End Sub
    Private Sub diagram_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles diagram.MouseLeftButtonUp

        If dragging Then

            'Release mouse input
            diagram.ReleaseMouseCapture()

            'Start opacity animation
            dragging = False
            ' Fades test out over 0.25 s. OnStoryboardComplete then collapses it.
            Dim a As New DoubleAnimation()
            a.To = 0
            a.Duration = TimeSpan.FromSeconds(0.25)
            Storyboard.SetTarget(a, test)
            Storyboard.SetTargetProperty(a, New PropertyPath("UIElement.Opacity"))
            Dim s As New Storyboard()
            s.Children.Add(a)
            AddHandler s.Completed, AddressOf OnStoryboardComplete
            s.Begin()

            Dim components As List(Of UIElement)
            ' Hit-tests every element under the drop point, in LayoutRoot coordinates.
            components = VisualTreeHelper.FindElementsInHostCoordinates(e.GetPosition(LayoutRoot), LayoutRoot)

            If (components.Contains(test)) Then
                components.Remove(test)
            End If
            If (components.Contains(ddplane)) Then
                components.Remove(ddplane)
            End If

            If (components.Contains(ddtarget)) Then
                Dim pt As Point = e.GetPosition(ddtarget)
                ' Centres the new node on the drop point. For example, pt (200,150) and size 50
                ' gives a node at (175,125).
                ddtarget.Factory.CreateShapeNode(pt.X - test.Width / 2, pt.Y - test.Height / 2, test.Width, test.Height)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Collapsing takes the faded element out of layout and hit testing until the next drag shows
    ''' it.
    ''' </summary>
    Private Sub OnStoryboardComplete()
        'Stop animation, hide element
        test.Visibility = Windows.Visibility.Collapsed
    End Sub
    Private Sub diagram_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles diagram.MouseMove
        If dragging Then

            'Needed to remove artifacts in the MindFusion.Diagramming.Silverlight lib
            diagram.Behavior = MindFusion.Diagramming.Behavior.DoNothing
            diagram.Behavior = MindFusion.Diagramming.Behavior.DrawShapes


            'Set the new position of the drag element
            Dim currentPosition As Point = e.GetPosition(ddplane)
            ' The deltas are relative to the last event, so the cursor keeps its offset inside
            ' test. From (100,100) to (105,98), test moves +5 and -2.
            Dim diffX As Double = currentPosition.X - mouse.X
            Dim diffY As Double = currentPosition.Y - mouse.Y

            'Update the position of the drag element
            Canvas.SetLeft(test, Canvas.GetLeft(test) + diffX)
            Canvas.SetTop(test, Canvas.GetTop(test) + diffY)

            'Set the new position as the refrence point
            mouse = currentPosition
        End If
    End Sub

    Private Sub diagram_LinkCreating(ByVal sender As System.Object, ByVal e As MindFusion.Diagramming.LinkValidationEventArgs)
        ' While a drag is in progress, link creation in the diagram is cancelled, so the press
        ' does not also draw a link.
        If dragging Then
            e.CancelDrag()
        End If
    End Sub
End Class
