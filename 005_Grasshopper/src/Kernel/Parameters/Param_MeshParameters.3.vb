Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Script
Imports Grasshopper.Kernel.Parameters.Utils
Imports Rhino
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Special
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Param_MeshParameters represents a Mesh Parameters parameter.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")> _
    <ParameterAutocomplete(GH_ParameterSide.Input, "{1B0EE096-CC76-4847-8941-04A9E256DE76}")> _
    <ParameterAutocomplete(GH_ParameterSide.Input, "{255CA3E9-2C1E-443a-A404-E76B5C63F4CB}")> _
    <ParameterAutocomplete(GH_ParameterSide.Output, "{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")> _
    Public Class Param_MeshParameters
        Inherits GH_PersistentParam(Of GH_MeshingParameters)

#Region "Methods"

        ''' <summary>
        ''' Initializes a new instance of the Param_MeshParameters class.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Mesh Parameters", "Mp", "Represents a collection of mesh parameters.", "Params", "Primitive"))
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Object exposure in the Graphical User Interface.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Hidden keeps the parameter off the toolbar panels.
                Return GH_Exposure.hidden
            End Get
        End Property

        ''' <summary>
        ''' Provides an Icon for the Mesh Parameters parameter.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Icons_Param_MP_Obsolete
            End Get
        End Property

        ''' <summary>
        ''' Gets the GUID of Param_MeshParameters.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' This GUID must stay equal to the one in the first and last ParameterAutocomplete
                ' attributes, because those attributes point back at this parameter.
                Return New Guid("{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")
            End Get
        End Property

#End Region

#Region "Binding"

        ''' <summary>
        ''' Prompt the user for a single Mesh parameters.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_MeshingParameters) As GH_GetterResult
            Dim i As Int32 = CheckSourceForItem()
            ' CheckSourceForItem gives an index into the AllData(True) listing, and any value
            ' below zero means no item. ElementAtOrDefault returns Nothing instead of throwing
            ' when the index is past the end.
            value = If((i > -1), DirectCast(VolatileData.AllData(True).ElementAtOrDefault(i), GH_MeshingParameters), Nothing)

            ' This reports success even when value is Nothing, so the user is never asked for
            ' input.
            Return GH_GetterResult.success
        End Function

        ''' <summary>
        ''' Prompt the user for a list of Mesh parameters.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_MeshingParameters)) As GH_GetterResult
            Dim i As Int32 = CheckSourceForItem()
            ' With no usable index the list itself is Nothing, not an empty list. Otherwise it
            ' holds exactly one item, which may be Nothing if the index is out of range.
            values = If((i > -1), New List(Of GH_MeshingParameters) From {DirectCast(VolatileData.AllData(True).ElementAtOrDefault(i), GH_MeshingParameters)}, Nothing)

            ' This reports success whether or not a list was built.
            Return GH_GetterResult.success
        End Function

#End Region

#Region "Custom UI"

        ''' <summary>
        ''' Append items to the single-item Prompt menu.
        ''' </summary>
        ''' <param name="menu">Menu to which items should be appended. Use this menu to append items when the items should be available in both the Main Menu and the Context (a.k.a. right-click) menu.</param>
        Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
        End Sub

        ''' <summary>
        ''' Append items to the multiple-item Prompt menu.
        ''' </summary>
        ''' <param name="menu">Menu to which items should be appended. Use this menu to append items when the items should be available in both the Main Menu and the Context (a.k.a. right-click) menu.</param>
        Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
        End Sub

#End Region

    End Class
End Namespace
