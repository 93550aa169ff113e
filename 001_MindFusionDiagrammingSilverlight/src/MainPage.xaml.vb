' Loads a diagram from an embedded XML resource when the control is loaded, makes it read-only,
' and gives links and shape nodes thin strokes through default styles. The arrange button runs a
' hierarchical layout over the loaded diagram. On success it resizes the diagram to fit the items;
' on failure it shows a message and returns.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media

Imports MindFusion.Diagramming.Silverlight
Imports MindFusion.Diagramming.Layout

Partial Public Class MainPage
    Inherits UserControl

    Public Sub New()
        Me.InitializeComponent()
        ' Setup waits for Loaded so that LoadFile and the style changes act on the diagram control
        ' defined in XAML.
        AddHandler Loaded, AddressOf OnLoaded
    End Sub

    Private random As Random

    Private Sub OnLoaded()
        LoadFile()

        diagram.Behavior = Behavior.ReadOnly

        Dim linkStyle = New Style(GetType(DiagramLink))
        linkStyle.Setters.Add(New Setter(DiagramItem.StrokeThicknessProperty, 0.25))
        diagram.DiagramLinkStyle = linkStyle

        Dim nodeStyle = New Style(GetType(ShapeNode))
        nodeStyle.Setters.Add(New Setter(DiagramItem.StrokeThicknessProperty, 0.25))
        diagram.ShapeNodeStyle = nodeStyle

    End Sub

    Private Sub LoadFile()
        Dim sInfo As System.Windows.Resources.StreamResourceInfo = _
            Application.GetResourceStream(New Uri("HierarchicalLayout;component/Diagram.fc", UriKind.Relative))
        ' If the resource is missing or has no stream, nothing is loaded and the diagram stays
        ' empty, but the styles are still applied.
        If sInfo IsNot Nothing AndAlso sInfo.Stream IsNot Nothing Then
            Dim stream = sInfo.Stream
            Dim doc = System.Xml.Linq.XDocument.Load(stream)
            diagram.LoadFromXml(doc)
            ' XDocument.Load has already read the whole stream, so the stream can be released once
            ' the diagram is built.
            stream.Dispose()
        End If
    End Sub

    Private Shared ReadOnly LightSteelBlue As Color = Color.FromArgb(255, 176, 196, 222)
    Private Shared ReadOnly AliceBlue As Color = Color.FromArgb(255, 240, 248, 255)
    Private Shared ReadOnly LightSkyBlue As Color = Color.FromArgb(255, 135, 206, 250)
    Private Shared ReadOnly DarkBlue As Color = Color.FromArgb(255, 0, 0, 139)

    Private Sub InitNode(ByVal node As DiagramNode)
        node.Brush = New SolidColorBrush(LightSteelBlue)
        node.Stroke = New SolidColorBrush(LightSteelBlue)
        node.StrokeThickness = 1.0
        ' The tooltip text is the lane number stored in the node's layout traits, joined with &.
        node.ToolTip = "Lane number: " & node.LayoutTraits(Global.MindFusion.Layout.SwimlaneLayoutTraits.LaneNumber)
    End Sub

    Private Sub arrangeButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Arrange the diagram
        Dim layout = New Global.MindFusion.Diagramming.Layout.HierarchicalLayout()
        layout.LinkBendFactor = 1.1

        layout.LevelDistance = 40.0

        ' Arrange returns False when the layout fails, and the method then exits before resizing.
        If Not layout.Arrange(diagram) Then
            System.Windows.MessageBox.Show("The layout failed." & vbLf & "Make sure that the nodes in the layout have specified levels. Also make sure that no link connects nodes from the same level.", "Hierarchical Layout", MessageBoxButton.OK)
            Return
        End If

        ' Adjust the diagram size
        diagram.ResizeToFitItems(10.0)
    End Sub
End Class
