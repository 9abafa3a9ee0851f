' Declares the Matrix parameter for GH_Matrix values, which can be supplied only by wiring or
' casting. Both command-line prompts return cancel at once. Both menu items for setting values are
' created disabled, so a user cannot type in persistent matrices.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports My.Resources
Imports Rhino.Geometry
Imports Rhino.Input.Custom

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a persistent single or list of Matrices.
  ''' </summary>
  Public Class Param_Matrix
    Inherits GH_PersistentParam(Of GH_Matrix)
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Matrix", "Matrix", "Contains a collection of numeric matrices", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Matrix
      Return New GH_Matrix()
    End Function

    ''' <summary>
    ''' Only a RhinoCommon Matrix is wrapped directly; anything else returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Matrix
      If TypeOf (data) Is Matrix Then Return New GH_Matrix(CType(data, Matrix))
      Return Nothing
    End Function

    ''' <summary>
    ''' Cancels immediately without asking and leaves value as it was.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Matrix) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Matrix)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return Res_ObjectIcons.Param_Matrix_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim item As New ToolStripMenuItem($"Set {TypeName}")
      ' The item is shown but disabled, so no single value can be entered.
      item.Enabled = False
      Return item
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim item As New ToolStripMenuItem("Set Multiple Matrices")
      item.Enabled = False
      Return item
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed type identifier, built from the same string on every call.
        Return New Guid("{BD4A8A18-A3CC-40ba-965B-3BE91FEE563B}")
      End Get
    End Property
  End Class
End Namespace
