' Declares the Grasshopper parameter for model earth locations on top of ModelContentParam.
' PreferredCast returns Nothing, both prompts cancel, and the menu overrides add a separator
' before the inherited collection item. The prompt entries add only a separator.
Imports Grasshopper.Kernel
Imports GH_IO.Serialization
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Model.Util
Imports Grasshopper.Rhinoceros.Params
Imports System.ComponentModel

Namespace Grasshopper.Rhinoceros.Model.Params
    Public NotInheritable Class Param_EarthAnchorPoint
        Inherits ModelContentParam(Of ModelEarthAnchorPoint)

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("5EE2BD3D-3FEC-46C6-BB77-C17E5ECA5AE6")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return (GH_Exposure.secondary Or GH_Exposure.obscure)
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Icons.param_location
            End Get
        End Property

        Protected Overrides Function PreferredCast(data As Object) As ModelEarthAnchorPoint
            ' Returns Nothing for every input.
            Return Nothing
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As ModelEarthAnchorPoint) As GH_GetterResult
            ' Prompting for one value or for many always cancels.
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelEarthAnchorPoint)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Only a separator is added here and the base prompt-one item is not appended;
        ''' Menu_AppendPromptMore below does the same.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
            MyBase.Menu_AppendSeparator(menu)
        End Sub

        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
            MyBase.Menu_AppendSeparator(menu)
        End Sub

        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
            MyBase.Menu_AppendSeparator(menu)
            MyBase.Menu_AppendManageCollection(menu)
        End Sub
    End Class
End Namespace
