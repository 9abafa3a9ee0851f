' Stands in for a parameter that stayed unresolved, keeping only the Guid it was built with, which
' ProxyGuid returns for IGH_ProxyParameter. The constructor creates its canvas attributes and then
' stores the Guid. It is hidden from exposure and floating in kind, gives no descriptions, and
' shows the error icon.
Option Strict On

Imports System
Imports System.Drawing

Imports System.Windows.Forms


Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Parameters
  Public NotInheritable Class GH_ProxyParameter : Inherits GH_Param(Of Types.GH_Guid) : Implements IGH_ProxyParameter


    ''' <summary>
    ''' Created here so the constructor only has to set Value; this is the only state ProxyGuid
    ''' reads.
    ''' </summary>
    Private m_UUID As New Types.GH_Guid()

    Public Sub New(nUUID As Guid)
      MyBase.New(New GH_InstanceDescription("Unresolved Proxy", "~", "Represents a proxy parameter which remained unresolved after a botched file IO operation.", "Params", "Special"))
      ' Setting up the attributes before storing the Guid is harmless, because the attributes
      ' never read ProxyGuid.
      CreateAttributes()
      m_UUID.Value = nUUID
    End Sub

    Public ReadOnly Property ProxyGuid As Guid Implements IGH_ProxyParameter.ProxyGuid
      Get
        Return m_UUID.Value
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
        Return Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return Grasshopper.Kernel.GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides Function VolatileDataDescription() As String
      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        ' Builds a new Guid on each call, but from the same fixed text, so every instance reports
        ' the same component id whatever its ProxyGuid.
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
