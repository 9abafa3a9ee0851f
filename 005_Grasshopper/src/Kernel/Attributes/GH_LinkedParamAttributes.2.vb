' Attributes for a parameter that takes its bounds straight from the owner and shows no grips. The
' tooltip combines nickname, kind and data type. Render picks a palette style in order of hidden,
' locked, then wiring state, draws the parameter inside bounds inset by 2, and adds a reverse grip
' only for the standard style.
Option Strict On

Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Bitmap
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Attributes

  Public Class GH_LinkedParamAttributes
    Inherits GH_Attributes(Of IGH_Param)

    Public Sub New(ByVal owner As IGH_Param)
      MyBase.New(owner)
    End Sub

#Region " Methods "

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)

      ' The title is the nickname followed by the friendly name of the owner's kind in
      ' parentheses.
      e.Title = Owner.NickName & " (" & GH_ComponentParamServer.FriendlyName(Owner.Kind) & ")"

      Dim type As String = Owner.TypeName
      e.Description = Owner.InstanceDescription
      ' When TypeName is Nothing or empty, the description stays the bare instance description;
      ' otherwise a "Data type is ..." line is put in front of it.
      If (String.IsNullOrEmpty(type) = False) Then
        e.Description = "Data type is " & type & vbLf & Owner.InstanceDescription
      End If

    End Sub
    Protected Overrides Sub Layout()

      ' The owner bounds are rounded to a whole-number rectangle and shrunk by 2 on every side, so
      ' 100 by 20 becomes 96 by 16. The outer bounds keep the full owner size.
      m_innerBounds = GH_Convert.ToRectangle(Owner.Bounds)
      m_innerBounds.Inflate(-2, -2)

      m_bounds = Owner.Bounds

    End Sub

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

      If channel = GH_CanvasChannel.Objects Then

        Dim style As GH_PaletteStyle = Nothing

        ' Hidden wins over locked, and both win over the wiring-based styles.
        If Owner.Hidden Then
          style = GH_Skin.param_primary_hidden
        ElseIf Owner.Locked Then
          style = GH_Skin.param_primary_locked
        Else

          style = GH_Skin.param_primary_standard

          Dim sources As Integer = Owner.SourceCount
          Dim recipients As Integer = Owner.Recipients.Count

          ' No sources with at least one recipient gives the exposed style, sources without
          ' recipients gives the stored style, and both or neither keep the standard style.
          If sources = 0 AndAlso recipients > 0 Then
            style = GH_Skin.param_primary_exposed
          ElseIf sources > 0 AndAlso recipients = 0 Then
            style = GH_Skin.param_primary_stored
          End If

        End If

        ' Smoothing is requested only when zoomed in beyond 0.35.
        Dim smooth As Boolean = (canvas.Viewport.Zoom > 0.35F)
        RenderParameter(canvas, graphics, m_innerBounds, style.Background, style.Edge, ICON_STANDARD, smooth)

        If Owner.Reverse Then
          ' The reverse grip appears only when the style stayed standard, so hidden, locked,
          ' exposed or stored parameters never show it.
          If style Is GH_Skin.param_primary_standard Then
            RenderParameterReverseGrip(canvas, graphics)
          End If
        End If

      End If

    End Sub

#End Region

  End Class


End Namespace
