' Holds hatch geometry as a persistent Grasshopper parameter whose data can be picked from Rhino,
' previewed in viewports and baked into a Rhino document. Incoming objects go through
' PreferredCast, which wraps a raw Rhino Hatch in GH_Hatch, while the single and plural prompts
' hand picking to GH_HatchGetter. Preview visibility lives in the _hidden field, which the
' constructor sets to visible; only wires are drawn, and only in wireframe and shaded modes.
' Baking copies the stored data tree, passes it to a GH_BakeUtility tied to the owning document,
' then returns the ids of the new objects to the caller.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types.Transforms
Imports My.Resources
Imports Grasshopper.Getters

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.DocObjects
Imports GH_IO.Serialization
Imports GH_IO.Types

Namespace Grasshopper.Rhinoceros.Drafting.Params
  Public Class Param_Hatch

    Inherits GH_PersistentGeometryParam(Of Types.GH_Hatch)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Fixed identifier for this parameter type; it has to stay constant so that stored
        ' definitions resolve to this class.
        Return New Guid("{a4bfb03e-700d-4517-8c6b-1e88b466a781}")
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Hatch", "Hatch", "Contains a collection of hatches", "Params", "Geometry"))
      ' Previews start visible for every new instance of this parameter.
      _hidden = False
    End Sub

    Protected Overrides Function InstantiateT() As Types.GH_Hatch
      Return New Types.GH_Hatch
    End Function

    Protected Overrides Function PreferredCast(data As Object) As Types.GH_Hatch
      ' Only a Rhino Hatch is wrapped here; any other object makes this method return Nothing.
      If (TypeOf data Is Rhino.Geometry.Hatch) Then
        Return New Types.GH_Hatch(CType(data, Rhino.Geometry.Hatch))
      End If

      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Hatch) As GH_GetterResult
      value = GH_HatchGetter.GetHatch
      ' A Nothing from the getter is read as the user cancelling the pick.
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_Hatch)) As GH_GetterResult
      values = GH_HatchGetter.GetHatches
      ' Both Nothing and an empty list count as a cancel, so a success always carries at least one
      ' hatch.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The flags are combined with Or, placing the parameter in the quarternary toolbar section
        ' and also marking it as a dropdown entry.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_Hatch_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim formatter As GH_HtmlFormatter = New GH_HtmlFormatter(Me) With {.Title = "Hatch parameter", .Description = "Represents a collection of hatches.", .ContactURI = "https://forum.example/"}
      Return formatter.HtmlFormat()
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#Region "Preview"
    Private _hidden As Boolean
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(value As Boolean)
        _hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The box is recomputed from the stored data on every read rather than cached.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Left empty: hatches add nothing in the mesh pass, and all of their drawing happens in
    ''' DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Preview modes other than wireframe and shaded draw nothing at all.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe, GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub
#End Region

#Region "Baking"
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the stored data tree holds at least one item.
        Return (Not m_data.IsEmpty)
      End Get
    End Property

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The overload without attributes passes Nothing on, so both bake entry points share one
      ' code path.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If m_data IsNot Nothing Then
        ' The utility is given a duplicate of the tree rather than m_data itself.
        Dim [structure] = m_data.Duplicate()
        ' The utility is bound to the Grasshopper document that owns this parameter, found through
        ' OnPingDocument.
        Dim bakeUtil As GH_BakeUtility = New GH_BakeUtility(OnPingDocument())
        bakeUtil.BakeObjects([structure], att, doc)
        ' Ids of the baked objects are appended to the caller's list, and entries already in it
        ' are kept.
        obj_ids.AddRange(bakeUtil.BakedIds)
      End If
    End Sub
#End Region

  End Class
End Namespace
