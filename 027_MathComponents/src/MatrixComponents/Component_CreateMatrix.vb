' Builds a Rhino Matrix with a given number of rows and columns from an optional list of numbers.
' The number of values supplied picks the fill mode: none sets the diagonal to 1, one value fills
' every cell, and exactly rows*columns values are written row by row. The size and count checks
' run before the matrix is allocated. Each failing check raises an error and leaves the output
' empty.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace MatrixComponents
Public Class Component_CreateMatrix
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Create Matrix", "Matrix", "Create a matrix from scratch", "Maths", "Matrix")

    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get

            Return My.Resources.Default_24x24_CreateMatrix
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get

            Return New Guid("{54AC80CF-74F3-43f7-834C-0E3FE94632C6}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        ' Both size inputs default to 3, so an unconnected component yields a 3x3 identity matrix.
        pManager.AddIntegerParameter("Rows", "R", "Number of rows in the matrix", GH_ParamAccess.item, 3)
        pManager.AddIntegerParameter("Columns", "C", "Number of columns in the matrix", GH_ParamAccess.item, 3)
        pManager.AddNumberParameter("Values", "V", "Optional matrix values, if omitted, an identity matrix will be created", GH_ParamAccess.list)
        pManager(2).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        pManager.AddMatrixParameter("Matrix", "M", "A newly created matrix", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim rows As Integer = 0, colms As Integer = 0

        If Not (DA.GetData(0, rows)) Then Return
        If Not (DA.GetData(1, colms)) Then Return

        If rows <= 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Matrix must have at least one row")
            Return
        End If
        If colms <= 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Matrix must have at least one column")
            Return
        End If


        Dim vals As New List(Of Double)()
        DA.GetDataList(2, vals)

        ' Counts of 0 and 1 are accepted as special modes, and any other count must match exactly.
        ' For example, a 2x3 matrix needs 6 values, so 5 or 7 are rejected.
        If vals.Count > 1 AndAlso vals.Count <> rows * colms Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Amount of Matrix values must equal rows*columns")
            Return
        End If


        Dim M As Matrix = New Matrix(rows, colms)
        ' With no values, only the diagonal entries are set to 1, which gives an identity matrix
        ' when rows equals columns.
        If vals.Count = 0 Then
            'Empty. Set identity
            M.SetDiagonal(1.0)
        ElseIf vals.Count = 1 Then
            'Single. Set all to val
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To colms - 1
                    M(r, c) = vals(0)
                Next
            Next
        Else
            'Full. Set all values in row-order
            Dim id As Integer = -1
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To colms - 1
                    id += 1
                    M(r, c) = vals(id)
                Next
            Next
        End If

        DA.SetData(0, M)
    End Sub
End Class
End Namespace
