' Defines a hidden expression component whose first input is the function text and whose remaining
' inputs are variables the user can add or remove. Solving is handed to the shared
' Component_AbstractFunction.SolveExpression, together with this instance's own expression and
' symbol-queue cache fields. The variable-parameter members keep the function input fixed at index
' 0, leave the output side unchanged and give each new variable a unique nickname.
Imports System
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Parameters

Namespace EquationComponents

  Public Class Component_Function_Variable_Attributes
    Inherits Grasshopper.Kernel.Attributes.GH_ComponentAttributes
    Public Sub New(ByVal component As Component_Function_Variable)
      MyBase.New(component)
    End Sub
  End Class

  Public Class Component_Function_Variable
    Inherits Grasshopper.Kernel.GH_Component
    Implements IGH_VariableParameterComponent

    Sub New()
      MyBase.New("Expression", "Expression", "Evaluate an expression", "Math", "Script")
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return MyBase.Icon
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{B3874450-B6E1-4fb9-9ABB-C22C61D6E9F8}")
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      ' Input 0 is the function text; the variable-parameter methods below never insert before it
      ' or remove it.
      pManager.Register_StringParam("Function", "F", "Function to evaluate", GH_ParamAccess.item)
      Dim pa As New Parameter_ExpressionVariant()
      Dim pb As New Parameter_ExpressionVariant()
      pManager.RegisterParam(pa, "a", "a", "Input expression variable", GH_ParamAccess.item)
      pManager.RegisterParam(pb, "b", "b", "Input expression variable", GH_ParamAccess.item)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_GenericParam("Result", "r", "Expression result")
    End Sub

    ''' <summary>
    ''' Cache fields owned by this instance and passed to the shared solver on each solve.
    ''' </summary>
    Private m_CachedExpression As String = Nothing
    Private m_CachedQueue As Queue(Of Grasshopper.Kernel.Expressions.GH_ParserSymbol)

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      ' Passes the component itself, the data access and both cache fields to the shared solver.
      Component_AbstractFunction.SolveExpression(Me, DA, m_CachedExpression, m_CachedQueue)
    End Sub

    ' Variable Parameter interface
    Public Function CanInsertParameter(ByVal side As Grasshopper.Kernel.GH_ParameterSide, ByVal index As System.Int32) As Boolean Implements Grasshopper.Kernel.IGH_VariableParameterComponent.CanInsertParameter
      ' Index 0 is refused so new variables always come after the Function input, and the outputs
      ' cannot be changed.
      If (side = GH_ParameterSide.Output) Then Return False
      If (index = 0) Then Return False
      Return True
    End Function
    Public Function CanRemoveParameter(ByVal side As Grasshopper.Kernel.GH_ParameterSide, ByVal index As System.Int32) As Boolean Implements Grasshopper.Kernel.IGH_VariableParameterComponent.CanRemoveParameter
      If (side = GH_ParameterSide.Output) Then Return False
      ' Removal stops at two inputs, so the Function input and at least one variable always
      ' remain. For example, with F, a and b, removing b is allowed and leaves F and a, after
      ' which nothing more can be removed.
      If (Params.Input.Count <= 2) Then Return False
      If (index = 0) Then Return False
      Return True
    End Function
    Public Function CreateParameter(ByVal side As Grasshopper.Kernel.GH_ParameterSide, ByVal index As System.Int32) As Grasshopper.Kernel.IGH_Param Implements Grasshopper.Kernel.IGH_VariableParameterComponent.CreateParameter
      Dim param As New Parameter_ExpressionVariant()
      ' The nickname is chosen from the pattern xyzabc so that it differs from the nickname of
      ' every existing input.
      param.NickName = GH_ComponentParamServer.InventUniqueNickname("xyzabc", Params.Input)
      Return param
    End Function
    Public Function DestroyParameter(ByVal side As Grasshopper.Kernel.GH_ParameterSide, ByVal index As System.Int32) As Boolean Implements Grasshopper.Kernel.IGH_VariableParameterComponent.DestroyParameter
      ' Removal needs no cleanup here, so it is always accepted.
      Return True
    End Function
    Public Sub VariableParameterMaintenance() Implements Grasshopper.Kernel.IGH_VariableParameterComponent.VariableParameterMaintenance
    End Sub

  End Class
End Namespace
