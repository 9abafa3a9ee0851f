' Declares the shared vocabulary for index and number rules: the kinds of rule, how rules combine,
' and the verdict a rule gives. It also holds the two contracts a rule implements, one giving a
' three-way verdict on an index and one a yes/no test that carries a text notation.
Imports System
Imports GH_IO.Serialization

#If Not __MonoCS__ Then
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
#End If

Namespace Grasshopper.Kernel.Data
  Friend Enum GH_IndexRuleType
    None = 0
    Digit = 1
    Range = 2
    RepeatingDigitPattern = 3
    RepeatingRangePattern = 4
    AnyDigit = 5
    AnyDigits = 6
  End Enum

  Public Enum GH_RuleKind As Byte
    None = 0
    AnyNumber = 1
    AnyNumbers = 2
    Number = 3
    Group = 4
    Range = 5
    Sequence = 6
    Complex = 7
  End Enum

  Public Enum GH_RuleOperator As Byte
    Conjunction = 0
    Disjunction = 1
  End Enum

  ''' <summary>
  ''' The sign carries the verdict: Include is 1 and Exclude is -1, so a zero-initialised value
  ''' means NoOpinion.
  ''' </summary>
  Public Enum GH_RuleResult
    NoOpinion = 0
    Include = 1
    Exclude = -1
  End Enum

  Public Interface IGH_IndexRule
    Function Evaluate(index As Integer) As GH_RuleResult
  End Interface

  Public Interface IGH_Rule
    ReadOnly Property Kind As GH_RuleKind
    ReadOnly Property Notation As String
    Function Apply(number As Integer) As Boolean
  End Interface
End Namespace
