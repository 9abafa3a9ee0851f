' Declares a persistent geometry parameter for GH_SubD values that can be picked from the Rhino
' document, previewed, and baked back into it. The two prompts fetch objects through GH_SubDGetter
' and turn a missing or empty pick into a cancel result. Preview and clipping reuse the base class
' helpers. Baking sends the data through a GH_BakeUtility tied to the owning document and reports
' the created object identifiers to the caller.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports Rhino.Geometry
Imports System.Drawing
Imports Rhino.DocObjects
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Script
Imports Grasshopper.Kernel

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI.HTML
Imports System.Windows.Forms
Imports Grasshopper.Getters


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a data param that holds one or more SubD objects.
  ''' </summary>
  Public Class Param_SubD
    Inherits GH_PersistentGeometryParam(Of GH_SubD)
    Implements IGH_PreviewObject, _
               IGH_BakeAwareObject, _
               IGH_RenderAwareObject

    #Region "Constructor"

    ''' <summary>
    ''' Create a new instance of the Param_SubD class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("细分", "细分", "包含细分子集的集合", "参数", "几何"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_SubD
      Return New GH_SubD()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_SubD
      ' Only a bare SubD is wrapped here. Any other object gets Nothing from this method.
      If TypeOf data Is SubD Then
        Return New GH_SubD(DirectCast(data, SubD))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_SubD) As GH_GetterResult
      ' A Nothing from the getter becomes cancel. Otherwise value already holds the picked SubD.
      value = GH_SubDGetter.GetSubD()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_SubD)) As GH_GetterResult
      values = GH_SubDGetter.GetSubDs()
      ' An empty list also counts as cancel, so success means at least one SubD was returned.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_SubD_24x24
      End Get
    End Property


    #End Region

    #Region "IGH_PreviewObject Members"

    ''' <summary>
    ''' Preview visibility for this instance. It is shown by default.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Overloads Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public Overloads ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Box computed by Preview_ComputeClippingBox over the stored data, which the viewport uses
        ' to size its drawing range.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Meshes and wires both go to the base preview helpers with the caller's args.
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    #End Region

    #Region "IGH_RenderAwareObject Members"

    ''' <summary>
    ''' Empty implementation for the IGH_RenderAwareObject contract. It is marked obsolete and
    ''' hidden from editor completion.
    ''' </summary>
    <Obsolete>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

    #End Region

    #Region "IGH_BakeAwareObject Members"

    ''' <summary>
    ''' True if this instance and all its children are ready to be baked.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True as soon as the data collection holds anything.
        Return (Not m_data.IsEmpty)
      End Get
    End Property
    ''' <summary>
    ''' Bake all geometry contained inside this parameter.
    ''' </summary>
    ''' <param name="doc">Document to add the geometry to.</param>
    ''' <param name="obj_ids">List of identifiers of the objects added to Rhino</param>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The two-argument form forwards with Nothing for the attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Bakes all of m_data into doc with att, using a helper bound to the owning document, then
      ' appends the helper's BakedIds. obj_ids must be a live list or AddRange throws.
      Dim helper As New GH_BakeUtility(OnPingDocument())
      helper.BakeObjects(Me.m_data, att, doc)
      obj_ids.AddRange(helper.BakedIds)
    End Sub

    #End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{89CD1A12-0007-4581-99BA-66578665E610}")
      End Get
    End Property
  End Class
End Namespace
