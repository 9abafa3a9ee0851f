' Keeps angular dimensions as a persistent Grasshopper parameter by wrapping Rhino
' AngularDimension objects in GH_AngularDimension. Values come in through PreferredCast, the
' picking getters or saved data, and all of them are stored in the base class's m_data tree. That
' same tree feeds the wire preview, the clipping box and baking. When baking, each non-null item
' bakes itself and adds its new object id to the caller's list.
Imports System.Windows.Forms
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Imports Grasshopper.Getters

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Angular Dimension parameter.
  ''' </summary>
  Public Class Param_AngularDimension
    Inherits GH_PersistentGeometryParam(Of GH_AngularDimension)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Fields"
    ''' <summary>
    ''' Backs the Hidden property; it starts as False, so the preview is drawn until it is switched
    ''' off.
    ''' </summary>
    Private _hidden As Boolean = False
#End Region

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Angular Dimension", "Angular Dimension", "Contains a collection of angular dimensions", "Params", "Geometry"))
    End Sub
#End Region

#Region "GetterAids"
    Protected Overrides Function InstantiateT() As GH_AngularDimension
      Return New GH_AngularDimension()
    End Function
    Protected Overrides Function PreferredCast(data As Object) As GH_AngularDimension
      ' Only a Rhino AngularDimension or a subclass is wrapped; any other input, Nothing included,
      ' returns Nothing, meaning there is no preferred conversion.
      If TypeOf data Is AngularDimension Then Return New GH_AngularDimension(CType(data, AngularDimension))
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_AngularDimension) As GH_GetterResult
      value = GH_AngularDimensionGetter.GetAngularDimension()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_AngularDimension)) As GH_GetterResult
      values = GH_AngularDimensionGetter.GetAngularDimensions()
      ' A null list and an empty list both count as cancel, so a success result always carries at
      ' least one dimension.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Component Settings"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{1eb74534-dba3-4d5b-b177-264c9dd58549}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The flags are combined with Or, which places the parameter in the quarternary section
        ' and inside a dropdown.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_AngularDimension_24x24
      End Get
    End Property
#End Region

#Region "Serialization"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim format As New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "Angular dimension parameter",
        .Description = "Represents a collection of angular dimensions.",
        .ContactURI = "https://forum.example/"
      }
      Return format.HtmlFormat()
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function
#End Region

#Region "Preview and Bake"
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
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Left empty because dimensions draw no meshes; all of their preview drawing happens in
    ''' DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe and Shaded modes draw the same wires; any other preview mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the data tree holds at least one item.
        Return Not Me.m_data.IsEmpty
      End Get
    End Property
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' This overload has no attributes, so it passes Nothing on, and every dimension's own
      ' BakeGeometry receives null attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Ids are added to the caller's list without clearing it; three items where one is null and
      ' one fails to bake add exactly one id.
      If m_data IsNot Nothing Then
        Dim n_bake As Integer = 0
        For Each obj As Object In m_data
          If obj IsNot Nothing Then
            ' CType throws InvalidCastException if m_data holds an item that is not a
            ' GH_AngularDimension.
            Dim dimension As GH_AngularDimension = CType(obj, GH_AngularDimension)
            ' Declared inside the loop, so each item starts from Guid.Empty and never inherits the
            ' previous item's id.
            Dim objectId As Guid = Guid.Empty
            If dimension IsNot Nothing Then
              ' One id is appended for every item that BakeGeometry reports as added to the
              ' document, as in Param_Leader.
              If dimension.BakeGeometry(doc, att, objectId) Then
                obj_ids.Add(objectId)
                n_bake += 1
              End If
            End If
          End If
        Next
      End If
    End Sub
#End Region

  End Class

End Namespace
