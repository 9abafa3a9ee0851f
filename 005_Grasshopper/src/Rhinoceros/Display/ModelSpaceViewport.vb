' Defines the model-space viewport base, whose attributes are reached through the base Attribs
' property, along with a conversion from a live RhinoViewport. ToAttributes hands out a clone, so
' callers cannot change the held attributes. The conversion accepts only standard modeling and
' detail viewports. With no document it builds fresh attributes straight from the viewport;
' otherwise it looks the viewport up in the document's manifest, first by id and then as a detail
' viewport.
Imports Rhino
Imports Rhino.Collections
Imports Rhino.Commands
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.PlugIns
Imports Rhino.Render
Imports Rhino.UI
Imports Rhino.DocObjects.ConstructionPlane

Imports System
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model

Namespace Grasshopper.Rhinoceros.Display

#Region "ModelViewport"

''' <summary>
''' Represents a <see cref="RhinoViewport">viewport</see> in the Rhino document model space.
''' </summary>
<TypeName("Viewport")>
<TypeDescription("Model space viewport")>
Public MustInherit Class ModelSpaceViewport : Inherits ModelViewport

#Region "Attributes"

  Public Shadows Function ToAttributes() As Attributes

    ' The clone is cast back to this nested type, so it must clone to the same attribute type.
    Return DirectCast(Attribs.Clone, Attributes)

  End Function

  Protected Shadows Property Attribs As Attributes
    Get
      Return DirectCast(MyBase.Attribs, Attributes)
    End Get
    Set(value As Attributes)
      MyBase.Attribs = value
    End Set
  End Property

  ''' <summary>
  ''' Defines attributes, properties and features of <see cref="ModelSpaceViewport"/> objects.
  ''' </summary>
  Public MustInherit Class Attributes : Inherits ModelViewport.Attributes

    Protected Friend Sub New()
    End Sub

  End Class

#End Region

#Region "Viewport"

  Public Overrides ReadOnly Property Space As ActiveSpace
    Get
      Return ActiveSpace.ModelSpace
    End Get
  End Property

  Protected Friend Sub New(attributes As Attributes)
    MyBase.New(Attributes)
  End Sub

  Protected Friend Sub New(attributes As Attributes, id As Guid)
    MyBase.New(attributes, id)
  End Sub

  ''' <summary>
  ''' A RhinoView goes through the general content cast and is then narrowed with TryCast, so a view
  ''' whose content is not a model-space viewport yields Nothing. Any other input goes through
  ''' SubCast keyed on this Attributes type.
  ''' </summary>
  Public Shared Shadows Function Cast([data] As Object) As ModelSpaceViewport

    If TypeOf [data] Is RhinoView Then
      Return TryCast(ModelContent.Cast([data]), ModelSpaceViewport)
    Else
      Return ModelContent.SubCast(Of Attributes, ModelSpaceViewport)([data])
    End If

  End Function

  Public Shared Shadows Widening Operator CType([viewport] As RhinoViewport) As ModelSpaceViewport

    ' A null viewport maps to Nothing rather than throwing.
    If [viewport] Is Nothing Then Return Nothing

    ' Page viewports and every other viewport type are rejected here with InvalidCastException.
    If [viewport].ViewportType <> ViewportType.StandardModelingViewport AndAlso
      [viewport].ViewportType <> ViewportType.DetailViewport Then Throw New InvalidCastException

    ' ParentView may be Nothing; the null-conditional then leaves document as Nothing, which sends
    ' control to the attributes-only path below.
    Dim document As RhinoDoc = If([viewport].ParentView, Nothing)?.Document
    If document Is Nothing Then
      Select Case [viewport].ViewportType
        ' Without a document there is no manifest to search, so attributes are extracted from the
        ' viewport and converted to the matching concrete viewport type.
        Case ViewportType.StandardModelingViewport : Return CType(ModelStandardViewport.Attributes.From([viewport]), ModelStandardViewport)
        Case ViewportType.DetailViewport : Return CType(ModelDetailViewport.Attributes.From([viewport]), ModelDetailViewport)
      End Select
    End If

    Dim model_space As ModelSpaceViewport = Nothing
    ' The lookup by viewport id finds viewports already registered in the document's manifest.
    ' Detail viewports missed here get a second lookup based on the viewport itself.
    If ModelManifest.TryGetReference([document], [viewport].Id, model_space) Then Return model_space

    Dim detail As ModelDetailViewport = Nothing
    If ModelManifest.TryGetReferenceOfViewport([document], [viewport], detail) Then Return detail

    ' Reached when both lookups fail; the message carries the viewport id.
    Throw New InvalidCastException($"{[viewport].Id} not found")

  End Operator

#End Region

End Class

#End Region

End Namespace
