' Defines a hidden parameter that holds text entity annotations. It gets them from Rhino through a
' dedicated text-entity getter, previews them as wires and bakes them into a document. Unlike the
' dimension parameters, these getters already return GH_TextEntity wrappers, so the prompts only
' check for an empty result. Baking goes through the IGH_BakeAwareData interface rather than the
' concrete type, and it records an id only when an item's bake reports success.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Geometry
Imports Rhino.Display

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_TextEntity : Inherits GH_PersistentGeometryParam(Of GH_TextEntity) : Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{79a2eb73-658a-41a1-99e6-c12fe3357de0}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TextEntity_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Text Entity", "Text Entity", "Contains a collection of text entities", "Rhino", "Annotations"))
    End Sub

    ''' <summary>
    ''' Supplies the blank GH_TextEntity the base persistent parameter uses when it needs a new,
    ''' empty item.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_TextEntity
      Return New GH_TextEntity
    End Function
    ''' <summary>
    ''' Only a raw Rhino TextEntity is wrapped here; any other object returns Nothing and is left to
    ''' the base class's conversion.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_TextEntity
      If TypeOf data Is TextEntity Then Return New GH_TextEntity(DirectCast(data, TextEntity))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_TextEntity) As GH_GetterResult
      ' The getter's result is stored directly; Nothing means the pick was cancelled.
      value = Getters.GH_TextEntityGetter.GetTextEntity()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_TextEntity)) As GH_GetterResult
      ' Both a Nothing result and an empty list count as a cancel.
      values = Getters.GH_TextEntityGetter.GetTextEntities()
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return (New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "Text Entity parameter",
        .Description = "Represents a collection of Text Entities.",
        .ContactURI = "https://forum.example/"
      }).HtmlFormat()
    End Function

#Region " Drawing "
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
    ''' Left empty because text entities are previewed only as wires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe and shaded modes draw the same wires; any other preview mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe : Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded : Preview_DrawWires(args)
      End Select
    End Sub
#End Region

#Region " IO "
    ''' <summary>
    ''' Reading forwards unchanged to the base class.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function
#End Region

#Region " Baking "
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only while the volatile data is not empty.
        Return Not Me.m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards Nothing as the attributes, so each item bakes without caller-supplied attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If Me.m_data Is Nothing Then Return

      ' Items are visited in the data's own order, so obj_ids follows that order; null entries are
      ' skipped.
      For Each iter In Me.m_data
        If iter Is Nothing Then Continue For
        Dim unique_id = Guid.Empty
        ' The id is appended only when the bake call returns True, so a failed item adds nothing
        ' and later ids shift up one place.
        If TryCast(iter, IGH_BakeAwareData).BakeGeometry(doc, att, unique_id) Then obj_ids.Add(unique_id)
      Next
    End Sub
#End Region

  End Class
End Namespace
