' Extracts part of a string starting at a zero-based index, either to the end or for a given
' number of characters. The start index is checked against the string before slicing and raises an
' error when out of range. A count that runs past the end is clamped rather than rejected.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace StringComponents
Public Class Component_SubString
    Inherits GH_Component

    Public Sub New()
        MyBase.New("SubString", "SubStr", "Extract a portion of a String", "Sets", "Strings")

    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SubString
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{07E0811F-034A-4504-BCA0-2D03B2C46217}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddTextParameter("String", "S", "String to operate on.", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Start", "i", "Zero based Index of first character to copy.", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Count", "N", "Optional number of characters to copy. If blank, the entire remainder will be copied.", GH_ParamAccess.item)
        pManager(2).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        pManager.AddTextParameter("SubString", "S", "The resulting SubString", GH_ParamAccess.item)
    End Sub


    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        ' count starts at -1 so that, when the optional Count input supplies nothing, the
        ' remainder branch below is taken.
        Dim str As String = Nothing, start As Integer = -1, count As Integer = -1

        If Not (DA.GetData(0, str)) Then Return
        If Not (DA.GetData(1, start)) Then Return
        DA.GetData(2, count)

        If str Is Nothing Then Return

        If start < 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Start index too low")
            Return
        End If
        ' An empty string always fails here, because any start that reaches this line is at least
        ' 0. Empty input is therefore reported as "too high".
        If start >= str.Length Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Start index too high")
            Return
        End If

        ' A negative count, whether supplied or left at the default, copies the rest of the
        ' string.
        If count < 0 Then
            DA.SetData(0, str.Substring(start))
        Else
            ' The count is clamped to the characters left. For "hello" with start 3 and count 10,
            ' the length is min(10, 2) = 2, giving "lo". A count of 0 gives an empty string.
            DA.SetData(0, str.Substring(start, Math.Min(count, str.Length - start)))
        End If
    End Sub

End Class
End Namespace
