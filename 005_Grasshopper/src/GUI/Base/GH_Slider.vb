' Defines event data for slider value changes and an immutable closed decimal interval used for
' snapping. The event args carry the slider, the value and a flag for intermediate values. A snap
' range can measure distance to a value, clamp a value into itself, and merge with another range.
' Ranges sort by lower bound, which matches CanMerge, since that check only compares this range's
' upper bound with the other's lower bound.
Imports System
Imports System.Linq

Namespace Grasshopper.GUI.Base
  Public Class GH_SliderEventArgs
    Inherits EventArgs
    Private m_slider As GH_SliderBase
    Private m_value As Decimal
    Private m_intermediate As Boolean

    Friend Sub New(ByVal slider As GH_SliderBase, ByVal value As Decimal, ByVal intermediate As Boolean)
      Me.m_slider = slider
      Me.m_value = value
      Me.m_intermediate = intermediate
    End Sub

    Public ReadOnly Property Slider() As GH_SliderBase
      Get
        Return Me.m_slider
      End Get
    End Property

    Public ReadOnly Property Value() As Decimal
      Get
        Return Me.m_value
      End Get
    End Property
    Public ReadOnly Property Intermediate() As Boolean
      Get
        Return Me.m_intermediate
      End Get
    End Property
  End Class

  Public Structure SliderSnapRange
    Implements IComparable(Of SliderSnapRange)

    Private ReadOnly _range0 As Decimal
    Private ReadOnly _range1 As Decimal

    Public Sub New(Value As Decimal)
      _range0 = Value
      _range1 = Value
    End Sub
    Public Sub New(Value0 As Decimal, Value1 As Decimal)
      ' The two values are ordered so Min <= Max whatever the argument order; one value gives a
      ' singleton range.
      _range0 = Math.Min(Value0, Value1)
      _range1 = Math.Max(Value0, Value1)
    End Sub

    Public ReadOnly Property Min As Decimal
      Get
        Return _range0
      End Get
    End Property
    Public ReadOnly Property Max As Decimal
      Get
        Return _range1
      End Get
    End Property
    Public ReadOnly Property IsSingleton As Boolean
      Get
        Return (_range0.CompareTo(_range1) = 0)
      End Get
    End Property

    Public Function DistanceTo(Value As Decimal) As Decimal
      ' Returns zero inside the range, otherwise the gap to the nearer end. For the range 2..5,
      ' the value 7 gives 2.
      If (Value >= _range0 AndAlso Value <= _range1) Then Return 0
      Return Math.Min(Math.Abs(Value - _range0), Math.Abs(Value - _range1))
    End Function
    Public Function SnapValue(Value As Decimal) As Decimal
      ' Clamps into the range, so for the range 2..5 the value 1 snaps to 2 and the value 8 snaps
      ' to 5.
      If (Value < _range0) Then Return _range0
      If (Value > _range1) Then Return _range1
      Return Value
    End Function

    Public Function CanMerge(other As SliderSnapRange) As Boolean
      ' This detects overlap or touching only when other.Min >= Min, as holds for a range that
      ' follows this one in sorted order.
      Return (Max >= other.Min)
    End Function
    Public Function Merge(other As SliderSnapRange) As SliderSnapRange
      ' The result spans both ranges, so 2..5 merged with 4..9 gives 2..9.
      Return New SliderSnapRange(Math.Min(Min, other.Min), Math.Max(Max, other.Max))
    End Function

    Public Function CompareTo(other As SliderSnapRange) As Integer Implements IComparable(Of SliderSnapRange).CompareTo
      ' The order uses Min alone, so ranges with equal lower bounds compare equal whatever their
      ' upper bounds.
      Return _range0.CompareTo(other._range0)
    End Function
  End Structure
End Namespace
