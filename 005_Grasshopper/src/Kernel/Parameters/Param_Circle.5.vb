' Defines the Circle parameter, which holds GH_Circle primitives that can be previewed as wires
' and baked into a Rhino document. Unlike the Box and Brep parameters, it derives from the plain
' GH_PersistentParam rather than the geometry variant. Raw Rhino Circle values are wrapped by
' PreferredCast, and command-line input is handed to GH_CircleGetter. The preview members forward
' the wire pass and the clipping box to the base Preview_ helpers and draw nothing in the mesh
' pass. Baking bakes each non-null volatile item and collects the IDs of the objects added.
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
    ''' Represents a Circle path holding parameter
    ''' </summary>
    Public Class Param_Circle
        Inherits GH_PersistentParam(Of GH_Circle)
        Implements IGH_PreviewObject
        Implements IGH_BakeAwareObject

        ''' <summary>
        ''' Initializes a new instance of the Param_Circle class, which is used to define a data value.
        ''' </summary>
        Public Sub New()
            ' Registers the parameter in the Params/Geometry category under the name and nickname
            ' "Circle".
            MyBase.New(New GH_InstanceDescription("Circle", "Circle", "Contains a collection of circles", "Params", "Geometry"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_Circle
            Return New GH_Circle()
        End Function

        ''' <summary>
        ''' Only a Rhino.Geometry.Circle value is wrapped directly. Curves and other inputs return
        ''' Nothing from this method.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Circle
            If (TypeOf data Is Rhino.Geometry.Circle) Then Return New GH_Circle(CType(data, Rhino.Geometry.Circle))
            Return Nothing
        End Function

        ''' <summary>
        ''' Prompt the user for a Circle.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Circle) As GH_GetterResult
            ' Input is delegated to GH_CircleGetter. A Nothing result is reported as cancel.
            value = GH_CircleGetter.GetCircle()
            If (value Is Nothing) Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        ''' <summary>
        ''' Prompt the user for a set of Circles.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Circle)) As GH_GetterResult

            ' Null and empty lists are both reported as cancel, so success always carries at least
            ' one circle.
            values = GH_CircleGetter.GetCircles()
            If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Circle_24x24
            End Get
        End Property

        ''' <summary>
        ''' Builds the help page: a multi-paragraph description joined with HTML breaks and a
        ''' newline, plus three remarks on the domain, accepted input and failed casts.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
            html.Title = "Circle parameter"
            html.Description = "Represents a collection of Circle primitives. Circles are stored as parametric (non-nurbs) curves internally and can thus " & _
                               "not be linked to circular curve objects in the Rhino model since circles in Rhino are not guaranteed to remain circles; " & _
                               "both linear transforms and morphs might turn them into ellipses or nurbs curves. <BR> <BR> " & Environment.NewLine & _
                               "Circle parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            html.ContactURI = "support@params.example"

            html.AddRemark("Circles always have a domain from zero to two times pi (0.0 ~ 2.0*Pi).", _
                           GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("Circles can instantiate themselves from other parametric circles and from circular curves. " & _
                           "Although Circle parameters do not accept Rhino object references, they are able to recognize " & _
                           "circular nurbs curves when they are offered as input. This means you can sometimes feed circles " & _
                           "through components that accept and output curve geometry and still end up with valid circles on " & _
                           "the other end.", _
                           GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", _
                           GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function

#Region "IGH_PreviewObject"

        ''' <summary>
        ''' Visibility flag exposed through IGH_PreviewObject. This class only stores it and returns
        ''' it.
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
        ''' The preview bounds come from the base helper, computed from the currently held circles.
        ''' </summary>
        Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                Return Preview_ComputeClippingBox()
            End Get
        End Property

        ''' <summary>
        ''' Intentionally left empty: circles contribute nothing to the shaded mesh pass, and their
        ''' preview comes only from DrawViewportWires.
        ''' </summary>
        Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
        End Sub

        Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Preview_DrawWires(args)
        End Sub


#End Region

#Region "IGH_BakeAwareObject"

        ''' <summary>
        ''' Baking is offered only when volatile data is present.
        ''' </summary>
        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                Return (m_data.IsEmpty = False)
            End Get
        End Property

        ''' <summary>
        ''' Passes Nothing for the attributes so the full overload uses the document's default
        ''' attributes.
        ''' </summary>
        Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        ''' <summary>
        ''' One attribute set is shared by all items. Null items are skipped, and an ID is recorded
        ''' only when an item reports a successful bake.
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
        ''' Fixed GUID that identifies the Circle parameter type.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{D1028C72-FF86-4057-9EB0-36C687A4D98C}")
            End Get
        End Property

    End Class

End Namespace
