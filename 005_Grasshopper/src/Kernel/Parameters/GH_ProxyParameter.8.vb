' Stands in for a parameter that could not be resolved. It carries only the Guid it was
' constructed with and reports itself as hidden and floating. The constructor stores that Guid,
' and ProxyGuid and InstanceDescription read it back. CreateAttributes hands all drawing to
' GH_ProxyParameterAttributes.
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a placeholder for a parameter that could not be loaded.
  ''' </summary>
  Public NotInheritable Class GH_ProxyParameter
    Inherits GH_Param(Of GH_Guid)
    Implements IGH_ProxyParameter

    ''' <summary>
    ''' Guid of the object this proxy stands in for. The constructor sets it once, and the shown
    ''' code only reads it afterwards.
    ''' </summary>
    Private m_proxy_guid As Guid

    Public Sub New(ByVal proxy_guid As Guid)
      m_proxy_guid = proxy_guid
    End Sub

    Public ReadOnly Property ProxyGuid As Guid Implements IGH_ProxyParameter.ProxyGuid
      Get
        Return m_proxy_guid
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ProxyParameterAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        ' Example: a proxy built with Guid g describes itself as "Proxy for missing parameter g",
        ' with g in its default hyphenated form.
        Return String.Format("Proxy for missing parameter {0}", ProxyGuid)
      End Get
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides Function VolatileDataDescription() As String
      Return "Proxy parameters do not carry data."
    End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A new Guid is built on each call, but always from the same literal. Every proxy instance
        ' therefore reports one component id, whatever its ProxyGuid.
        Return New Guid("6B8E2F0A-3D94-4C71-A5E2-91C07D4B8F36")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return Nothing
      End Get
    End Property

  End Class
End Namespace
