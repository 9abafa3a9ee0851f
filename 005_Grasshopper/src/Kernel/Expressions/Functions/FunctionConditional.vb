Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Expressions.Functions

  Friend Class FunctionConditional
    Inherits GH_ParserFunction

#Region " Initialization "

    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionConditional"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("If", "If(test, A, B)", "Returns A if test is True, B if test is false", Nothing)
    End Sub

#End Region

#Region " Evaluation "

    ''' <summary>
    ''' Evaluates the If(test, A, B) function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant

      ' Both A and B reach Run as already evaluated values, so If does not short-circuit; the
      ' chosen variant is returned as it is.
      Test_ParamCount(args, 3)
      Test_ParamType(args(0), GH_VariantType.bool)

      If args(0)._Bool Then
        Return args(1)
      Else
        Return args(2)
      End If

    End Function

#End Region

  End Class

End Namespace
