' Defines the Brep parameter, which holds GH_Brep geometry (surfaces and polysurfaces) that can be
' previewed and baked into a Rhino document. PreferredCast wraps raw Rhino Brep objects, and the
' singular and plural prompts hand selection to GH_BrepGetter, treating no result as cancel. The
' preview members forward to the base class's Preview_ helpers, so both shaded meshes and wires
' are drawn. Baking walks the volatile data, bakes each non-null item and gathers the resulting
' object IDs.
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
    ''' Represents a Brep-based geometry holding parameter.
    ''' </summary>
    Public Class Param_Brep
        Inherits GH_PersistentGeometryParam(Of GH_Brep)
        Implements IGH_PreviewObject
        Implements IGH_BakeAwareObject

        ''' <summary>
        ''' Initializes a new instance of the Param_Brep class, which is used to define a geometry data value.
        ''' </summary>
        Public Sub New()
            ' Registers the parameter in the Params/Geometry category under the name and nickname
            ' "Brep".
            MyBase.New(New GH_InstanceDescription("Brep", "Brep", "Contains a collection of Breps (Boundary REPresentations)", "Params", "Geometry"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_Brep
            Return New GH_Brep()
        End Function

        ''' <summary>
        ''' Only a Rhino.Geometry.Brep instance is wrapped directly. Surfaces, boxes and other types
        ''' return Nothing here, since this method gives them no direct conversion.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Brep
            If (TypeOf data Is Rhino.Geometry.Brep) Then Return New GH_Brep(CType(data, Rhino.Geometry.Brep))
            Return Nothing
        End Function

        ''' <summary>
        ''' Prompt the user for a Brep type object.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Brep) As GH_GetterResult
            ' Selection is delegated to GH_BrepGetter. A Nothing result is reported as cancel, and
            ' any other result as success.
            value = GH_BrepGetter.GetBrep()
            If (value Is Nothing) Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        ''' <summary>
        ''' Prompt the user for a set of Brep type objects.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Brep)) As GH_GetterResult
            ' Null and empty results are both treated as cancel, so a successful return always
            ' carries at least one Brep.
            values = GH_BrepGetter.GetBreps()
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
                Return My.Resources.Res_ObjectIcons.Param_Brep_24x24
            End Get
        End Property

        ''' <summary>
        ''' Builds the help page: a title, a description with an embedded link, and three remarks on
        ''' referencing Rhino objects and on accepted input types.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
            html.Title = "Brep parameter"
            html.Description = "Represents a collection of <a/ href=""http://en.wikipedia.org/wiki/Boundary_representation"" target=""_blank"">Brep geometry</a>. Brep stands for 'Boundary REPresentation' and all surfaces and polysurfaces in Rhino are Breps. If a Brep has only one face, it is considered a surface in Grasshopper."
            html.ContactURI = "support@params.example"

            html.AddRemark("Brep data can either be inherited from other components inside the Grasshopper Network, or " & _
                           "they can be referenced objects in the Rhino model. If you reference an existing " & _
                           "(Poly)Surface, this Grasshopper Network becomes dependent to your current Rhino model.", _
                           GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("Brep geometry can instantiate itself from other Breps, Surfaces, Spheres and Boxes.", _
                           GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", _
                           GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function

#Region "IGH_PreviewObject"

        ''' <summary>
        ''' Backing flag for IGH_PreviewObject.Hidden. This class only stores it and reads it back.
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
        ''' The preview bounds are computed by the base class from the currently held geometry,
        ''' every time the property is read.
        ''' </summary>
        Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                Return Preview_ComputeClippingBox()
            End Get
        End Property

        ''' <summary>
        ''' Both preview passes are forwarded, so Breps draw as shaded meshes as well as wireframes.
        ''' </summary>
        Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            Preview_DrawMeshes(args)
        End Sub

        Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Preview_DrawWires(args)
        End Sub


#End Region

#Region "IGH_BakeAwareObject"

        ''' <summary>
        ''' Reports bake capability only when volatile data is not empty, so an empty parameter
        ''' offers nothing to bake.
        ''' </summary>
        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                Return (m_data.IsEmpty = False)
            End Get
        End Property

        ''' <summary>
        ''' Forwards with Nothing for the attributes, which the full overload replaces with the
        ''' document defaults.
        ''' </summary>
        Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        ''' <summary>
        ''' The attribute set is resolved once and shared by every item. Each non-null item bakes
        ''' itself, and only IDs from successful bakes reach obj_ids, so the list may end up shorter
        ''' than the data count.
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
        ''' Fixed GUID that identifies the Brep parameter type.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{919E146F-30AE-4aae-BE34-4D72F555E7DA}")
            End Get
        End Property
    End Class

End Namespace
