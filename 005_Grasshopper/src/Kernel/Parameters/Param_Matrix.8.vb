' Defines the Matrix parameter, which stores GH_Matrix values that can only arrive through wires
' or by wrapping a Rhino Matrix. Both prompt methods always cancel and both menu items are
' disabled, so the user cannot enter matrices by hand.
Option Strict On

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters.Hints
Imports System.Windows.Forms
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Matrix
    Inherits GH_PersistentParam(Of GH_Matrix)

#Region "Basic information"

    Public Sub New()
      MyBase.New( _
        New GH_InstanceDescription("Matrix", _
                                   "Matrix", _
                                   "Contains a collection of numeric matrices", _
                                   "Params", _
                                   "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Matrix
      Return New GH_Matrix
    End Function
    ''' <summary>
    ''' Only a Rhino Matrix is wrapped directly; anything else returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Matrix
      If TypeOf data Is Matrix Then
        Return New GH_Matrix(CType(data, Matrix))
      End If
      Return Nothing
    End Function

#End Region

#Region "Prompting code"

    ''' <summary>
    ''' There is no command-line entry for matrices, so both prompt methods cancel at once.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Matrix) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Matrix)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "UI methods"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Matrix_24x24
      End Get
    End Property

    ''' <summary>
    ''' The item is shown but disabled, so the menu still lists the entry while it cannot be used;
    ''' the multi-value item below does the same.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim menuItem As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      menuItem.Enabled = False
      Return menuItem
    End Function
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim mi As New ToolStripMenuItem("Set Multiple Matrices")
      mi.Enabled = False
      Return mi
    End Function

#End Region

    ''' <summary>
    ''' This fixed value identifies the parameter type, so it must stay constant.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{BD4A8A18-A3CC-40ba-965B-3BE91FEE563B}")
      End Get
    End Property
  End Class

End Namespace
