' Splits one string into fragments wherever any of the given separator characters occurs. Both
' inputs are required, and init code typed when the component is created goes to the separator
' input.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace StringComponents
Public Class Component_StringSplit
    Inherits GH_Component
    Implements IGH_InitCodeAware

    Public Sub New()
        MyBase.New("String Split", "Split", "Split the string into fragments using separators", "Sets", "Strings")

    End Sub

    Public Sub SetInitCode(code As String) Implements IGH_InitCodeAware.SetInitCode
        AssignInitCodeToInputParameter(1, code)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_StringSplit
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{04887D01-504C-480e-B2A2-01EA19CC5922}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddTextParameter("String", "S", "String to split.", GH_ParamAccess.item)
        pManager.AddTextParameter("Separators", "C", "Separator characters.", GH_ParamAccess.item)

    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        pManager.AddTextParameter("Result", "R", "Resulting string fragments", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim str As String = Nothing, separator As String = Nothing

        If Not (DA.GetData(0, str)) Then Return
        ' If either input lacks data, the solution ends without output.
        If Not (DA.GetData(1, separator)) Then Return

        ' Each character of the separator text is its own delimiter, not part of a whole token, so
        ' the separator ", " splits at commas and at spaces alike. StringSplitOptions.None keeps
        ' empty fragments: "a,,b" split on "," gives a, an empty string, and b, and a trailing
        ' separator adds a final empty string.
        Dim fragments As String() = str.Split(separator.ToCharArray, StringSplitOptions.None)

        DA.SetDataList(0, fragments)
    End Sub

End Class
End Namespace
