' Declares a persistent parameter for block instances, held as GH_InstanceReference goo. It
' accepts Rhino InstanceReferenceGeometry by cast and uses GH_InstanceReferenceGetter for
' interactive picks of one or several instances. The private _hidden field backs the Hidden
' property that the preview interface exposes. Shaded previews draw meshes when the display
' supports shading, and wires are drawn in both wireframe and shaded modes. Baking hands the whole
' data set to GH_BakeUtility and appends the ids it reports.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry
Imports Rhino.DocObjects


Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Items are GH_InstanceReference goo, previewed through IGH_PreviewObject and baked through
    ''' IGH_BakeAwareObject.
    ''' </summary>
    Public Class Param_InstanceReference
        Inherits GH_PersistentGeometryParam(Of GH_InstanceReference)
        Implements IGH_PreviewObject, IGH_BakeAwareObject


        ''' <summary>
        ''' Initializes a new instance of the Param_InstanceReference class.
        ''' </summary>
        Public Sub New()
            ' The arguments give the name, nickname, description, the Params category and the
            ' Geometry subcategory.
            MyBase.New(New GH_InstanceDescription("Block Instance", "Block Instance", "Contains a collection of block instances", "Params", "Geometry"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_InstanceReference
            Return New GH_InstanceReference()
        End Function

#Region "preview"
        ''' <summary>
        ''' Starts False, so the preview is visible until Hidden is set.
        ''' </summary>
        Private _hidden As Boolean = False

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' A new Guid is built from the same literal each time, so the type identity is
                ' constant and must stay so.
                Return New Guid("{6e669311-7c38-400b-94bd-cc3684c71204}")
            End Get
        End Property
#End Region

        Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_InstanceReference)) As GH_GetterResult
            values = Getters.GH_InstanceReferenceGetter.GetInstanceReferences()
            ' A Nothing list and an empty list both become cancel, so success means at least one
            ' instance was picked.
            Return If(values Is Nothing OrElse values.Count = 0, GH_GetterResult.cancel, GH_GetterResult.success)
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_InstanceReference) As GH_GetterResult
            value = Getters.GH_InstanceReferenceGetter.GetInstanceReference()
            ' The ByRef value takes the getter's result, and Nothing maps to cancel.
            Return If(value Is Nothing, GH_GetterResult.cancel, GH_GetterResult.success)
        End Function

        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_InstanceReference
            If TypeOf data Is InstanceReferenceGeometry Then
                ' The TypeOf test runs first, so CType only ever converts an object already known
                ' to be InstanceReferenceGeometry. Other inputs reach the Nothing return.
                Return New GH_InstanceReference(CType(data, Rhino.Geometry.InstanceReferenceGeometry))
            End If

            Return Nothing
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' The two flags are combined with a bitwise Or: septenary placement plus dropdown.
                Return GH_Exposure.septenary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_InstanceReference_24x24
            End Get
        End Property


        Protected Friend Overrides Function HtmlHelp_Source() As String
            ' The title and description are set on the formatter before HtmlFormat renders the
            ' page.
            Dim html As New GH_HtmlFormatter(Me)
            html.Title = "Block instance parameter"
            html.Description = "Represents a collection of block instances."
            html.ContactURI = "https://forum.example/"
            Return html.HtmlFormat
        End Function

        Public Overloads Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Adds no reading of its own and returns the base reader's result.
            Return MyBase.Read(reader)
        End Function

        Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return _hidden
            End Get
            Set(Value As Boolean)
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
                Return Preview_ComputeClippingBox()
            End Get
        End Property

        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            ' Meshes are drawn only when the preview mode is Shaded and the display can shade;
            ' otherwise nothing is drawn here.
            If args.Document.PreviewMode = GH_PreviewMode.Shaded AndAlso args.Display.SupportsShading Then
                'Draw meshes in shaded mode
                Preview_DrawMeshes(args)
            End If
        End Sub

        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Select Case args.Document.PreviewMode
                ' Wireframe and Shaded share one branch, and any other mode skips drawing.
                Case GH_PreviewMode.Wireframe, GH_PreviewMode.Shaded
                    Preview_DrawWires(args)
            End Select
        End Sub

        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' Baking is offered whenever the data holds at least one item.
                Return Not m_data.IsEmpty
            End Get
        End Property

        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Passes Nothing for the attributes to the full overload.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' The utility is bound to the Grasshopper document returned by OnPingDocument.
            Dim util As GH_BakeUtility = New GH_BakeUtility(OnPingDocument())
            util.BakeObjects(m_data, att, doc)

            ' The reported ids are appended, keeping anything already in obj_ids.
            obj_ids.AddRange(util.BakedIds)
        End Sub
    End Class

End Namespace
