Option Strict On
Option Explicit On
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Expressions

  ''' <summary>
  ''' Defines the base class for a parser function.
  ''' </summary>
  ''' <remarks>Once created, a function encapsulates an operation allowed for use in a number of 
  ''' expressions. Each function  will be called with an array of operands and will return a single 
  ''' variant result.</remarks>
  Public MustInherit Class GH_ParserFunction
    Implements IGH_ParserFunction


#Region "Data members"

    'Public interface data...
    ''' <summary>
    ''' This is the actual name of the function as it would be called in the solution. For example
    ''' 'cos' for a cosine function and 'gh_exp' for an exponential function.
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_Name As String

    ''' <summary>
    ''' Represents the parameter types and output type of the Function. For example 'real(real x, 
    ''' real y)' would identify a function that takes two reals as input and returns a real.
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_Signature As String

    ''' <summary>
    ''' Represents a friendly description of what the function does.
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_Description As String

    ''' <summary>
    ''' Represents the actual name of the Function. For example, 'Power' rather than 'gh_pow'.
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_FriendlyName As String

    'Internal data
    Private Shared m_bThrowSyntaxExceptions As Boolean = True
    ''' <summary>
    ''' These flags are Shared, so changing them affects every parser function at once.
    ''' </summary>
    Private Shared m_bThrowSolverExceptions As Boolean = True

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates a new function.
    ''' </summary>
    ''' <param name="nName">The name of the function. This would be its actual name
    ''' as it appears in the Solution.</param>
    ''' <param name="nSignature">the Parameters and return type.</param>
    ''' <param name="nDescription">A description of this Function.</param>
    ''' <param name="nFriendlyName">An optional 'friendly' name, default: 
    ''' ExpressionName.</param>
    ''' <remarks>Once created, a function encapsulates an operator. Each function
    ''' will be called with an array of operands and will return a single variant result.</remarks>
    Protected Sub New(ByVal nName As String, ByVal nSignature As String, ByVal nDescription As String, _
                    Optional ByVal nFriendlyName As String = Nothing)
      m_Name = nName
      m_Signature = nSignature
      m_Description = nDescription

      ' Only Nothing falls back to nName; an empty string is kept as the friendly name.
      If nFriendlyName Is Nothing Then
        m_FriendlyName = nName
      Else
        m_FriendlyName = nFriendlyName
      End If
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the name of the function.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Name() As String Implements IGH_ParserFunction.Name
      Get
        Return m_Name
      End Get
    End Property

    ''' <summary>
    ''' Gets the function's parameter types and output type signature.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Signature() As String Implements IGH_ParserFunction.Signature
      Get
        Return m_Signature
      End Get
    End Property

    ''' <summary>
    ''' Gets the 'Friendly' name of the function.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property FriendlyName() As String Implements IGH_ParserFunction.FriendlyName
      Get
        Return m_FriendlyName
      End Get
    End Property

    ''' <summary>
    ''' Gets the description of the function.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Description() As String Implements IGH_ParserFunction.Description
      Get
        Return m_Description
      End Get
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Calls the parser function with the supplied arguments.
    ''' </summary>
    ''' <param name="args">is a list of VAR_Base arguments to be passed
    ''' to the parser function. Thy must be of the right type and number, as
    ''' demanded by the parser function's signature.</param>
    ''' <returns>A valid variant holding the result of the Function. Returns a null variant if an error generates.
    ''' Solver errors are handled by the last parameter.</returns>
    ''' <param name="sMessages">A string list containing error and warning messages.</param>
    ''' <remarks></remarks>
    Public Function TryRun(ByVal args As List(Of GH_Variant), ByVal sMessages As System.Collections.Generic.List(Of String)) As GH_Variant Implements IGH_ParserFunction.TryRun
      ' Every exception from Run, including syntax and solver exceptions, is caught here. The
      ' caller gets Nothing, and the message is added to sMessages. sMessages must not be
      ' Nothing, or the catch block itself throws.
      Try
        Return Run(args)
      Catch ex As Exception
        sMessages.Add(ex.Message)
        Return Nothing
      End Try
    End Function


    ''' <summary>
    ''' Handled by subclasses and defines what the parser does when called.
    ''' </summary>
    ''' <param name="args">is a list of VAR_Base arguments to be passed
    ''' to the parser function. Thy must be of the right type and number, as
    ''' demanded by the parser function's signature.</param>
    ''' <returns>a valid variant holding the result of the Function. Retuns null
    ''' if an error occurs.</returns>
    ''' <remarks></remarks>
    Public MustOverride Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant Implements IGH_ParserFunction.Run

#End Region

#Region "Syntax and Solver Checks"

    ''' <summary>
    ''' Parameter count check.
    ''' </summary>
    ''' <param name="args">The arguments of the function.</param>
    ''' <param name="arg_count">The number of parameters expected by the function.</param>
    ''' <returns>False when the number of parameters is wrong. Additionally
    ''' throws a syntax exception.</returns>
    ''' <remarks></remarks>
    Protected Function Test_ParamCount(ByVal args As List(Of GH_Variant), _
                                                  ByVal arg_count As Integer) As Boolean
      ' When syntax exceptions are switched off, this returns False instead of throwing, so
      ' callers must test the result.
      If args.Count = arg_count Then Return True

      ThrowSyntaxException(String.Format("Wrong number of arguments for Function {0}", FriendlyName))
      Return False
    End Function
    ''' <summary>
    ''' Parameter count check.
    ''' </summary>
    ''' <param name="args">The arguments of the function.</param>
    ''' <param name="arg_count_A">The number of parameters expected by the function.</param>
    ''' <param name="arg_count_B">Alternative to arg_count_A.</param>
    ''' <returns>False when the number of parameters is wrong. Additionally
    ''' throws a syntax exception.</returns>
    ''' <remarks></remarks>
    Protected Function Test_ParamCount(ByVal args As List(Of GH_Variant), _
                                                  ByVal arg_count_A As Integer, _
                                                  ByVal arg_count_B As Integer) As Boolean
      ' The call passes if the argument count matches either value.
      If args.Count = arg_count_A Then Return True
      If args.Count = arg_count_B Then Return True

      ThrowSyntaxException(String.Format("Wrong number of arguments for Function {0}", FriendlyName))
      Return False
    End Function
    ''' <summary>
    ''' Parameter count check.
    ''' </summary>
    ''' <param name="args">The arguments of the function.</param>
    ''' <param name="arg_count_A">The number of parameters expected by the function.</param>
    ''' <param name="arg_count_B">Alternative to arg_count_A.</param>
    ''' <returns>False when the number of parameters is wrong. Additionally
    ''' throws a syntax exception.</returns>
    ''' <remarks></remarks>
    Protected Function Test_ParamCount(ByVal args As List(Of GH_Variant), _
                                                  ByVal arg_count_A As Integer, _
                                                  ByVal arg_count_B As Integer, _
                                                  ByVal arg_count_C As Integer) As Boolean
      ' The call passes if the argument count matches any of the three values.
      If args.Count = arg_count_A Then Return True
      If args.Count = arg_count_B Then Return True
      If args.Count = arg_count_C Then Return True

      ThrowSyntaxException(String.Format("Wrong number of arguments for Function {0}", FriendlyName))
      Return False
    End Function
    ''' <summary>
    ''' Parameter type check.
    ''' </summary>
    ''' <param name="args">The arguments for the function.</param>
    ''' <param name="param_index">The index to inspect.</param>
    ''' <param name="param_type">Type to test against.</param>
    ''' <returns>False when the parameter type doesn't match input param_type.</returns>
    ''' <remarks></remarks>
    Protected Function Test_ParamType(ByVal var As GH_Variant, _
                                      ByVal param_type As GH_VariantType) As Boolean
      ' This treats GH_VariantType as bit flags. It passes when every bit of the argument's type
      ' is present in param_type. For example, if param_type is A Or B, then an argument of type A
      ' passes, because A And (A Or B) = A.
      If (var.Type And param_type) = var.Type Then Return True

      Throw New GH_SignatureException(New List(Of GH_Variant)({var}), FriendlyName)
    End Function

    ''' <summary>
    ''' Passes for integers and doubles, and for complex numbers when allowComplex is set.
    ''' </summary>
    Protected Function Test_NumericParam(ByVal var As GH_Variant, Optional ByVal allowComplex As Boolean = False) As Boolean
      If var.IsNumeric Then Return True
      If allowComplex AndAlso var.Type = GH_VariantType.complex Then Return True

      Throw New GH_SignatureException(New List(Of GH_Variant)({var}), FriendlyName)
    End Function

    ''' <summary>
    ''' A whole number as an integer variant, or as a double variant outside the Int32 range.
    ''' </summary>
    Protected Shared Function WholeNumberVariant(ByVal value As Double) As GH_Variant
      If value >= Integer.MinValue AndAlso value <= Integer.MaxValue Then Return New GH_Variant(CInt(value))
      Return New GH_Variant(value)
    End Function


#End Region

#Region "Exception throwing"
    ''' <summary>
    ''' This restores both flags to True, which are their initial values.
    ''' </summary>
    Public Shared Sub ResetExceptionBehaviour()
      m_bThrowSyntaxExceptions = True
      m_bThrowSolverExceptions = True
    End Sub
    ''' <summary>
    ''' Gets or sets whther or not syntax exceptions should be thrown when encountered during parsing.
    ''' Syntax check exceptions are thrown when undefined tokens or incorrect expressions are encountered.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Another name for this parameter would have been: 'Parse all symbols'.</remarks>
    Public Shared Property ThrowSyntaxExceptions() As Boolean
      Get
        Return m_bThrowSyntaxExceptions
      End Get
      Set(ByVal value As Boolean)
        m_bThrowSyntaxExceptions = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets whether or not solver exceptions should be thrown when encountered when running a parser function.
    ''' Solver exceptions are generate when type does not match among other things.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Another name for this parameter would have been: 'Allow null results'.</remarks>
    Public Shared Property ThrowSolverExceptions() As Boolean
      Get
        Return m_bThrowSolverExceptions
      End Get
      Set(ByVal value As Boolean)
        m_bThrowSolverExceptions = value
      End Set
    End Property
    ''' <summary>
    ''' Throws a syntax exception if ThrowExceptions is set to true.
    ''' </summary>
    ''' <param name="nMessage">The message to show in the exception.</param>
    ''' <remarks></remarks>
    Protected Sub ThrowSyntaxException(ByVal nMessage As String)
      ' When switched off, this returns silently, so the caller goes on to its Return False.
      If Not m_bThrowSyntaxExceptions Then Return
      Throw New GH_SyntaxException(nMessage)
    End Sub
    Protected Sub ThrowSolverException(ByVal nMessage As String)
      ' When switched off, this returns silently, so the caller goes on to its Return False.
      If Not m_bThrowSolverExceptions Then Return
      Throw New GH_SolverException(nMessage)
    End Sub
#End Region

  End Class

End Namespace
