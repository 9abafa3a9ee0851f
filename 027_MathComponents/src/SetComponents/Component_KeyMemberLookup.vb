' Looks up a value by key in two parallel lists, where the key at index i pairs with the value at
' index i. Keys are read as IGH_QuickCast so that QC_CompareTo can compare them across data types.
' Values are read as IGH_Goo and passed through unchanged. The first matching key wins, and a miss
' leaves the output empty and raises a warning.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace SetComponents
Public Class Component_KeyMemberLookup
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Key/Value Search", "KeySearch", "Extract an item from a collection using a key-value match", "Sets", "Sets")

    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_FindKeyValue
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.tertiary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{1EDCC3CF-CF84-41d4-8204-561162CFE510}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddGenericParameter("Keys", "K", "A list of key values.", GH_ParamAccess.list)
        pManager.AddGenericParameter("Values", "V", "A list of value data, one for each key.", GH_ParamAccess.list)
        pManager.AddGenericParameter("Search", "S", "A key value to search for", GH_ParamAccess.item)

    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        pManager.AddGenericParameter("Result", "R", "Resulting item in the value list that matches the Search key", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim keys As New List(Of IGH_QuickCast)()
        Dim searchKey As IGH_QuickCast = Nothing
        Dim values As New List(Of IGH_Goo)()

        If Not (DA.GetDataList(0, keys)) Then Return
        If Not (DA.GetDataList(1, values)) Then Return
        If Not (DA.GetData(2, searchKey)) Then Return

        ' The lists must pair one to one, otherwise index i would not address the same pair in
        ' both.
        If keys.Count <> values.Count Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "You must supply equal numbers of keys and values")
            Return
        End If

        For i As Integer = 0 To keys.Count - 1
            ' Null keys are skipped, so they never match and are never compared.
            If keys(i) Is Nothing Then Continue For

            ' A comparison result of zero counts as a match. Returning here means later duplicate
            ' keys are ignored: keys (a, b, a) searched with a yield the value at index 0.
            If searchKey.QC_CompareTo(keys(i)) = 0 Then
                DA.SetData(0, values(i))
                Return
            End If
        Next

        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Search key was not found")
    End Sub

End Class
End Namespace
