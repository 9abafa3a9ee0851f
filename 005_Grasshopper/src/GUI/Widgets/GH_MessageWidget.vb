Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Widgets
  ''' <summary>
  ''' Lists, in the top right corner of the canvas, the objects of the document that carry error or
  ''' warning messages. Clicking a line selects that object.
  ''' </summary>
  Public Class GH_MessageWidget
    Inherits GH_Widget

    Public Shared Event WidgetVisibleChanged()
    Private Shared m_showWidget As Boolean = Instances.Settings.GetValue("Widget.Messages.Show", True)

    Public Shared Property SharedVisible As Boolean
      Get
        Return m_showWidget
      End Get
      Set(value As Boolean)
        If m_showWidget = value Then Return
        m_showWidget = value
        Instances.Settings.SetValue("Widget.Messages.Show", value)
        RaiseEvent WidgetVisibleChanged()
      End Set
    End Property
    Public Overrides Property Visible As Boolean
      Get
        Return SharedVisible
      End Get
      Set(value As Boolean)
        SharedVisible = value
      End Set
    End Property
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Messages"
      End Get
    End Property
    Public Overrides ReadOnly Property Description As String
      Get
        Return "Lists the objects with errors and warnings"
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_24x24 As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Balloon_Warning_24x24
      End Get
    End Property

    ''' <summary>
    ''' The lines laid out by the last Render, in control pixels.
    ''' </summary>
    Private ReadOnly m_lines As New List(Of KeyValuePair(Of Rectangle, IGH_ActiveObject))

    ''' <summary>
    ''' The objects of a document with errors (first) or warnings, and the text shown for each.
    ''' </summary>
    Public Shared Function Messages(ByVal doc As GH_Document) As List(Of KeyValuePair(Of IGH_ActiveObject, String))
      Dim list As New List(Of KeyValuePair(Of IGH_ActiveObject, String))
      If doc Is Nothing Then Return list
      ' Looping over levels on the outside puts every error before any warning, each in document
      ' order. An object has one level, so it appears at most once.
      For Each level As GH_RuntimeMessageLevel In {GH_RuntimeMessageLevel.Error, GH_RuntimeMessageLevel.Warning}
        For Each obj As IGH_DocumentObject In doc.Objects
          Dim active As IGH_ActiveObject = TryCast(obj, IGH_ActiveObject)
          ' Objects that are not active, or whose level is neither of the two, are skipped.
          If active Is Nothing OrElse active.RuntimeMessageLevel <> level Then Continue For
          ' A nickname "Div" with messages "a" and "b" becomes "Div: a; b".
          list.Add(New KeyValuePair(Of IGH_ActiveObject, String)(active, String.Format("{0}: {1}", active.NickName, String.Join("; ", active.RuntimeMessages(level)))))
        Next
      Next
      Return list
    End Function

    Public Overrides Sub Render(canvas As GH_Canvas)
      ' Cleared before the early return, so no stale line can be clicked when there are no
      ' messages.
      m_lines.Clear()
      Dim messages As List(Of KeyValuePair(Of IGH_ActiveObject, String)) = GH_MessageWidget.Messages(canvas.Document)
      If messages.Count = 0 Then Return
      Dim old_xf As Drawing2D.Matrix = canvas.Graphics.Transform
      ' Drawing in control pixels keeps the lines fixed in the corner and matching the rectangles
      ' kept in m_lines.
      canvas.Graphics.ResetTransform()
      Dim font As Font = GH_FontServer.Standard
      Dim pad As Integer = Global_Proc.UiAdjust(4)
      Dim y As Integer = pad
      For Each message As KeyValuePair(Of IGH_ActiveObject, String) In messages
        ' Ceiling rounds the measured text up, so the filled background fully covers it.
        Dim size As Size = Size.Ceiling(canvas.Graphics.MeasureString(message.Value, font))
        ' Lines are right-aligned one pad from the edge. With width 800, pad 4 and text 120 px
        ' wide, x is 676.
        Dim line As New Rectangle(canvas.Viewport.Width - pad - size.Width, y, size.Width, size.Height)
        ' The colour follows the object's current level: red for errors, orange for warnings.
        Dim colour As Color = If(message.Key.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error, Color.FromArgb(200, 255, 80, 80), Color.FromArgb(200, 255, 170, 60))
        Using fill As New SolidBrush(colour)
          canvas.Graphics.FillRectangle(fill, line)
        End Using
        canvas.Graphics.DrawString(message.Value, font, Brushes.Black, line.Location)
        m_lines.Add(New KeyValuePair(Of Rectangle, IGH_ActiveObject)(line, message.Key))
        ' Lines stack downward with a 1 px gap. A 15 px line at y 4 puts the next one at y 20.
        y += size.Height + 1
      Next
      canvas.Graphics.Transform = old_xf
    End Sub

    ''' <summary>
    ''' The first line containing the point wins.
    ''' </summary>
    Private Function ObjectAt(ByVal pt As Point) As IGH_ActiveObject
      For Each line As KeyValuePair(Of Rectangle, IGH_ActiveObject) In m_lines
        If line.Key.Contains(pt) Then Return line.Value
      Next
      Return Nothing
    End Function
    Public Overrides Function Contains(pt_control As Point, pt_canvas As PointF) As Boolean
      Return ObjectAt(pt_control) IsNot Nothing
    End Function

    ''' <summary>
    ''' A left click on a line selects only that object.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Other buttons, and canvases without a document, are ignored, so those clicks go on to the
      ' canvas.
      If e.Button <> MouseButtons.Left OrElse sender.Document Is Nothing Then Return GH_ObjectResponse.Ignore
      Dim obj As IGH_ActiveObject = ObjectAt(e.ControlLocation)
      If obj Is Nothing Then Return GH_ObjectResponse.Ignore
      For Each other As IGH_DocumentObject In sender.Document.Objects
        ' Every object's selection is set, true only for the clicked one, so any earlier selection
        ' is cleared.
        other.Attributes.Selected = other Is obj
      Next
      sender.Refresh()
      Return GH_ObjectResponse.Handled
    End Function
  End Class
End Namespace
