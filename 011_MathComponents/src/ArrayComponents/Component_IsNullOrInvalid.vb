' Tests one item and reports whether it is null, whether it is invalid, and a text description of
' its state. A null item counts as both null and invalid. For any other item, the flags and text
' come from its IsValid and IsValidWhyNot.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
Public Class Component_IsNullOrInvalid
    Inherits GH_Component


    Public Sub New()
        MyBase.New("Null Item", "Null", "Test a data item for null or invalidity", "Sets", "List")
    End Sub


    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Item", "I", "Item to test")
        ' The input is optional so that a missing or null item still runs SolveInstance and
        ' reaches the null branch instead of being skipped.
        pManager(0).Optional = True
    End Sub


    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_BooleanParam("Null Flags", "N", "True if item is Null")
        pManager.Register_BooleanParam("Invalid Flags", "X", "True if item is Invalid")
        pManager.Register_StringParam("Description", "D", "A textual description of the object state")
    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        '1 declare input variable(s)
        Dim iItem As IGH_Goo = Nothing
        '2 access input(s)
        Call DA.GetData(Of IGH_Goo)(0, iItem)
        '4 solve instance
        If iItem Is Nothing Then
            ' The GetData result is ignored on purpose: when no item arrives, iItem stays Nothing
            ' and all three outputs still receive values.
            Call DA.SetData(0, True)
            Call DA.SetData(1, True)
            Call DA.SetData(2, "Data does not exist")
        Else
            Call DA.SetData(0, False)
            ' The invalid flag is the inverse of IsValid. The description comes from the item
            ' itself, so its wording depends on the item's type.
            Call DA.SetData(1, Not iItem.IsValid)
            Call DA.SetData(2, iItem.IsValidWhyNot)
        End If

    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Resources.Default_24x24_IsNull
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{C74EFD0E-7FE3-4c2d-8C9D-295C5672FB13}")
        End Get
    End Property

End Class
End Namespace
