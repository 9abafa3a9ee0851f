' Defines the parameter that stores and passes text entities as GH_TextEntity. Input arrives by
' wrapping a RhinoCommon TextEntity in PreferredCast or through GH_TextEntityGetter when the user
' picks objects in Rhino. The stored data in m_data serves the viewport preview through the base
' class's clipping-box and wire-drawing helpers, and is given as a whole to GH_BakeUtility when
' the user bakes.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Commands
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_TextEntity
    Inherits GH_PersistentGeometryParam(Of GH_TextEntity)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

#Region "Boxes"


#End Region

#Region "standard param methods"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Text Entity", "Text Entity", "Contains a collection of text entities", "Params", "Geometry"))
    End Sub


    Protected Overrides Function InstantiateT() As GH_TextEntity
      Return New GH_TextEntity
    End Function

    ''' <summary>
    ''' Wraps only TextEntity instances; anything else yields Nothing, meaning no preferred
    ''' conversion.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_TextEntity
      If TypeOf data Is TextEntity Then
        Return New GH_TextEntity(DirectCast(data, TextEntity))
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Nothing from the getter, meaning no entity was picked, is turned into cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(Byref value As GH_TextEntity) As GH_GetterResult
      value = GH_TextEntityGetter.GetTextEntity
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' A missing or empty list is treated as cancel, so a success result always holds at least one
    ''' entity.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(Byref values As System.Collections.Generic.List(Of GH_TextEntity)) As GH_GetterResult
      values = GH_TextEntityGetter.GetTextEntities
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If

    End Function
    ''' <summary>
    ''' Left empty so the base class adds no collection-management item to this parameter's menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

#End Region

#Region "properties"
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{79a2eb73-658a-41a1-99e6-c12fe3357de0}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TextEntity_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me) With {
        .Title = "Text Entity parameter",
        .Description = "Represents a collection of Text Entities.",
        .ContactURI = "https://forum.example/"
      }
      Return help.HtmlFormat
    End Function

#End Region

#Region "preview methods"
    ''' <summary>
    ''' Holds the IGH_PreviewObject.Hidden state; it begins False, so previews show by default.
    ''' </summary>
    Private _hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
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
    ''' <summary>
    ''' Derived from the current data on each read, with no cached box.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' No mesh drawing happens here; text is drawn only in the wire pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes

    End Sub
    ''' <summary>
    ''' Wireframe and shaded modes share the wire drawing; any other preview mode draws nothing.
    ''' </summary>
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub
#End Region

#Region "baking"
    ''' <summary>
    ''' Bakeable only while the stored data is not empty.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not Me.m_data.IsEmpty
      End Get
    End Property
    ''' <summary>
    ''' Forwards with Nothing attributes, letting GH_BakeUtility choose them.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As RhinoDoc, att As DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Created for the document that owns this parameter; baked ids are appended to obj_ids,
      ' leaving earlier entries in place.
      Dim bake As New GH_BakeUtility(Me.OnPingDocument)
      bake.BakeObjects(Me.m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub
#End Region
  End Class
End Namespace
