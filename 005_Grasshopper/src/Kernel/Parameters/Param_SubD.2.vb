' SubD parameter that takes values from Rhino selection helpers, previews them and bakes them into
' a document. Casting is left to the base class, and the single and plural prompts use the SubD
' getters. Preview members call the base helpers. AppendRenderGeometry is an empty, obsolete,
' hidden member that satisfies the render-aware interface. Baking walks all volatile items and
' collects the id of each successful bake.
Imports System.Collections.Generic
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a special parameter for manipulating SubD.
  ''' </summary>
  Public Class Param_SubD
    Inherits GH_PersistentGeometryParam(Of GH_SubD)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

    Protected Overrides Function InstantiateT() As GH_SubD
      Return New GH_SubD()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_SubD
      ' Adds no conversion; the base cast result is returned as is.
      Return MyBase.PreferredCast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_SubD) As GH_GetterResult
      ' The getter fills value by reference and its result code is returned unchanged.
      Return Rhino_Object_GetHelpers.GetSubD(value)
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_SubD)) As GH_GetterResult
      ' Same as the single prompt, but fills a list of SubDs.
      Return Rhino_Object_GetHelpers.GetSubDs(values)
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Placed in the primary group, without the obscure flag used by some sibling parameters.
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.IconPanel_SubD
      End Get
    End Property

#Region "IGH_PreviewObject Members"

    ''' <summary>
    ''' Auto-implemented and False by default; no logic is attached here.
    ''' </summary>
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Recomputed from the current preview data on each access.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{08F12764-2B60-48e8-9AD9-24D96B623554}")
      End Get
    End Property

#End Region

#Region "IGH_RenderAwareObject members"

    ''' <summary>
    ''' Marked obsolete and hidden from editors; its body is empty, so calling it has no effect.
    ''' </summary>
    <Obsolete, EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

#End Region

#Region "IGH_BakeAwareObject Members"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Any volatile data makes the parameter bakeable, even if no item supports baking.
        Return Not VolatileData.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passing Nothing lets the other overload create default attributes from the document.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' One default attributes object is created per call and shared by every item.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      For Each goo As IGH_Goo In VolatileData.AllData(True)
        Dim bake_data As IGH_BakeAwareData = TryCast(goo, IGH_BakeAwareData)
        ' Items that do not implement IGH_BakeAwareData are skipped.
        If bake_data Is Nothing Then Continue For
        Dim id As Guid
        ' Only successful bakes add an id, and existing entries in obj_ids are kept.
        If bake_data.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub

#End Region

  End Class
End Namespace
