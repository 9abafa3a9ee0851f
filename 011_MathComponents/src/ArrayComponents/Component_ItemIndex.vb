' Outputs the position of one item in a list, or -1 when the list is empty or the item is not
' found. The search uses List.IndexOf, so it returns the first match in list order, judged by the
' items' own equality.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
Public Class Component_ItemIndex
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Item Index", "Index", "Retrieve the index of a certain item in a list.", "Sets", "List")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("List", "L", "List to search", GH_ParamAccess.list)
        pManager.Register_GenericParam("Item", "i", "Item to search for")
    End Sub


    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_IntegerParam("Index", "i", "The index of item in the list, or -1 if the item could not be found.")
    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        Dim list As New List(Of IGH_Goo)

        Dim objIGoo As IGH_Goo = Nothing

        If Not DA.GetDataList(Of IGH_Goo)(0, list) Then Return
        If Not DA.GetData(Of IGH_Goo)(1, objIGoo) Then Return

        ' An empty list goes straight to -1, the same value IndexOf would report for no match.
        If list.Count = 0 Then
            DA.SetData(0, -1)
            Return
        End If

        ' With duplicates only the lowest index is reported, so searching for b in {a, b, b} gives
        ' 1.
        DA.SetData(0, list.IndexOf(objIGoo))

    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property


    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Resources.Default_24x24_ItemIndex
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{A759FD55-E6BE-4673-8365-C28D5B52C6C0}")
        End Get
    End Property
End Class
End Namespace
