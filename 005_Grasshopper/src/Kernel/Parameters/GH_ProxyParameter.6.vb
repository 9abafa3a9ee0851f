' Provides a hidden, floating placeholder parameter whose only data is the Guid passed to its
' constructor, which it exposes through IGH_ProxyParameter. The constructor sets the instance
' description, creates the attributes, then stores the Guid. Drawing is handed to
' GH_ProxyParameterAttributes, and both description overrides return Nothing.
Imports System
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Parameters

  Public NotInheritable Class GH_ProxyParameter
    Inherits GH_Param(Of GH_Guid)
    Implements IGH_ProxyParameter

    ''' <summary>
    ''' Initialized at declaration, so the object exists before the constructor body assigns its
    ''' Value.
    ''' </summary>
    Private m_UUID As New GH_Guid
    Public Sub New(ByVal nUUID As Guid)
      MyBase.New(New GH_InstanceDescription("Unresolved Proxy", "~", "Represents a proxy parameter which remained unresolved after a botched file IO operation.", "Kernel"), False)
      CreateAttributes()
      m_UUID.Value = nUUID
    End Sub

    Public ReadOnly Property ProxyGuid() As Guid Implements IGH_ProxyParameter.ProxyGuid
      Get
        ' Returns the Guid given at construction; only the constructor writes m_UUID, so this
        ' value stays fixed afterwards.
        Return m_UUID.Value
      End Get
    End Property

#Region "Standard Overrides"
    'Don't let anyone see this or use it.
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides Sub CreateAttributes()
      Attributes = New GH_ProxyParameterAttributes(Me)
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

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed Guid for this parameter type as a whole, unlike ProxyGuid, which differs per
        ' instance.
        Return New Guid("{9F3A2ED3-6486-441e-8DAC-CF7B6E3B33D1}")
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Error_24x24
      End Get
    End Property
#End Region

  End Class

End Namespace
