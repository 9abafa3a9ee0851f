' Repeats a list of input items a given number of times and sends each item to the single output,
' in list order, once per copy. The count is read and checked before the list is fetched. A
' negative count ends the solution with an error, and an empty list ends it with no message.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
Public Class Component_DuplicateData_OBSOLETE
    Inherits GH_Component
    Public Sub New()
        MyBase.New("Duplicate data [OBSOLETE]", "Dup", "Duplicates some data a number of times", "Sets", "Sequence")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Data", "D", "The data to duplicate", GH_ParamAccess.list)
        pManager.Register_IntegerParam("Number", "N", "Number of times to duplicate the data")
    End Sub


    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Data", "D", "The duplicated data")
    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' The starting value is only a placeholder, because num is used only after GetData
        ' succeeds.
        Dim num As Integer = Integer.MinValue

        If Not DA.GetData(Of Integer)(1, num) Then Exit Sub
        If num < 0 Then
            MyBase.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Cannot make a negative number of copies.")
            Exit Sub
        End If

        Dim items As New List(Of Object)()
        If Not DA.GetDataList(Of Object)(0, items) Then Exit Sub
        If items.Count = 0 Then
            Exit Sub
        End If

        Dim i As Integer

        ' With num = 0 the outer loop does not run and nothing is set. With num = 2 and items {a,
        ' b}, the SetData calls go a, b, a, b.
        For i = 1 To num
            Dim objItem As Object
            For Each objItem In items
                DA.SetData(0, objItem)
            Next
        Next
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return Nothing
        End Get
    End Property


    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{E6E344AA-F45B-43d5-A2D9-9CF8E8E608DC}")
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' Hidden exposure keeps the component off the toolbar, and its fixed Guid still lets
            ' saved definitions load it.
            Return GH_Exposure.hidden
        End Get
    End Property
End Class
End Namespace
