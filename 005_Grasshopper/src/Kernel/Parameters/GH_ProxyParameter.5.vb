' A Grasshopper parameter that holds only a Guid, exposed through IGH_ProxyParameter, and stands
' in for a parameter the kernel could not resolve. The constructor describes it, installs
' proxy-specific attributes and then stores the Guid. It is hidden, floating, gives no descriptive
' text and shows an error icon.
Option Explicit On
Option Strict Off

Imports System
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  Public NotInheritable Class GH_ProxyParameter
    Inherits GH_Param(Of GH_Guid)
    Implements IGH_ProxyParameter

    ''' <summary>
    ''' Starts as an empty GH_Guid; the constructor sets its Value and ProxyGuid reads it back.
    ''' </summary>
    Private m_UUID As New GH_Guid()

    Public Sub New(ByVal nUUID As Guid)
      MyBase.New(New GH_InstanceDescription("Unresolved Proxy", "~", "Represents a proxy parameter which remained unresolved after a botched file IO operation.", "Kernel"))
      CreateAttributes()
      m_UUID.Value = nUUID
    End Sub
    Public ReadOnly Property ProxyGuid() As Guid Implements Kernel.IGH_ProxyParameter.ProxyGuid
      Get
        Return m_UUID.Value
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Public Overrides Sub CreateAttributes()
      Me.Attributes = New GH_ProxyParameterAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        Return Nothing ' No need to bother the user with insane stuff.
      End Get
    End Property

    Public Overrides ReadOnly Property Kind As Kernel.GH_ParamKind
      Get
        ' Floating means it stands alone rather than as a component's input or output.
        Return GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides Function VolatileDataDescription() As String
      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' This fixed Guid identifies the proxy type itself and is separate from ProxyGuid.
        Return New Guid("{9F3A2ED3-6486-441e-8DAC-CF7B6E3B33D1}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_SignalIcons.Error_24x24
      End Get
    End Property
  End Class
End Namespace
