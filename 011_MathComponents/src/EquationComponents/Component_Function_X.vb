Imports Grasshopper.Kernel
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types

Namespace EquationComponents
    Public Class AbstractFunctionComponentAttributes
        Inherits GH_ComponentAttributes
        Public Sub New(ByVal comp As Component_AbstractFunction)
            MyBase.New(comp)
        End Sub

        Public Overrides Function RespondToMouseDoubleClick(ByVal sender As Grasshopper.GUI.Canvas.GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            ' Double-clicks outside the component bounds are left for the canvas to handle.
            If (Bounds.Contains(e.CanvasLocation)) Then
                ' RegisterInputParams always registers a Parameter_ExpressionString first, and
                ' this cast relies on that.
                Dim p As Parameter_ExpressionString = CType(Owner.Params.Input(0), Parameter_ExpressionString)
                p.DisplayExpressionEditor()
                Return GH_ObjectResponse.Handled
            End If
            Return GH_ObjectResponse.Ignore
        End Function
    End Class

    Public MustInherit Class Component_AbstractFunction
        Inherits GH_Component
        ''' <summary>
        ''' Derived classes supply only the names, variable list, icon and GUID, and every one lands
        ''' in Math &gt; Script.
        ''' </summary>
        Protected Sub New(ByVal sName As String, ByVal sAbbreviation As String, ByVal sDescription As String)
            MyBase.New(sName, sAbbreviation, sDescription, "Math", "Script")
        End Sub

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)

            'Create the first parameter as an expression string parameter.
            Dim p1 As New Parameter_ExpressionString
            pManager.RegisterParam(p1, "Function", "F", "Expression to solve")

            If (InputVariableNames IsNot Nothing) Then
                Dim iCounter As Integer = 0
                For Each sVarName As String In InputVariableNames
                    iCounter += 1

                    Dim p As New Parameter_ExpressionVariant
                    ' Optional so the component still solves when some variables are not wired.
                    p.Optional = True
                    pManager.RegisterParam(p, String.Format("Variable {0}", sVarName), sVarName, "Variable #" & iCounter)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_GenericParam("Result", "r", "Expression result")
        End Sub

        ''' <summary>
        ''' Need to overload for our component attributes.
        ''' </summary>
        Public Overrides Sub CreateAttributes()
            m_attributes = New AbstractFunctionComponentAttributes(Me)
        End Sub

#Region "Cache"
        Protected m_CachedExpression As String = Nothing
        Protected m_CachedQueue As Queue(Of GH_ParserSymbol)
#End Region

        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            SolveExpression(Me, DA, m_CachedExpression, m_CachedQueue)
        End Sub

        ''' <summary>
        ''' Evaluates the expression of input 0 of the owner with its expression variable inputs, each
        ''' named by its nickname, into output 0. The cache belongs to the owner.
        ''' </summary>
        Friend Shared Sub SolveExpression(ByVal owner As GH_Component, ByVal DA As Grasshopper.Kernel.IGH_DataAccess, ByRef cachedExpression As String, ByRef cachedQueue As Queue(Of GH_ParserSymbol))
            Dim Params As GH_ComponentParamServer = owner.Params
            'Retrieve the expression string.
            Dim sExp As GH_String = Nothing

            If (DA.GetData(0, sExp) = False) Then Exit Sub
            If (sExp Is Nothing) Then Exit Sub
            If (sExp.Value.Length = 0) Then Exit Sub

            'Throw a runtime message for any parameters that are not named correctly.
            For Each p As IGH_Param In Params.Input
                If (TypeOf (p) Is Parameter_ExpressionVariant) Then
                    ' An invalid nickname is only reported, not skipped, and it is still bound as
                    ' a variable below.
                    If (GH_ExpressionParser.IsValidVariableName(p.NickName) = False) Then
                        owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Parameter name {0} is not a valid expression syntax variable name", p.NickName))
                    End If
                End If
            Next

            'Assemble the variable names and input values.
            Dim lstVarNames As New List(Of String)
            Dim lstVarValues As New List(Of GH_Variant)
            For iInputId As Integer = 0 To Params.Input.Count - 1
                If (TypeOf (Params.Input(iInputId)) Is Parameter_ExpressionVariant) Then

                    'Store name and value.
                    Dim ghVal As GH_Variant = Nothing
                    ' Variables are bound by nickname, so renaming an input on the canvas renames
                    ' the variable used in the expression.
                    lstVarNames.Add(Params.Input(iInputId).NickName)

                    'Since we made these parameters optional, perhaps these values are NULL.  In that case, we want to send default values.
                    DA.GetData(iInputId, ghVal)
                    ' Optional inputs with no data give Nothing. Substituting an empty variant
                    ' keeps the name and value lists the same length, so index i pairs them in the
                    ' loop below.
                    If (ghVal Is Nothing) Then ghVal = New GH_Variant
                    lstVarValues.Add(ghVal)

                End If
            Next

            'Initialize expression parser
            Dim ep As New GH_ExpressionParser

            'Update the cache for faster performance.
            If (Not sExp.Value.Equals(cachedExpression)) Then
                cachedExpression = sExp.Value
                ' The cache key is the raw text, while the symbols are built from the rewritten
                ' text. An unchanged expression therefore skips both the rewrite and the symbol
                ' pass.
                sExp = New GH_String(GH_ExpressionSyntaxWriter.RewriteAll(sExp.Value))

                ep.CacheSymbols(sExp.Value)
                cachedQueue = ep.CachedSymbols()
            End If

            Try

                'Assign variables.
                For i As Integer = 0 To lstVarNames.Count - 1
                    ep.AddVariableEx(lstVarNames(i), lstVarValues(i))
                Next

                'Evaluate the cached expression and set results.
                Dim ghVariant As GH_Variant = ep.Evaluate(cachedQueue)
                ' A Null result is a warning rather than an error and lists the values in input
                ' order. For example, x = 2 and y = 3 give " 2, 3" once the trailing comma is
                ' trimmed.
                If (ghVariant.Type = GH_VariantType.Null) Then
                    Dim sVariables As String = ""
                    For Each oArg As GH_Variant In lstVarValues
                        sVariables &= String.Format(" {0},", oArg.ToString())
                    Next

                    sVariables = sVariables.TrimEnd(",".ToCharArray())
                    owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Equation failed to return a value for: {0}", sVariables))
                Else
                    DA.SetData(0, ghVariant.ToGoo)
                End If

            Catch ex As Exception
                Dim sVariables As String = ""
                For Each oArg As GH_Variant In lstVarValues
                    sVariables &= String.Format(" {0},", oArg.ToString())
                Next
                sVariables = sVariables.TrimEnd(",".ToCharArray())
                owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Expression generated an error for ({0}): {1}", sVariables, ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Returns the names of all variables required in order.
        ''' </summary>
        ''' <remarks></remarks>
        Protected MustOverride ReadOnly Property InputVariableNames() As String()
       
        ''' <summary>
        ''' Provides an Icon for every component that will be visible in the User Interface.
        ''' Icons need to be 24x24 pixels.
        ''' </summary>
        Protected Overrides MustOverride ReadOnly Property Icon() As Drawing.Bitmap

        ''' <summary>
        ''' Each component must have a unique Guid to identify it. It is vital this Guid doesn't change
        ''' otherwise old ghx files that reference this class will be unable to creat einstances.
        ''' </summary>
        Public Overrides MustOverride ReadOnly Property ComponentGuid() As Guid
    End Class

    Public Class Component_Function_X
        Inherits Component_AbstractFunction
        Public Sub New()
            MyBase.New("F1", "F(x)", "A function of a single variable; {x}.")
        End Sub

        ''' <summary>
        ''' Define all variable names in order.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                ' The order of these names sets the order of the variable inputs after the
                ' expression.
                Return New String() {"x"}
            End Get
        End Property

        ''' <summary>
        ''' Provides an Icon for every component that will be visible in the User Interface.
        ''' Icons need to be 24x24 pixels.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
            Get
                Return My.Resources.Resources.Default_24x24_F1
            End Get
        End Property

#Region "Nickname Accessors"
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{0B7D1129-7B88-4322-AAD3-56FD1036A8F6}")
            End Get
        End Property
#End Region

    End Class

    
End Namespace
