' Contract for a parser value that converts to a double, string, object or goo, and duplicates
' itself.
Imports System

Namespace Grasshopper.Kernel.Expressions

  Public Interface IGH_ParserVariant

    Function VariantToDouble() As Double
    Function VariantToString() As String
    Function VariantToObject() As Object
    Function VariantToGoo() As Types.IGH_Goo

    Function DuplicateVariant() As IGH_ParserVariant
  End Interface

End Namespace
