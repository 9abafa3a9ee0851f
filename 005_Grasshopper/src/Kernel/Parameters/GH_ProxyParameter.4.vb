' Represents an object whose ID could not be resolved, and carries that ID in a GH_Guid so it can
' be read back through ProxyGuid. The constructor sets up the base with a fixed description,
' creates the proxy attributes and then stores the ID. The overrides keep the parameter hidden and
' floating, and make it return no instance or data description text.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Drawing

Imports Grasshopper
Imports Grasshopper.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Provides a component parameter for unresolved proxy objects.
  ''' </summary>
  Public NotInheritable Class GH_ProxyParameter
    Inherits GH_Param(Of GH_Guid)
    Implements Kernel.IGH_ProxyParameter

#Region " Construction "
    ''' <summary>
    ''' Create a new proxy parameter with the specified ID.
    ''' </summary>
    ''' <param name="nUUID">The ID of the object you wish to represent.</param>
    Public Sub New(ByVal nUUID As Guid)
      Call MyBase.New(New GH_InstanceDescription("Unresolved Proxy", "~", "Represents a proxy parameter which remained unresolved after a botched file IO operation.", "Kernel"))
      ' The attributes receive this instance before the ID is assigned, so the stored Guid is not
      ' yet set while they are being built.
      Me.CreateAttributes()
      Me.m_UUID.Value = nUUID
    End Sub

#End Region

#Region " Properties "
    ''' <summary>
    ''' The wrapper is created by its field initializer, which VB runs right after the base
    ''' constructor call, so it already exists when the constructor body writes its Value.
    ''' </summary>
    Private m_UUID As New GH_Guid
    Public ReadOnly Property ProxyGuid() As System.Guid Implements Kernel.IGH_ProxyParameter.ProxyGuid
      Get
        Return m_UUID.Value
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides Sub CreateAttributes()
      Me.Attributes = New GH_ProxyParameterAttributes(Me)
    End Sub
    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        ' Returns Nothing instead of description text, as VolatileDataDescription also does.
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
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{9F3A2ED3-6486-441e-8DAC-CF7B6E3B33D1}")
      End Get
    End Property
    Protected Overloads Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_SignalIcons.Error_24x24
      End Get
    End Property
#End Region


  End Class

End Namespace
