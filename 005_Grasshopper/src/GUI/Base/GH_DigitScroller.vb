' Holds a fixed-width decimal number as a list of single digits, for a scrolling digit display,
' plus the event data raised with its value. GH_DigitNumber keeps two digit lists and two signs.
' The primary set is the committed value. The secondary set is the value one step further in the
' current scroll direction, and Offset is the fraction of the way toward it. AssignOffset fills
' both sets from a scroll amount at one digit position. Round then commits one of them and clamps
' the result, so AssignOffset must come before Round to have any effect.
Namespace Grasshopper.GUI.Base
  ''' <summary>
  ''' Event data that carries the scroller, the value and the intermediate flag, exactly as given to
  ''' the constructor; none of them can change afterward.
  ''' </summary>
  Public Class GH_DigitScrollerEventArgs
    Inherits EventArgs

    Private m_scroller As GH_DigitScrollerBase
    Private m_value As Decimal
    Private m_intermediate As Boolean
    Friend Sub New(ByVal scroller As GH_DigitScrollerBase, ByVal value As Decimal, ByVal intermediate As Boolean)
      m_scroller = scroller
      m_value = value
      m_intermediate = intermediate
    End Sub

    Public ReadOnly Property Scroller() As GH_DigitScrollerBase
      Get
        Return m_scroller
      End Get
    End Property

    Public ReadOnly Property Value() As Decimal
      Get
        Return m_value
      End Get
    End Property

    Public ReadOnly Property Intermediate() As Boolean
      Get
        Return m_intermediate
      End Get
    End Property
  End Class
#Region "DigitScroller"

  ''' <summary>
  ''' Digit index 0 is the most significant digit, and the decimal point sits before the digit at
  ''' index Radix. Both digit lists always have the same length, fixed at construction.
  ''' </summary>
  Public Class GH_DigitNumber

    Private m_digit0 As List(Of Integer)
    Private m_digit1 As List(Of Integer)
    Private m_pos0 As Boolean = True
    Private m_pos1 As Boolean = True
    Private m_radix As Integer = -1
    Private m_offset As Decimal

    ''' <summary>
    ''' Defaults to the Decimal extremes, so the bounds set by the digit pattern in LogicalMinimum
    ''' and LogicalMaximum apply until Minimum or Maximum is set.
    ''' </summary>
    Private m_min As Decimal = Decimal.MinValue
    Private m_max As Decimal = Decimal.MaxValue
    ''' <summary>
    ''' Factor indexes these tables by distance from the radix: entry 1 is the place value of the
    ''' last integer digit, and each later entry is ten times larger.
    ''' </summary>
    Private Shared m_integer_factors As Decimal() = New Decimal() {0D, 1D, 10D, 100D, 1000D, 10000D, 100000D, 1000000D, 10000000D, 100000000D, 1000000000D, 10000000000D, 100000000000D, 1000000000000D, 10000000000000D, 100000000000000D, 1000000000000000D, 10000000000000000D}
    Private Shared m_decimal_factors As Decimal() = New Decimal() {0.1D, 0.01D, 0.001D, 0.0001D, 0.00001D, 0.000001D, 0.0000001D, 0.00000001D, 0.000000001D, 0.0000000001D, 0.00000000001D, 0.000000000001D, 0.0000000000001D, 0.00000000000001D, 0.000000000000001D, 0.0000000000000001D, 0.00000000000000001D}

    Public Sub New(ByVal decimalPlaces As Integer)
      Me.New(decimalPlaces, -1)
    End Sub

    ''' <summary>
    ''' decimalPlaces is the total number of digits, not only those after the point; zero or less
    ''' throws. All digits start at zero and the sign starts positive.
    ''' </summary>
    Public Sub New(ByVal decimalPlaces As Integer, ByVal radixPosition As Integer)
      If decimalPlaces <= 0 Then Throw New System.InvalidOperationException("decimalPlaces must be at least one")
      m_digit0 = New List(Of Integer)(decimalPlaces)
      m_digit1 = New List(Of Integer)(decimalPlaces)
      m_offset = 0

      For i As Integer = 0 To decimalPlaces - 1
        m_digit0.Add(0)
        m_digit1.Add(0)
      Next i

      Radix = radixPosition
    End Sub

    ''' <summary>
    ''' Copies the digit lists into new lists, so changes to the copy leave this instance untouched;
    ''' AssignOffset relies on this for its scratch number.
    ''' </summary>
    Public Sub New(ByVal other As GH_DigitNumber)
      m_digit0 = New List(Of Integer)(other.m_digit0)
      m_digit1 = New List(Of Integer)(other.m_digit1)
      m_offset = other.m_offset
      m_radix = other.m_radix
      m_pos0 = other.m_pos0
      m_pos1 = other.m_pos1
      m_min = other.m_min
      m_max = other.m_max
    End Sub

    Public Property Value() As Decimal
      Get
        ' Rebuilds the number from the primary digits and sign through ToString. For example,
        ' digits [1,2,5,0] with Radix 2 give "12.50", which is 12.5.
        Return Decimal.Parse(Me.ToString(), System.Globalization.CultureInfo.InvariantCulture)
      End Get
      Set(newValue As Decimal)
        ' When the new value equals the current one, nothing changes, including Offset and the
        ' secondary digits.
        If newValue = Me.Value Then Return
        Me.Reset()
        m_pos0 = (newValue >= 0)

        m_pos1 = m_pos0
        newValue = System.Math.Abs(newValue)

        ' Sixteen places on each side of the point line every digit up with a fixed character
        ' position around indexPoint.
        Static parseFormat As String = "0000000000000000.0000000000000000"
        Dim formatted As String = newValue.ToString(parseFormat, System.Globalization.CultureInfo.InvariantCulture)
        Dim indexPoint As Integer = formatted.IndexOf(".")
        If indexPoint < 0 Then
          Tracing.Assert(New System.Guid("{76EC1DC3-F101-4a7b-AB76-91322262E45B}"), "Invalid parsing operation in GH_DigitNumber.Value")
          Return
        End If

        Dim indexRadix As Integer = Me.RadixIndex

        ' Fill digits up and down.
        Try
          ' Walks left from the point to fill the integer digits. Example: 12.5 with four digits
          ' and Radix 2 puts '2' at index 1 and '1' at index 0, then stops at index -1. Digits
          ' with no place in the list are dropped, and the Try ends the fill quietly on a parse or
          ' index error.
          For i As Integer = 0 To 100
            Dim digit As Integer = indexRadix - (i + 1)
            If digit < 0 OrElse indexPoint - (i + 1) < 0 Then Exit For
            m_digit0(digit) = Integer.Parse("" & formatted(indexPoint - (i + 1)))
            m_digit1(digit) = m_digit0(digit)
          Next i
        Catch ex As Exception
        End Try

        Try
          ' Walks right from the point to fill the fraction digits. In the same example, index 2
          ' gets '5' and index 3 gets '0'.
          For i As Integer = 0 To 100
            Dim digit As Integer = indexRadix + i
            If digit >= Me.DigitCount OrElse indexPoint + i >= formatted.Length Then Exit For
            m_digit0(digit) = Integer.Parse("" & formatted(indexPoint + (i + 1)))
            m_digit1(digit) = m_digit0(digit)
          Next i
        Catch ex As Exception
        End Try
      End Set
    End Property

    ''' <summary>
    ''' The place value of the last digit. Five digits with Radix 3 build "000.01", which is 0.01;
    ''' with no radix the result is 1.
    ''' </summary>
    Public ReadOnly Property Epsilon() As Decimal
      Get
        Dim str As String = String.Empty
        For i As Integer = 0 To m_digit0.Count - 2
          If i = Me.Radix Then str &= "."
          str &= "0"
        Next i

        If m_digit0.Count - 1 = Me.Radix Then str &= "."
        str &= "1"
        Return Decimal.Parse(str, System.Globalization.CultureInfo.InvariantCulture)
      End Get
    End Property

    Public Overrides Function ToString() As String
      Dim str As String = (If(Me.PrimaryPositive, String.Empty, "-"))
      For i As Integer = 0 To m_digit0.Count - 1
        If i = Me.Radix Then str &= "."
        str &= m_digit0(i).ToString(System.Globalization.CultureInfo.InvariantCulture)
      Next i

      Return str
    End Function
    Public ReadOnly Property DigitCount() As Integer
      Get
        Return m_digit0.Count
      End Get
    End Property
    ''' <summary>
    ''' A negative value means no decimal point. Any other value is clamped into 1 to DigitCount-1,
    ''' so at least one digit stays on each side of the point. With a single digit the clamp yields
    ''' 1, which ToString never reaches, so no point is written.
    ''' </summary>
    Public Property Radix() As Integer
      Get
        Return m_radix
      End Get
      Set(value As Integer)
        If value < 0 Then
          m_radix = -1
        Else
          m_radix = value
          m_radix = System.Math.Min(m_radix, Me.DigitCount - 1)

          m_radix = System.Math.Max(m_radix, 1)
        End If
      End Set
    End Property
    ''' <summary>
    ''' The index where the fraction starts; a number with no point counts as all integer digits.
    ''' </summary>
    Public ReadOnly Property RadixIndex() As Integer
      Get
        Return (If(m_radix < 0, Me.DigitCount, m_radix))
      End Get
    End Property
    Public Property PrimaryPositive() As Boolean
      Get
        Return m_pos0
      End Get
      Set(value As Boolean)
        m_pos0 = value
      End Set
    End Property
    Public ReadOnly Property SecondaryPositive() As Boolean
      Get
        Return m_pos1
      End Get
    End Property
    Public ReadOnly Property Offset() As Decimal
      Get
        Return m_offset
      End Get
    End Property
    ''' <summary>
    ''' Returns the live list, so writing to it changes the number directly.
    ''' </summary>
    Public ReadOnly Property PrimaryDigits() As IList(Of Integer)
      Get
        Return m_digit0
      End Get
    End Property
    Public ReadOnly Property SecondaryDigits() As IList(Of Integer)
      Get
        Return m_digit1
      End Get
    End Property
    ''' <summary>
    ''' The largest value the digit pattern can show (all nines, e.g. 999.99 for five digits with
    ''' Radix 3), lowered to Maximum if Maximum is smaller.
    ''' </summary>
    Private ReadOnly Property LogicalMaximum() As Decimal
      Get
        Dim str As String = String.Empty
        For i As Integer = 0 To Me.DigitCount - 1
          If i = Me.Radix Then str &= "."
          str &= 9
        Next i

        Return System.Math.Min(Decimal.Parse(str, System.Globalization.CultureInfo.InvariantCulture), m_max)
      End Get
    End Property
    ''' <summary>
    ''' The mirror of LogicalMaximum: all nines with a minus sign, raised to Minimum if Minimum is
    ''' larger.
    ''' </summary>
    Private ReadOnly Property LogicalMinimum() As Decimal
      Get
        Dim str As String = "-"
        For i As Integer = 0 To Me.DigitCount - 1
          If i = Me.Radix Then str &= "."
          str &= 9
        Next i

        Return System.Math.Max(Decimal.Parse(str, System.Globalization.CultureInfo.InvariantCulture), m_min)
      End Get
    End Property
    Public Property Maximum() As Decimal
      Get
        Return m_max
      End Get
      Set(value As Decimal)
        m_max = value
      End Set
    End Property
    Public Property Minimum() As Decimal
      Get
        Return m_min
      End Get
      Set(value As Decimal)
        m_min = value
      End Set
    End Property
    ''' <summary>
    ''' Tells whether a digit should be drawn rather than treated as a leading zero. A digit counts
    ''' if it is nonzero, if it is the last integer digit or any digit after it, or if any digit to
    ''' its left is nonzero. For [0,1,0,5] with no point, only index 0 is not significant.
    ''' </summary>
    Default Public ReadOnly Property IsPrimaryDigitSignificant(ByVal index As Integer) As Boolean
      Get
        If PrimaryDigits(index) <> 0 Then Return True
        Dim r As Integer = Me.RadixIndex
        If index >= r - 1 Then Return True
        For i As Integer = 0 To index - 1
          If PrimaryDigits(i) <> 0 Then Return True
        Next i

        Return False
      End Get
    End Property
    Public ReadOnly Property IsSecondaryDigitSignificant(ByVal index As Integer) As Boolean
      Get
        If SecondaryDigits(index) <> 0 Then Return True
        Dim r As Integer = Me.RadixIndex
        If index >= r - 1 Then Return True
        For i As Integer = 0 To index - 1
          If SecondaryDigits(i) <> 0 Then Return True
        Next i

        Return False
      End Get
    End Property
    ''' <summary>
    ''' Zeroes both digit sets and the offset and makes both signs positive. The Value setter calls
    ''' this before it writes digits.
    ''' </summary>
    Public Sub Reset()
      For i As Integer = 0 To Me.DigitCount - 1
        m_digit0(i) = 0
        m_digit1(i) = 0
      Next i
      m_offset = 0
      m_pos0 = True
      m_pos1 = True
    End Sub
    ''' <summary>
    ''' Place value of a digit. With RadixIndex 3, index 2 gives 1, index 0 gives 100, index 3 gives
    ''' 0.1 and index 4 gives 0.01.
    ''' </summary>
    Private Function Factor(ByVal index As Integer) As Decimal
      Dim v As Integer = Me.RadixIndex
      If index < v Then Return m_integer_factors(v - index)
      Return m_decimal_factors(index - v)
    End Function
    ''' <summary>
    ''' First copies the primary state into the secondary set and clears the offset, so each call
    ''' starts from the committed value rather than adding to an earlier scroll.
    ''' </summary>
    Public Function AssignOffset(ByVal index As Integer, ByVal offset As Decimal) As Boolean
      If index < 0 Then Throw New System.IndexOutOfRangeException("index")
      If index >= Me.DigitCount Then Throw New System.IndexOutOfRangeException("index")
      m_offset = 0
      m_pos1 = m_pos0

      For i As Integer = 0 To Me.DigitCount - 1
        m_digit1(i) = m_digit0(i)
      Next i
      If offset = 0 Then Return True
      If offset > 0 Then
        Return AssignOffset_Upwards(index, offset)
      Else
        Return AssignOffset_Downwards(index, offset)
      End If

    End Function
    ''' <summary>
    ''' Splits the offset into whole steps and a fraction. For example, 2.3 at a digit with factor
    ''' 10 gives 2 and 0.3. While the value is negative, it steps one at a time so that crossing
    ''' zero flips the sign and keeps adding: -3 plus factor 10 becomes 13, not 7.
    ''' </summary>
    Private Function AssignOffset_Upwards(ByVal index As Integer, ByVal offset As Decimal) As Boolean
      Dim wholeOffset As Decimal = System.Math.Floor(offset)
      Dim partOffset As Decimal = offset - wholeOffset
      Dim primaryValue As Decimal = Me.Value
      Dim factor As Decimal = Me.Factor(index)


      If wholeOffset <> 0 Then ' Only assign whole offset to primary scroller.
        If Me.PrimaryPositive Then
          primaryValue += wholeOffset * factor
        Else
          For i As Integer = 1 To System.Convert.ToInt32(wholeOffset)
            If primaryValue < 0 AndAlso primaryValue + factor > 0 Then
              primaryValue = System.Math.Abs(primaryValue) + factor
            Else
              primaryValue += factor
            End If
          Next i
        End If

        primaryValue = System.Math.Min(primaryValue, Me.LogicalMaximum)

        ' Assigning Value calls Reset, which clears m_offset, so the offset has to be stored after
        ' this line.
        Me.Value = primaryValue
      End If

      ' Always assign partial offset to secondary scroller.
      m_offset = partOffset

      If partOffset = 0 Then
        For i As Integer = 0 To Me.DigitCount - 1
          m_digit1(i) = m_digit0(i)
        Next i

      Else
        ' The secondary digits take the value one more step up, computed in a copy so the primary
        ' digits stay unchanged and the same bounds apply.
        If primaryValue < 0 AndAlso primaryValue + factor > 0 Then
          primaryValue = System.Math.Abs(primaryValue) + factor
        Else
          primaryValue += factor
        End If
        primaryValue = System.Math.Min(primaryValue, Me.LogicalMaximum)

        Dim d As New GH_DigitNumber(Me)
        d.Value = primaryValue
        For i As Integer = 0 To Me.DigitCount - 1
          m_digit1(i) = d.m_digit0(i)
        Next i
        m_pos1 = d.m_pos0
      End If

      Return True
    End Function
    ''' <summary>
    ''' Works like the upward case with the signs swapped. Ceiling splits -2.3 into -2 and -0.3.
    ''' When a positive value crosses zero, 3 minus factor 10 becomes -13.
    ''' </summary>
    Private Function AssignOffset_Downwards(ByVal index As Integer, ByVal offset As Decimal) As Boolean
      Dim wholeOffset As Decimal = System.Math.Ceiling(offset)
      Dim partOffset As Decimal = offset - wholeOffset
      Dim primaryValue As Decimal = Me.Value
      Dim factor As Decimal = Me.Factor(index)


      If wholeOffset <> 0 Then ' Only assign whole offset to primary scroller.
        If (Not Me.PrimaryPositive) Then
          primaryValue += wholeOffset * factor
        Else
          For i As Integer = 1 To System.Math.Abs(System.Convert.ToInt32(wholeOffset))
            If primaryValue > 0 AndAlso primaryValue - factor < 0 Then
              primaryValue = -primaryValue + -factor
            Else
              primaryValue -= factor
            End If
          Next i
        End If

        primaryValue = System.Math.Max(primaryValue, Me.LogicalMinimum)

        Me.Value = primaryValue
      End If

      ' Always assign partial offset to secondary scroller.
      m_offset = partOffset

      If partOffset = 0 Then
        For i As Integer = 0 To Me.DigitCount - 1
          m_digit1(i) = m_digit0(i)
        Next i

      Else
        ' The secondary digits take the value one more step down, clamped to the lower bound.
        If primaryValue > 0 AndAlso primaryValue - factor < 0 Then
          primaryValue = -primaryValue + -factor
        Else
          primaryValue -= factor
        End If
        primaryValue = System.Math.Max(primaryValue, Me.LogicalMinimum)

        Dim d As New GH_DigitNumber(Me)
        d.Value = primaryValue
        For i As Integer = 0 To Me.DigitCount - 1
          m_digit1(i) = d.m_digit0(i)
        Next i
        m_pos1 = d.m_pos0
      End If

      Return True
    End Function
    ''' <summary>
    ''' Commits to the secondary value only when the offset is more than halfway toward it; for
    ''' example, 0.7 takes the secondary digits and 0.4 keeps the primary ones. It then clears the
    ''' offset and clamps the value.
    ''' </summary>
    Public Sub Round()
      If Me.Offset < -0.5D OrElse Me.Offset > 0.5D Then
        For i As Integer = 0 To Me.DigitCount - 1
          m_digit0(i) = m_digit1(i)
        Next i
        m_pos0 = m_pos1

      Else
        For i As Integer = 0 To Me.DigitCount - 1
          m_digit1(i) = m_digit0(i)
        Next i
      End If

      m_offset = 0

      Me.LimitValue()
    End Sub

    ''' <summary>
    ''' The minimum is tested first; the value is changed only when it lies outside the logical
    ''' bounds.
    ''' </summary>
    Public Sub LimitValue()
      Dim val As Decimal = Me.Value
      Dim min As Decimal = Me.LogicalMinimum
      If val < min Then
        Me.Value = min
        Return
      End If

      Dim max As Decimal = Me.LogicalMaximum
      If val > max Then
        Me.Value = max
        Return
      End If
    End Sub


  End Class

#End Region

  ''' <summary>
  ''' The digit scroller control under the name used by the settings pages.
  ''' </summary>
  Public Class GH_DigitScroller
    Inherits Grasshopper.GUI.GH_DigitScroller
  End Class
End Namespace
