' Holds numeric matrices as GH_Matrix items that arrive only through wires or already stored
' persistent data. There is no interactive entry: both prompts cancel, and both set-value menu
' items are created disabled. PreferredCast wraps a Rhino Matrix directly and returns Nothing for
' anything else.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports GH_IO
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom

Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Matrix
    Inherits GH_PersistentParam(Of GH_Matrix)
    '''<summary>
    ''' Initializes a new instance of the Param_Matrix class.
    '''</summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("矩阵", "Matrix", "包含一组数字矩阵", "Params", "Primitive"))
    End Sub

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Matrix_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides Function InstantiateT() As GH_Matrix
      Return New GH_Matrix()
    End Function

    ''' <summary>
    ''' A null input fails the TypeOf test and returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Matrix
      If TypeOf data Is Rhino.Geometry.Matrix Then
        Return New GH_Matrix(DirectCast(data, Matrix))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Matrix) As GH_GetterResult
      'We can't really prompt for matrices
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As System.Collections.Generic.List(Of GH_Matrix)) As GH_GetterResult
      'We can't really prompt for matrices
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The item is returned disabled with no handler attached, so the menu shows it greyed out and
    ''' clicking it does nothing.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim item As New ToolStripMenuItem(String.Format("设置一个{0}(&S)", TypeName))
      item.Enabled = False
      Return item
    End Function

    ''' <summary>
    ''' Disabled in the same way as the single-value item, so the multi-value editor is never opened
    ''' for matrices.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim item As New ToolStripMenuItem("设置多个矩阵(&S)")
      item.Enabled = False
      Return item
    End Function

    ''' <summary>
    ''' Fixed identifier returned by every instance of this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{BD4A8A18-A3CC-40ba-965B-3BE91FEE563B}")
      End Get
    End Property

  End Class

End Namespace
