' Removes leading and/or trailing whitespace from one string, with each side switched on or off by
' its own Boolean input. Both switches default to True, so with only the string connected, both
' ends are trimmed.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace StringComponents
Public Class Component_StringTrim
    Inherits GH_Component

    Public Sub New()
        MyBase.New("String Trim", "Trim", "Remove whitespace characters from the start and end of a String.", "Sets", "Strings")

    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_StringTrim
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{E4CB7168-5E32-4c54-B425-5A31C6FD685A}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddTextParameter("String", "S", "String to split.", GH_ParamAccess.item)
        pManager.AddBooleanParameter("Start", "S", "Trim whitespace at start.", GH_ParamAccess.item, True)
        pManager.AddBooleanParameter("End", "E", "Trim whitespace at end.", GH_ParamAccess.item, True)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        pManager.AddTextParameter("Result", "R", "Trimmed String.", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim str As String = Nothing, start As Boolean = False, stop_ As Boolean = False

        ' Any input that lacks data ends the solution without output. Because the Boolean inputs
        ' have defaults, this normally comes down to the string input.
        If Not (DA.GetData(0, str)) Then Return
        If Not (DA.GetData(1, start)) Then Return
        If Not (DA.GetData(2, stop_)) Then Return

        ' TrimStart and TrimEnd called with no arguments strip white-space characters. With both
        ' flags set, "  ab  " becomes "ab"; with only Start set, it becomes "ab  ".
        If start Then
            str = str.TrimStart()
        End If
        If stop_ Then
            str = str.TrimEnd()
        End If

        ' With both flags False, the input string is passed through unchanged.
        DA.SetData(0, str)
    End Sub

End Class
End Namespace
