' Lays out and draws a component on the canvas as a central content box with a column of input
' parameter slots on its left and output slots on its right. Layout_Internal must run its steps in
' order, because the extents need the parameter boxes and the jagged edges need the extents.
' ExpireLayout_Internal drops the cached boxes and paths, so Render_CreateUIObjects rebuilds the
' boxes on the next render. Rendering passes the First channel on to the input parameters and
' draws the body, icon or nickname, and parameter labels on the Objects channel.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Components

Imports System.Collections.Generic
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Attributes

  Partial Public Class EH_ComponentAttributes : Inherits EH_Attributes

#Region "Members"
    ''' <summary>
    ''' Component whose input and output parameters drive every layout and render step here; typed
    ''' as IEH_Component, while the Owner property exposes it as IEH_DefinitionObject.
    ''' </summary>
    Protected m_Owner As IEH_Component
    ''' <summary>
    ''' Cached outline box spanning the bounding box with parameter grips; Nothing means it must be
    ''' rebuilt.
    ''' </summary>
    Protected r_outlinebox As EH_UI_Box
    Protected r_compbox As EH_UI_Box
    ''' <summary>
    ''' GraphicsPath objects owned by this instance; they are disposed before being cleared on
    ''' relayout and on expiry.
    ''' </summary>
    Protected r_customshapes As New List(Of Drawing2D.GraphicsPath)
#End Region

#Region "Constructor"
    Public Sub New(ByVal nComponent As IEH_Component)
      If nComponent Is Nothing Then
        ' A null component is reported through ASSERT_Util; the assignment below runs either way.
        ASSERT_Util.ASSERT(New Guid("{CA1FEBD9-3FB5-4f93-97C0-246C6C640131}"), "EH_ComponentAttributes cannot be constructed without a valid Component pointer")
      End If
      m_Owner = nComponent
    End Sub
#End Region

#Region "Accessors"
    Public Overrides Property Owner() As IEH_DefinitionObject
      Get
        Return m_Owner
      End Get
      Set(ByVal value As IEH_DefinitionObject)
        ' After the assertion, DirectCast throws for a non-component value, while Nothing is
        ' stored as Nothing.
        If value Is Nothing OrElse Not TypeOf value Is IEH_Component Then
          ASSERT_Util.ASSERT(New Guid("{39C6E176-D7FF-40e1-8483-0403B2878039}"), "Attribute owner cannot be non-component")
        End If
        m_Owner = DirectCast(value, IEH_Component)
      End Set
    End Property

    ''' <summary>
    ''' The copy shares the same owner component rather than a copy of it.
    ''' </summary>
    Public Overrides Function Duplicate() As IEH_Attributes
      Dim att As EH_ComponentAttributes
      att = New EH_ComponentAttributes(m_Owner)
      att.CopyDefaultData(Me)

      Return att
    End Function

    ''' <summary>
    ''' Order is this object, then each input's subtree, then each output's subtree.
    ''' </summary>
    Public Overrides Sub AppendToAttributeTree(ByVal aList As System.Collections.Generic.List(Of IEH_Attributes))
      aList.Add(Me)

      For Each input As IEH_Param In m_Owner.Params.Input
        input.Attributes.AppendToAttributeTree(aList)
      Next
      For Each output As IEH_Param In m_Owner.Params.Output
        output.Attributes.AppendToAttributeTree(aList)
      Next
    End Sub
#End Region

#Region "Layout"
    ''' <summary>
    ''' Paths are disposed before clearing because GraphicsPath holds GDI+ resources.
    ''' </summary>
    Protected Overrides Sub ExpireLayout_Internal()
      r_outlinebox = Nothing
      r_compbox = Nothing
      If r_customshapes IsNot Nothing Then
        For Each gp As GraphicsPath In r_customshapes
          gp.Dispose()
        Next
        r_customshapes.Clear()
      End If
    End Sub

    Protected Overrides Sub Layout_Internal()
      LayoutComponentBox()
      LayoutInputParams()
      LayoutOutputParams()
      LayoutExtents()
      LayoutJaggedEdges()
    End Sub
    ''' <summary>
    ''' Splits the content box height equally among inputs. Example: height 60 with 3 inputs gives
    ''' slots 20 tall at Y, Y+20, Y+40; a widest nickname of 10 px gives width max(16, 12) = 16,
    ''' placed from contentbox.X-16 to contentbox.X.
    ''' </summary>
    Protected Sub LayoutInputParams()
      Dim Count As Integer = m_Owner.Params.Input.Count
      ' With no inputs no slots exist; LayoutJaggedEdges draws a jagged left edge instead.
      If Count = 0 Then Return

      Dim ToSmall = m_contentbox.Height / Count
      Dim ToWide As Integer = 0
      For Each Param As IEH_Param In m_Owner.Params.Input
        ToWide = Math.Max(ToWide, EH_FontServer.StringWidth(Param.NickName, EH_FontServer.Standard))
      Next
      ToWide = Math.Max(ToWide + 6, 12)

      For X As Integer = 0 To Count - 1
        Dim Param As IEH_Param = m_Owner.Params.Input(X)

        ' Parameters without attributes get linked ones tied to this component.
        If Param.Attributes Is Nothing Then
          Param.UpdateAttributes(New EH_LinkedParamAttributes(Param, Me))
        End If

        Dim SX As Single = m_contentbox.X - ToWide
        Dim SY As Single = m_contentbox.Y + X * ToSmall
        ' Pivot is the slot centre, e.g. (X-8, Y+10) for the first slot in the example above.
        Param.Attributes.Pivot = New PointF(SX + 0.5F * ToWide, SY + 0.5F * ToSmall)
        Param.Attributes.ContentBox = EH_Convert.ToRectangle(New RectangleF(SX, SY, ToWide, ToSmall))
        Param.Attributes.BoundingBox = Param.Attributes.ContentBox
      Next
    End Sub
    ''' <summary>
    ''' Mirrors LayoutInputParams, but the slot column starts at the content box's right edge.
    ''' </summary>
    Protected Sub LayoutOutputParams()
      Dim Count As Integer = m_Owner.Params.Output.Count
      If Count = 0 Then Return

      Dim ToSmall = m_contentbox.Height / Count
      Dim ToWide As Integer = 0
      For Each Param As IEH_Param In m_Owner.Params.Output
        ToWide = System.Math.Max(ToWide, EH_FontServer.StringWidth(Param.NickName, EH_FontServer.Standard))
      Next
      ToWide = Math.Max(ToWide + 6, 12)

      For X As Integer = 0 To Count - 1
        Dim Param As IEH_Param = m_Owner.Params.Output(X)

        If Param.Attributes Is Nothing Then
          Param.UpdateAttributes(New EH_LinkedParamAttributes(Param, Me))
        End If

        Dim SX As Single = m_contentbox.Right
        Dim SY As Single = m_contentbox.Y + X * ToSmall
        Param.Attributes.Pivot = New PointF(SX + 0.5F * ToWide, SY + 0.5F * ToSmall)
        Param.Attributes.ContentBox = EH_Convert.ToRectangle(New RectangleF(SX, SY, ToWide, ToSmall))
        Param.Attributes.BoundingBox = Param.Attributes.ContentBox
      Next
    End Sub
    ''' <summary>
    ''' Bounding box is the union of the content box and every parameter box, then grown by 2 on
    ''' each side (4 wider and taller overall).
    ''' </summary>
    Protected Sub LayoutExtents()
      m_boundingbox = m_contentbox

      For Each ip As IEH_Param In m_Owner.Params.Input
        m_boundingbox = RectangleF.Union(m_boundingbox, ip.Attributes.BoundingBox)
      Next

      For Each ip As IEH_Param In m_Owner.Params.Output
        m_boundingbox = RectangleF.Union(m_boundingbox, ip.Attributes.BoundingBox)
      Next

      m_boundingbox.Inflate(2.0F, 2.0F)
    End Sub
    ''' <summary>
    ''' A side with no parameters gets a zigzag edge along the bounding box instead of grips.
    ''' </summary>
    Protected Sub LayoutJaggedEdges()
      For X As Integer = 0 To r_customshapes.Count - 1
        r_customshapes(X).Dispose()
      Next
      r_customshapes.Clear()

      If m_Owner.Params.Input.Count = 0 Then r_customshapes.Add(CreateJaggedEdge(m_boundingbox, AnchorStyles.Left))
      If m_Owner.Params.Output.Count = 0 Then r_customshapes.Add(CreateJaggedEdge(m_boundingbox, AnchorStyles.Right))
    End Sub
    ''' <summary>
    ''' Points run bottom-to-top on the left, top-to-bottom on the right, left-to-right on top and
    ''' right-to-left on the bottom, so in screen coordinates the cross product below pushes the
    ''' teeth outward on each side.
    ''' </summary>
    Protected Function CreateJaggedEdge(ByVal Box As RectangleF, ByVal Edge As AnchorStyles) As GraphicsPath
      Select Case Edge
        Case AnchorStyles.Left
          Return CreateJaggedEdge(New PointF(Box.Left, Box.Bottom), New PointF(Box.Left, Box.Top))
        Case AnchorStyles.Right
          Return CreateJaggedEdge(New PointF(Box.Right, Box.Top), New PointF(Box.Right, Box.Bottom))
        Case AnchorStyles.Top
          Return CreateJaggedEdge(New PointF(Box.Left, Box.Top), New PointF(Box.Right, Box.Top))
        Case AnchorStyles.Bottom
          Return CreateJaggedEdge(New PointF(Box.Right, Box.Bottom), New PointF(Box.Left, Box.Bottom))
        Case Else
          Return Nothing
      End Select
    End Function
    ''' <summary>
    ''' The offset is tangent × (0,0,1) = (ty, -tx); for a left edge running upward (tangent 0,-1)
    ''' that is (-1,0), scaled by 4 to put tooth tips outside the box.
    ''' </summary>
    Protected Function CreateJaggedEdge(ByVal A As PointF, ByVal B As PointF) As Drawing2D.GraphicsPath
      Dim myline As New RMA.OpenNURBS.OnLine(New RMA.OpenNURBS.On3dPoint(A.X, A.Y, 0.0), New RMA.OpenNURBS.On3dPoint(B.X, B.Y, 0.0))
      Dim myright As RMA.OpenNURBS.On3dVector
      Dim mydelta As RMA.OpenNURBS.On3dVector = myline.Tangent()
      myright = RMA.OpenNURBS.OnUtil.ON_CrossProduct(mydelta, New RMA.OpenNURBS.On3dVector(0, 0, 1))
      myright = myright * 4.0#

      Dim t As Double = myline.Length
      Dim myshape As Drawing2D.GraphicsPath

      myshape = New Drawing2D.GraphicsPath
      ' One tooth per roughly 6 units: a length of 60 gives 10 teeth with d = 0.1. A length under
      ' 3 rounds to 0 teeth, making d infinite and the loop bound negative infinity, so no teeth
      ' are added.
      Dim ts As Integer = Convert.ToInt32(t / 6)
      Dim d As Double = 1.0# / ts
      ' The bound 1 - 0.5d stops floating-point drift in x from adding an extra tooth past the
      ' end.
      For x As Double = 0.0# To 1.0# - 0.5 * d Step d
        Dim ptA As RMA.OpenNURBS.On3dPoint = myline.PointAt(x + 0.0 * d)
        ' Each tooth goes from the segment start to an outward-shifted midpoint and back to the
        ' segment end.
        Dim ptB As RMA.OpenNURBS.On3dPoint = myline.PointAt(x + 0.5 * d) + myright
        Dim ptC As RMA.OpenNURBS.On3dPoint = myline.PointAt(x + 1.0 * d)

        Dim pa As PointF = New PointF(Convert.ToSingle(ptA.x), Convert.ToSingle(ptA.y))
        Dim pb As PointF = New PointF(Convert.ToSingle(ptB.x), Convert.ToSingle(ptB.y))
        Dim pc As PointF = New PointF(Convert.ToSingle(ptC.x), Convert.ToSingle(ptC.y))

        myshape.AddLine(pa, pb)
        myshape.AddLine(pb, pc)
      Next
      ' Closing joins the last point back to the first along the box edge, so filling covers
      ' exactly the teeth.
      myshape.CloseAllFigures()
      Return myshape
    End Function
#End Region

#Region "Interaction"
    Public Overrides ReadOnly Property PathName() As String
      Get
        ' E.g. nickname "Add" and name "Addition" give "Add (Addition)".
        Return String.Format("{0} ({1})", m_Owner.NickName, m_Owner.Name)
      End Get
    End Property
    Public Overrides Function TooltipSetup(ByRef tooltip_title As String, ByRef tooltip_text As String, ByRef tooltip_block As String, ByRef tooltip_icon As System.Drawing.Bitmap, ByVal canvas_location As System.Drawing.PointF) As Boolean
      tooltip_icon = Owner.Icon_24x24
      tooltip_title = PathName
      tooltip_text = Owner.Description
      tooltip_block = Owner.InstanceDescription
      ' The block is dropped when it would repeat the description text.
      If tooltip_text = tooltip_block Then tooltip_block = Nothing
      Return True
    End Function

#End Region

#Region "Rendering"
    ''' <summary>
    ''' Boxes are only rebuilt when cached as Nothing, which happens after ExpireLayout_Internal.
    ''' </summary>
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As EH_Canvas)
      'Create Graphics Boxes
      If r_outlinebox Is Nothing Then
        ' Palette follows the runtime message level: white by default, Warning or Error otherwise.
        Dim palette As EH_Box_Palette = EH_Box_Palette.White
        Select Case m_Owner.RuntimeMessageLevel
          Case EH_RuntimeMessageLevel.Warning : palette = EH_Box_Palette.Warning
          Case EH_RuntimeMessageLevel.Error : palette = EH_Box_Palette.Error
        End Select
        r_outlinebox = New EH_UI_Box(m_boundingbox, palette, 8, 3)
        ' One grip per parameter at the Y of its attributes' grip point.
        For Each p As IEH_Param In m_Owner.Params.Input
          r_outlinebox.AddInputGrip(p.Attributes.InputGrip.Y)
        Next
        For Each p As IEH_Param In m_Owner.Params.Output
          r_outlinebox.AddOutputGrip(p.Attributes.OutputGrip.Y)
        Next
      End If
      If r_compbox Is Nothing Then
        ' Black box over the content area carrying the nickname in large vertical text.
        r_compbox = New EH_UI_Box(m_contentbox, EH_Box_Palette.Black, m_Owner.NickName, EH_FontServer.Large, EH_Box_TextOrientation.Vertical, 8, 3)
      End If
    End Sub

    Protected Overrides Sub Render_Internal(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel)
      Select Case iChannel
        Case EH_CanvasChannel.First
          ' Input parameters draw their First-channel content before any component body is drawn.
          For Each ip As IEH_Param In m_Owner.Params.Input
            ip.Attributes.Render(iCanvas, EH_CanvasChannel.First)
          Next

        Case EH_CanvasChannel.Objects
          ' Skips drawing when the bounding box is off-screen, with a margin of 10.
          If Not iCanvas.Viewport.IsVisible(m_boundingbox, 10) Then Return     'check for visibility

          If r_outlinebox Is Nothing Then
            ASSERT_Util.ASSERT(New Guid("{B3A1AAFB-E145-40b2-A5C6-FFB99216E02A}"), "Component Extents Box is null")
            Return
          End If
          If r_compbox Is Nothing Then
            ASSERT_Util.ASSERT(New Guid("{B3A1AAFB-E145-40b2-A5C6-FFB99216E02A}"), "Component Object Box is null")
            Return
          End If

          Dim g As Graphics = iCanvas.Graphics
          g.SmoothingMode = SmoothingMode.HighQuality

          ' Jagged edges are filled before the outline box so the box is drawn over their base.
          If r_customshapes IsNot Nothing Then
            For Each gp As GraphicsPath In r_customshapes
              iCanvas.Graphics.FillPath(Brushes.Black, gp)
            Next
          End If

          ' In icon mode the outline box carries the preview flag and the component box shows the
          ' icon, falling back to a default white icon; otherwise the component box shows the
          ' nickname and carries the preview flag.
          If Owner.IconDisplayMode = EH_IconDisplayMode.icon Then
            r_outlinebox.RenderToDevice(g, m_selected, m_Owner.PreviewGeometry, False)
            If (m_Owner.Icon_24x24 Is Nothing) Then
              r_compbox.RenderIconInBox(My.Resources.Resources.Default_24x24_WhiteIcon, iCanvas.Graphics, InterpolationMode.HighQualityBicubic, 0.5F, 0, 0)
            Else
              r_compbox.RenderIconInBox(m_Owner.Icon_24x24, iCanvas.Graphics, InterpolationMode.HighQualityBicubic, 0.5F, 0, 0)
            End If
          Else
            r_outlinebox.RenderToDevice(g, m_selected, False)
            r_compbox.RenderToDevice(g, m_selected, m_Owner.PreviewGeometry, True)
          End If

          ' Parameter labels are only drawn at zooms above 0.4.
          If iCanvas.Viewport.Zoom > 0.4 Then
            Dim bfm As New StringFormat(StringFormatFlags.NoWrap)
            bfm.Alignment = StringAlignment.Center
            bfm.LineAlignment = StringAlignment.Center

            ' ClearType is used only at exactly 1:1 zoom; any other zoom uses anti-aliasing.
            If iCanvas.Viewport.Zoom = 1.0 Then
              g.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
            Else
              g.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
            End If

            ' BlendByte is given the zoom with the 0.4 to 0.8 and 0 to 255 ranges; its result
            ' becomes the label alpha.
            Dim cli As Integer = EH_GraphicsUtil.BlendByte(0.4, 0.8, 0, 255, iCanvas.Viewport.Zoom)
            Dim cle As Color = System.Drawing.Color.FromArgb(cli, EH_UI_Box.TextColor(r_outlinebox.Palette, m_selected))
            Dim fi As New SolidBrush(cle)

            For Each ip As IEH_Param In m_Owner.Params.Input
              g.DrawString(ip.NickName, EH_FontServer.Standard, fi, ip.Attributes.ContentBox, bfm)
            Next
            For Each ip As IEH_Param In m_Owner.Params.Output
              g.DrawString(ip.NickName, EH_FontServer.Standard, fi, ip.Attributes.ContentBox, bfm)
            Next

            ' Brush and format are created per render and released here.
            fi.Dispose()
            bfm.Dispose()
          End If

      End Select
    End Sub
#End Region

  End Class

End Namespace
