' Declares the Grasshopper parameter for generic Rhino model objects, built on ModelContentParam.
' It supplies id, exposure and icon, and implements IGH_PreviewObject with no preview capability,
' an empty clipping box and empty draw methods. Prompting goes through ModelObjectGetter for one
' object or many. Each menu override puts a separator in front of the inherited item.
Imports Grasshopper.Kernel
Imports GH_IO.Serialization
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Params
Imports Rhino.DocObjects
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Model.Params
    ''' <summary>
    ''' The input and output autocomplete entries name the same component id.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{d7071c97-bc7f-4966-beba-b7110064eebf}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{d7071c97-bc7f-4966-beba-b7110064eebf}")>
    Public NotInheritable Class Param_ModelObject
        Inherits ModelContentParam(Of ModelObject)
        Implements IGH_PreviewObject

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' Grasshopper identifies this parameter type by ComponentGuid, so it must stay
                ' fixed.
                Return New Guid("FC07AAB5-3000-4FC5-81CE-B8EB77ECE5D5")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return (GH_Exposure.secondary Or GH_Exposure.obscure)
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Icons.param_object
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for every input.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As ModelObject
            Return Nothing
        End Function

        Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

        ''' <summary>
        ''' Preview is off, matching the empty clipping box and the empty draw methods below.
        ''' </summary>
        Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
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

        Protected Overrides Function Prompt_Singular(ByRef value As ModelObject) As GH_GetterResult
            ' Prompts for one model object with the prompt text "any Model object", passing
            ' Nothing for the other arguments.
            Return ModelObjectGetter.PromptOne(value, Nothing, "any Model object", Nothing)
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelObject)) As GH_GetterResult
            ' Plural form, filling the given list with the prompt text "any Model objects".
            Return ModelObjectGetter.PromptMore(values, Nothing, "any Model objects", Nothing)
        End Function

        ''' <summary>
        ''' This override and the two below add a separator before calling the inherited menu item.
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
End Namespace
