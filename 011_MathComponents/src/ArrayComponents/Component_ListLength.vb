' Outputs the number of items in the incoming list. Its help text extends the short description
' with how item indices relate to that length.
Imports Grasshopper.Kernel

Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
Public Class Component_ListLength
    Inherits GH_Component

    Public Sub New()
        MyBase.New("List Length", "Lng", "Measure the length of a list.", "Sets", "List")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("List", "L", "Base list", GH_ParamAccess.list)
    End Sub


    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_IntegerParam("Length", "L", "Number of items in L")
    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' If the list cannot be read, nothing is output. A list of n items outputs n, and its
        ' highest index is n - 1.
        Dim first_list As New List(Of IGH_Goo) : If Not DA.GetDataList(Of IGH_Goo)(0, first_list) Then Exit Sub
        DA.SetData(0, first_list.Count)
    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property


    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Resources.Default_24x24_ListLength
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{1817FD29-20AE-4503-B542-F0FB651E67D7}")
        End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
        Get
            ' The help text starts from Description so the short text and the help stay in step.
            ' Only the sentences about zero-based indexing are added here.
            Return Description + " Elements in a list are identified by their index. " +
            "The first element is stored at index zero, the second element is stored at index one and so on and so forth. " +
            "The highest possible index in a list equals the length of the list minus one."
        End Get
    End Property

End Class
End Namespace
