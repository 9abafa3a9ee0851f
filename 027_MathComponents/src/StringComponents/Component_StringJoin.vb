' Joins a list of strings into one string, with an optional separator between neighbours.
' SetInitCode routes any text typed when the component is created to the separator input at index
' 1.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace StringComponents
Public Class Component_StringJoin
    Inherits GH_Component
    Implements IGH_InitCodeAware

    Public Sub New()
        MyBase.New("String Join", "Join", "Join a collection of loose strings into one", "Sets", "Strings")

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
            Return My.Resources.Default_24x24_StringJoin
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{1274D51A-81E6-4ccf-AD1F-0EDF4C769CAC}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddTextParameter("Strings", "S", "Strings to join.", GH_ParamAccess.list)
        pManager.AddTextParameter("Join", "J", "Fragment separator.", GH_ParamAccess.item)
        ' Marking the separator optional lets the component solve without one.
        pManager(1).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        pManager.AddTextParameter("Result", "R", "Resulting string", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim fragments = New List(Of String)()
        Dim separator As String = Nothing

        If Not (DA.GetDataList(0, fragments)) Then Return
        ' The result of this GetData call is ignored. A missing separator leaves the variable as
        ' Nothing, which is handled below.
        DA.GetData(1, separator)

        ' An empty list produces no output at all, rather than an empty string.
        If fragments.Count = 0 Then Return

        ' Nothing is replaced by an empty string, so the fragments are joined with no gap: (a, b,
        ' c) gives abc.
        If separator Is Nothing Then
            separator = String.Empty
        End If

        DA.SetData(0, String.Join(separator, fragments.ToArray))
    End Sub

End Class
End Namespace
