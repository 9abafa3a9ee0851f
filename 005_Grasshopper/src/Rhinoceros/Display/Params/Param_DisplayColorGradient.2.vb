' Provides a Grasshopper parameter that stores color gradient data and can draw it in the Rhino
' viewport. The parameter is hidden from the toolbar. It converts raw ColorGradient values into
' gradient goo and never prompts in Rhino, because both prompts cancel and both menu hooks add
' nothing. Preview is on when it is created, and the IGH_PreviewObject members delegate to the
' base class's Preview_ helpers, which work on this parameter's data.
#Region "Using statements"

Imports System
Imports System.Windows.Forms

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Display

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Parameters

Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Display

#End Region

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_DisplayColorGradient
    Inherits GH_PersistentParam(Of GH_DisplayColorGradient)
    Implements IGH_PreviewObject

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ColorGradient_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        ' This fixed Guid identifies the parameter type in saved definitions, so changing it stops
        ' existing files from matching this class.
        Return New System.Guid("{ffa1d4f8-1dd2-4495-8f2f-2e741aba7c54}")
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Color Gradient", "Gradient", "Contains a collection of color gradients", "Params", "Primitive"))
      ' Preview starts enabled; _hidden is the backing field of Hidden.
      _hidden = False
    End Sub

#Region "Shared Setup & Reconstruction"

#End Region

#Region "Casting"
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_DisplayColorGradient
      ' Only ColorGradient instances are wrapped; any other input gives Nothing from this method.
      If TypeOf data Is ColorGradient Then Return New GH_DisplayColorGradient(DirectCast(data, ColorGradient))
      Return Nothing
    End Function
#End Region

#Region "Attribute Construction"
    ''' <summary>
    ''' The empty overrides leave the context menu without set-one or set-multiple entries from this
    ''' parameter.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub
#End Region

#Region "Prompt Construction"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_DisplayColorGradient) As GH_GetterResult
      ' Both prompts always cancel, so gradients can only arrive through wires or casts.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_DisplayColorGradient)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "IGH_PreviewObject"
    Private _hidden As Boolean

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(ByVal Value As Boolean)
        _hidden = Value
      End Set
    End Property

    ''' <summary>
    ''' The parameter always reports that it can preview; whether it draws depends on Hidden.
    ''' </summary>
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The clipping box and both draw calls come from the base class helpers.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As Kernel.IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Call Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As Kernel.IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Call Preview_DrawWires(args)
    End Sub
#End Region

  End Class
End Namespace
