' Evaluates one text expression with the Grasshopper expression parser and sends the result to a
' single generic output. SolveInstance reads the string, skips missing or empty input, and hands
' the text to a fresh parser. It then checks the type of the result: plain values and simple
' geometry are wrapped as goo and output. Null or unknown results, and any exception, become
' runtime errors instead. The component is hidden from the toolbar and has no icon.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions

Imports System
Imports System.Drawing

Namespace EquationComponents
    Public Class Component_Function_Eval_OBSOLETE
        Inherits GH_Component

#Region " Standard "

        Public Sub New()
            MyBase.New("Eval [OBSOLETE]", "Eval", "Evaluate an expression", "Math", "Script")
        End Sub
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            pManager.Register_StringParam("Expression", "E", "The expression to evaluate", "Sin(0.5*pi) * e")
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.Register_GenericParam("Value", "V", "Expression value")
        End Sub

#End Region

#Region " Runtime "

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim string_in As String = Nothing
            ' Missing, null or empty input ends this iteration quietly, with no output and no
            ' message.
            If Not (DA.GetData(Of String)(0, string_in)) Then Return
            If (string_in Is Nothing) Then Return
            If (string_in.Length = 0) Then Return

            ' A new parser is made for every call, so nothing carries over between iterations.
            Dim p As New GH_ExpressionParser
            Try
                Dim o As GH_Variant = p.Evaluate(string_in)
                If (o Is Nothing) Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Expression could not be evaluated")
                    Return
                End If
                ' Only the seven listed variant types produce output. Any other type falls through
                ' with no output and no message.
                Select Case o.Type
                    Case GH_VariantType.boolean, GH_VariantType.integer, GH_VariantType.double, GH_VariantType.text, _
                     GH_VariantType.point, GH_VariantType.vector, GH_VariantType.line
                        DA.SetData(0, o.ToGoo)
                    Case GH_VariantType.null
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Expression returned a NULL value")
                    Case GH_VariantType.unknown
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Expression returned an UNKNOWN value")
                End Select

            Catch ex As Exception
                ' Any exception from parsing or evaluation is caught here and reported with its
                ' message, so the solution does not abort.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Expression generated an error: {0}", ex.Message))
            End Try
        End Sub

#End Region

        Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' This fixed GUID is how saved files refer to the component, so it must not
                ' change.
                Return New Guid("{579C9F8C-6FB6-419b-8086-523A2DC99E8A}")
            End Get
        End Property

    End Class
End Namespace
