' Holds Rhino meshes wrapped as GH_Mesh, keeps them as persistent data, previews them in the
' viewport and bakes them into a Rhino document. PreferredCast wraps raw Mesh objects directly.
' The prompt methods hand the work to the mesh getters and report a cancel when they get nothing
' back. The preview calls and both baking routines read the same inherited data tree m_data. The
' short BakeGeometry overload only forwards to the overload that takes attributes, passing
' Nothing.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino.Geometry
Imports Rhino

Namespace Grasshopper.Kernel.Parameters

    ''' <summary>
    ''' Represents a Mesh Parameter.
    ''' </summary>
    Public Class Param_Mesh
        Inherits GH_PersistentGeometryParam(Of GH_Mesh)
        Implements IGH_PreviewObject, IGH_BakeAwareObject

        ''' <summary>
        ''' Initializes a new instance of the Mesh Param class
        ''' </summary>
        Public Sub New()
            ' The five strings go to the instance description in this order: name, nickname,
            ' description, category and subcategory.
            MyBase.New(New GH_InstanceDescription("Mesh", "Mesh", "Represents a collection of 3D Polygon Meshes", "Params", "Geometry"))
        End Sub
        ''' <summary>
        ''' Returns a blank GH_Mesh whenever the base class needs a fresh instance of the stored
        ''' type.
        ''' </summary>
        Protected Overrides Function InstantiateT() As GH_Mesh
            Return New GH_Mesh
        End Function
        ''' <summary>
        ''' Only an actual Rhino Mesh is wrapped here. Any other input, including Nothing, makes
        ''' this method return Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Mesh
            If TypeOf (data) Is Mesh Then
                Return New GH_Mesh(CType(data, Mesh))
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Asks the user for a single mesh through the mesh getter. If the getter returns Nothing,
        ''' for example because nothing was picked, the result is cancel.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Mesh) As GH_GetterResult
            value = Getters.GH_MeshGetter.GetMesh()
            If value Is Nothing Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function
        ''' <summary>
        ''' A list that is either Nothing or empty counts as cancel, so success always means at
        ''' least one mesh came back.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Mesh)) As GH_GetterResult
            values = Getters.GH_MeshGetter.GetMeshes()
            If (values Is Nothing) OrElse (values.Count = 0) Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.tertiary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Mesh_24x24
            End Get
        End Property

        ''' <summary>
        ''' Fills an HTML formatter with a title, a description and several remarks, then returns
        ''' the formatted page text.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim H As GUI.HTML.GH_HtmlFormatter = New GUI.HTML.GH_HtmlFormatter(Me)
            H.Title = "Mesh parameter"
            H.Description = "Represents a collection of <a/ href=""http://en.wikipedia.org/wiki/Polygon_mesh"" target=""_blank"">Mesh geometry</a>. " & _
                            "Meshes in Rhino consist solely of triangles and quads. Meshes always contain a vertex array, a normal array (one for each vertex) and a face array. " & _
                            "Meshes can optionally contain vertex texture coordinates and colours as well."
            H.ContactURI = "author@example.com"
            H.AddRemark("Mesh data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. " & _
                        "If you reference an existing Mesh, this Grasshopper Network becomes dependent to your current Rhino model.", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            H.AddRemark("Meshes are drawn like other objects, unless they have False-Color data set.", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            H.AddRemark("Mesh geometry can instantiate itself from other Meshes and Boxes. Other surface types are not yet auto-meshable.", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            H.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            Return H.HtmlFormat
        End Function

#Region "Preview handing"
        ''' <summary>
        ''' Backing field for Hidden. It starts as False, so a new parameter is not hidden.
        ''' </summary>
        Private m_hidden As Boolean = False
        Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return m_hidden
            End Get
            Set(ByVal value As Boolean)
                m_hidden = value
            End Set
        End Property
        Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' The preview bounds come from a base-class helper that works from the current data, so
        ''' they change whenever the data changes.
        ''' </summary>
        Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        ''' <summary>
        ''' Shaded meshes are drawn only when the document is in Shaded preview mode and the display
        ''' pipeline supports shading. In every other mode this draws nothing.
        ''' </summary>
        Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            If (args.Document.PreviewMode = GH_PreviewMode.Shaded) Then
                If (args.Display.SupportsShading = True) Then
                    Preview_DrawMeshes(args)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Wireframe mode always draws the wires. Shaded mode draws them only when the global
        ''' ViewportMeshEdges setting is True. For example, with Shaded mode and that setting False,
        ''' only DrawViewportMeshes shows anything.
        ''' </summary>
        Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Select Case (args.Document.PreviewMode)
                Case GH_PreviewMode.Wireframe
                    Preview_DrawWires(args)
                Case GH_PreviewMode.Shaded
                    If (GH_CentralisedSettings.ViewportMeshEdges = True) Then Preview_DrawWires(args)
            End Select
        End Sub
#End Region

#Region "IBakeAwareObject"
        ''' <summary>
        ''' Bakes all geometry in this object to a Rhino DocumentObject.
        ''' </summary>
        ''' <param name="doc"></param>
        ''' <param name="obj_ids">Identifiers of new objects.</param>
        Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Passing Nothing for the attributes makes the full overload fall back to the
            ' document's default attributes.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        ''' <summary>
        ''' Bakes the geometry to a Rhino DocumentObject.
        ''' </summary>
        ''' <param name="doc"></param>
        ''' <param name="att">Blueprint attributes to use when baking.</param>
        ''' <param name="obj_ids">Identifiers of new objects.</param>
        Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' When no blueprint attributes are given, the document's default attributes are used,
            ' so every baked object gets a definite set of attributes.
            If IsNothing(att) Then att = doc.CreateDefaultAttributes
            ' Reused for every item. It is only added to obj_ids after the item reports a
            ' successful bake.
            Dim rh_obj_guid As Guid
            ' Each item in m_data is treated as IGH_BakeAwareData. Null items are skipped so that
            ' gaps in the tree do not stop the bake.
            For Each obj As IGH_BakeAwareData In m_data
                If obj Is Nothing Then Continue For
                ' Only successful bakes add an id, so obj_ids can end up with fewer entries than
                ' there are items.
                If obj.BakeGeometry(doc, att, rh_obj_guid) Then
                    obj_ids.Add(rh_obj_guid)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Gets a value indicating whether the geometry in this Parameter can be baked to a Rhino model.
        ''' </summary>
        Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' The answer depends only on whether the data tree is empty; the individual items
                ' are not checked.
                If (m_data.IsEmpty = True) Then Return False
                Return True
            End Get
        End Property
#End Region

        ''' <summary>
        ''' A fixed identifier for this parameter type. Anything that looks the type up by this
        ''' value relies on it never changing.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{1E936DF3-0EEA-4246-8549-514CB8862B7A}")
            End Get
        End Property

    End Class

End Namespace
