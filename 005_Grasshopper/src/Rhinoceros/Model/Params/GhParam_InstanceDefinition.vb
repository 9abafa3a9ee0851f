' Declares two Grasshopper parameters built on ModelContentParam, one for model instance
' definitions and one for model layers. Each supplies its component id, exposure and icon, returns
' Nothing from PreferredCast, and adds a separator before each inherited menu item it overrides.
' The instance definition parameter also implements IGH_PreviewObject with no preview and cancels
' both prompts. The layer parameter prompts through ModelLinetypeLayerGetter and places a
' default-layer item in the single-value menu slot.
Imports Grasshopper.Kernel
Imports GH_IO.Serialization
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Model.Util
Imports Grasshopper.Rhinoceros.Params
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Model.Params
    ''' <summary>
    ''' Input and output autocomplete entries, each naming a component by id.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{c4e64c79-9e77-410c-96f5-877928c65850}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{eacece94-a2fa-4c51-9461-2baa582bc403}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{72030d3d-12fc-4f1f-8565-c924781eef67}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{eacece94-a2fa-4c51-9461-2baa582bc403}")>
    Public NotInheritable Class Param_ModelInstanceDefinition
        Inherits ModelContentParam(Of ModelInstanceDefinition)
        Implements IGH_PreviewObject

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' Grasshopper identifies this parameter type by ComponentGuid, so the value must
                ' stay fixed.
                Return New Guid("3D5A6E0F-8B2C-4C71-9E4A-6F1B2D7C9A35")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Secondary and obscure exposure flags combined.
                Return (GH_Exposure.secondary Or GH_Exposure.obscure)
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                ' No icon bitmap is supplied.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for every input.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As ModelInstanceDefinition
            Return Nothing
        End Function

        ''' <summary>
        ''' Stored flag required by IGH_PreviewObject.
        ''' </summary>
        Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

        Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                ' Reports no preview capability, which matches the empty clipping box and the draw
                ' methods that do nothing.
                Return False
            End Get
        End Property

        Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                Return Rhino.Geometry.BoundingBox.Empty
            End Get
        End Property

        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
        End Sub

        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
        End Sub

        Protected Overrides Function Prompt_Singular(ByRef value As ModelInstanceDefinition) As GH_GetterResult
            ' Both prompts cancel at once, so no values are picked interactively.
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelInstanceDefinition)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' No custom multi-value menu item is offered.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Nothing
        End Function

        ''' <summary>
        ''' This override and the two below insert a separator before calling the inherited item, so
        ''' each item sits in its own group.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
            MyBase.Menu_AppendSeparator(menu)
            MyBase.Menu_AppendPromptOne(menu)
        End Sub

        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
            MyBase.Menu_AppendSeparator(menu)
            MyBase.Menu_AppendPromptMore(menu)
        End Sub

        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
            MyBase.Menu_AppendSeparator(menu)
            MyBase.Menu_AppendManageCollection(menu)
        End Sub
    End Class

    <ParameterAutocomplete(GH_ParameterSide.Input, "{b4610792-5911-4b2e-b564-724d9b5b1494}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{b4610792-5911-4b2e-b564-724d9b5b1494}")>
    Public NotInheritable Class Param_ModelLayer
        Inherits ModelContentParam(Of ModelLayer)

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' Fixed identity of the layer parameter type.
                Return New Guid("101C6895-9C22-44A7-877B-774D6037CC08")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Primary exposure, also flagged obscure.
                Return (GH_Exposure.primary Or GH_Exposure.obscure)
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Icons.param_layer
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for every input.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As ModelLayer
            Return Nothing
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As ModelLayer) As GH_GetterResult
            ' Prompts for one layer through ModelLinetypeLayerGetter, passing Nothing as the
            ' second argument.
            Return ModelLinetypeLayerGetter.PromptOne(value, Nothing)
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelLayer)) As GH_GetterResult
            ' Plural form of the same getter, filling the given list.
            Return ModelLinetypeLayerGetter.PromptMore(values, Nothing)
        End Function

        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            ' The single-value slot is filled by Menu_DefaultLayerItem.
            Return Menu_DefaultLayerItem()
        End Function

        ''' <summary>
        ''' A separator goes before the inherited prompt-more and collection items.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
            MyBase.Menu_AppendSeparator(menu)
            MyBase.Menu_AppendPromptMore(menu)
        End Sub

        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
            MyBase.Menu_AppendSeparator(menu)
            MyBase.Menu_AppendManageCollection(menu)
        End Sub
    End Class
End Namespace
