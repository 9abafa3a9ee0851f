' Defines a geometry parameter whose items are stored as IGH_GeometricGoo in a persistent data
' tree. Values come from interactive picks through GH_GeometryGetter, from casts of incoming
' objects through GH_Convert.ToGeometricGoo, or from InstantiateT, which creates a
' GH_GeometricGooWrapper because an interface cannot be instantiated directly. Once volatile data
' is collected, any such wrapper is replaced by its inner goo, so downstream code sees the
' concrete geometry type. Preview, clipping and baking all operate on the same m_data tree through
' base-class helpers and GH_BakeUtility.
Imports System.ComponentModel
Imports System.Drawing
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Parameter that holds any number of generic geometry types.
  ''' </summary>
  Public Class Param_Geometry : Inherits GH_PersistentGeometryParam(Of IGH_GeometricGoo)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

#Region " Constructor "
    ''' <summary>
    ''' Initializes a new instance of the Param_Geometry class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Geometry", "Geo", "Contains a collection of generic geometry", "Params", "Geometry"))
    End Sub
#End Region

    Protected Function PromptWrapper(ByVal iPrompt As String, ByVal maxCount As Integer, ByVal nList As List(Of IGH_GeometricGoo)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region " Custom UI "

    ''' <summary>
    ''' A Nothing result from the getter counts as a cancel, so on cancel the ByRef value may be
    ''' left as Nothing.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As IGH_GeometricGoo) As GH_GetterResult
      value = GH_GeometryGetter.GetGeometry()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Both a Nothing list and an empty list count as a cancel, so a success result guarantees at
    ''' least one picked item.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of IGH_GeometricGoo)) As GH_GetterResult
      values = GH_GeometryGetter.GetGeometries()
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

#End Region

    ''' <summary>
    ''' The wrapper is only a placeholder for an unknown concrete type; OnVolatileDataCollected
    ''' swaps it for its InternalGoo.
    ''' </summary>
    Protected Overrides Function InstantiateT() As IGH_GeometricGoo
      Return New GH_GeometricGooWrapper
    End Function
    ''' <summary>
    ''' Nothing input returns Nothing without calling the converter; any other object is handed to
    ''' GH_Convert.ToGeometricGoo unchanged.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As IGH_GeometricGoo
      If data Is Nothing Then Return Nothing
      Return GH_Convert.ToGeometricGoo(data)
    End Function

    ''' <summary>
    ''' Proxy for geometry values that reports IsParsable as False, so these values are not offered
    ''' for entry as text.
    ''' </summary>
    Public Class GH_GeometryProxy : Inherits GH_GooProxy(Of IGH_GeometricGoo)
      Public Sub New(ByVal nValue As IGH_GeometricGoo)
        MyBase.New(nValue)
      End Sub
      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return False
        End Get
      End Property
    End Class

#Region "post-process wrappers"
    ''' <summary>
    ''' The base call must come first so that m_data holds the collected items before they are
    ''' unwrapped. Each item is replaced in its own slot, so branch structure and item indices are
    ''' kept. Nothing branches and Nothing items are skipped. For example, a branch [wrapper(curve),
    ''' point, Nothing] becomes [curve, point, Nothing].
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()
      For i = 0 To m_data.PathCount - 1
        Dim list = m_data.Branches(i)
        If list Is Nothing Then Continue For

        For k = 0 To list.Count - 1
          If list(k) Is Nothing Then Continue For
          If TypeOf list(k) Is GH_GeometricGooWrapper Then
            Dim wrapper As GH_GeometricGooWrapper = DirectCast(list(k), GH_GeometricGooWrapper)
            list(k) = wrapper.InternalGoo
          End If
        Next
      Next
    End Sub
#End Region

#Region " Menu Items "

    ''' <summary>
    ''' Combines the septenary tier with the dropdown flag by bitwise Or.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

#End Region

#Region " Icon "
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Geometry_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Geometry"
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Builds the parameter's help page, consisting of a title, a description and two remarks, and
    ''' returns it as HTML.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As GH_HtmlFormatter = New GH_HtmlFormatter(Me)

      help.Title = "Geometry parameter"
      help.Description = "Represents a collection of 3D Geometry. Since new types of geometry are continually added, the preview and conversion algorithms of this parameter may be incomplete as it fails to recognize some data types that could -in a perfect world- have been treated like regular geometry."
      help.ContactURI = "https://discourse.teltera.com/"

      help.AddRemark("Note that Vector constructs are currently converted into Points when fed into a Geometry parameter. This typically gives no problems since both Vectors and Points can instantiate themselves from one another, but Transform matrices act differently on these two types. As a result, it is currently not possible to transform vectors natively.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return help.HtmlFormat()
    End Function

#Region " Serialization "
    ''' <summary>
    ''' Adds no behaviour of its own and hands the whole collection to the base implementation.
    ''' </summary>
    Protected Overrides Function Prompt_ManageCollection(values As Data.GH_Structure(Of IGH_GeometricGoo)) As Boolean
      Return MyBase.Prompt_ManageCollection(values)
    End Function

#End Region

#Region " IGH_PreviewObject Members "
    ''' <summary>
    ''' Per-instance preview flag. It starts as False, so a new parameter is previewed until it is
    ''' hidden.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal Value As Boolean)
        m_hidden = Value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Computed again by the base helper on each read, so it always reflects the current contents
    ''' of m_data.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_RenderAwareObject"

    <Obsolete, EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub
#End Region

    ''' <summary>
    ''' True only when the data tree holds something, so an empty parameter is never offered for
    ''' baking.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property
    ''' <summary>
    ''' Delegates to the overload below with Nothing attributes.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' The whole m_data tree is baked by a GH_BakeUtility tied to the owning document. The new ids
    ''' are appended to the caller's list rather than replacing its contents, so obj_ids must
    ''' already exist.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bake As GH_BakeUtility = New GH_BakeUtility(Me.OnPingDocument)
      bake.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this parameter.
    ''' </summary>
    Public Shared ReadOnly Property GeometryParameterID As Guid
      Get
        Return New Guid("{AC2BC2CB-70FB-4dd5-9C78-7E1EA97FE278}")
      End Get
    End Property
    ''' <summary>
    ''' Gets the unique ID for this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Returns the shared GeometryParameterID, so the same id can also be read without an
        ' instance.
        Return GeometryParameterID
      End Get
    End Property
  End Class
End Namespace
