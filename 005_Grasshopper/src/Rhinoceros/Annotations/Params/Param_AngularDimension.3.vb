' Defines a persistent geometry parameter for angular dimensions that also draws its values in the
' Rhino viewport and can bake them into a document. Values arrive either as raw AngularDimension
' objects through the cast, or from the interactive getter for one or many dimensions. Preview
' draws wires only, in wireframe and shaded modes. Baking walks the stored data and reports the id
' of each object added.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino
Imports Rhino.Geometry
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI.HTML
Imports GH_IO.Serialization
Imports Grasshopper.Getters

Namespace Grasshopper.Rhinoceros.Annotations.Params

  Public Class Param_AngularDimension
    Inherits GH_PersistentGeometryParam(Of GH_AngularDimension)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Angular Dimension", "Angular Dimension", "Contains a collection of angular dimensions", "Rhino", "Annotations"))
    End Sub

#Region "Interface"

    Protected Overrides Function InstantiateT() As GH_AngularDimension
      Return New GH_AngularDimension()
    End Function
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_AngularDimension
      ' A raw Rhino AngularDimension is wrapped in new goo; any other input yields Nothing.
      If TypeOf data Is AngularDimension Then
        Return New GH_AngularDimension(DirectCast(data, AngularDimension))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_AngularDimension) As GH_GetterResult
      ' The getter returns Nothing when the user aborts, which becomes a cancel.
      value = GH_AngularDimensionGetter.GetAngularDimension()
      If value Is Nothing Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_AngularDimension)) As GH_GetterResult
      values = GH_AngularDimensionGetter.GetAngularDimensions()
      ' Both Nothing and an empty list count as a cancel, so success always carries at least one
      ' dimension.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{1eb74534-dba3-4d5b-b177-264c9dd58549}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_AngularDimension_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me) With {
        .Title = "Angular dimension parameter",
        .Description = "Represents a collection of angular dimensions.",
        .ContactURI = "https://forum.example/"
      }

      Return html.HtmlFormat
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#End Region


#Region "Preview"

    ''' <summary>
    ''' Backing field for Hidden; it starts False, so the parameter's values are previewed by
    ''' default.
    ''' </summary>
    Private _hidden As Boolean = False
    <System.ComponentModel.Browsable(False)>
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(value As Boolean)
        _hidden = value
      End Set
    End Property

    ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Recomputed from the current data on every read rather than cached.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Left empty: angular dimensions get no mesh preview, only the wires drawn below.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe and shaded modes draw the same wire preview; any other preview mode draws
      ' nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe : Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded : Preview_DrawWires(args)
      End Select
    End Sub

#End Region


#Region "Bake"

    ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the data tree holds something.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Delegates to the overload below with Nothing as the object attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If m_data Is Nothing Then Return

      Dim count As Integer = 0
      ' Each stored item is baked on its own and null entries are skipped. Only items whose
      ' BakeGeometry returns True add their new object id to obj_ids, so the list can end up
      ' shorter than the data.
      For Each item In m_data
        If item Is Nothing Then Continue For
        Dim goo As GH_AngularDimension = CType(item, GH_AngularDimension)

        Dim obj_id As Guid = Guid.Empty
        If goo IsNot Nothing Then
          If goo.BakeGeometry(doc, att, obj_id) Then
            obj_ids.Add(obj_id)
            count += 1
          End If
        End If
      Next
    End Sub

#End Region

  End Class
End Namespace
