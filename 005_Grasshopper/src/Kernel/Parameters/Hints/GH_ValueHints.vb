Namespace Grasshopper.Kernel.Parameters.Hints

  ''' <summary>
  ''' Allows cast to Boolean from VB-syntax primitives: Double, String, Integer.
  ''' Do not iterate for nested-lists; unwrapping is handled higher up the call-stack.
  ''' </summary>
  Public Class GH_BooleanHint_VB
    Implements IGH_TypeHint

#Region "IGH_TypeHint Members"
    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
      Get
        Return "Boolean"
      End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
      Get
        Return New Guid("{3CDA2745-22AC-4244-9B04-97A5255FA60F}")
      End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      ' The initial False is never handed out: a failed conversion sets target to Nothing and
      ' returns False.
      Dim value As Boolean = False
      If (Not GH_Convert.ToBoolean(data, value, GH_Conversion.Both)) Then
        target = Nothing
        Return False
      End If
      target = value
      Return True
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Allows cast to Integer from VB-syntax primitives: Boolean, Double, String.
  ''' Do not iterate for nested-lists; unwrapping is handled higher up the call-stack.
  ''' </summary>
  Public Class GH_IntegerHint_VB
    Implements IGH_TypeHint

#Region "IGH_TypeHint Members"
    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
      Get
        Return "Integer"
      End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
      Get
        Return New Guid("{EFE48AE7-2987-421b-A33A-1F7BE1C3F050}")
      End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      Dim value As Integer = 0
      If (Not GH_Convert.ToInt32(data, value, GH_Conversion.Both)) Then
        target = Nothing
        Return False
      End If
      target = value
      Return True
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Allows cast to Double from VB-syntax primitives: Boolean, Integer, String.
  ''' Do not iterate for nested-lists; unwrapping is handled higher up the call-stack.
  ''' </summary>
  Public Class GH_DoubleHint_VB
    Implements IGH_TypeHint

#Region "IGH_TypeHint Members"
    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
      Get
        Return "Double"
      End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
      Get
        Return New Guid("{8E991E99-5FB8-41e1-928D-1BBA8FB9F7D7}")
      End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      Dim value As Double = 0
      If (Not GH_Convert.ToDouble(data, value, GH_Conversion.Both)) Then
        target = Nothing
        Return False
      End If
      target = value
      Return True
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Allows cast to String from VB-syntax primitives: Boolean, Integer, Double.
  ''' Do not iterate for nested-lists; unwrapping is handled higher up the call-stack.
  ''' </summary>
  Public Class GH_StringHint_VB
    Implements IGH_TypeHint

#Region "IGH_TypeHint Members"
    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
      Get
        Return "String"
      End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
      Get
        Return New Guid("{ABF1FD1B-DBE5-4be6-9832-D8DC105E207F}")
      End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      Dim value As String = Nothing
      ' On success target gets whatever GH_Convert.ToString produced; on failure it is Nothing.
      If (Not GH_Convert.ToString(data, value, GH_Conversion.Both)) Then
        target = Nothing
        Return False
      End If
      target = value
      Return True
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Allows cast to Boolean from CSharp-syntax primitives: Double, String, Integer.
  ''' Do not iterate for nested-lists; unwrapping is handled higher up the call-stack.
  ''' </summary>
  Public Class GH_BooleanHint_CS
    Implements IGH_TypeHint

#Region "IGH_TypeHint Members"
    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
      Get
        Return "bool" ' VB-Boolean
      End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
      Get
        Return New Guid("{D60527F5-B5AF-4ef6-8970-5F96FE412559}")
      End Get
    End Property
    ''' <summary>
    ''' Cast is the same as in GH_BooleanHint_VB. The two hints differ only in HintID and TypeName,
    ''' so "bool" and "Boolean" resolve to different hints.
    ''' </summary>
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      Dim value As Boolean = False
      If (Not GH_Convert.ToBoolean(data, value, GH_Conversion.Both)) Then
        target = Nothing
        Return False
      End If
      target = value
      Return True
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Allows cast to Integer from CSharp-syntax primitives: Boolean, Double, String.
  ''' Do not iterate for nested-lists; unwrapping is handled higher up the call-stack.
  ''' </summary>
  Public Class GH_IntegerHint_CS
    Implements IGH_TypeHint

#Region "IGH_TypeHint Members"
    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
      Get
        Return "int" ' VB-Integer
      End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
      Get
        Return New Guid("{48D01794-D3D8-4aef-990E-127168822244}")
      End Get
    End Property
    ''' <summary>
    ''' Cast is the same as in GH_IntegerHint_VB; only the ID and the name "int" differ.
    ''' </summary>
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      Dim value As Integer = 0
      If (Not GH_Convert.ToInt32(data, value, GH_Conversion.Both)) Then
        target = Nothing
        Return False
      End If
      target = value
      Return True
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Allows cast to Double from CSharp-syntax primitives: Boolean, Integer, String.
  ''' </summary>
  Public Class GH_DoubleHint_CS
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
      Get
        Return "double"
      End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
      Get
        Return New Guid("{F3B357D2-257D-489E-ABBF-AA5A2D7868EE}")
      End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      Dim value As Double = 0
      If (Not GH_Convert.ToDouble(data, value, GH_Conversion.Both)) Then
        target = Nothing
        Return False
      End If
      target = value
      Return True
    End Function
  End Class

  ''' <summary>
  ''' Allows cast to String from CSharp-syntax primitives: Boolean, Integer, Double.
  ''' </summary>
  Public Class GH_StringHint_CS
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
      Get
        Return "string"
      End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
      Get
        Return New Guid("{279E82E1-7DBB-4035-97DB-4D8F4DA57A39}")
      End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      Dim value As String = Nothing
      If (Not GH_Convert.ToString(data, value, GH_Conversion.Both)) Then
        target = Nothing
        Return False
      End If
      target = value
      Return True
    End Function
  End Class

  ''' <summary>
  ''' Allows cast to DateTime, a name both script languages know.
  ''' </summary>
  Public Class GH_DateTimeHint
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
      Get
        Return "DateTime"
      End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
      Get
        Return New Guid("{CC9426E6-8C66-4DED-AD3D-80C894090C00}")
      End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      Dim value As Date
      If (Not GH_Convert.ToDate(data, value, GH_Conversion.Both)) Then
        target = Nothing
        Return False
      End If
      target = value
      Return True
    End Function
  End Class

  ''' <summary>
  ''' Allows cast to System.Drawing.Color, which both script templates import.
  ''' </summary>
  Public Class GH_ColorHint
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
      Get
        Return "Color"
      End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
      Get
        Return New Guid("{10D076F5-4BCA-48FF-A8B5-2947AAD0C16B}")
      End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      Dim value As Color
      If (Not GH_Convert.ToColor(data, value, GH_Conversion.Both)) Then
        target = Nothing
        Return False
      End If
      target = value
      Return True
    End Function
  End Class

End Namespace
