' Holds lights as a Grasshopper parameter. Values come from GH_LightGetter prompts, or from
' casting a Rhino.Geometry.Light. Previewing follows the same route as other geometry parameters:
' ClippingBox, plus wires drawn in Wireframe and Shaded modes. The manage-collection menu is
' suppressed. Baking walks the data tree item by item. Each light bakes itself through
' IGH_BakeAwareData, and only the ids of successful bakes are collected.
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
    Public Class Param_Light
        Inherits GH_PersistentGeometryParam(Of GH_Light)
        Implements IGH_PreviewObject, IGH_BakeAwareObject


        ''' <summary>
        ''' Initializes a new instance of the Param_Light class.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Light", "Light", "Contains a collection of lights", "Params", "Geometry"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_Light
            Return New GH_Light()
        End Function

#Region "preview"
        ''' <summary>
        ''' Backing store for Hidden. It defaults to False, so lights show in preview until hidden.
        ''' </summary>
        Private _hidden As Boolean = False

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' A constant identifier built fresh on each get. Changing it changes the identity
                ' this parameter reports.
                Return New Guid("{20c109e7-c39d-46df-a29e-f0a8c661e6e5}")
            End Get
        End Property
#End Region

        Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Light)) As GH_GetterResult
            values = Getters.GH_LightGetter.GetLights()
            ' Nothing and an empty list are both reported as cancel, so success means at least one
            ' light was picked.
            Return If(values Is Nothing OrElse values.Count = 0, GH_GetterResult.cancel, GH_GetterResult.success)
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_Light) As GH_GetterResult
            value = Getters.GH_LightGetter.GetLight()
            ' A null light from the getter maps to cancel.
            Return If(value Is Nothing, GH_GetterResult.cancel, GH_GetterResult.success)
        End Function

        ''' <summary>
        ''' Overridden with an empty body, so this parameter adds no manage-collection entries to
        ''' its menu.
        ''' </summary>
        Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
        End Sub

        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Light
            ' Light resolves through the Imports to Rhino.Geometry.Light, matching the CType
            ' below. Any other object, or Nothing, yields Nothing.
            If TypeOf data Is Light Then
                Return New GH_Light(CType(data, Rhino.Geometry.Light))
            End If

            Return Nothing
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' The bitwise Or combines the septenary tier with the dropdown flag.
                Return GH_Exposure.septenary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Light_24x24
            End Get
        End Property


        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New GH_HtmlFormatter(Me)
            html.Title = "Light parameter"
            html.Description = "Represents a collection of Lights."
            html.ContactURI = "https://forum.example/"
            Return html.HtmlFormat
        End Function

        Public Overloads Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Delegates entirely to the base class, so _hidden is not read by this override.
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

        ''' <summary>
        ''' Empty: lights produce no mesh preview, only wires.
        ''' </summary>
        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
        End Sub

        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            ' Wires are drawn only in Wireframe and Shaded modes. Any other preview mode draws
            ' nothing.
            Select Case args.Document.PreviewMode
                Case GH_PreviewMode.Wireframe, GH_PreviewMode.Shaded
                    Preview_DrawWires(args)
            End Select
        End Sub

        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' True once the data tree has any item in it.
                Return Not m_data.IsEmpty
            End Get
        End Property

        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Supplies Nothing for the attributes and defers to the three-argument overload.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' A missing tree bakes nothing and leaves obj_ids untouched.
            If m_data Is Nothing Then Return

            ' Mode 1: There's no need to flatten the tree.
            For Each o As Object In m_data
                ' Null items in the tree are skipped, so gaps in branches do not stop the bake.
                If o Is Nothing Then Continue For

                ' Starts at Guid.Empty. It is only recorded if the item's own bake reports
                ' success.
                Dim id As Guid = Guid.Empty

                ' Each item bakes itself with the given attributes. A False result leaves obj_ids
                ' unchanged, so the returned ids can be fewer than the items in the tree.
                If TryCast(o, IGH_BakeAwareData).BakeGeometry(doc, att, id) Then
                    obj_ids.Add(id)
                End If
            Next
        End Sub

    End Class

End Namespace
