Imports Grasshopper.Kernel.Expressions.EH_ScriptVariantType
Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Expressions

  ''' <summary>
  ''' Each VariantTo function exposes the same held value as a different type: Double, String,
  ''' Object or Goo.
  ''' </summary>
  Public Interface IEH_ParserVariant

    ''' <summary>
    ''' Try to convert the proxied value to [Double]
    ''' </summary>
    Function VariantToDouble() As Double

    ''' <summary>
    ''' Get the internal implementation.
    ''' </summary>
    Function VariantToString() As String

    ''' <summary>
    ''' Get a reference to the internal implementation.
    ''' </summary>
    Function VariantToObject() As Object

    ''' <summary>
    ''' Try to create a Goo wrapper for this variant.
    ''' </summary>
    Function VariantToGoo() As Grasshopper.Kernel.Types.IEH_Goo

    ''' <summary>
    ''' Duplicates the Variant.
    ''' </summary>
    Function DuplicateVariant() As IEH_ParserVariant

  End Interface

End Namespace
