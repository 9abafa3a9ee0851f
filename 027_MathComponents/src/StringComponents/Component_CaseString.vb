Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace StringComponents
''' <summary>
''' Turns one input string into its upper-case and lower-case forms as a Grasshopper component.
''' Grasshopper calls RegisterInputParams and RegisterOutputParams to build one text input and two
''' text outputs. It then calls SolveInstance for each item, which reads input 0 and writes outputs
''' 0 and 1 by index.
''' </summary>
Public Class Component_CaseString
    Inherits GH_Component

    Public Sub New()
        MyBase.New("String Case", "Case", "Change the CaSiNg of a String", "Sets", "Strings")

    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_StringCasing
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' The GUID identifies this component in saved Grasshopper documents, so changing it
            ' stops existing files from finding it.
            Return New Guid("{BDD2A14A-1302-4152-A484-7198716D1A11}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddTextParameter("String", "S", "String to operate on.", GH_ParamAccess.item)

    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        ' Registration order fixes the output indices: upper case is 0 and lower case is 1,
        ' matching the SetData calls, so reordering these lines swaps the results.
        pManager.AddTextParameter("Upper Case", "U", "Upper case representation of S", GH_ParamAccess.item)
        pManager.AddTextParameter("Lower Case", "L", "Lower case representation of S", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim str As String = Nothing

        ' When GetData fails, for example on missing input, the method returns before setting
        ' either output.
        If Not (DA.GetData(0, str)) Then Return

        ' A null string leaves both outputs empty.
        If str Is Nothing Then Return

        ' Invariant casing gives the same result whatever the current culture is, e.g. "i" always
        ' becomes "I".
        DA.SetData(0, str.ToUpperInvariant)
        DA.SetData(1, str.ToLowerInvariant)
    End Sub

End Class
End Namespace
