' Contract for a named parser function with descriptive text for listings. TryRun takes a message
' list alongside the arguments, and Run takes the arguments alone.
Imports System.Collections.Generic
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Expressions
  Friend Interface IGH_ParserFunction
    ReadOnly Property Name() As String
    ReadOnly Property Signature() As String
    ReadOnly Property Description() As String
    ReadOnly Property FriendlyName() As String

    Function TryRun(args As List(Of GH_Variant), sMessages As List(Of String)) As GH_Variant
    Function Run(args As List(Of GH_Variant)) As GH_Variant
  End Interface
End Namespace
