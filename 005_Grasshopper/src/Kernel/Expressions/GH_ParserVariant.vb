' Wraps five value kinds (boolean, double, complex, integer and string) so an expression parser
' can pass them around through IGH_ParserVariant while each one stays a regular goo type. Each
' wrapper keeps its value in the field it inherits, so no class adds state of its own.
' DuplicateVariant builds a fresh wrapper from the stored value. The VariantTo* methods convert
' that value to a double, a string, a boxed object or a goo for the parser's caller. VariantToGoo
' returns a new instance of the plain base type, not the wrapper, so code that receives it is
' detached from the parser's variant.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Rhino
Imports Rhino.Geometry
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Expressions
#Region "Variants"
    ''' <summary>
    ''' Boolean variant; the value lives in the inherited m_bool field, which the constructor sets
    ''' directly after the base constructor runs.
    ''' </summary>
    Public Class VAR_Boolean : Inherits GH_Boolean : Implements IGH_ParserVariant

        Public Sub New(ByVal nValue As Boolean)
            MyBase.New()
            m_bool = nValue
        End Sub
        Public Function DuplicateVariant() As IGH_ParserVariant Implements IGH_ParserVariant.DuplicateVariant
            Return New VAR_Boolean(m_bool)
        End Function
        Public ReadOnly Property VariantType() As GH_VariantType
            Get
                Return GH_VariantType.bool
            End Get
        End Property
        Public ReadOnly Property IsNumeric() As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Throws instead of mapping True and False to 1 and 0, so a boolean operand can never
        ''' reach arithmetic through this conversion.
        ''' </summary>
        Public Function VariantToDouble() As Double Implements IGH_ParserVariant.VariantToDouble
            Throw New Exception("Boolean cannot be cast to Double")
        End Function
        ''' <summary>
        ''' Returns fixed literals, so the text does not depend on culture settings.
        ''' </summary>
        Public Function VariantToString() As String Implements IGH_ParserVariant.VariantToString
            If (m_bool) Then Return "True"
            Return "False"
        End Function
        Public Function VariantToObject() As Object Implements IGH_ParserVariant.VariantToObject
            Return m_bool
        End Function
        Public Function VariantToGoo() As IGH_Goo Implements IGH_ParserVariant.VariantToGoo
            Return New GH_Boolean(m_bool)
        End Function

    End Class
    ''' <summary>
    ''' Double variant backed by the inherited m_number field.
    ''' </summary>
    Public Class VAR_Number : Inherits GH_Number : Implements IGH_ParserVariant

        Public Sub New(ByVal nValue As Double)
            MyBase.New()
            m_number = nValue
        End Sub
        Public Function DuplicateVariant() As IGH_ParserVariant Implements IGH_ParserVariant.DuplicateVariant
            Return New VAR_Number(m_number)
        End Function
        Public ReadOnly Property VariantType() As GH_VariantType
            Get
                Return GH_VariantType.Double
            End Get
        End Property
        Public ReadOnly Property IsNumeric() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Function VariantToDouble() As Double Implements IGH_ParserVariant.VariantToDouble
            Return m_number
        End Function
        ''' <summary>
        ''' Double.ToString uses the current culture, so 2.5 may come out as "2,5" on machines that
        ''' use a comma decimal separator.
        ''' </summary>
        Public Function VariantToString() As String Implements IGH_ParserVariant.VariantToString
            Return m_number.ToString
        End Function
        Public Function VariantToObject() As Object Implements IGH_ParserVariant.VariantToObject
            Return m_number
        End Function
        Public Function VariantToGoo() As IGH_Goo Implements IGH_ParserVariant.VariantToGoo
            Return New GH_Number(m_number)
        End Function

    End Class
    ''' <summary>
    ''' Complex variant; the real and imaginary parts sit in the inherited m_real and m_imag fields.
    ''' </summary>
    Public Class VAR_Complex : Inherits GH_Complex : Implements IGH_ParserVariant

        Public Sub New(ByVal nReal As Double, ByVal nImaginary As Double)
            MyBase.New()
            m_real = nReal
            m_imag = nImaginary
        End Sub
        ''' <summary>
        ''' Copies both components out of an existing complex value, so the new variant does not
        ''' share state with nNumber.
        ''' </summary>
        Public Sub New(ByVal nNumber As GH_Complex)
            MyBase.New()
            m_real = nNumber.RealComponent
            m_imag = nNumber.ImaginaryComponent
        End Sub
        Public Function DuplicateVariant() As IGH_ParserVariant Implements IGH_ParserVariant.DuplicateVariant
            Return New VAR_Complex(m_real, m_imag)
        End Function
        Public ReadOnly Property VariantType() As GH_VariantType
            Get
                Return GH_VariantType.Complex
            End Get
        End Property
        ''' <summary>
        ''' Reports non-numeric even though VariantToDouble still yields a value, so callers that
        ''' check this flag treat complex values apart from plain numbers.
        ''' </summary>
        Public ReadOnly Property IsNumeric() As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Keeps only the real part and silently drops the imaginary part: 3 + 4i converts to 3.
        ''' </summary>
        Public Function VariantToDouble() As Double Implements IGH_ParserVariant.VariantToDouble
            Return m_real
        End Function
        Public Function VariantToString() As String Implements IGH_ParserVariant.VariantToString
            Return Me.ToString
        End Function
        ''' <summary>
        ''' Returns the instance itself rather than a copy, so a caller holding this object sees any
        ''' later change to the variant.
        ''' </summary>
        Public Function VariantToObject() As Object Implements IGH_ParserVariant.VariantToObject
            Return Me
        End Function
        Public Function VariantToGoo() As IGH_Goo Implements IGH_ParserVariant.VariantToGoo
            Return New GH_Complex(Me)
        End Function

    End Class
    ''' <summary>
    ''' Integer variant backed by the inherited m_number field.
    ''' </summary>
    Public Class VAR_Integer : Inherits GH_Integer : Implements IGH_ParserVariant

        Public Sub New(ByVal nValue As Integer)
            MyBase.New()
            m_number = nValue
        End Sub
        Public Function DuplicateVariant() As IGH_ParserVariant Implements IGH_ParserVariant.DuplicateVariant
            Return New VAR_Integer(m_number)
        End Function
        Public ReadOnly Property VariantType() As GH_VariantType
            Get
                Return GH_VariantType.int
            End Get
        End Property
        Public ReadOnly Property IsNumeric() As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' The Integer-to-Double widening is exact for every Integer value, so no rounding occurs
        ''' here.
        ''' </summary>
        Public Function VariantToDouble() As Double Implements IGH_ParserVariant.VariantToDouble
            Return m_number
        End Function
        Public Function VariantToString() As String Implements IGH_ParserVariant.VariantToString
            Return m_number.ToString
        End Function
        Public Function VariantToObject() As Object Implements IGH_ParserVariant.VariantToObject
            Return m_number
        End Function
        Public Function VariantToGoo() As IGH_Goo Implements IGH_ParserVariant.VariantToGoo
            Return New GH_Integer(m_number)
        End Function

    End Class
    ''' <summary>
    ''' String variant backed by the inherited m_string field.
    ''' </summary>
    Public Class VAR_String : Inherits GH_String : Implements IGH_ParserVariant

        Public Sub New(ByVal nValue As String)
            MyBase.New()
            m_string = nValue
        End Sub
        Public Function DuplicateVariant() As IGH_ParserVariant Implements IGH_ParserVariant.DuplicateVariant
            Return New VAR_String(m_string)
        End Function
        Public ReadOnly Property VariantType() As GH_VariantType
            Get
                Return GH_VariantType.String
            End Get
        End Property
        Public ReadOnly Property IsNumeric() As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Double.TryParse uses the current culture, so "3.5" gives 3.5 where the period is the
        ''' decimal separator. Text that does not parse, such as "abc", raises an exception instead
        ''' of returning a default value.
        ''' </summary>
        Public Function VariantToDouble() As Double Implements IGH_ParserVariant.VariantToDouble
            Dim rc As Double
            If Not (Double.TryParse(m_string, rc)) Then
                Throw New Exception("String cannot be converted to Double")
            Else
                Return rc
            End If
        End Function
        Public Function VariantToString() As String Implements IGH_ParserVariant.VariantToString
            Return m_string
        End Function
        Public Function VariantToObject() As Object Implements IGH_ParserVariant.VariantToObject
            Return m_string
        End Function
        Public Function VariantToGoo() As IGH_Goo Implements IGH_ParserVariant.VariantToGoo
            Return New GH_String(m_string)
        End Function

    End Class
#End Region
End Namespace
