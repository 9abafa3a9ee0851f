' Declares a persistent parameter for GH_Matrix values that can be wired or cast in but not set by
' hand. Both prompts return cancel, and both menu set entries are created disabled.
Imports System.Collections.Generic
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Script

Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data


Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Matrix
    Inherits GH_PersistentParam(Of GH_Matrix)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("矩阵", "矩阵", "包含矩阵的集合", "参数", "初始"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Matrix
      Return New GH_Matrix()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Matrix
      ' A raw Rhino Matrix is wrapped in new goo. Any other object gets Nothing from this method.
      If TypeOf data Is Matrix Then Return New GH_Matrix(CType(data, Matrix))
      Return Nothing
    End Function

    ''' <summary>
    ''' Declining here and in Prompt_Plural leaves no interactive way to pick matrices.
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
        Return My.Resources.Res_ObjectIcons.Param_Matrix_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' The label is built from TypeName, so it follows whatever name is reported. Enabled False
      ' keeps the entry visible but not clickable.
      Dim item As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      item.Enabled = False
      Return item
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Same disabled pattern for setting several values, with a fixed label.
      Dim item As New ToolStripMenuItem("Set Multiple Matrices")
      item.Enabled = False
      Return item
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{BD4A8A18-A3CC-40ba-965B-3BE91FEE563B}")
      End Get
    End Property
  End Class
End Namespace
