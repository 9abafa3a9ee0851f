' Defines two parameters, one for annotation dots and one for text entities, which follow the same
' pattern. Each converts from the raw Rhino type, picks items in the viewport through a getter,
' previews as wires only and bakes into a Rhino document. Picked or cast items land in m_data,
' which the preview members draw and the bake members copy out. Baking is available only while
' m_data is not empty.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports My.Resources
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Grasshopper.Getters
Imports Rhino
Imports GH_GUI = Grasshopper.GUI

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Stores GH_TextDot wrappers around Rhino TextDot objects.
  ''' </summary>
  Public Class Param_TextDot
    Inherits GH_PersistentGeometryParam(Of Types.GH_TextDot)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      ' Name and nickname both read "Annotation Dot"; the parameter sits under Params, Geometry.
      MyBase.New(New Kernel.GH_InstanceDescription("Annotation Dot", "Annotation Dot", "Contains a collection of annotation dots", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As Types.GH_TextDot
      ' Fresh empty wrapper for the base class to fill.
      Return New Types.GH_TextDot()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As Types.GH_TextDot
      ' Only a raw TextDot is wrapped; Nothing or any other type gives Nothing.
      If TypeOf data Is TextDot Then
        Return New Types.GH_TextDot(CType(data, TextDot))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_TextDot) As GH_GetterResult
      ' A Nothing result from the getter, meaning no dot was picked, is reported as a cancel.
      value = GH_TextDotGetter.GetTextDot()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_TextDot)) As GH_GetterResult
      values = GH_TextDotGetter.GetTextDots()
      ' A null or an empty list both cancel, so a successful plural prompt always returns at least
      ' one dot.
      If (values Is Nothing OrElse (values.Count = 0)) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Empty override, so no collection-management menu entries are added.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{2773c606-0a71-46d2-9921-e63e22e09e3b}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Fourth toolbar section, inside the drop-down panel.
        Return (GH_Exposure.dropdown Or GH_Exposure.quarternary)
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return Res_ObjectIcons.Param_TextDot_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim m_html As GH_GUI.HTML.GH_HtmlFormatter = New GH_GUI.HTML.GH_HtmlFormatter(CType(Me, IGH_InstanceDescription))
      m_html.Title = "Annotation Dot parameter"
      m_html.Description = "Represents a collection of Annotation Dots."
      m_html.ContactURI = "https://forum.example/"

      Return m_html.HtmlFormat()
    End Function

    Public Overrides Function [Read](ByVal reader As GH_IReader) As Boolean
      ' Passes the base read result through unchanged.
      Dim parent As Boolean = MyBase.Read(reader)
      Return parent
    End Function

#Region "Preview"

    ' === Preview

    Private _hidden As Boolean = False
    ''' <summary>
    ''' Backed by _hidden, which starts False.
    ''' </summary>
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(value As Boolean)
        _hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Always previewable, even with no data.
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Computed from the current data on every access.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' No mesh preview; dots are drawn in the wire pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub


    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Shaded and Wireframe draw the same wires; other preview modes draw nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
      End Select
    End Sub

#End Region

    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True only while m_data holds at least one dot.
        Return (m_data.IsEmpty = False)
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Delegates with Nothing attributes to the full overload.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The bake utility is bound to the document that owns this parameter.
      Dim bakeUtil = New GH_BakeUtility(OnPingDocument)
      bakeUtil.BakeObjects(m_data, att, doc)
      ' New ids are appended; the caller's existing entries stay in the list.
      obj_ids.AddRange(bakeUtil.BakedIds)
    End Sub

  End Class

  ''' <summary>
  ''' Stores GH_TextEntity wrappers around Rhino TextEntity objects, in the same shape as the dot
  ''' parameter.
  ''' </summary>
  Public Class Param_TextEntity
    Inherits GH_PersistentGeometryParam(Of Types.GH_TextEntity)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New Kernel.GH_InstanceDescription("Text Entity", "Text Entity", "Contains a collection of text entities", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As Types.GH_TextEntity
      Return New Types.GH_TextEntity()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As Types.GH_TextEntity
      ' Only a raw Rhino TextEntity is converted; other input gives Nothing.
      If TypeOf data Is TextEntity Then
        Return New Types.GH_TextEntity(CType(data, TextEntity))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_TextEntity) As GH_GetterResult
      ' No picked entity means Nothing, which becomes a cancel.
      value = GH_TextEntityGetter.GetTextEntity()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_TextEntity)) As GH_GetterResult
      values = GH_TextEntityGetter.GetTextEntities()
      ' A null or empty list from the getter cancels, so success implies at least one entity.
      If (values Is Nothing OrElse (values.Count = 0)) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{79a2eb73-658a-41a1-99e6-c12fe3357de0}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return (GH_Exposure.dropdown Or GH_Exposure.quarternary)
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return Res_ObjectIcons.Param_TextEntity_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim m_html As GH_GUI.HTML.GH_HtmlFormatter = New GH_GUI.HTML.GH_HtmlFormatter(CType(Me, IGH_InstanceDescription))
      m_html.Title = "Text Entity parameter"
      m_html.Description = "Represents a collection of Text Entities."
      m_html.ContactURI = "https://forum.example/"

      Return m_html.HtmlFormat()
    End Function

    Public Overrides Function [Read](ByVal reader As GH_IReader) As Boolean
      Dim parent As Boolean = MyBase.Read(reader)
      Return parent
    End Function


#Region "Preview"

    ' === Preview

    Private _hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(value As Boolean)
        _hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Text entities draw only in the wire pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub


    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Both shaded and wireframe modes use the same wire drawing; any other mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
      End Select
    End Sub

#End Region

    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' An empty m_data disables baking.
        Return (m_data.IsEmpty = False)
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Each stored entity is baked into doc with att, which may be Nothing.
      Dim bakeUtil = New GH_BakeUtility(OnPingDocument)
      bakeUtil.BakeObjects(m_data, att, doc)
      ' Appends the created ids without clearing obj_ids.
      obj_ids.AddRange(bakeUtil.BakedIds)
    End Sub
  End Class

End Namespace
