Imports System
Imports System.Collections.Generic
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino
Imports Rhino.DocObjects
Imports System.Drawing
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Drafting.Params
  ''' <summary>
  ''' Grasshopper Text Dot parameter data management component.
  ''' </summary>
  Public Class Param_TextDot
    Inherits GH_PersistentGeometryParam(Of GH_TextDot)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ' *** PARAMETER ***
    ' + Construction
    ' + Internals
    ' + Input
    ' + I/O
    ' + Properties & Values
    ' + Attributes

    ' *** CONSTRUCTORS ***

    ''' <summary>
    ''' Initializes a new instance of the Param_TextDot class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Annotation Dot", "Annotation Dot", "Contains a collection of annotation dots", "Params", "Geometry"))
    End Sub

    ' *** INTERNALS ***
    ''' <summary>
    ''' Creates a new, empty instance of the data type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_TextDot
      Return New GH_TextDot()
    End Function

    ''' <summary>
    ''' PreferredCast determines what happens when data is dropped into the parameter.
    ''' PreferredCast always returns the same as Cast.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_TextDot
      If (TypeOf data Is GH_TextDot) Then
        Return New GH_TextDot(CType(data, GH_TextDot))
      Else
        Return Nothing
      End If
    End Function

    ' *** INPUT ***

    ''' <summary>
    ''' Collects a text dot from the Rhino document. This function should do all the work 
    ''' of requesting the value of a single text dot parameter.
    ''' </summary>
    ''' <param name="value">Output of the function.</param>
    ''' <returns>Success or failure.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_TextDot) As GH_GetterResult
      ' The getter returns Nothing when the user cancels the pick.
      value = Grasshopper.Getters.GH_TextDotGetter.GetTextDot()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' Collects text dots from the Rhino document. This function should do all the work 
    ''' of requesting the values of a multiple text dot parameter.
    ''' </summary>
    ''' <param name="values">Output of the function.</param>
    ''' <returns>Success or failure.</returns>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_TextDot)) As GH_GetterResult
      ' An empty result is treated as a cancel, the same as Nothing.
      values = Grasshopper.Getters.GH_TextDotGetter.GetTextDots()
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2773c606-0a71-46d2-9921-e63e22e09e3b}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Shown in the fourth panel section, inside a dropdown.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property


#Region "UI Support"

    ''' <summary>
    ''' Represents parameter icon at runtime.
    ''' Supports 24 x 24 pixel bitmaps.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TextDot_24x24
      End Get
    End Property

    ''' <summary>
    ''' Provides parameter help at runtime.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim x = New GH_HtmlFormatter(Me) With {
          .Title = "Text Dot parameter",
          .Description = "Represents a collection of Text Dots.",
          .ContactURI = "https://discourse.teltera.com/"}
      Return x.HtmlFormat()
    End Function

#End Region

#Region " I/O implementation "
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function
#End Region

#Region "IGH_PreviewObject"

    ''' <summary>
    ''' Preview is on by default.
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

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Recomputed from the current data on every call.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Left empty: dots have no mesh and are drawn only in the wire pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe and shaded modes both draw dots as wires. Any other preview mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Me.Preview_DrawWires(args)
          Exit Select

        Case GH_PreviewMode.Shaded
          Me.Preview_DrawWires(args)
          Exit Select
      End Select
    End Sub
#End Region

#Region "IGH_BakeAwareObject"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the parameter holds data.
        Return Not m_data.IsEmpty
      End Get
    End Property


    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Bakes with Nothing as attributes, leaving each item to choose its own.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Null items are skipped. An id is appended to obj_ids only when that item reports a
      ' successful bake. Ids already in the list are kept.
      If m_data Is Nothing Then Return
      For Each item In m_data
        If item Is Nothing Then Continue For

        Dim id = Guid.Empty
        If TryCast(item, IGH_BakeAwareData).BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub
#End Region
  End Class
End Namespace
