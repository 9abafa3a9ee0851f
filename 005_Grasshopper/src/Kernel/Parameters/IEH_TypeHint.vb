' Declares a type hint with a name, a GUID identifier, and a Cast that returns success and passes
' its result out ByRef.
Imports GH_IO.Serialization

Imports Grasshopper.Kernel.Types

Imports System

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Marks a class as TypeHint-aware. 
  ''' </summary>
  Public Interface IEH_TypeHint
    ReadOnly Property TypeName() As String
    ReadOnly Property HintID() As Guid
    Function Cast(ByVal data As Object, ByRef target As Object) As Boolean
  End Interface

End Namespace
