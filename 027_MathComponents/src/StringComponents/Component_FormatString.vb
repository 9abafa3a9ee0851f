' Formats text with String.Format. The first input is the format string and every further input
' supplies one argument. Because the component supports variable parameters, the user can add or
' remove data inputs after the first. VariableParameterMaintenance renames them so that input i
' serves placeholder {i-1}. SolveInstance reads the inputs in the same order, so each argument's
' array index equals its placeholder number. Formatting failures are reported as an error instead
' of producing output.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Namespace StringComponents
Public Class Component_FormatString
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

    Public Sub New()
        MyBase.New("Format", "Format", "Format a string using placeholders and formatting tags", "Sets", "Strings")

    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_FormatString
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{C8203C3C-6BCD-4f8c-A906-BEFD92EBF0CB}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddTextParameter("Format", "F", "String format", GH_ParamAccess.item)
        ' The two generic inputs registered here start out unnamed. They become placeholders {0}
        ' and {1} once maintenance runs.
        pManager.AddGenericParameter("", "", "", GH_ParamAccess.item)
        pManager.AddGenericParameter("", "", "", GH_ParamAccess.item)

        VariableParameterMaintenance()
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        pManager.AddTextParameter("String", "S", "Formatted string", GH_ParamAccess.item)
    End Sub


    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim format As String = Nothing
        If Not (DA.GetData(0, format)) Then Return

        Dim values As New List(Of Object)()

        For i As Integer = 1 To Params.Input.Count - 1
            Dim obj As IGH_Goo = Nothing
            If Not (DA.GetData(i, obj)) OrElse obj Is Nothing Then
                ' An input that yields no data or a null item still takes its slot, so the
                ' placeholder numbering after it stays aligned.
                values.Add(Nothing)
                Continue For
            End If

            ' ScriptVariable unwraps the goo into a plain value, so String.Format receives the
            ' underlying number or text and can apply specifiers such as {0:F2}.
            Dim scriptValue = obj.ScriptVariable()

            If scriptValue IsNot Nothing Then
                values.Add(scriptValue)
            Else
                values.Add(scriptValue)
            End If
        Next

        Try
            ' A placeholder beyond the available arguments, such as {2} with two data inputs,
            ' throws a FormatException, and so does a malformed brace. The exception is caught
            ' below.
            Dim res = String.Format(format, values.ToArray)
            DA.SetData(0, res)
        Catch e As Exception
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, e.Message)
        End Try
    End Sub


    Public Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter

        ' The single output is fixed, and index 0 holds the format input, so new inputs can only
        ' be inserted at index 1 or later.
        If side = GH_ParameterSide.Output Then Return False
        If index = 0 Then Return False

        Return True
    End Function

    Public Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter

        If side = GH_ParameterSide.Output Then Return False
        ' The format input cannot be removed.
        If index = 0 Then Return False

        Return True
    End Function

    Public Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter

        ' Every added input is a generic parameter; its names are assigned afterwards by
        ' VariableParameterMaintenance.
        Return New Param_GenericObject()
    End Function

    Public Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter

        Return True
    End Function

    Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance

        For i As Integer = 1 To Params.Input.Count - 1
            Dim par = Params.Input(i)
            ' Input 1 gets nickname 0, which matches its position in the argument array built in
            ' SolveInstance.
            par.NickName = String.Format("{0}", i - 1)
            par.Name = String.Format("Data {0}", i - 1)
            ' Doubled braces are escapes, so for i = 1 the description reads "Data to insert at
            ' {0} tags".
            par.Description = String.Format("Data to insert at {{{0}}} tags", i - 1)
            ' Optional inputs may stay unconnected; SolveInstance then passes Nothing for their
            ' placeholder.
            par.Optional = True
            par.MutableNickName = False
        Next
    End Sub
End Class
End Namespace
