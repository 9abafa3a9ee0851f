' Implements a persistent geometry parameter for SubD objects with viewport preview and baking.
' Values can be cast from a Rhino SubD or picked interactively through the SubD getter; a null or
' empty pick is reported as cancel. Preview and the clipping box delegate to base helpers. Baking
' passes the stored data to a bake utility tied to the owning document and returns the created
' object ids.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports My.Resources

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_SubD
  Inherits GH_PersistentGeometryParam(Of GH_SubD)
  Implements IGH_PreviewObject
  Implements IGH_BakeAwareObject
  Implements IGH_RenderAwareObject
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("SubD", "SubD", "Contains a collection of SubDs", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_SubD
      Return New GH_SubD()
    End Function

  Protected Overrides Function PreferredCast(data As Object) As GH_SubD
    If TypeOf data Is SubD Then
      ' Only a Rhino SubD is wrapped here; any other input returns Nothing from this method.
      Return New GH_SubD(CType(data, SubD))
    End If
    Return Nothing
  End Function

  Protected Overrides Function Prompt_Singular(ByRef value As GH_SubD) As GH_GetterResult
    ' The getter's result is written straight into the ByRef argument, and a Nothing result is
    ' turned into cancel.
    value = Getters.GH_SubDGetter.GetSubD()
    If value Is Nothing Then
      Return GH_GetterResult.cancel
    Else
      Return GH_GetterResult.success
    End If
  End Function

  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_SubD)) As GH_GetterResult
    values = Getters.GH_SubDGetter.GetSubDs()
    ' A null list and an empty selection both count as cancel, so the caller never receives an
    ' empty success.
    If (values Is Nothing) OrElse (values.Count = 0) Then
      Return GH_GetterResult.cancel
    Else
      Return GH_GetterResult.success
    End If

  End Function

  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      ' Third toolbar tier, shown inside a dropdown.
      Return GH_Exposure.tertiary Or GH_Exposure.dropdown
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon As Bitmap
    Get
      Return Res_ObjectIcons.Param_SubD_24x24
    End Get
  End Property

  Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
    Get
      Return m_hidden
    End Get
    Set(value As Boolean)
      m_hidden = value
    End Set
  End Property
    Private m_hidden As Boolean = False

  Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return True
    End Get
  End Property

  Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get
      Return Preview_ComputeClippingBox()
    End Get
  End Property

  Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    Preview_DrawMeshes(args)
  End Sub

  Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    Preview_DrawWires(args)
  End Sub

  Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    ' Forwards to the full overload with Nothing as the attributes.
    BakeGeometry(doc, Nothing, obj_ids)
  End Sub

    ''' <summary>
    ''' Obsolete and hidden from editors; it contributes no render geometry.
    ''' </summary>
    <Obsolete(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
        'none
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
        Get
            ' Baking is available only while data is present.
            Return Not m_data.IsEmpty
        End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
        Dim bk As GH_BakeUtility = New GH_BakeUtility(OnPingDocument)
        ' The bake utility is tied to this parameter's owning document and bakes the stored data
        ' with the given attributes.
        bk.BakeObjects(m_data, att, doc)
        ' Created ids are appended to the caller's list.
        obj_ids.AddRange(bk.BakedIds)
    End Sub

  Public Overrides ReadOnly Property ComponentGuid As Guid
    Get
      Return New Guid("{89CD1A12-0007-4581-99BA-66578665E610}")
     End Get
  End Property
  End Class
End Namespace
