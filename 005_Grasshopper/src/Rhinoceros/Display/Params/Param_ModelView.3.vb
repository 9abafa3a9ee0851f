' Declares a persistent geometry parameter for GH_ModelView values that takes part in neither
' preview nor bake. InstantiateT and PreferredCast give the base its blank and converted
' instances. The prompt, menu and collection-management hooks are emptied, so values arrive only
' through wires or saved data. The IGH_PreviewObject members report a hidden, non-previewable
' object with an empty clipping box, and the IGH_BakeAwareObject members report no bake capability
' and add no ids.
Imports System.Collections.Generic
Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_ModelView
    Inherits GH_PersistentGeometryParam(Of GH_ModelView)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Protected Overrides Function InstantiateT() As GH_ModelView
      ' Gives the generic base a blank GH_ModelView whenever it needs a new instance of T.
      Return New GH_ModelView
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelView
      Return New GH_ModelView(data)
    End Function
    Protected Overrides Sub Menu_AppendPromptOne(menu As System.Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As System.Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(menu As Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelView) As GH_GetterResult
      value = Nothing
      ' Both prompts end in cancel with nothing assigned.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelView)) As GH_GetterResult
      values = Nothing
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return MyBase.Exposure Or GH_Exposure.obscure
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Param_Layer
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return "{F8F2CDDF-C1A2-4d6e-81F9-54AFE6494876}"
    End Function

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        ' Hidden stays True whatever is assigned, since the setter ignores its argument.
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
        ' An empty box adds nothing when clipping bounds are combined with other objects.
        Return BoundingBox.Empty
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' do nothing
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' do nothing
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' With bake capability False, the two BakeGeometry overloads below leave obj_ids
        ' untouched.
        Return False
      End Get
    End Property
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' do nothing
    End Sub
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' do nothing
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Saved files resolve this parameter through this identifier, so it must stay fixed.
        Return New Guid("{609d9434-a2f1-443c-8a53-b6a217084a72}")
      End Get
    End Property
  End Class
End Namespace
