' Defines five hidden Grasshopper components that evaluate a user-typed expression string with
' GH_ExpressionParser and write the result to output 0. Each SolveInstance follows the same path:
' read the expression from input 0 and leave early if it is missing or empty, read any variable
' inputs, bind them on a new parser, evaluate, then publish the value or add a runtime message.
' Nothing is shared between the classes or between solutions, because every call builds its own
' parser and keeps no fields. The classes differ only in how many variables they take and in which
' result types they accept.
Imports System
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Rhino.Geometry

Namespace EquationComponents
    ''' <summary>
    ''' This class makes extensive use of the Grasshopper.Kernel namespace.
    ''' </summary>
	Public Class Component_Function_Eval_OBSOLETE
		Inherits GH_Component

		Public Sub New()
            ' Arguments are the display name, nickname, description, category "Math" and
            ' subcategory "Script".
            MyBase.New("Eval [OBSOLETE]", "Eval", "Evaluate an expression", "Math", "Script")
		End Sub

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
		Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            ' The fourth argument is a default expression, so the component still evaluates
            ' something when nothing is wired in. Read with pi and e as the usual constants,
            ' Sin(0.5*pi) * e gives 1 * e, about 2.718, a double.
            pManager.Register_StringParam("Expression", "E", "The expression to evaluate", "Sin(0.5*pi) * e")
		End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
		Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            ' A generic output is used because the accepted results can be numbers, points or
            ' strings, not a single fixed type.
            pManager.Register_GenericParam("Value", "V", "Expression value")
		End Sub

        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
		Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
			Dim sEquation As String = Nothing

            ' A failed read stops the solution with no output and no message, so the component
            ' adds no error of its own for an unconnected input.
            If (DA.GetData(0, sEquation) = False) Then Return
            If (sEquation Is Nothing) Then Return
            ' An empty expression is not evaluated, and the output stays empty without a warning.
            If (sEquation.Length = 0) Then Return

            ' The parser is created per solution and gets no variables, so the expression may use
            ' only what the parser itself defines.
            Dim gep As New GH_ExpressionParser
            Dim gv As GH_Variant

            Try
                ' Evaluation happens inside the Try, so any exception the parser raises becomes
                ' the error message in the Catch instead of escaping the solver.
                gv = gep.Evaluate(sEquation)
                If (gv Is Nothing) Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Expression could not be evaluated")
                    Return
                End If

                ' Only the variant types named in the Cases below are handled. A result of any
                ' other type matches no Case and ends the solution with neither output nor
                ' message.
                Select Case gv.Type
                    ' ToGoo wraps the variant in a Grasshopper data type, so a point result leaves
                    ' as point data and a string as text.
                    Case GH_VariantType.[double], GH_VariantType.point, GH_VariantType.int, GH_VariantType.[string]
                        DA.SetData(0, gv.ToGoo)
                    Case GH_VariantType.Null
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Expression returned a NULL value")
                    Case GH_VariantType.unknown
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Expression returned an UNKNOWN value")
                End Select

            Catch ex As Exception
                ' The exception text is added to the message so the user can see why parsing or
                ' evaluation failed.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Expression generated an error: {0}", ex.Message))
            End Try
		End Sub

        ''' <summary>
        ''' Provides an Icon for every component that will be visible in the User Interface.
        ''' Icons need to be 24x24 pixels.
        ''' </summary>
		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				' No bitmap is supplied, so the component has no icon of its own.
				Return Nothing
			End Get
        End Property

#Region "Nickname Accessors"
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Hidden exposure keeps the component out of the toolbar while existing documents
                ' that contain it still load through its Guid.
                Return GH_Exposure.hidden
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Each component must have a unique Guid to identify it. It is vital this Guid doesn't change
        ''' otherwise old ghx files that reference this class will be unable to creat einstances.
        ''' </summary>
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{579C9F8C-6FB6-419b-8086-523A2DC99E8A}")
			End Get
		End Property
	End Class

    ''' <summary>
    ''' Evaluates one expression against six fixed variables, bound in order to inputs 1 through 6
    ''' under the names a, b, c, x, y and z.
    ''' </summary>
    Public Class Component_Function_MassEval_OBSOLETE
        Inherits Grasshopper.Kernel.GH_Component

		Public Sub New()
            MyBase.New("Evaluate Expression [OBSOLETE]", "Eval", "Evaluate an expression", "Math", "Script")
		End Sub

		Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)

            ' Input 0 has no default here, so an unconnected expression ends the solution at the
            ' first GetData check.
            pManager.Register_StringParam("Expression", "E", "The expression to evaluate")
            ' The variable inputs are generic, so any data can arrive. ObjectToVariant decides
            ' what each one becomes in the parser.
            pManager.Register_GenericParam("Variable a", "a", "The first variable")
            pManager.Register_GenericParam("Variable b", "b", "The second variable")
            pManager.Register_GenericParam("Variable c", "c", "The third variable")
            pManager.Register_GenericParam("Variable x", "x", "The fourth variable")
            pManager.Register_GenericParam("Variable y", "y", "The fifth variable")
            pManager.Register_GenericParam("Variable z", "z", "The sixth variable")
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

            pManager.Register_GenericParam("Value", "V", "Expression result")
        End Sub

		Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim sScript As String = Nothing
            ' The characters of this string are both the variable names and, by position, the
            ' inputs they read from. Variable i comes from input i + 1, because input 0 holds the
            ' expression.
            Dim chVarNames As Char() = "abcxyz".ToCharArray()
            Dim lstVariables As List(Of GH_Variant)
            Dim ep As GH_ExpressionParser

            If (DA.GetData(0, sScript) = False) Then Return
            If (sScript Is Nothing) Then Return
            If (sScript.Length = 0) Then Return

            'Load variable inputs
            lstVariables = New List(Of GH_Variant)
            ' GetUpperBound(0) is 5 for six names, so the loop runs i = 0..5 and reads inputs
            ' 1..6.
            For i As Integer = 0 To chVarNames.GetUpperBound(0)
                Dim oValue As Object = Nothing
                ' The success flag is ignored, so an empty input leaves oValue as Nothing and is
                ' turned into a default variant below. Every name is therefore still defined when
                ' the expression refers to it.
                DA.GetData(i + 1, oValue)
                lstVariables.Add(ObjectToVariant(oValue))
            Next

            ep = New GH_ExpressionParser
            For i As Integer = 0 To chVarNames.GetUpperBound(0)
                ' AddVariableEx binds a GH_Variant rather than a Double, so string, integer and
                ' boolean values reach the parser with their own types. For example,
                ' lstVariables(3) is bound to the name "x".
                ep.AddVariableEx(CStr(chVarNames(i)), lstVariables(i))
            Next

            Try
                ' Unlike Eval, this parser already carries the six variables when the script is
                ' evaluated.
                Dim gv As GH_Variant = ep.Evaluate(sScript)
                If (gv Is Nothing) Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Expression could not be evaluated")
                    Return
                End If

                Select Case gv.Type
                    Case GH_VariantType.[double], GH_VariantType.point, GH_VariantType.int, GH_VariantType.[string]
                        DA.SetData(0, gv.ToGoo)
                    Case GH_VariantType.Null
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Expression returned a NULL value")
                    Case GH_VariantType.unknown
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Expression returned an UNKNOWN value")
                End Select

            Catch ex As Exception
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Expression generated an error: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Turns a boxed input into a GH_Variant by testing String, Double, Integer and Boolean in
        ''' turn and returning on the first match. Nothing, and any type outside those four, gives a
        ''' default variant. A boxed Integer 3 gives an integer variant, while a boxed Single falls
        ''' through to the default.
        ''' </summary>
        Protected Function ObjectToVariant(ByVal [in] As Object) As GH_Variant
            'Convert unknown object to a ghVariant
            If ([in] Is Nothing) Then
                Return New GH_Variant
            End If
            If (TypeOf [in] Is String) Then
                Return New GH_Variant(CStr([in]))
            End If
            If (TypeOf [in] Is Double) Then
                Return New GH_Variant(CDbl([in]))
            End If
            If (TypeOf [in] Is Integer) Then
                Return New GH_Variant(CInt([in]))
            End If
            If (TypeOf [in] Is Boolean) Then
                Return New GH_Variant(CBool([in]))
            End If

            ' A default-constructed variant is returned instead of Nothing, so AddVariableEx
            ' always gets an object.
            Return New GH_Variant()
        End Function


		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return Nothing
			End Get
        End Property

#Region "Nickname Accessors"

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

#End Region

		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
                Return New Guid("{655C5F2F-1E40-42b8-A93A-F05032794449}")
			End Get
		End Property
	End Class

	''' <summary>
    ''' This class makes extensive use of the Grasshopper.Kernel namespace.
    ''' </summary>
	Public Class Component_Function_X_OBSOLETE
		Inherits GH_Component

        ''' <summary>
        ''' Binds a single Double named x and accepts only a numeric result, which is written to a
        ''' Double output.
        ''' </summary>
        Public Sub New()
            MyBase.New("F(x) [OBSOLETE]", "F(x)", "A function of a single variable x (OBSOLETE)", "Math", "Script")
        End Sub

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
		Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("Function", "F", "The function script", "Sin(x) + 2")
            ' A Double parameter converts incoming data to a number before SolveInstance sees it.
            pManager.Register_DoubleParam("Variable X", "x", "The variable to solve")
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
		Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_DoubleParam("Result Y", "y", "Equation solution")
		End Sub

		Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
			Dim sEquation As String = Nothing
            Dim ep As GH_ExpressionParser
            ' NaN is only a starting value. It is replaced when GetData succeeds, and when GetData
            ' fails the method returns at once, so NaN from here never reaches the parser.
            Dim dX As Double = Double.NaN

            ' Both inputs must be read successfully, and a missing x stops the solution just as a
            ' missing function does.
            If (DA.GetData(0, sEquation) = False) Then Return
            If (DA.GetData(1, dX) = False) Then Return

            If (sEquation Is Nothing) Then Return
            If (sEquation.Length = 0) Then Return

            ep = New GH_ExpressionParser
            Try
                ' The variable is bound before Evaluate, because the parser resolves x when it
                ' evaluates the expression. With the default Sin(x) + 2 and x = 0, the result is 0
                ' + 2 = 2.
                ep.AddVariable("x", dX)
                Dim gv As GH_Variant = ep.Evaluate(sEquation)

                ' If Evaluate returned Nothing, reading IsNumeric would raise a
                ' NullReferenceException inside the Try, and the Catch would report it as an
                ' error.
                If (gv.IsNumeric) Then
                    ' _Double reads the numeric value as a Double to match the Double output
                    ' parameter.
                    DA.SetData(0, gv._Double)
                Else
                    ' The & operator converts dX to text using the current culture, so the decimal
                    ' separator in the message follows the user's settings.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Equation failed to return a number for: " & dX)
                End If
            Catch ex As Exception
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Equation generated an error for ({0}): {1}", dX, ex.Message))
            End Try
		End Sub

		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return Nothing
			End Get
        End Property

#Region "Nickname Accessors"
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{D3E721B4-F5EA-4e40-85FC-B68616939E47}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

#End Region
	End Class

	''' <summary>
    ''' This class makes extensive use of the Grasshopper.Kernel namespace.
    ''' </summary>
    Public Class Component_Function_XY_OBSOLETE
		Inherits GH_Component

        Public Sub New()
            ' Same flow as F(x), with x and y bound as Doubles from inputs 1 and 2.
            MyBase.New("F(x,y) [OBSOLETE]", "F(x,y)", "A function of two variables x and y", "Math", "Script")
        End Sub

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
		Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("Function", "F", "The function script", "Sin(x) + Cos(y)")
            pManager.Register_DoubleParam("Variable x", "x", "The first variable")
            pManager.Register_DoubleParam("Variable y", "y", "The second variable")
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
		Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_DoubleParam("Result", "r", "Expression result")
		End Sub

		Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim sScript As String = Nothing
            Dim ep As GH_ExpressionParser
            Dim dX As Double = Double.NaN
            Dim dY As Double = Double.NaN
            
            ' Exit Sub ends the solution the same way Return does in the other classes. Each input
            ' must read successfully before evaluation.
            If (DA.GetData(0, sScript) = False) Then Exit Sub
            If (DA.GetData(1, dX) = False) Then Exit Sub
            If (DA.GetData(2, dY) = False) Then Exit Sub

            If (sScript Is Nothing) Then Return
            If (sScript.Length = 0) Then Return

            ep = New GH_ExpressionParser
            Try
                ' The names are bound in the same order as the inputs are declared, and the Double
                ' output still accepts only numeric results.
                ep.AddVariable("x", dX)
                ep.AddVariable("y", dY)
                Dim gv As GH_Variant = ep.Evaluate(sScript)


                If (gv.IsNumeric) Then
                    DA.SetData(0, gv._Double)
                Else
                    ' The message lists the inputs as (x,y) so the failing pair can be found when
                    ' the component runs over many values.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Equation failed to return a number for: ({0},{1})", dX, dY))
                End If

            Catch ex As Exception
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Equation generated an error for ({0},{1}): {2}", dX, dY, ex.Message))
            End Try
		End Sub

		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return Nothing
			End Get
        End Property

#Region "Nickname Accessors"
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

		Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{D2B10B82-F612-4763-91CA-0CBDBE276171}")
			End Get
        End Property
#End Region

	End Class

	''' <summary>
	''' This class makes extensive use of the Grasshopper.Kernel namespace.
    ''' </summary>
    Public Class Component_Function_XYZ_OBSOLETE
        Inherits GH_Component

        Public Sub New()
            ' Three-variable version of the same pattern, binding x, y and z from inputs 1, 2 and
            ' 3.
            MyBase.New("F(x,y,z) [OBSOLETE]", "F(x,y,z)", "A function of three variables x, y and z", "Math", "Script")
        End Sub

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("Function", "F", "The function script", "Sin(x) + Cos(y) + z^2")
            pManager.Register_DoubleParam("Variable x", "x", "The first variable")
            pManager.Register_DoubleParam("Variable y", "y", "The second variable")
            pManager.Register_DoubleParam("Variable z", "z", "The third variable")
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_DoubleParam("Result", "r", "Expression result")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim sScript As String = Nothing
            Dim ep As GH_ExpressionParser
            Dim dX As Double = Double.NaN
            Dim dY As Double = Double.NaN
            Dim dZ As Double = Double.NaN

            If (DA.GetData(0, sScript) = False) Then Return
            If (DA.GetData(1, dX) = False) Then Return
            If (DA.GetData(2, dY) = False) Then Return
            ' Every one of the four reads must succeed, so a single empty input gives no result
            ' for that iteration.
            If (DA.GetData(3, dZ) = False) Then Return

            If (sScript Is Nothing) Then Return
            If (sScript.Length = 0) Then Return

            ep = New GH_ExpressionParser
            Try
                ep.AddVariable("x", dX)
                ep.AddVariable("y", dY)
                ' With the default Sin(x) + Cos(y) + z^2 and x = 0, y = 0, z = 2, the result is 0
                ' + 1 + 4 = 5.
                ep.AddVariable("z", dZ)
                Dim gv As GH_Variant = ep.Evaluate(sScript)

                If (gv.IsNumeric) Then
                    DA.SetData(0, gv._Double)
                Else
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Equation failed to return a number for: ({0},{1},{2})", dX, dY, dZ))
                End If

            Catch ex As Exception
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Equation generated an error for ({0},{1},{2}): {3}", dX, dY, dZ, ex.Message))
            End Try
        End Sub

        Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property

#Region "Nickname Accessors"
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{E1C4BCCC-4ECF-4f18-885D-DFD8983E572A}")
            End Get
        End Property
#End Region

    End Class

    ''' <summary>
    ''' Four-variable version with the variables named a, b, c and d. Unlike the other classes, each
    ''' variable input has a default value and NaN inputs are rejected explicitly.
    ''' </summary>
    Public Class Component_Function_ABCD_OBSOLETE
        Inherits GH_Component

        Public Sub New()
            MyBase.New("F(a,b,c,d) [OBSOLETE]", "F(a,b,c,d)", "A function of four variables a, b, c and d", "Math", "Script")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("Function", "F", "The function script", "Sin(a+b) + Cos(c-d)")
            ' The 0.0 default means an unconnected variable reads as zero instead of failing
            ' GetData. With all four left at zero, Sin(a+b) + Cos(c-d) evaluates to Sin(0) +
            ' Cos(0) = 1.
            pManager.Register_DoubleParam("Variable a", "a", "The first variable", 0.0#)
            pManager.Register_DoubleParam("Variable b", "b", "The second variable", 0.0#)
            pManager.Register_DoubleParam("Variable c", "c", "The third variable", 0.0#)
            pManager.Register_DoubleParam("Variable d", "d", "The fourth variable", 0.0#)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_DoubleParam("Result R", "R", "Equation solution")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            'Variables to collect
            Dim sEquation As String = Nothing 'String
            ' The NaN starting values are checked again below, together with values that arrive as
            ' NaN from upstream.
            Dim dValA As Double = Double.NaN     'Double
            Dim dB As Double = Double.NaN     'Double
            Dim dC As Double = Double.NaN     'Double
            Dim dD As Double = Double.NaN     'Double

            If (DA.GetData(0, sEquation) = False) Then Exit Sub
            If (DA.GetData(1, dValA) = False) Then Exit Sub
            If (DA.GetData(2, dB) = False) Then Exit Sub
            If (DA.GetData(3, dC) = False) Then Exit Sub
            If (DA.GetData(4, dD) = False) Then Exit Sub

            ' Any NaN input ends the solution silently with no output. The Or operator evaluates
            ' every operand, which is harmless here because none has side effects.
            If (Double.IsNaN(dValA) Or Double.IsNaN(dB) Or Double.IsNaN(dC) Or Double.IsNaN(dD) Or sEquation Is Nothing) Then Exit Sub


            ' The Length test stays on its own line after the Nothing test, because Or does not
            ' short-circuit: combining them would read Length on Nothing.
            If (sEquation.Length = 0) Then Exit Sub

            'Initialize expression parser
            Dim ep As New GH_ExpressionParser()
            Try

                Dim sBoilerPlate As String = "Dim a, b, c, d" & vbCrLf
                sBoilerPlate &= String.Format("a = {0}", dValA) & vbCrLf
                sBoilerPlate &= String.Format("b = {0}", dB) & vbCrLf
                sBoilerPlate &= String.Format("c = {0}", dC) & vbCrLf
                sBoilerPlate &= String.Format("d = {0}", dD) & vbCrLf

                ' These AddVariable calls are the only place the four values reach the parser.
                ' Each one is bound as a Double under its single-letter name.
                ep.AddVariable("a", dValA)
                ep.AddVariable("b", dB)
                ep.AddVariable("c", dC)
                ep.AddVariable("d", dD)

                Dim gv As GH_Variant = ep.Evaluate(sEquation)
                ' Only numeric results are written, as in the other Double-output components.
                ' Strings and points produce the error message below instead.
                If (gv.IsNumeric) Then
                    DA.SetData(0, gv._Double)
                Else
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Equation failed to return a number for: ({0},{1},{2},{3})", dValA, dB, dC, dD))
                End If
            Catch ex As Exception
                ' The message includes all four input values, formatted with the current culture,
                ' so the failing combination can be identified.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Equation generated an error for ({0},{1},{2},{3}): {4}", dValA, dB, dC, dD, ex.Message))
            End Try

        End Sub

        Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property

#Region "Nickname Accessors"
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{0F3A13D4-5BB7-499e-9B57-56BB6DCE93FD}")
            End Get
        End Property
#End Region

    End Class

End Namespace
