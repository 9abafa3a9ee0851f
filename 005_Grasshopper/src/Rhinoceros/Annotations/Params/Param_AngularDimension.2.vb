' Wraps Rhino angular dimensions in a persistent Grasshopper geometry parameter that can also draw
' them in viewports and bake them into a Rhino document. PreferredCast wraps incoming Rhino
' AngularDimension objects. The prompt methods pass requests to the angular dimension getter and
' treat a Nothing or empty result as a cancel. Viewport preview and baking both read the same
' stored data, m_data. Wires are drawn in wireframe and shaded modes, meshes are never drawn, and
' baking is offered only while that data holds something.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Special
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Linq

Namespace Grasshopper.Rhinoceros.Annotations.Params

  Public Class Param_AngularDimension
    Inherits GH_PersistentGeometryParam(Of GH_AngularDimension)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

#Region " Component Identity "
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{1eb74534-dba3-4d5b-b177-264c9dd58549}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Combining the two flags with Or places the parameter in the quarternary section and also
        ' marks it for a dropdown.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_AngularDimension_24x24
      End Get
    End Property
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Angular Dimension", "Angular Dimension", "Contains a collection of angular dimensions", "Params", "Geometry"))
      ' Previews start visible, and the Hidden property reads and writes this same field.
      _hidden = False
    End Sub

    Protected Overrides Function InstantiateT() As GH_AngularDimension
      Return New GH_AngularDimension()
    End Function

    ''' <summary>
    ''' Only a Rhino AngularDimension is wrapped; any other input, including Nothing, returns
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_AngularDimension
      If TypeOf data Is Rhino.Geometry.AngularDimension Then
        Return New GH_AngularDimension(CType(data, Rhino.Geometry.AngularDimension))
      Else
        Return Nothing
      End If
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_AngularDimension) As GH_GetterResult
      value = Getters.GH_AngularDimensionGetter.GetAngularDimension()
      ' The getter returns Nothing when the user aborts, and that becomes a cancel instead of a
      ' Nothing value.
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_AngularDimension)) As GH_GetterResult
      values = Getters.GH_AngularDimensionGetter.GetAngularDimensions()
      ' An empty list counts as a cancel just like Nothing, so picking zero dimensions never
      ' reports success.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region


    ''' <summary>
    ''' Help
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return New GUI.HTML.GH_HtmlFormatter(Me) With {.Title = "Angular dimension parameter",
                                                     .Description = "Represents a collection of angular dimensions.",
                                                     .ContactURI = "https://forum.example/"}.
             HtmlFormat()
    End Function


    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

    Private _hidden As Boolean
    Public Overloads Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(ByVal Value As Boolean)
        _hidden = Value
      End Set
    End Property

    Public Overloads ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public Overloads ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The box is computed on every read rather than stored, so it follows whatever the data
        ' currently holds.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Left empty, so the mesh pass draws nothing and all preview comes from DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Both handled modes draw the same wires; any other preview mode value draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe : Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded : Preview_DrawWires(args)
      End Select
    End Sub

    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is advertised only when m_data is not empty.
        Dim rc As Boolean = (m_data.IsEmpty = False)
        Return rc
      End Get
    End Property

    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing attributes so that both bake entry points share one loop.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If m_data IsNot Nothing Then
        Dim counter As Integer = 0
        For Each obj As Object In m_data
          If obj IsNot Nothing Then
            Dim [dim] As GH_AngularDimension = CType(obj, GH_AngularDimension)
            ' The id starts as Guid.Empty and is appended after the bake call with whatever value
            ' it then holds, so obj_ids gains one entry per non-null dimension, in data order.
            Dim guid As Guid = Guid.Empty
            If [dim] IsNot Nothing Then
              [dim].BakeGeometry(doc, att, guid)
              obj_ids.Add(guid)
              counter += 1
            End If
          End If
        Next
      End If
    End Sub

  End Class


End Namespace
