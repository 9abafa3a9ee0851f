Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace StringComponents
''' <summary>
''' Reports the character count of an input string as a Grasshopper component. It registers one text
''' input and one integer output. SolveInstance reads index 0 and writes index 0, and Grasshopper
''' calls it for each input item.
''' </summary>
Public Class Component_StringLength
    Inherits GH_Component

    Public Sub New()
        MyBase.New("String Length", "Len", "Get the length (character count) of a String", "Sets", "Strings")

    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_StringLength
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' This GUID identifies the component in saved documents and must stay unique and
            ' unchanged.
            Return New Guid("{DCA05F6F-E3D9-42e3-B3BB-EB20363FB335}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddTextParameter("String", "S", "String to measure.", GH_ParamAccess.item)

    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        ' As the only output, this is index 0, which both SetData calls in SolveInstance write to.
        pManager.AddIntegerParameter("Length", "L", "Number of characters in S", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim str As String = Nothing

        ' A failed read leaves the output unset, unlike a null string, which still yields 0 below.
        If Not (DA.GetData(0, str)) Then Return

        ' A null string counts as zero characters instead of leaving the output empty.
        If str Is Nothing Then
            DA.SetData(0, 0)
        Else
            ' Length counts UTF-16 code units, so a character outside the Basic Multilingual Plane
            ' counts as 2.
            DA.SetData(0, str.Length)
        End If
    End Sub

End Class
End Namespace
