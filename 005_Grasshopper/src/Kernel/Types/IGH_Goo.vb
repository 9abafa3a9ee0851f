' Contract that every data item meets: it is serialisable, can be duplicated and printed, and
' offers validity checks, type naming, casting in both directions and a value for scripts. It can
' also supply an optional proxy for editing it as text.
Imports GH_IO
Imports GH_IO.Serialization
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types

  Public Interface IGH_Goo
    Inherits GH_ISerializable

    Function Duplicate() As IGH_Goo
    Overloads Function ToString() As String
    ReadOnly Property IsValid As Boolean
    ReadOnly Property IsValidWhyNot As String
    ReadOnly Property TypeName As String
    ReadOnly Property TypeDescription As String
    ''' <summary>
    ''' The Out attribute marks target as output-only for other .NET languages; the Boolean tells
    ''' the caller whether target was filled.
    ''' </summary>
    Function CastTo(Of Q)(<System.Runtime.InteropServices.Out()> ByRef target As Q) As Boolean

    Function EmitProxy() As IGH_GooProxy
    Function CastFrom(source As Object) As Boolean
    Function ScriptVariable() As Object
  End Interface

  ''' <summary>
  ''' The proxy points back to its owner through ProxyOwner and edits it through user text.
  ''' </summary>
  Public Interface IGH_GooProxy
    ReadOnly Property ProxyOwner As IGH_Goo
    ReadOnly Property Valid As Boolean
    Property UserString As String
    ReadOnly Property IsParsable As Boolean

    Function FormatInstance() As String
    Function FromString([in] As String) As Boolean
    Function MutateString([in] As String) As String
    Sub Construct()
    ReadOnly Property TypeName() As String
    ReadOnly Property TypeDescription() As String
  End Interface
End Namespace
