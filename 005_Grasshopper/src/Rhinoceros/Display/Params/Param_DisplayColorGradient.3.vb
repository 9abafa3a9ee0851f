' Declares a persistent Grasshopper parameter for GH_DisplayColorGradient values that takes no
' part in user interaction or viewport drawing. Incoming data is wrapped through PreferredCast.
' Both prompts and their menu entries are overridden, so a value can only arrive by wiring or from
' stored data, never by picking. The IGH_PreviewObject members report the parameter as hidden and
' unable to preview, with an empty clipping box and no drawing.
Imports System.Collections.Generic
Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_DisplayColorGradient
    Inherits GH_PersistentParam(Of GH_DisplayColorGradient)
    Implements IGH_PreviewObject

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Saved definitions find this parameter by this identifier, so it must not change.
        Return New Guid("{C3FBC013-DE5C-4cc8-AC74-135032E0BDBE}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Or adds the obscure flag to whatever exposure the base reports instead of replacing it.
        Return MyBase.Exposure Or GH_Exposure.obscure
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Param_Linetype
      End Get
    End Property
    Protected Overrides Function PreferredCast(data As Object) As GH_DisplayColorGradient
      Return New GH_DisplayColorGradient(data)
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As System.Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As System.Windows.Forms.ToolStripDropDown)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_DisplayColorGradient) As GH_GetterResult
      ' Setting value to Nothing and returning cancel makes every prompt request end with no value
      ' assigned.
      value = Nothing
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_DisplayColorGradient)) As GH_GetterResult
      values = Nothing
      Return GH_GetterResult.cancel
    End Function

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        ' Always True; the setter discards assignments, so a user toggle cannot turn preview on.
        Return True
      End Get
      Set(value As Boolean)
        ' do nothing
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return False
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return BoundingBox.Empty
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' do nothing
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' do nothing
    End Sub
  End Class
End Namespace
