' Lets the property grid edit a 2D domain as separate U and V start and end values, plus derived
' middle, length, area and direction flags. UVInterval and its Interval parts are structures, so
' each setter copies the current value, changes the copy and assigns it back through MyCast.Value.
' Changing a field of MyCast.Value directly would only alter a temporary. RefreshProperties.All
' makes the grid re-read every entry after an edit, so the derived rows stay current.
Imports System
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Rhino.DocObjects
Imports GH_IO
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Interval2D
    Inherits GH_Goo(Of UVInterval)
    Public Class GH_Interval2DProxy
      Inherits GH_GooProxy(Of GH_Interval2D)

      Public Sub New()
        MyBase.New()
      End Sub

      '----------------------------------------------------------------
      '
      '                       I2 U dom
      '
      '----------------------------------------------------------------

      <Description("Start of domain in U direction"), Category("U Domain")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property U0 As Double
        Get
          Return MyCast.Value.U0
        End Get
        Set(value As Double)
          ' The value is read, modified and written back; for example, setting U0 on U (2, 5) to 3
          ' gives (3, 5).
          Dim i As UVInterval = MyCast.Value
          i.U0 = value
          MyCast.Value = i
        End Set
      End Property

      <Description("End of domain in U direction"), Category("U Domain")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property U1 As Double
        Get
          Return MyCast.Value.U1
        End Get
        Set(value As Double)
          Dim i As UVInterval = MyCast.Value
          i.U1 = value
          MyCast.Value = i
        End Set
      End Property

      '----------------------------------------------------------------
      '
      '                        I2 V  dom
      '
      '----------------------------------------------------------------

      <Description("Start of domain in V direction"), Category("V Domain")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property V0 As Double
        Get
          Return MyCast.Value.V0
        End Get
        Set(value As Double)
          Dim i As UVInterval = MyCast.Value
          i.V0 = value
          MyCast.Value = i
        End Set
      End Property


      <Description("End of domain in V direction"), Category("V Domain")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property V1 As Double
        Get
          Return MyCast.Value.V1
        End Get
        Set(value As Double)
          Dim i As UVInterval = MyCast.Value
          i.V1 = value
          MyCast.Value = i
        End Set
      End Property

      <Description("Signed area of 2D domain"), Category("Properties")>
      Public ReadOnly Property Area As Double
        Get
          Return MyCast.Value.Area
        End Get
      End Property

      '----------------------------------------------------------------
      '
      '                        U  hub
      '
      '----------------------------------------------------------------

      <Description("Middle of numeric domain"), Category("U Properties"), DisplayName("Middle")>
      ReadOnly Property UMiddle As Double
        Get
          Return MyCast.Value.U.Mid
        End Get
      End Property

      <Description("Length of numeric domain"), Category("U Properties"), DisplayName("Length")>
      ReadOnly Property ULength As Double
        Get
          ' Interval length is T1 minus T0, so a reversed interval such as (5, 2) reports -3.
          Return MyCast.Value.U.[Length]
        End Get
      End Property

      <Description("Increasing interval bounds"), Category("U Properties"), DisplayName("IsIncreasing")>
      Public Property UIsIncreasing As Boolean
        Get
          Return MyCast.Value.U.IsIncreasing
        End Get
        Set(value As Boolean)
          ' T0 and T1 are swapped only when the current direction differs from the requested one.
          ' For example, (5, 2) set to True becomes (2, 5), while setting True on (2, 5) leaves it
          ' as it is. When T0 equals T1, the swap changes nothing.
          Dim i As Interval = MyCast.Value.U
          If i.IsIncreasing <> value Then i.Swap()
          Dim i2 As UVInterval = MyCast.Value
          i2.U = i
          MyCast.Value = i2
        End Set
      End Property

      <Description("Increasing interval bounds"), Category("U Properties"), DisplayName("IsNormalized")>
      Public Property UIsNormalized As Boolean
        Get
          Dim i As Interval = MyCast.Value.U
          ' The comparison is exact, so only the interval (0, 1) counts as normalized, not one
          ' such as (0, 0.9999999).
          Return i.T0 = 0.0 AndAlso i.T1 = 1.0
        End Get
        Set(value As Boolean)
          Dim i As Interval = MyCast.Value.U
          ' Setting True replaces the interval with (0, 1) and discards the old bounds, so (2, 5)
          ' becomes (0, 1). Setting False writes the current interval back unchanged, so it cannot
          ' restore earlier bounds.
          If value Then i = New Interval(0.0, 1.0)
          Dim i2 As UVInterval = MyCast.Value
          i2.U = i
          MyCast.Value = i2
        End Set
      End Property


      '----------------------------------------------------------------
      '
      '                        V  hub
      '
      '----------------------------------------------------------------

      <Description("Middle of numeric domain"), Category("V Properties"), DisplayName("Middle")>
      ReadOnly Property VMiddle As Double
        Get
          Return MyCast.Value.V.Mid
        End Get
      End Property

      <Description("Length of numeric domain"), Category("V Properties"), DisplayName("Length")>
      ReadOnly Property VLength As Double
        Get
          Return MyCast.Value.V.[Length]
        End Get
      End Property

      <Description("Increasing interval bounds"), Category("V Properties"), DisplayName("IsIncreasing")>
      Public Property VIsIncreasing As Boolean
        Get
          Return MyCast.Value.V.IsIncreasing
        End Get
        Set(value As Boolean)
          Dim i As Interval = MyCast.Value.V
          ' This follows the same swap rule as U but applies only to the V interval; U is written
          ' back untouched.
          If i.IsIncreasing <> value Then i.Swap()
          Dim i2 As UVInterval = MyCast.Value
          i2.V = i
          MyCast.Value = i2
        End Set
      End Property

      <Description("Increasing interval bounds"), Category("V Properties"), DisplayName("IsNormalized")>
      Public Property VIsNormalized As Boolean
        Get
          Dim i As Interval = MyCast.Value.V
          Return i.T0 = 0.0 AndAlso i.T1 = 1.0
        End Get
        Set(value As Boolean)
          Dim i As Interval = MyCast.Value.V
          ' As for U, True forces V to (0, 1) and False keeps the current V bounds.
          If value Then i = New Interval(0.0, 1.0)
          Dim i2 As UVInterval = MyCast.Value
          i2.V = i
          MyCast.Value = i2
        End Set
      End Property

    End Class
  End Class
End Namespace
