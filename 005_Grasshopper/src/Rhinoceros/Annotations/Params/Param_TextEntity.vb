' Defines a Grasshopper parameter that stores Rhino text entities wrapped as GH_TextEntity.
' GH_TextEntityGetter supplies picked values, and PreferredCast wraps incoming
' Rhino.Geometry.TextEntity objects. Preview draws wires only, in the Wireframe and Shaded modes.
' Unlike the typed casts in the dimension params, baking calls each entry through the
' IGH_BakeAwareData interface and keeps an id only when that call reports success.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_TextEntity
    Inherits GH_PersistentGeometryParam(Of GH_TextEntity)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Text Entity", "Text Entity", "Contains a collection of text entities", "Params", "Geometry"))
      ' Preview is on by default; the Hidden property reads and writes this field.
      _hidden = False
    End Sub

    Protected Overrides Function InstantiateT() As GH_TextEntity
      Return New GH_TextEntity()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_TextEntity
      ' Only a Rhino.Geometry.TextEntity is wrapped by this override, and all other data gives
      ' Nothing.
      If TypeOf data Is Rhino.Geometry.TextEntity Then Return New GH_TextEntity(CType(data, Rhino.Geometry.TextEntity))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_TextEntity) As GH_GetterResult
      value = GH_TextEntityGetter.GetTextEntity()
      ' A Nothing value from the getter becomes a cancel.
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_TextEntity)) As GH_GetterResult
      values = GH_TextEntityGetter.GetTextEntities()
      ' A Nothing list and an empty list both cancel, so success always comes with at least one
      ' text entity.
      If values Is Nothing OrElse values.Count() = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed type identity looked up when saved definitions are loaded, so it must stay
        ' unchanged.
        Return New Guid("{79a2eb73-658a-41a1-99e6-c12fe3357de0}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The flags are ORed together, placing the param in a dropdown within the quarternary
        ' section.
        Return GH_Exposure.dropdown Or GH_Exposure.quarternary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TextEntity_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim mainHelp As GH_HtmlFormatter = New GH_HtmlFormatter(Me) With {
        .Title = "Text Entity parameter",
        .Description = "Represents a collection of Text Entities.",
        .ContactURI = "https://forum.example/"
      }

      Return mainHelp.HtmlFormat()
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Reading is left entirely to the base class.
      Return MyBase.Read(reader)
    End Function

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(ByVal Value As Boolean)
        _hidden = Value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      'Don't mesh the TextEntity
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Only the Wireframe and Shaded modes draw anything, and there the text is drawn as wires,
      ' since DrawViewportMeshes is empty.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe, GH_PreviewMode.Shaded
          Preview_DrawWires(args)
          Return
      End Select
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only while m_data is not empty.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' This overload forwards Nothing attributes, so both overloads run one loop.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If m_data Is Nothing Then
        ' No data means nothing is baked and obj_ids stays as the caller passed it.
        Return
      End If

      For Each value As Object In m_data
        If value Is Nothing Then
          Continue For
        End If

        Dim objectId As Guid = Guid.Empty
        ' The bake call fills objectId by reference. The id is appended only when the call returns
        ' True, so failed bakes add nothing and obj_ids keeps data order for the rest.
        If TryCast(value, IGH_BakeAwareData).BakeGeometry(doc, att, objectId) Then
          obj_ids.Add(objectId)
        End If
      Next
    End Sub
  End Class
End Namespace
