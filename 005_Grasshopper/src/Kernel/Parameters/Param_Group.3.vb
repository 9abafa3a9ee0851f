' Carries GH_GeometryGroup values as a non-persistent parameter that can be previewed and baked,
' and it also implements an obsolete render hook. Preview and clipping go straight to the base
' class helpers, so grouped geometry draws like any other geometry parameter. Baking hands the
' whole data collection to a GH_BakeUtility bound to the owning document. It then passes back the
' identifiers of the objects that utility created.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Script
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry
Imports Rhino.DocObjects


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a param that holds one or more geometry groups.
  ''' </summary>
  Public Class Param_Group
    Inherits GH_Param(Of GH_GeometryGroup)
    Implements IGH_PreviewObject, _
               IGH_BakeAwareObject, _
               IGH_RenderAwareObject

    #Region "Constructor"

    ''' <summary>
    ''' Create a new instance of the Param_Group class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("群组", "群组", "包含几何体群组的集合", "参数", "几何"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_GeometryGroup
      Return New GH_GeometryGroup()
    End Function

    #End Region

    #Region "Properties"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Group_24x24
      End Get
    End Property

    ''' <summary>
    ''' Type name this parameter reports for its data.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Group"
      End Get
    End Property

    ''' <summary>
    ''' Builds the help page from a title, a description and a remark about failed conversions, then
    ''' renders it with GH_HtmlFormatter.HtmlFormat.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim H As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
      H.Title = "Group parameter"
      H.Description = _
        "Represents a collection of grouped geometry."
      H.ContactURI = "https://discourse.teltera.com/"
      H.AddRemark( _
        "If confronted with uncastable data, the parameter will contain an error message for each failed conversion", _
         GH_HtmlFormatterPalette.Black, _
         GH_HtmlFormatterPalette.White)
      Return H.HtmlFormat()
    End Function

    #End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{B0851FC0-AB55-47d8-BDDA-CC6306A40176}")
      End Get
    End Property

    #Region "IGH_PreviewObject Members"

    ''' <summary>
    ''' Preview visibility for this instance. False means shown.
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

    ''' <summary>
    ''' Computed by the base helper Preview_ComputeClippingBox from the stored data.
    ''' </summary>
    Public Overloads ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Both draw calls pass straight to the base preview helpers with the same args.
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    #End Region

    #Region "IGH_RenderAwareObject Members"

    ''' <summary>
    ''' Fulfils IGH_RenderAwareObject with an empty body. The attributes mark it obsolete and hide
    ''' it from editor completion.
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
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Reports True as soon as the data collection holds anything, and False when it is empty.
        Return (Not m_data.IsEmpty)
      End Get
    End Property
    ''' <summary>
    ''' Bake all geometry contained inside this parameter.
    ''' </summary>
    ''' <param name="doc">Document to add the geometry to.</param>
    ''' <param name="obj_ids">List of identifiers of the objects added to Rhino</param>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing for the attributes, leaving attribute handling to the three-argument
      ' overload.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The helper is bound to the document found by OnPingDocument and bakes all of m_data into
      ' doc with att. Its BakedIds are then appended to obj_ids, which must be a real list or
      ' AddRange throws.
      Dim helper As New GH_BakeUtility(OnPingDocument())
      helper.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(helper.BakedIds)
    End Sub

    #End Region

  End Class
End Namespace
