' Defines the Box parameter, which holds oriented GH_Box geometry that can be previewed in Rhino
' viewports and baked into a Rhino document. Raw Rhino Box values are wrapped by PreferredCast,
' and command-line input is handed to GH_BoxGetter. Preview members pass straight through to the
' base class's Preview_ helpers. Baking walks the volatile data and collects the IDs of the
' objects that were added.
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports GH_IO.Serialization
Imports System
Imports System.Collections.Generic
Imports System.Linq


Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Represents a Box geometry holding parameter.
    ''' </summary>
    Public Class Param_Box
        Inherits GH_PersistentGeometryParam(Of GH_Box)
        Implements IGH_PreviewObject
        Implements IGH_BakeAwareObject

        ''' <summary>
        ''' Initializes a new instance of the Param_Box class, which is used to define a data value.
        ''' </summary>
        Public Sub New()
            ' Registers the parameter in the Params/Geometry category under the name and nickname
            ' "Box".
            MyBase.New(New GH_InstanceDescription("Box", "Box", "Contains a collection of boxes", "Params", "Geometry"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_Box
            Return New GH_Box()
        End Function

        ''' <summary>
        ''' Only a Rhino.Geometry.Box value is wrapped directly. Any other input returns Nothing,
        ''' meaning this method offers no direct conversion for it.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Box
            If (TypeOf data Is Rhino.Geometry.Box) Then Return New GH_Box(CType(data, Rhino.Geometry.Box))
            Return Nothing
        End Function

        ''' <summary>
        ''' Prompt the user for a Box.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Box) As GH_GetterResult
            ' Picking is delegated to GH_BoxGetter. A Nothing result, such as an aborted pick, is
            ' reported as cancel.
            value = GH_BoxGetter.GetBox()
            If (value Is Nothing) Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        ''' <summary>
        ''' Prompt the user for a set of Boxes.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Box)) As GH_GetterResult
            ' A null list and an empty list both count as cancel, so success always means at least
            ' one box was obtained.
            values = GH_BoxGetter.GetBoxes()
            If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
            Get
                Return GH_Exposure.tertiary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Box_24x24
            End Get
        End Property

        ''' <summary>
        ''' Assembles the help page: a title, a description and three remarks about what boxes are
        ''' and what input is accepted.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
            html.Title = "Box parameter"
            html.Description = "Represents a collection of oriented Box geometry. Box parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            html.ContactURI = "support@params.example"
            html.AddRemark("Box geometry is a primitive 3D data type. Unlike the ON_BoundingBox class in OpenNurbs, box primitives can have any orientation in world space. A Box is defined by a Plane and three numeric domains.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("Box parameters accept data in multiple formats. When confronted with any kind of non-box geometry, the world boundingbox of that geometry will be used to instantiate a new Box", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            Return html.HtmlFormat()
        End Function

#Region "IGH_PreviewObject"

        ''' <summary>
        ''' Stores the preview visibility flag for the IGH_PreviewObject interface. Nothing in this
        ''' class reads it besides the getter.
        ''' </summary>
        Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return m_hidden
            End Get
            Set(ByVal value As Boolean)
                m_hidden = value
            End Set
        End Property
        Private m_hidden As Boolean = False

        Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The preview bounds come from the base class's Preview_ComputeClippingBox, worked out
        ''' from the data the parameter currently holds.
        ''' </summary>
        Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                Return Preview_ComputeClippingBox()
            End Get
        End Property

        Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            Preview_DrawMeshes(args)
        End Sub

        Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Preview_DrawWires(args)
        End Sub


#End Region

#Region "IGH_BakeAwareObject"

        ''' <summary>
        ''' Baking is offered only when volatile data exists. An empty parameter reports False.
        ''' </summary>
        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                Return (m_data.IsEmpty = False)
            End Get
        End Property

        ''' <summary>
        ''' Shorthand overload: passing Nothing for the attributes makes the full overload fall back
        ''' to the document's default attributes.
        ''' </summary>
        Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        ''' <summary>
        ''' Each non-null item is asked to bake itself with the shared attributes. Only IDs from
        ''' items that report success are appended to obj_ids. Null items and failed bakes are
        ''' skipped without raising an error.
        ''' </summary>
        Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            If att Is Nothing Then att = doc.CreateDefaultAttributes()

            For Each volatileItem As IGH_BakeAwareData In m_data
                If volatileItem IsNot Nothing Then
                    Dim objId As Guid
                    If (volatileItem.BakeGeometry(doc, att, objId)) Then obj_ids.Add(objId)
                End If
            Next
        End Sub


#End Region

        ''' <summary>
        ''' Fixed GUID that identifies the Box parameter type.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{C9482DB6-BEA9-448d-98FF-FED6D69A8EFC}")
            End Get
        End Property

    End Class
End Namespace
