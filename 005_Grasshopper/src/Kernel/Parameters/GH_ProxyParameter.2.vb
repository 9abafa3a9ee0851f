' Defines a placeholder parameter that carries only a Guid, exposed as ProxyGuid, and draws itself
' on the canvas as an error icon. The parameter creates its own attributes in the constructor, and
' these give it a fixed 24-pixel square around the pivot with no wire grips. It uses hidden
' exposure and returns Nothing for both its instance and data descriptions.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Parameters

  Public Class GH_ProxyParameterAttributes
    Inherits GH_Attributes(Of GH_ProxyParameter)

    Public Sub New(ByVal owner As GH_ProxyParameter)
      MyBase.New(owner)
    End Sub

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

    Public Overrides ReadOnly Property OutputGrip As PointF
      Get
        Return MyBase.Pivot
      End Get
    End Property

    Protected Overrides Sub Layout()
      ' The box is 24 by 24 and centred on the pivot. For example, a pivot at (100, 50) gives
      ' bounds from (88, 38) to (112, 62).
      MyBase.Bounds = New RectangleF(MyBase.Pivot.X - 12, MyBase.Pivot.Y - 12, 24, 24)
    End Sub

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      ' The icon is drawn only on the Objects channel; every other channel draws nothing.
      If (channel = GH_CanvasChannel.Objects) Then
        graphics.DrawImage(My.Resources.Res_SignalIcons.Error_24x24, MyBase.Bounds)
      End If
    End Sub
  End Class

  Public NotInheritable Class GH_ProxyParameter
    Inherits GH_Param(Of GH_Guid)
    Implements IGH_ProxyParameter

    Public Sub New(ByVal nUUID As Guid)
      MyBase.New(New GH_InstanceDescription("Unresolved Proxy", "~", "Represents a proxy parameter which remained unresolved after a botched file IO operation.", "Params", "Special"))
      ' The attributes are created before the Guid is stored. m_UUID already exists here because
      ' its field initializer runs right after MyBase.New.
      Me.CreateAttributes()
      Me.m_UUID.Value = nUUID
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides Sub CreateAttributes()
      Me.Attributes = New GH_ProxyParameterAttributes(Me)
    End Sub
    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        Return Nothing
      End Get
    End Property
    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides Function VolatileDataDescription() As String
      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{9F3A2ED3-6486-441e-8DAC-CF7B6E3B33D1}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_SignalIcons.Error_24x24
      End Get
    End Property

    Private m_UUID As New GH_Guid()

    ReadOnly Property ProxyGuid As Guid Implements IGH_ProxyParameter.ProxyGuid
      Get
        Return Me.m_UUID.Value
      End Get
    End Property

  End Class

End Namespace
