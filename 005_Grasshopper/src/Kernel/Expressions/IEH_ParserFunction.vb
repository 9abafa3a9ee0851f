' Declares an expression parser function with naming and description properties and two ways to
' run it on a list of variant arguments.
Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Expressions

  Public Interface IEH_ParserFunction

    ReadOnly Property Name() As String
    ReadOnly Property Signature() As String

    ReadOnly Property Description() As String
    ReadOnly Property FriendlyName() As String

    ''' <summary>
    ''' Unlike Run, TryRun is also handed a list of strings for messages.
    ''' </summary>
    Function TryRun(ByVal args As System.Collections.Generic.List(Of IEH_ParserVariant), ByVal sMessages As System.Collections.Generic.List(Of String)) As IEH_ParserVariant

    Function Run(ByVal args As System.Collections.Generic.List(Of IEH_ParserVariant)) As IEH_ParserVariant

  End Interface

End Namespace
