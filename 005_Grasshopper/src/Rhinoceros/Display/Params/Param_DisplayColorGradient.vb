Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Geometry

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types


Namespace Grasshopper.Rhinoceros.Display.Params
    ''' <summary>
    ''' Persistent parameter that stores DisplayColorGradient values and implements the preview
    ''' interface, so its data can be drawn in the Rhino viewport as well as held on the canvas.
    ''' </summary>
    Public Class Param_DisplayColorGradient
        Inherits GH_PersistentParam(Of Grasshopper.Rhinoceros.Display.DisplayColorGradient)
        Implements IGH_PreviewObject

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' This fixed identifier ties saved documents to this parameter type, so changing
                ' it would stop existing files from finding the parameter.
                Return New Guid("{ffa1d4f8-1dd2-4495-8f2f-2e741aba7c54}")
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Hidden exposure keeps the parameter off the toolbar panels even though its
                ' category and subcategory are set in the constructor.
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_ColorGradient_24x24
            End Get
        End Property

        Public Sub New()
            ' The arguments are name, nickname, description, category and subcategory, in that
            ' order.
            MyBase.New(New GH_InstanceDescription("Color Gradient", "Gradient", "Contains a collection of color gradients", "Params", "Primitive"))
        End Sub

        ''' <summary>
        ''' Only a Rhino ColorGradient is wrapped; every other input returns Nothing from this
        ''' method.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As Display.DisplayColorGradient
            ' The Rhino gradient is passed to the DisplayColorGradient constructor, which produces
            ' the value stored in the parameter.
            If TypeOf data Is Rhino.Display.ColorGradient Then Return New Display.DisplayColorGradient(CType(data, Rhino.Display.ColorGradient))
            Return Nothing
        End Function

        ''' <summary>
        ''' Empty overrides add no menu entries for setting one or more values by hand, which
        ''' matches the prompts below always cancelling.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
        End Sub
        ''' <summary>
        ''' There is no command-line prompt for gradients; both prompts always cancel.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As Display.DisplayColorGradient) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of Display.DisplayColorGradient)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

#Region "accessors and support code for IGH_PreviewObject"
        ''' <summary>
        ''' Preview is on by default.
        ''' </summary>
        Private _hidden As Boolean = False
        ''' <summary>
        ''' A plain field-backed flag: setting it changes only the stored value and starts no redraw
        ''' or expiry here.
        ''' </summary>
        Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return _hidden
            End Get
            Set(value As Boolean)
                _hidden = value
            End Set
        End Property
        Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                ' Preview is offered unconditionally, whatever data the parameter holds.
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Recomputed on every read from the current data, never cached.
        ''' </summary>
        Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                ' The base helper builds the box, so the box follows the data as it stands on each
                ' read.
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        ''' <summary>
        ''' Drawing is handed to the base preview helpers so the stored gradients show in the
        ''' viewport.
        ''' </summary>
        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            Preview_DrawMeshes(args)
        End Sub
        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            ' Wires go to the matching base helper with the same arguments as the mesh pass.
            Preview_DrawWires(args)
        End Sub
#End Region

    End Class
End Namespace
