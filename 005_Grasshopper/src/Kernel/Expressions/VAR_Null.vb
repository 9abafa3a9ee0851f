' Represents the null value in the expression parser as a variant with no content. It converts to
' an empty string, and to Nothing as an object or goo, while conversion to Double throws.
' DuplicateVariant returns a new instance, since there is no state to copy.
Namespace Grasshopper.Kernel.Expressions

  Public Class VAR_Null : Implements IGH_ParserVariant

#Region " IGH_ParserVariant "

    Public Function DuplicateVariant() As IGH_ParserVariant Implements IGH_ParserVariant.DuplicateVariant
      Return New VAR_Null()
    End Function

    Public ReadOnly Property VariantType() As GH_VariantType
      Get
        Return GH_VariantType.Null
      End Get
    End Property

    Public ReadOnly Property IsNumeric() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Function VariantToDouble() As Double Implements IGH_ParserVariant.VariantToDouble
      ' Callers that need a number must handle this exception, because no numeric fallback such as
      ' zero is given.
      Throw New Exception("Null cannot be cast to Double")
    End Function

    Public Function VariantToString() As String Implements IGH_ParserVariant.VariantToString
      Return ""
    End Function

    Public Function VariantToObject() As Object Implements IGH_ParserVariant.VariantToObject
      Return Nothing
    End Function

    Public Function VariantToGoo() As Types.IGH_Goo Implements IGH_ParserVariant.VariantToGoo
      Return Nothing
    End Function

#End Region

  End Class

End Namespace
