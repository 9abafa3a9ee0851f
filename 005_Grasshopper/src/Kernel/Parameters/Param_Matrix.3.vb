' Declares the parameter that stores numeric matrices as GH_Matrix values. Raw Rhino Matrix
' objects are wrapped on input. Every manual way of setting data is switched off: both prompts
' return cancel and both menu items are disabled, so values arrive only through connected wires.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types


Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Provides a base class for matrix parameters.
    ''' Derived classes store the data in Grasshopper.Kernel.Types.GH_Matrix.
    ''' </summary>
    Public Class Param_Matrix
        Inherits GH_PersistentParam(Of GH_Matrix)

        ''' <summary>
        ''' Initializes a new instance of the Param_Matrix class.
        ''' </summary>
        Public Sub New()
            ' Provides name, nickname, description and toolbar grouping to the base class.
            MyBase.New(New GH_InstanceDescription("矩阵", "Matrix", "包含一组数字矩阵", "参数", "初始"))
        End Sub

        ''' <summary>
        ''' This region overrides the typical component interface.
        ''' </summary>

        Protected Overrides Function InstantiateT() As GH_Matrix
            ' Empty GH_Matrix supplied whenever the base class needs a blank value.
            Return New GH_Matrix()
        End Function

        ''' <summary>
        ''' Only a raw Rhino Matrix is wrapped. Everything else gets Nothing from this method.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_Matrix
            If TypeOf data Is Matrix Then
                Return New GH_Matrix(CType(data, Matrix))
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Not supported.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Matrix) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Not supported.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Matrix)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function


        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Secondary toolbar group, collapsed into a dropdown.
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Matrix_24x24
            End Get
        End Property


#Region "UI methods"

        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            ' The item is still created so that the menu shows the entry, but it is disabled and
            ' has no handler.
            Dim item As New ToolStripMenuItem

            item.Text = String.Format("设置一个 {0}", TypeName)
            item.Enabled = False

            Return item
        End Function

        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Dim item As New ToolStripMenuItem

            ' Same pattern for multiple values: a visible, disabled entry.
            item.Text = "设置多个 Matrices"
            item.Enabled = False

            Return item
        End Function

#End Region

        ''' <summary>
        ''' Gets the GUID of this object.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Fixed identity of this parameter type in saved definitions.
                Return New Guid("{BD4A8A18-A3CC-40ba-965B-3BE91FEE563B}")
            End Get
        End Property
    End Class
End Namespace
