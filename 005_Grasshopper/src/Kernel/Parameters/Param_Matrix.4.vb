' Declares a persistent parameter for numeric matrices. Both prompts cancel and the menu items for
' setting values are shown disabled, so values arrive only through casting. The preferred cast
' wraps a Rhino Matrix directly.
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino.Geometry

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports My.Resources


Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Matrix
  Inherits GH_PersistentParam(Of GH_Matrix)
    ''' <summary>
    ''' Initializes a new instance of the class.
    ''' </summary>
    Public Sub New()
    MyBase.New(New GH_InstanceDescription("Matrix", "Matrix", "Contains a collection of numeric matrices", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Matrix
      Return New GH_Matrix()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Matrix
      ' Only a Rhino Matrix is wrapped here; any other input returns Nothing from this method.
      If (TypeOf data Is Matrix) Then
        Return New GH_Matrix(CType(data, Matrix))
      End If
      Return Nothing
    End Function

  Protected Overrides Function Prompt_Singular(ByRef value As GH_Matrix) As GH_GetterResult
    ' Matrices have no interactive prompt, so both prompt overrides report cancel.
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


    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_Matrix_24x24
      End Get
    End Property

  Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
    ' The label is built from TypeName; the item is disabled, so it appears in the menu but cannot
    ' be used.
    Dim item As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
    item.Enabled = False
    Return item
  End Function
  Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
    ' Also disabled, matching the single-value item, so no manual entry is possible.
    Dim item As New ToolStripMenuItem("Set Multiple Matrices")
    item.Enabled = False
    Return item
  End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{BD4A8A18-A3CC-40ba-965B-3BE91FEE563B}")
      End Get
    End Property
  End Class
End Namespace
