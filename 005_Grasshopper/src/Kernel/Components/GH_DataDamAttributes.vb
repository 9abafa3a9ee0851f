' Draws two stacked buttons onto a data-dam component and gives them tooltips whose labels follow
' the owner's DamOpen flag. When the flag is off the buttons read Open and Close; when it is on
' they read Close and New Value. Layout fixes both button rectangles from the top-left corner of
' the base bounds, and Render and SetupTooltip read those same rectangles, so Layout must run
' before either. Render adds the buttons, and SetupTooltip sets text, only when the first active
' object on the active canvas is a DataDamComponent. A mouse-up that meets an active object which
' is not a DataDamComponent rebuilds the layout.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Components
  Public Class GH_DataDamAttributes
    Inherits GH_ComponentAttributes

#Region " Properties "

    ''' <summary>
    ''' Upper button rectangle, 50 by 100, placed 40 units right of the component's top-left corner;
    ''' it is drawn and hit-tested in both states.
    ''' </summary>
    Private m_viewf As RectangleF
    ''' <summary>
    ''' Lower button rectangle, 50 by 100, placed 10 units left of that corner and 100 units below
    ''' it, so it starts where the upper one's bottom edge ends.
    ''' </summary>
    Private m_viewb As RectangleF

#End Region

#Region " Initialisation "

    Public Sub New(ByVal owner As IGH_Component)
      MyBase.New(owner)
    End Sub

    Protected Overrides Sub Layout()

      ' The base layout runs first so Bounds.Location is current; with bounds at (200, 300) the
      ' buttons come out at (240, 300) and (190, 400).
      MyBase.Layout()

      ' The owner must be a DataDamComponent; otherwise TryCast yields Nothing and reading DamOpen
      ' throws.
      Dim objs As GrasshopperSDK.DataDamComponent = TryCast(Owner, GrasshopperSDK.DataDamComponent)

      If objs.DamOpen = False Then
        m_viewf = New RectangleF(PointF.Add(MyBase.Bounds.Location, New Size(40, 0)), New Size(50, 100))
        m_viewb = New RectangleF(PointF.Add(MyBase.Bounds.Location, New Size(-10, 100)), New Size(50, 100))
        MyBase.Bounds = New RectangleF(MyBase.Bounds.X, MyBase.Bounds.Y, MyBase.Bounds.Width, MyBase.Bounds.Height)
      Else
        m_viewf = New RectangleF(PointF.Add(MyBase.Bounds.Location, New Size(40, 0)), New Size(50, 100))
        m_viewb = New RectangleF(PointF.Add(MyBase.Bounds.Location, New Size(-10, 100)), New Size(50, 100))
        ' Only the open state grows the body: a component 60 units tall becomes 70.
        MyBase.Bounds = New RectangleF(MyBase.Bounds.X, MyBase.Bounds.Y, MyBase.Bounds.Width, MyBase.Bounds.Height + 10)

      End If
    End Sub

#End Region

#Region " Interaction "

    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

      Return MyBase.RespondToMouseMove(sender, e)

    End Function

    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

      ' Stops at the first active object that is not a DataDamComponent, expires and rebuilds the
      ' layout, and returns Release without the base handling; an empty selection, or one holding
      ' only dams, falls through to the base.
      For Each active_object_ In sender.ActiveObjects
        Dim cx = TryCast(active_object_, GrasshopperSDK.DataDamComponent)
        If cx Is Nothing Then
          Me.ExpireLayout()
          Layout()

          Return GH_ObjectResponse.Release

        End If
      Next

      Return MyBase.RespondToMouseUp(sender, e)

    End Function

    Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs)

      Dim objs As GrasshopperSDK.DataDamComponent = TryCast(Owner, GrasshopperSDK.DataDamComponent)
      ' Only the first active object is tested; an empty selection leaves the tooltip untouched.
      If Grasshopper.Instances.ActiveCanvas.ActiveObjects.Count = 0 Then Return
      Dim active_object_ As GH_DocumentObject = Grasshopper.Instances.ActiveCanvas.ActiveObjects.Item(0)

      Dim CNX = TryCast(active_object_, GrasshopperSDK.DataDamComponent)
      If CNX IsNot Nothing Then

        If objs.DamOpen = False Then
          If m_viewf.Contains(canvasPoint) Then
            e.Title = "Open"
            e.Description = "Open DataDam"
          End If

          If m_viewb.Contains(canvasPoint) Then
            e.Title = "Close"
            e.Description = "Close DataDam"
          End If
        Else
          If m_viewf.Contains(canvasPoint) Then
            e.Title = "Close"
            e.Description = "Close DataDam"
          End If

          If m_viewb.Contains(canvasPoint) Then
            e.Title = "New Value"
            e.Description = "New Value"
          End If
        End If
      End If

    End Sub

#End Region

#Region " Rendering "

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

      MyBase.Render(canvas, graphics, channel)

      If channel = GH_CanvasChannel.Objects Then

        If Grasshopper.Instances.ActiveCanvas.ActiveObjects.Count = 0 Then Return
        Dim active_object_ As GH_DocumentObject = Grasshopper.Instances.ActiveCanvas.ActiveObjects.Item(0)

        Dim cx = TryCast(active_object_, GrasshopperSDK.DataDamComponent)
        If cx IsNot Nothing Then

          Dim objs As GrasshopperSDK.DataDamComponent = TryCast(Owner, GrasshopperSDK.DataDamComponent)

          Using button_font As New Font("Arial", 10)
            If objs.DamOpen = False Then
              ' One Font is created per render, shared by both buttons and then disposed. The labels
              ' follow the same state mapping as the tooltips.
              GH_Capsule.RenderEngine.RenderButton(graphics, m_viewf, "Open", button_font, Color.Black, Color.FromArgb(super_color), Color.FromArgb(subtle_color), 2, 2)
              GH_Capsule.RenderEngine.RenderButton(graphics, m_viewb, "Close", button_font, Color.Black, Color.FromArgb(super_color), Color.FromArgb(subtle_color), 2, 2)
            Else
              GH_Capsule.RenderEngine.RenderButton(graphics, m_viewf, "Close", button_font, Color.Black, Color.FromArgb(super_color), Color.FromArgb(subtle_color), 2, 2)
              GH_Capsule.RenderEngine.RenderButton(graphics, m_viewb, "New Value", button_font, Color.Black, Color.FromArgb(super_color), Color.FromArgb(subtle_color), 2, 2)
            End If
          End Using
        End If
      End If

    End Sub

#End Region

  End Class

End Namespace
