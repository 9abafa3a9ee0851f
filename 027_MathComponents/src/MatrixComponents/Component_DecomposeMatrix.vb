' Reads one Rhino Matrix and reports its row count, its column count and all of its entries as a
' flat list. The values come out in row-major order, which is the same order Create Matrix uses
' when it fills cells. Feeding these three outputs back into Create Matrix therefore rebuilds the
' same values.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace MatrixComponents
Public Class Component_DecomposeMatrix
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Decompose Matrix", "DMatrix", "Decompose a matrix", "Maths", "Matrix")

    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get

            Return My.Resources.Default_24x24_DecomposeMatrix
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get

            Return New Guid("{3AA2A080-E322-4be3-8C6E-BAF6C8000CF1}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddMatrixParameter("Matrix", "M", "Matrix to decompose", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        pManager.AddIntegerParameter("Rows", "R", "Number of rows in the matrix", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Columns", "C", "Number of columns in the matrix", GH_ParamAccess.item)
        pManager.AddNumberParameter("Values", "V", "Matrix values", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim mat As Matrix = Nothing
        If Not (DA.GetData(0, mat)) Then Return

        Dim rows As Integer = mat.RowCount
        Dim colms As Integer = mat.ColumnCount

        ' The outer loop runs over rows. For a 2x3 matrix the list is (0,0), (0,1), (0,2), (1,0),
        ' (1,1), (1,2), which is six values.
        Dim vals = New List(Of Double)()
        For r As Integer = 0 To rows - 1
            For c As Integer = 0 To colms - 1
                vals.Add(mat(r, c))
            Next
        Next

        ' Output indices follow the registration order: rows, then columns, then the value list.
        DA.SetData(0, rows)
        DA.SetData(1, colms)
        DA.SetDataList(2, vals)
    End Sub

End Class
End Namespace
