' Provides the matrix parameter, which stores GH_Matrix values, takes an incoming GH_Matrix as it
' is or casts other data into a new one, and gathers user input through GH_ParamUtil.PromptMatrix.
' The singular prompt reuses the plural one.
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Param_Matrix class. Represents a two-dimensional data structure of numbers.
  ''' </summary>
  Public Class Param_Matrix
    Inherits GH_PersistentParam(Of GH_Matrix)

#Region "Name and Category"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Matrix", "Mat", "Contains a collection of matrices", "Params", "Primitive"))
    End Sub

#End Region

#Region "Description"

    Protected Overrides Function InstantiateT() As GH_Matrix
      Return New GH_Matrix()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Matrix
      ' Gives Nothing for null input or objects that cannot be cast to a GH_Matrix.
      If data Is Nothing Then Return Nothing
      ' An incoming GH_Matrix is returned as the same instance through DirectCast; only other
      ' types go through CastFrom.
      If TypeOf data Is GH_Matrix Then Return DirectCast(data, GH_Matrix)
      Dim matrix As New GH_Matrix()
      If matrix.CastFrom(data) Then Return matrix
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Matrix) As GH_GetterResult
      ' Prompts through the plural path and keeps the first matrix obtained.
      Dim values As New List(Of GH_Matrix)
      Dim rc As GH_GetterResult = Prompt_Plural(values)
      ' value changes only on success with at least one matrix; otherwise the caller's value stays
      ' as it was.
      If rc = GH_GetterResult.success AndAlso values IsNot Nothing AndAlso values.Count > 0 Then value = values(0)
      Return rc
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Matrix)) As GH_GetterResult
      ' Both the result code and the list contents come straight from PromptMatrix.
      Return GH_ParamUtil.PromptMatrix(Me, value)
    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{FB27330C-EE05-4fc5-97F0-9FCDD5D6DDB3}")
      End Get
    End Property

#Region "Input and Output"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.param_matrix
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Return MyBase.Menu_CustomSingleValueItem()
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return MyBase.Menu_CustomMultiValueItem()
    End Function


#End Region

  End Class
End Namespace
