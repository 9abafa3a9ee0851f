' Defines the two gateway parameters of a cluster and the canvas attributes that draw them: an
' input marker that hands data onward and an output marker that collects it from upstream wires.
' Both parameter classes hold generic goo, wrap raw values with GH_Convert.ToGoo, and keep three
' custom strings (name, nickname, description). These are saved and loaded under fixed keys before
' the base parameter's own data. Both attribute classes draw the same arrow from the shared
' ArrowOutline and ArrowInline builders and use that shape for point and crossing hit tests, so
' moving the pivot moves the drawing, the grip and the pick region together. The input's strings
' are edited through a double-click dialog that records an undo event before changing them.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports System.ComponentModel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports System.Drawing.Imaging
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types


Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Represents the user interface of a clustder input parameter. Do not use.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Never)> _
  Public Class Param_ClusterInputAttributes
    Inherits GH_Attributes

    ''' <summary>
    ''' Typed back-reference to the parameter being drawn; Owner exposes it as IGH_DocumentObject,
    ''' while the rest of the class reads its custom strings and recipients directly.
    ''' </summary>
    Private m_owner As Param_ClusterInput

    Public Sub New(owner As Param_ClusterInput)
      m_owner = owner
    End Sub

    Public Overrides ReadOnly Property Owner() As IGH_DocumentObject
      Get
        Return m_owner
      End Get
    End Property

    ''' <summary>
    ''' No input grip, so wires can only leave this marker, from the grip near its arrow tip.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property OutputGrip() As System.Drawing.PointF
      Get
        ' Grip sits 4 px left of the pivot, just behind the arrow tip at pivot.X - 1; with pivot
        ' (100, 50) wires start at (96, 50).
        Dim grip As New PointF(m_pivot.X - 4, m_pivot.Y)
        Return grip
      End Get
    End Property

    ''' <summary>
    ''' A left double-click opens the gateway properties dialog, prefilled with the owner's current
    ''' custom strings.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

      If (e.Button = MouseButtons.Left) Then

        Dim form As New GH_ClusterGateWayProperties
        GH_WindowsFormUtil.CenterFormOnCursor(form, True)

        form.txtName.Text = m_owner.CustomName
        form.txtNickName.Text = m_owner.CustomNick
        form.txtDescription.Text = m_owner.CustomDesc

        Dim rc As DialogResult = form.ShowDialog(GH_InstanceServer.DocumentEditor)
        If (rc = DialogResult.OK) Then

          ' All three fields are compared ordinally; when OK is pressed with nothing changed, the
          ' event is consumed without an undo record, so no empty undo step is added.
          If (form.CustomName.Equals(m_owner.CustomName, StringComparison.Ordinal) AndAlso form.CustomNickName.Equals(m_owner.CustomNick, StringComparison.Ordinal) AndAlso form.CustomDescription.Equals(m_owner.CustomDesc, StringComparison.Ordinal)) Then
            Return GH_ObjectResponse.Handled
          End If

          ' Undo is recorded before the assignments so the undo event captures the old strings.
          m_owner.RecordUndoEvent("Cluster Input Change")
          m_owner.CustomName = form.CustomName
          m_owner.CustomNick = form.CustomNickName
          m_owner.CustomDesc = form.CustomDescription

        End If

      End If

      ' Other buttons, a cancelled dialog and an applied change all fall through to the base
      ' response.
      Return MyBase.RespondToMouseDoubleClick(sender, e)

    End Function


    Public Overrides Function IsPickPoint(pt As System.Drawing.PointF) As Boolean

      ' The bounding box rejects far points cheaply; a selected marker is picked anywhere in its
      ' box, otherwise only inside the arrow shape itself.
      If Not m_boundingbox.Contains(pt) Then Return False
      If Selected Then Return True

      ' The path is built per call and disposed right after the test, since a GraphicsPath holds
      ' unmanaged resources.
      Dim outline As GraphicsPath = Param_ClusterInputAttributes.ArrowOutline(GH_Convert.ToPoint(m_pivot))
      Dim rc As Boolean = outline.IsVisible(pt)
      outline.Dispose()

      Return rc

    End Function

    Public Overrides Function IsPickPoint(rec As System.Drawing.RectangleF, method As Grasshopper.GUI.GH_PickBox) As Boolean

      ' Window selection needs the whole box inside the rectangle; crossing also accepts overlap
      ' with the arrow outline as judged by PathBoxRelation_Crossing. Any other pick method
      ' matches no Case, and the function returns the Boolean default False.
      Select Case (method)
        Case GH_PickBox.window

          Return rec.Contains(m_boundingbox)

        Case GH_PickBox.crossing

          If (rec.Contains(m_boundingbox)) Then Return True

          Dim outline As GraphicsPath = Param_ClusterInputAttributes.ArrowOutline(GH_Convert.ToPoint(m_pivot))
          Dim rc As Boolean = Param_ClusterInputAttributes.PathBoxRelation_Crossing(outline, rec, 2)
          outline.Dispose()

          Return rc

      End Select

    End Function

    ''' <summary>
    ''' Tooltips appear over exactly the same region that counts for picking.
    ''' </summary>
    Public Overrides Function IsTtipPoint(pt As System.Drawing.PointF) As Boolean
      Return IsPickPoint(pt)
    End Function

    Public Overrides Function TooltipSetup(tooltip As IGH_Tooltip, canvas_location As System.Drawing.PointF) As Boolean
      tooltip.Icon = m_owner.Icon_24x24
      tooltip.Title = m_owner.Name
      tooltip.Text = m_owner.Description & Global_Proc.lf & "Double click on the input to set UI overrides"
      ' An input with no recipients gets an extra warning line, matching the info icon drawn in
      ' Render_Internal.
      If m_owner.Recipients.Count = 0 Then
        tooltip.Description = "Cluster inputs should seed at least one parameter in order to function properly."
      End If
      Return True
    End Function

    Protected Overrides Sub Render_Internal(iCanvas As GH_Canvas, iChannel As GH_CanvasChannel)

      ' Only the Objects channel is drawn; with no input grip there are no incoming wires to
      ' render.
      Select Case iChannel
        Case GH_CanvasChannel.Objects

          ' The halo fills and outlines the full bounding box behind the arrow, the same box the
          ' selected-state pick test accepts.
          If Selected Then
            'Draw halo
            Dim hgcol As New SolidBrush(Color.FromArgb(184, 191, 211))
            Dim hgpen As New Pen(Color.FromArgb(10, 36, 106))
            iCanvas.Graphics.FillRectangle(hgcol, m_boundingbox)
            iCanvas.Graphics.DrawRectangle(hgpen, GH_Convert.ToRectangle(m_boundingbox))
            hgcol.Dispose()
            hgpen.Dispose()
          End If

          If m_owner.Recipients.Count = 0 Then
            ' The 16 px info icon goes at pivot offset (-28, -20), up and to the left of the
            ' arrow, whose body starts at pivot.X - 22 and pivot.Y - 8.
            iCanvas.Graphics.DrawImage(My.Resources.Resources.ClusterInfo_16x16, m_pivot.X - 28, m_pivot.Y - 20, 16, 16)
          End If

          Dim pv As Point = GH_Convert.ToPoint(Me.Pivot())
          Dim path As GraphicsPath = ArrowOutline(pv)
          Dim near As GraphicsPath = ArrowInline(pv)
          ' Drawing order matters: dark vertical gradient fill first, then the inner highlight
          ' stroke, then the black outline last so it sits on top.
          Dim bgBrush As New System.Drawing.Drawing2D.LinearGradientBrush(path.GetBounds(), Color.FromArgb(127, 127, 127), Color.FromArgb(10, 10, 10), Drawing2D.LinearGradientMode.Vertical)
          bgBrush.WrapMode = WrapMode.TileFlipXY

          iCanvas.Graphics.FillPath(bgBrush, path)
          bgBrush.Dispose()

          ' The highlight fades horizontally from half-opaque white at the left to transparent
          ' toward the tip, traced along the inset ArrowInline contour.
          Dim infBrush As New Drawing2D.LinearGradientBrush(near.GetBounds(), Color.FromArgb(127, Color.White), Color.FromArgb(0, Color.White), Drawing2D.LinearGradientMode.Horizontal)
          infBrush.WrapMode = WrapMode.TileFlipXY

          Dim infPen As New Pen(infBrush)
          infPen.LineJoin = LineJoin.Round
          iCanvas.Graphics.DrawPath(infPen, near)

          infPen.Dispose()
          infBrush.Dispose()

          Dim olPen As New Pen(Color.Black)
          olPen.LineJoin = LineJoin.Round
          iCanvas.Graphics.DrawPath(olPen, path)
          olPen.Dispose()
          path.Dispose()
          near.Dispose()

      End Select

    End Sub

    ''' <summary>
    ''' Builds the closed arrow used both for drawing and hit testing, lying entirely left of the
    ''' pivot. The shaft runs from x - 22 to x - 12 between y - 4 and y + 4, with its left corners
    ''' rounded by two 3 px quarter arcs; the head runs from y - 8 to y + 8 and meets the tip at x -
    ''' 1. Example: pivot (100, 50) gives shaft left edge 78, head base 88 and tip (99, 50).
    ''' </summary>
    Friend Shared Function ArrowOutline(pivot As Point) As GraphicsPath
      Dim x0 As Integer = pivot.X - 22
      Dim x1 As Integer = pivot.X - 21
      Dim x2 As Integer = pivot.X - 12
      Dim x3 As Integer = pivot.X - 1
      Dim y0 As Integer = pivot.Y - 8
      Dim y1 As Integer = pivot.Y - 4
      Dim y2 As Integer = pivot.Y - 3
      Dim y3 As Integer = pivot.Y
      Dim y4 As Integer = pivot.Y + 3
      Dim y5 As Integer = pivot.Y + 4
      Dim y6 As Integer = pivot.Y + 8

      Dim path As New GraphicsPath
      ' A quarter arc from 180 to 270 degrees in the 3 px box at (x0, y1) rounds the upper-left
      ' corner of the shaft.
      path.AddArc(x0, y1, 3, 3, 180, 90)
      ' The lines run along the top of the shaft, up the head's back edge, out to the tip, down
      ' the other barb and back to the shaft's bottom edge.
      path.AddLines(New Point() {New Point(x2, y1), New Point(x2, y0), New Point(x3, y3), New Point(x2, y6), New Point(x2, y5)})
      ' The box at y4 - 2 = pivot.Y + 1 puts the arc's bottom point on pivot.Y + 4, the shaft's
      ' bottom edge, and sweeps it round to the left side; CloseFigure then joins it up to the
      ' first arc.
      path.AddArc(x0, y4 - 2, 3, 3, 90, 90)
      path.CloseFigure()

      Return path
    End Function

    ''' <summary>
    ''' Builds a contour one to two pixels inside ArrowOutline, used only as the highlight stroke.
    ''' Its shaft left edge is at x - 21 with half-height 3 instead of 4, its head spans y - 6 to y
    ''' + 6, and its tip is at x - 2.75.
    ''' </summary>
    Friend Shared Function ArrowInline(pivot As Point) As GraphicsPath
      Dim x0 As Integer = pivot.X - 21
      Dim x2 As Integer = pivot.X - 12
      Dim x1 As Integer = pivot.X - 11
      Dim x3 As Integer = pivot.X - 3
      Dim y0 As Integer = pivot.Y - 6
      Dim y1 As Integer = pivot.Y - 4
      Dim y2 As Integer = pivot.Y - 3
      Dim y3 As Integer = pivot.Y
      Dim y4 As Integer = pivot.Y + 3
      Dim y5 As Integer = pivot.Y + 4
      Dim y6 As Integer = pivot.Y + 6

      Dim path As New GraphicsPath
      ' Arcs in 3 px boxes at x - 14 round the inner corners where shaft meets head; this first
      ' one runs from its right point (x - 11, y - 4.5) down to (x - 12.5, y - 3).
      path.AddArc(x2 - 2, y1 - 2, 3, 3, 0, 90)
      path.AddLine(x0, y2, x0, y4)
      path.AddArc(x2 - 2, y4, 3, 3, 270, 90)
      ' PointF lets the tip sit a quarter pixel right of x3, at pivot.X - 2.75.
      path.AddLines(New PointF() {New PointF(x1, y6), New PointF(x3 + 0.25F, y3), New PointF(x1, y0)})
      path.CloseFigure()

      Return path
    End Function

  End Class

  ''' <summary>
  ''' Represents a cluster input parameter. Do not use.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Never)> _
  Public Class Param_ClusterInput
    Inherits GH_Param(Of Types.IGH_Goo)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Cluster Input", "Input", "Represents a cluster input parameter", "Params", "Special"))
    End Sub

    ''' <summary>
    ''' Creates an input placed 80 px left of the target parameter that copies its name, nickname
    ''' and description. Attributes are created explicitly so the pivot can be set here, and
    ''' ExpireLayout makes the layout be recomputed for the new pivot.
    ''' </summary>
    Public Sub New(target As IGH_Param)
      Me.New()
      CreateAttributes()
      Attributes.Pivot = target.Attributes.Pivot - New Size(80, 0)
      Attributes.ExpireLayout()
      Name = target.Name
      NickName = target.NickName
      Description = target.Description
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New Param_ClusterInputAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return ClusterInputID
      End Get
    End Property

    ''' <summary>
    ''' This fixed identity also backs ComponentGuid; a new Guid is constructed on each get, always
    ''' with the same value.
    ''' </summary>
    Public Shared ReadOnly Property ClusterInputID As Guid
      Get
        Return New Guid("{448DE216-3A12-43cf-A135-E3BFAFC87744}")
      End Get
    End Property

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.quinary
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ClusterInput_24x24
      End Get
    End Property

    Public Overrides Function AppendToInstanceMenu(iMenu As ToolStripDropDown) As Boolean
      Return False
    End Function

    ''' <summary>
    ''' The default item instance is a GH_ObjectWrapper, so the parameter can hold arbitrary
    ''' objects.
    ''' </summary>
    Protected Overrides Function InstantiateT() As Types.IGH_Goo
      Return New GH_ObjectWrapper
    End Function

    ''' <summary>
    ''' Wraps incoming data with GH_Convert.ToGoo and returns Nothing when no goo can be made.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As Types.IGH_Goo
      Dim goo As Types.IGH_Goo = GH_Convert.ToGoo(data)
      If goo IsNot Nothing Then Return goo
      Return Nothing
    End Function

    ''' <summary>
    ''' After volatile data is gathered, the shared generic-object cleanup is applied to m_data, the
    ''' same as for the generic parameter.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      Param_GenericObject.GenericDataCleanup(m_data)
    End Sub

    Private m_custom_name As String = [String].Empty
    Private m_custom_nickname As String = [String].Empty
    Private m_custom_description As String = [String].Empty

    ''' <summary>
    ''' The setter maps Nothing to an empty string; CustomNick and CustomDesc do the same.
    ''' </summary>
    Public Property CustomName() As String
      Get
        Return m_custom_name
      End Get
      Set(value As String)
        If value Is Nothing Then
          m_custom_name = [String].Empty
        Else
          m_custom_name = value
        End If
      End Set
    End Property

    Public Property CustomNick() As String
      Get
        Return m_custom_nickname
      End Get
      Set(value As String)
        If value Is Nothing Then
          m_custom_nickname = String.Empty
        Else
          m_custom_nickname = value
        End If
      End Set
    End Property

    Public Property CustomDesc() As String
      Get
        Return m_custom_description
      End Get
      Set(value As String)
        If value Is Nothing Then
          m_custom_description = String.Empty
        Else
          m_custom_description = value
        End If
      End Set
    End Property

    ''' <summary>
    ''' Custom strings are written under the same keys that Read looks for; the base parameter data
    ''' follows.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetString("CustomName", m_custom_name)
      writer.SetString("CustomNickName", m_custom_nickname)
      writer.SetString("CustomDescription", m_custom_description)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Fields are reset to empty first, then each key is read with TryGetString, whose return
      ' value is ignored, so the base Read runs whatever these calls report.
      m_custom_name = String.Empty
      m_custom_nickname = String.Empty
      m_custom_description = String.Empty

      reader.TryGetString("CustomName", m_custom_name)
      reader.TryGetString("CustomNickName", m_custom_nickname)
      reader.TryGetString("CustomDescription", m_custom_description)
      Return MyBase.Read(reader)
    End Function
  End Class
#Region "Outputs"

  ''' <summary>
  ''' Represents the user interface of a cluster output parameter. Do not use.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Never)> _
  Public Class Param_ClusterOutputAttributes
    Inherits GH_Attributes

    ''' <summary>
    ''' Typed back-reference; the tooltip and renderer read its Sources to decide on warnings.
    ''' </summary>
    Private m_owner As Param_ClusterOutput

    Public Sub New(owner As Param_ClusterOutput)
      m_owner = owner
    End Sub
    Public Overrides ReadOnly Property Owner() As IGH_DocumentObject
      Get
        Return m_owner
      End Get
    End Property
    ''' <summary>
    ''' No output grip: data enters from the left through InputGrip, and the marker passes nothing
    ''' on by wire.
    ''' </summary>
    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property InputGrip() As System.Drawing.PointF
      Get
        ' The grip is at pivot.X - 20, just inside the shaft's left end at pivot.X - 22 of the
        ' shared arrow; pivot (100, 50) gives (80, 50).
        Dim grip As New PointF(m_pivot.X - 20, m_pivot.Y)
        Return grip
      End Get
    End Property

    ''' <summary>
    ''' Uses the same hit rules and the same ArrowOutline shape as the input marker, so both markers
    ''' pick identically for a given pivot.
    ''' </summary>
    Public Overrides Function IsPickPoint(pt As System.Drawing.PointF) As Boolean

      If Not m_boundingbox.Contains(pt) Then Return False
      If Selected Then Return True

      Dim outline As GraphicsPath = Param_ClusterInputAttributes.ArrowOutline(GH_Convert.ToPoint(m_pivot))
      Dim rc As Boolean = outline.IsVisible(pt)
      outline.Dispose()

      Return rc

    End Function

    ''' <summary>
    ''' Window and crossing tests mirror the input marker; other methods fall through to the Boolean
    ''' default False.
    ''' </summary>
    Public Overrides Function IsPickPoint(rec As System.Drawing.RectangleF, method As Grasshopper.GUI.GH_PickBox) As Boolean

      Select Case (method)
        Case GH_PickBox.window

          Return rec.Contains(m_boundingbox)

        Case GH_PickBox.crossing

          If (rec.Contains(m_boundingbox)) Then Return True

          Dim outline As GraphicsPath = Param_ClusterInputAttributes.ArrowOutline(GH_Convert.ToPoint(m_pivot))
          Dim rc As Boolean = Param_ClusterInputAttributes.PathBoxRelation_Crossing(outline, rec, 2)
          outline.Dispose()

          Return rc

      End Select

    End Function

    Public Overrides Function IsTtipPoint(pt As System.Drawing.PointF) As Boolean
      Return IsPickPoint(pt)
    End Function

    Public Overrides Function TooltipSetup(tooltip As IGH_Tooltip, canvas_location As System.Drawing.PointF) As Boolean

      ' The source count picks the warning: none gets a note that a source is required, exactly
      ' one gets no description, and two or more get a note on unpredictable behaviour.
      Select Case m_owner.Sources.Count
        Case 0

          tooltip.Icon = m_owner.Icon_24x24
          tooltip.Title = "Cluster Output"
          tooltip.Text = "This object indicates a Cluster output parameter."
          tooltip.Description = "Cluster outputs require a source to function properly."

        Case 1

          tooltip.Icon = m_owner.Icon_24x24
          tooltip.Title = "Cluster Output"
          tooltip.Text = "This object indicates a Cluster output parameter."

        Case Else

          tooltip.Icon = m_owner.Icon_24x24
          tooltip.Title = "Cluster Output"
          tooltip.Text = "This object indicates a Cluster output parameter."
          tooltip.Description = "Cluster outputs that inherit from more than one source may prove to behave unpredictably."

      End Select

      Return True

    End Function

    Protected Overrides Sub Render_Internal(iCanvas As GH_Canvas, iChannel As GH_CanvasChannel)

      ' Unlike the input, this marker also draws on the Wires channel, rendering wires from each
      ' source into its input grip using the owner's wire display setting.
      Select Case iChannel
        Case GH_CanvasChannel.Wires

          RenderConnections(iCanvas.Painter, m_owner.Sources, m_owner.WireDisplay)

        Case GH_CanvasChannel.Objects

          If Selected Then
            'Draw halo
            Dim hgcol As New SolidBrush(Color.FromArgb(184, 191, 211))
            Dim hgpen As New Pen(Color.FromArgb(10, 36, 106))
            iCanvas.Graphics.FillRectangle(hgcol, m_boundingbox)
            iCanvas.Graphics.DrawRectangle(hgpen, GH_Convert.ToRectangle(m_boundingbox))
            hgcol.Dispose()
            hgpen.Dispose()
          End If

          ' The icon shows for zero or several sources, the same two cases the tooltip warns
          ' about.
          If (m_owner.Sources.Count <> 1) Then
            iCanvas.Graphics.DrawImage(My.Resources.Resources.ClusterInfo_16x16, m_pivot.X - 28, m_pivot.Y - 20, 16, 16)
          End If

          Dim pv As Point = GH_Convert.ToPoint(Me.Pivot())
          Dim path As GraphicsPath = Param_ClusterInputAttributes.ArrowOutline(pv)
          Dim near As GraphicsPath = Param_ClusterInputAttributes.ArrowInline(pv)

          ' A 3 px semi-transparent black stroke is drawn before the fill, so the fill covers its
          ' inner half and only an outer shadow rim stays visible.
          Dim shadow As New Pen(Color.FromArgb(40, Color.Black), 3)
          shadow.LineJoin = LineJoin.Round
          iCanvas.Graphics.DrawPath(shadow, path)
          shadow.Dispose()

          ' The light white-to-grey vertical fill inverts the input's dark body; a dark inner
          ' stroke fading in toward the tip and a dark grey outline go on top.
          Dim bgBrush As New LinearGradientBrush(path.GetBounds(), Color.FromArgb(255, 255, 255), Color.FromArgb(200, 200, 200), LinearGradientMode.Vertical)
          bgBrush.WrapMode = WrapMode.TileFlipXY

          iCanvas.Graphics.FillPath(bgBrush, path)
          bgBrush.Dispose()

          Dim infBrush As New LinearGradientBrush(near.GetBounds(), Color.FromArgb(0, Color.Black), Color.FromArgb(70, Color.Black), LinearGradientMode.Horizontal)
          infBrush.WrapMode = WrapMode.TileFlipXY

          Dim infPen As New Pen(infBrush)
          infPen.LineJoin = LineJoin.Miter
          iCanvas.Graphics.DrawPath(infPen, near)

          infPen.Dispose()
          infBrush.Dispose()

          Dim olPen As New Pen(Color.FromArgb(60, 60, 60))
          olPen.LineJoin = LineJoin.Round
          iCanvas.Graphics.DrawPath(olPen, path)
          olPen.Dispose()
          path.Dispose()
          near.Dispose()

      End Select

    End Sub

  End Class

  ''' <summary>
  ''' Represents a cluster output parameter. Do not use.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Never)> _
  Public Class Param_ClusterOutput
    Inherits GH_Param(Of Types.IGH_Goo)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Cluster Output", "Output", "Represents a cluster output gateway parameter", "Params", "Special"))
    End Sub

    ''' <summary>
    ''' Places the output 80 px right of the target; unlike the input constructor, it leaves name,
    ''' nickname and description at their defaults.
    ''' </summary>
    Public Sub New(target As IGH_Param)
      Me.New()
      CreateAttributes()
      Attributes.Pivot = target.Attributes.Pivot + New Size(80, 0)
      Attributes.ExpireLayout()
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New Param_ClusterOutputAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return ClusterOutputID
      End Get
    End Property

    Public Shared ReadOnly Property ClusterOutputID As Guid
      Get
        Return New Guid("{A4B285FE-2E13-4204-B65C-189AA6704DA5}")
      End Get
    End Property

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.quinary
      End Get
    End Property


    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ClusterOutput_24x24
      End Get
    End Property

    Public Overrides Function AppendToInstanceMenu(iMenu As ToolStripDropDown) As Boolean
      Return False
    End Function


    Protected Overrides Function InstantiateT() As Types.IGH_Goo
      Return New GH_ObjectWrapper
    End Function

    Protected Overrides Function PreferredCast(data As Object) As Types.IGH_Goo
      Dim goo As Types.IGH_Goo = GH_Convert.ToGoo(data)
      If goo IsNot Nothing Then Return goo
      Return Nothing
    End Function

    Protected Overrides Sub OnVolatileDataCollected()
      Param_GenericObject.GenericDataCleanup(m_data)
    End Sub

    ''' <summary>
    ''' Holds the same three custom strings, Nothing-to-empty setters and archive keys as the input
    ''' parameter.
    ''' </summary>
    Private m_custom_name As String = [String].Empty
    Private m_custom_nickname As String = [String].Empty
    Private m_custom_description As String = [String].Empty

    Public Property CustomName() As String
      Get
        Return m_custom_name
      End Get
      Set(value As String)
        If value Is Nothing Then
          m_custom_name = [String].Empty
        Else
          m_custom_name = value
        End If
      End Set
    End Property

    Public Property CustomNick() As String
      Get
        Return m_custom_nickname
      End Get
      Set(value As String)
        If value Is Nothing Then
          m_custom_nickname = String.Empty
        Else
          m_custom_nickname = value
        End If
      End Set
    End Property

    Public Property CustomDesc() As String
      Get
        Return m_custom_description
      End Get
      Set(value As String)
        If value Is Nothing Then
          m_custom_description = String.Empty
        Else
          m_custom_description = value
        End If
      End Set
    End Property

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetString("CustomName", m_custom_name)
      writer.SetString("CustomNickName", m_custom_nickname)
      writer.SetString("CustomDescription", m_custom_description)
      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Follows the same reset-then-TryGetString sequence as the input's Read, ignoring return
    ''' values before the base read.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      m_custom_name = String.Empty
      m_custom_nickname = String.Empty
      m_custom_description = String.Empty

      reader.TryGetString("CustomName", m_custom_name)
      reader.TryGetString("CustomNickName", m_custom_nickname)
      reader.TryGetString("CustomDescription", m_custom_description)
      Return MyBase.Read(reader)
    End Function
  End Class

#End Region
End Namespace
