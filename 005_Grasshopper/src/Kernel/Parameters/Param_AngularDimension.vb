' Parameter holding angular dimensions. Values arrive in two ways: PreferredCast wraps a Rhino
' AngularDimension, or the angular dimension getter prompts for one item or several. The stored
' data, m_data from the base, is previewed as wires and baked item by item. Each goo bakes itself
' into the Rhino document and reports the new object id, which is added to the caller's list. The
' visibility flag lives in a private field that starts False, so new instances are shown.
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
    ''' Sealed; m_data and the Preview helpers come from the generic persistent geometry base.
    ''' </summary>
    Public NotInheritable Class Param_AngularDimension
        Inherits GH_PersistentGeometryParam(Of GH_AngularDimension)
        Implements IGH_PreviewObject, IGH_BakeAwareObject


        ''' <summary>
        ''' Initializes a new instance of the Param_AngularDimension class.
        ''' </summary>
        Public Sub New()
            ' Hands the base the fixed name, nickname, description, category and subcategory
            ' strings.
            MyBase.New(New GH_InstanceDescription("Angular Dimension", "Angular Dimension", "Contains a collection of angular dimensions", "Params", "Geometry"))
        End Sub

        ''' <summary>
        ''' Returns a new empty goo on each call, so no two callers share one instance.
        ''' </summary>
        Protected Overrides Function InstantiateT() As GH_AngularDimension
            Return New GH_AngularDimension()
        End Function

#Region "preview"
        ''' <summary>
        ''' Backs Hidden; because it starts False, a new instance is previewed.
        ''' </summary>
        Private _hidden As Boolean = False

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' A new Guid is parsed from the same literal on every read, so every read compares
                ' equal.
                Return New Guid("{1eb74534-dba3-4d5b-b177-264c9dd58549}")
            End Get
        End Property
#End Region

        Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_AngularDimension)) As GH_GetterResult
            values = Getters.GH_AngularDimensionGetter.GetAngularDimensions()
            ' A Nothing list and an empty list both map to cancel, so success means values holds
            ' at least one dimension.
            Return If(values Is Nothing OrElse values.Count = 0, GH_GetterResult.cancel, GH_GetterResult.success)
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_AngularDimension) As GH_GetterResult
            value = Getters.GH_AngularDimensionGetter.GetAngularDimension()
            ' Only a Nothing result counts as cancel.
            Return If(value Is Nothing, GH_GetterResult.cancel, GH_GetterResult.success)
        End Function

        ''' <summary>
        ''' Empty override, so this parameter adds nothing to the menu at this point.
        ''' </summary>
        Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
        End Sub

        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_AngularDimension
            ' Only a Rhino AngularDimension is wrapped; any other input, Nothing included, falls
            ' through and yields Nothing.
            If TypeOf data Is AngularDimension Then
                Return New GH_AngularDimension(CType(data, Rhino.Geometry.AngularDimension))
            End If

            Return Nothing
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Or combines the quarternary exposure level with the dropdown flag.
                Return GH_Exposure.quarternary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_AngularDimension_24x24
            End Get
        End Property


        Protected Friend Overrides Function HtmlHelp_Source() As String
            ' Sets the help page text field by field, then renders it to markup through the
            ' formatter.
            Dim html As New GH_HtmlFormatter(Me)
            html.Title = "Angular dimension parameter"
            html.Description = "Represents a collection of angular dimensions."
            html.ContactURI = "https://forum.example/"
            Return html.HtmlFormat
        End Function

        Public Overloads Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Hands the whole read to the base and reads no fields of its own.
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
                ' Computed through the base on every read; nothing is cached here.
                Return Preview_ComputeClippingBox()
            End Get
        End Property

        ''' <summary>
        ''' Dimensions get no mesh preview; drawing happens only in DrawViewportWires.
        ''' </summary>
        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
        End Sub

        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Select Case args.Document.PreviewMode
                ' Wireframe and Shaded share the wire drawing; any other preview mode draws
                ' nothing.
                Case GH_PreviewMode.Wireframe, GH_PreviewMode.Shaded
                    Preview_DrawWires(args)
            End Select
        End Sub

        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' True unless the stored data reports itself empty.
                Return Not m_data.IsEmpty
            End Get
        End Property

        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Forwards to the three-argument overload with Nothing for the attributes.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' With no data there is nothing to bake, and obj_ids is left untouched.
            If m_data Is Nothing Then Return

            Dim count As Integer = 0
            ' Mode 1: There's no need to flatten the tree.
            For Each o As Object In m_data
                ' Null entries in the data are skipped.
                If o Is Nothing Then Continue For

                ' CType raises an exception if an item is of any other type.
                Dim nativeObject As GH_AngularDimension = CType(o, GH_AngularDimension)
                ' Receives the new object's id from the goo's bake call.
                Dim id As Guid = Guid.Empty

                If nativeObject IsNot Nothing Then
                    ' Each goo bakes itself, and an id is recorded only when that bake reports
                    ' success, so a failed item leaves no entry.
                    If nativeObject.BakeGeometry(doc, att, id) Then
                        ' Ids are appended, keeping whatever the caller already put in obj_ids.
                        obj_ids.Add(id)
                        count = count + 1
                    End If
                End If
            Next
        End Sub

    End Class

End Namespace
