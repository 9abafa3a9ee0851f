' Defines the parameter that stores and passes annotation dots as GH_TextDot. Values come in by
' wrapping a RhinoCommon TextDot in PreferredCast or from GH_TextDotGetter when the user selects
' in Rhino. The collected data in m_data drives both the viewport preview, via the base class's
' clipping-box and wire-drawing helpers, and baking, where it is passed unchanged to
' GH_BakeUtility.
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
  Public Class Param_TextDot
    Inherits GH_PersistentGeometryParam(Of GH_TextDot)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

#Region "Boxes"


#End Region

#Region "standard param methods"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Annotation Dot", "Annotation Dot", "Contains a collection of annotation dots", "Params", "Geometry"))
    End Sub


    Protected Overrides Function InstantiateT() As GH_TextDot
      Return New GH_TextDot
    End Function

    ''' <summary>
    ''' A TextDot is wrapped directly; for every other input type Nothing is returned.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_TextDot
      If TypeOf data Is TextDot Then
        Return New GH_TextDot(DirectCast(data, TextDot))
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing result from the getter means the selection was abandoned and becomes cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(Byref value As GH_TextDot) As GH_GetterResult
      value = GH_TextDotGetter.GetTextDot
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' A Nothing or empty list is reported as cancel, so success always comes with at least one
    ''' dot.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(Byref values As System.Collections.Generic.List(Of GH_TextDot)) As GH_GetterResult
      values = GH_TextDotGetter.GetTextDots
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
        Return New Guid("{2773c606-0a71-46d2-9921-e63e22e09e3b}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TextDot_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me) With {
        .Title = "Annotation Dot parameter",
        .Description = "Represents a collection of Annotation Dots.",
        .ContactURI = "https://forum.example/"
      }
      Return help.HtmlFormat
    End Function

#End Region

#Region "preview methods"
    ''' <summary>
    ''' Stores the IGH_PreviewObject.Hidden flag; False by default, so new instances show their
    ''' preview.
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
    ''' Computed afresh from the stored data each time it is read.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' The mesh pass draws nothing; dots are drawn only during the wire pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes

    End Sub
    ''' <summary>
    ''' Shaded mode draws the same wires as wireframe mode; other preview modes draw nothing.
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
    ''' True only while at least some data is stored.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not Me.m_data.IsEmpty
      End Get
    End Property
    ''' <summary>
    ''' Passes Nothing as attributes so GH_BakeUtility decides them.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As RhinoDoc, att As DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Built for the document containing this parameter; baked ids are added to the end of
      ' obj_ids without clearing it.
      Dim bake As New GH_BakeUtility(Me.OnPingDocument)
      bake.BakeObjects(Me.m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub
#End Region
  End Class
End Namespace
