' Splits one string into its characters and reports two parallel lists: each character as text,
' and its UTF-16 code value. Init code typed when the component is created is assigned to the only
' input, index 0.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace StringComponents
Public Class Component_StringToChars
    Inherits GH_Component
    Implements IGH_InitCodeAware

    Public Sub New()
        MyBase.New("Characters", "Chars", "Split the string into individual characters", "Sets", "Strings")

    End Sub

    Public Sub SetInitCode(code As String) Implements IGH_InitCodeAware.SetInitCode
        AssignInitCodeToInputParameter(0, code)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_StringToChars
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{86503240-D884-43f9-9323-EFE30488A6E1}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddTextParameter("String", "S", "String to split.", GH_ParamAccess.item)

    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        pManager.AddTextParameter("Result", "C", "Resulting characters", GH_ParamAccess.list)
        pManager.AddIntegerParameter("Unicode", "U", "Unicode value of character", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim str As String = Nothing

        If Not (DA.GetData(0, str)) Then Return

        Dim chars As New List(Of String)()
        Dim vals As New List(Of Integer)()
        ' The loop runs once per Char, which is one UTF-16 code unit. A character outside the
        ' basic plane therefore appears as two entries carrying surrogate values.
        For Each c As Char In str
            chars.Add(CStr(c))
            ' AscW returns the code unit value, so 'A' gives 65.
            vals.Add(AscW(c))
        Next

        ' The two lists share indices, so item i of Unicode belongs to item i of Result. An empty
        ' string gives two empty lists.
        DA.SetDataList(0, chars)
        DA.SetDataList(1, vals)
    End Sub

End Class
End Namespace
