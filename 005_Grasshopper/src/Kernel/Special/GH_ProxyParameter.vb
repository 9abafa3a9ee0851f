' Represents a parameter that stands in for an unresolved proxy, remembering the GUID it was
' created with and exposing it through IGH_ProxyParameter. It is hidden from the toolbar,
' floating, and reports no descriptions. Its attributes draw it as a 24-pixel error icon centred
' on the pivot, with no wire grips.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI


Namespace Grasshopper.Kernel.Special

  Public Class GH_ProxyParameterAttributes
    Inherits GH_Attributes(Of GH_ProxyParameter)

    Public Sub New(owner As GH_ProxyParameter)
      MyBase.New(owner)
    End Sub

    ''' <summary>
    ''' Neither grip is offered, so wires cannot be attached to this object on the canvas.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Reports the pivot as the output grip even though HasOutputGrip is False.
    ''' </summary>
    Public Overrides ReadOnly Property OutputGrip As PointF
      Get
        Return Me.Pivot
      End Get
    End Property

    ''' <summary>
    ''' Centres a 24x24 box on the pivot, e.g. pivot (100, 50) gives bounds from (88, 38) to (112,
    ''' 62).
    ''' </summary>
    Protected Overrides Sub Layout()
      Me.Bounds = New RectangleF(Me.Pivot.X - 12, Me.Pivot.Y - 12, 24, 24)
    End Sub

    ''' <summary>
    ''' Only the Objects channel draws anything, and it draws the error icon stretched to the
    ''' bounds.
    ''' </summary>
    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As System.Drawing.Graphics, channel As GH_CanvasChannel)
      If channel = GH_CanvasChannel.Objects Then
        graphics.DrawImage(My.Resources.Res_SignalIcons.Error_24x24, Me.Bounds)
      End If
    End Sub

  End Class

  Public NotInheritable Class GH_ProxyParameter
    Inherits GH_Param(Of GH_Guid)
    Implements IGH_ProxyParameter

    Public Sub New(nUUID As Guid)
      MyBase.New(New GH_InstanceDescription("Unresolved Proxy", "~", "Represents a proxy parameter which remained unresolved after a botched file IO operation.", "Params", "Special"))
      ' Attributes are created inside the constructor, so the object is drawable as soon as it
      ' exists.
      CreateAttributes()
      ' The m_UUID field initializer has already run after MyBase.New, so Value can be assigned
      ' here.
      m_UUID.Value = nUUID
    End Sub

    Public ReadOnly Property ProxyGuid As Guid Implements IGH_ProxyParameter.ProxyGuid
      Get
        Return m_UUID.Value
      End Get
    End Property
    Private m_UUID As New GH_Guid()

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides Sub CreateAttributes()
      Me.Attributes = New GH_ProxyParameterAttributes(Me)
    End Sub

    ''' <summary>
    ''' Returning Nothing here and from VolatileDataDescription leaves this parameter without
    ''' descriptive text.
    ''' </summary>
    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        Return Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides Function VolatileDataDescription() As String
      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{9F3A2ED3-6486-441e-8DAC-CF7B6E3B33D1}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_SignalIcons.Error_24x24
      End Get
    End Property
  End Class

End Namespace
