' Declares the Matrix parameter, whose GH_Matrix values arrive only through wiring or casting.
' Prompt_Singular and Prompt_Plural both return cancel without asking anything. The two menu items
' for setting values are built disabled, so persistent matrices cannot be entered by hand.
Imports System.Windows.Forms
Imports System.Drawing
Imports GH_IO.Serialization

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Component parameter is both a IGH_Param object and a templated type.
  ''' </summary>
  Public Class Param_Matrix
    Inherits GH_PersistentParam(Of GH_Matrix)

#Region "Basic Implementation"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Matrix", "Matrix", "Contains a collection of numeric matrices", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Matrix
      Return New GH_Matrix()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Matrix
      ' Wraps a RhinoCommon Matrix directly; other input falls through to Nothing.
      If TypeOf data Is Matrix Then _
          Return New GH_Matrix(DirectCast(data, Matrix))

      Return Nothing
    End Function

#End Region

#Region "Prompt User Input"

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Matrix) As GH_GetterResult
      ' Cancels immediately and leaves value as it was.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Matrix)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "UI methods"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The secondary and dropdown flags are combined bitwise.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Matrix_24x24
      End Get
    End Property

#End Region

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim menuItem = New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' Disabled, so the menu lists the entry without letting a matrix be typed.
      menuItem.Enabled = False
      Return menuItem
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim menuItem = New ToolStripMenuItem("Set Multiple Matrices")
      menuItem.Enabled = False
      Return menuItem
    End Function

#Region "Serialization"

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Type identifier; the same string is parsed on every call, so the value never changes.
        Return New Guid("{BD4A8A18-A3CC-40ba-965B-3BE91FEE563B}")
      End Get
    End Property

#End Region

  End Class
End Namespace
