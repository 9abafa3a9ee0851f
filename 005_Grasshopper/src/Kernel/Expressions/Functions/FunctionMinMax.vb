' Max and Min parser functions over int and double arguments that keep an integer result when an
' integer wins. Each Run tracks the extreme of the int arguments and the extreme of the double
' arguments separately. It then returns whichever is larger for Max or smaller for Min, choosing
' the double on a tie.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Expressions.Functions

  Friend Class FunctionMax
    Inherits GH_ParserFunction

#Region " Initialization "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionMax"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Max", "Max(x[, y, z, …])", "Returns the maximum value in a set of numbers", Nothing)
    End Sub
#End Region

#Region " Evaluation "
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant

      If args.Count = 0 Then Throw New GH_SolverException(String.Format("Function {0} requires at least one parameter", FriendlyName))

      ' Each tracker starts at the opposite extreme, so the first argument of its kind replaces
      ' it; the flags record which kinds were seen.
      Dim mx_d As Double = Double.MinValue
      Dim mx_i As Integer = Integer.MinValue
      Dim active_d As Boolean = False
      Dim active_i As Boolean = False

      For Each gz As GH_Variant In args
        ' Only the int and double variant types are accepted; any other type aborts the whole
        ' call.
        If gz.Type = GH_VariantType.double Then
          mx_d = Math.Max(mx_d, gz._Double)
          active_d = True
        ElseIf gz.Type = GH_VariantType.int Then
          mx_i = Math.Max(mx_i, gz._Int)
          active_i = True
        Else
          Throw New GH_SolverException(String.Format("Function {0} only defined for numeric parameters", FriendlyName))
        End If
      Next

      If active_i And active_d Then
        ' The int wins only when it is strictly greater, so Max(3, 2.5) returns the int 3 while
        ' Max(3, 3.0) returns the double 3.0.
        If mx_i > mx_d Then Return New GH_Variant(mx_i)
        Return New GH_Variant(mx_d)
      ElseIf active_i Then
        Return New GH_Variant(mx_i)
      ElseIf active_d Then
        Return New GH_Variant(mx_d)
      Else
        Return Nothing
      End If
    End Function
#End Region

  End Class

  Friend Class FunctionMin
    Inherits GH_ParserFunction

#Region " Initialization "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionMin"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Min", "Min(x[, y, z, …])", "Returns the minimum value in a set of numbers", Nothing)
    End Sub
#End Region

#Region " Evaluation "
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant

      If args.Count = 0 Then Throw New GH_SolverException(String.Format("Function {0} requires at least one parameter", FriendlyName))

      ' Same scheme as Max, with trackers starting from the largest values.
      Dim mn_d As Double = Double.MaxValue
      Dim mn_i As Integer = Integer.MaxValue
      Dim active_d As Boolean = False
      Dim active_i As Boolean = False

      For Each gz As GH_Variant In args
        If gz.Type = GH_VariantType.double Then
          mn_d = Math.Min(mn_d, gz._Double)
          active_d = True
        ElseIf gz.Type = GH_VariantType.int Then
          mn_i = Math.Min(mn_i, gz._Int)
          active_i = True
        Else
          Throw New GH_SolverException(String.Format("Function {0} only defined for numeric parameters", FriendlyName))
        End If
      Next

      If active_i And active_d Then
        ' Mirrors Max: Min(2, 2.5) returns the int 2, while a tie such as Min(2, 2.0) returns the
        ' double.
        If mn_i < mn_d Then Return New GH_Variant(mn_i)
        Return New GH_Variant(mn_d)
      ElseIf active_i Then
        Return New GH_Variant(mn_i)
      ElseIf active_d Then
        Return New GH_Variant(mn_d)
      Else
        Return Nothing
      End If
    End Function
#End Region


  End Class

End Namespace
