' Wraps a pair of parameter domains, one in U and one in V, as a goo value and exposes their
' bounds for editing. UVInterval is a structure of two Interval structures, so every read through
' a property yields a copy. For that reason the proxy setters read the owner's Value, change the
' local copy and assign it back. The goo class adds validity reporting, casting in and out, and
' serialization as four doubles under the key "Interval". EmitProxy hands out the nested proxy,
' whose derived properties (lengths, middles, area) are recomputed from the owner on each read.
Imports System.Drawing
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' Represents a pair of Intervals.
    ''' </summary>
    Public Structure UVInterval
        ''' <summary>
        ''' Friend rather than Private so the proxy can call mutating Interval methods such as
        ''' MakeIncreasing and Swap on the field itself; calling them through U or V would change
        ''' only a returned copy.
        ''' </summary>
        Friend m_u As Interval
        Friend m_v As Interval
        Public Sub New(ByVal newU As Interval, ByVal newV As Interval)
            m_u = newU
            m_v = newV
        End Sub
        Public Property U() As Interval
            Get
                Return m_u
            End Get
            Set(ByVal value As Interval)
                m_u = value
            End Set
        End Property
        Public Property V() As Interval
            Get
                Return m_v
            End Get
            Set(ByVal value As Interval)
                m_v = value
            End Set
        End Property

        ''' <summary>
        ''' Writes the field directly, because assigning through U would only change a copy. No
        ''' ordering is enforced, so U0 may end up above U1.
        ''' </summary>
        Public Property U0() As Double
            Get
                Return m_u.T0
            End Get
            Set(ByVal value As Double)
                m_u.T0 = value
            End Set
        End Property

        Public Property U1() As Double
            Get
                Return m_u.T1
            End Get
            Set(ByVal value As Double)
                m_u.T1 = value
            End Set
        End Property

        Public Property V0() As Double
            Get
                Return m_v.T0
            End Get
            Set(ByVal value As Double)
                m_v.T0 = value
            End Set
        End Property

        Public Property V1() As Double
            Get
                Return m_v.T1
            End Get
            Set(ByVal value As Double)
                m_v.T1 = value
            End Set
        End Property

        ''' <summary>
        ''' True only when both domains pass Interval.IsValid; one bad side makes the whole pair
        ''' invalid.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return m_u.IsValid AndAlso m_v.IsValid
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Represents a pair of Rhino.Geometry.Intervals. One for the U direction and one for the V direction.
    ''' </summary>
    Public Class GH_Interval2D
        Inherits GH_Goo(Of UVInterval)

#Region "constructors"
        ''' <summary>
        ''' Sets nothing here, leaving the value as the base class initialises it.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByVal uv As UVInterval)
            m_value = uv
        End Sub
        Public Sub New(ByVal other As GH_Interval2D)
            ' Copying the structure copies both intervals, so the new instance shares no state
            ' with other.
            m_value = other.m_value
        End Sub
        Public Overrides Function Duplicate() As IGH_Goo
            Return DuplicateInterval()
        End Function
        ''' <summary>
        ''' Backs Duplicate. Because the value holds no references, the copy is fully independent of
        ''' this instance.
        ''' </summary>
        Public Function DuplicateInterval() As GH_Interval2D
            Return New GH_Interval2D(Me)
        End Function
#End Region

#Region "properties"

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Return m_value.IsValid
            End Get
        End Property

        Public Overrides ReadOnly Property IsValidWhyNot() As String
            Get
                ' Checks U before V and returns the first non-empty reason, so a pair that is bad
                ' in both directions reports only the U problem. An empty string means both sides
                ' pass.
                Dim reason As String = GH_Format.FormatIntervalValidity(m_value.U, "Domain.U", False, False)
                If String.IsNullOrEmpty(reason) = False Then Return reason
                reason = GH_Format.FormatIntervalValidity(m_value.V, "Domain.V", False, False)
                If String.IsNullOrEmpty(reason) = False Then Return reason
                Return String.Empty
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return GH_Format.FormatInterval(Me)
        End Function

        Public Overrides ReadOnly Property TypeDescription() As String
            Get
                Return "2D numeric domain"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Domain" + ChrW(178)
            End Get
        End Property
#End Region

#Region "casting"

        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            Return GH_Convert.ToGHInterval2D(source, GH_Conversion.Primary, Me)
        End Function

        Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
            ' Accepts any Q that the structure can be assigned to, e.g. UVInterval, Object or
            ' ValueType; for Q = Interval it returns False. The value is boxed into an Object
            ' first because a direct conversion from UVInterval to an unconstrained Q is not
            ' allowed.
            If (GetType(Q).IsAssignableFrom(GetType(UVInterval))) Then
                Dim ptr As Object = m_value
                target = DirectCast(ptr, Q)
                Return True
            End If
            Return False
        End Function

#End Region

#Region "serialization"
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            ' Stores the bounds as given without sorting them, so a decreasing domain such as U =
            ' (5, 2) round-trips unchanged.
            writer.SetInterval2D("Interval", New GH_IO.Types.GH_Interval2D(Me.Value.U.T0, Me.Value.U.T1, Me.Value.V.T0, Me.Value.V.T1))
            Return True
        End Function
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            ' Reads back the same four bounds that Write stores. The method then returns True
            ' without checking anything further.
            Dim i2 As GH_IO.Types.GH_Interval2D = reader.GetInterval2D("Interval")
            Me.Value = New UVInterval(New Rhino.Geometry.Interval(i2.u.a, i2.u.b), New Rhino.Geometry.Interval(i2.v.a, i2.v.b))
            Return True
        End Function
#End Region

        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_Interval2DProxy(Me)
        End Function

        Public Class GH_Interval2DProxy
            Inherits GH_GooProxy(Of GH_Interval2D)

            Public Sub New(ByVal nValue As GH_Interval2D)
                MyBase.New(nValue)
            End Sub

#Region "2D properties"

            ''' <summary>
            ''' RefreshProperties.All makes the grid re-read every property after an edit, since
            ''' Area, the lengths and the middles are derived from these bounds.
            ''' </summary>
            <Description("Start of domain in U direction")>
            <Category("U Domain")>
            <RefreshProperties(RefreshProperties.All)>
            Public Property U0() As Double
                Get
                    Return MyBase.Owner.Value.U.T0
                End Get
                Set(ByVal value As Double)
                    ' Owner.Value returns a copy of the structure, so the change only reaches the
                    ' owner when the copy is assigned back below.
                    Dim dom As UVInterval = MyBase.Owner.Value
                    dom.U0 = value
                    MyBase.Owner.Value = dom
                End Set
            End Property

            <Description("End of domain in U direction")>
            <Category("U Domain")>
            <RefreshProperties(RefreshProperties.All)>
            Public Property U1() As Double
                Get
                    Return MyBase.Owner.Value.U.T1
                End Get
                Set(ByVal value As Double)
                    Dim dom As UVInterval = MyBase.Owner.Value
                    dom.U1 = value
                    MyBase.Owner.Value = dom
                End Set
            End Property

            <Description("Start of domain in V direction")>
            <Category("V Domain")>
            <RefreshProperties(RefreshProperties.All)>
            Public Property V0() As Double
                Get
                    Return MyBase.Owner.Value.V.T0
                End Get
                Set(ByVal value As Double)
                    Dim dom As UVInterval = MyBase.Owner.Value
                    dom.V0 = value
                    MyBase.Owner.Value = dom
                End Set
            End Property

            <Description("End of domain in V direction")>
            <Category("V Domain")>
            <RefreshProperties(RefreshProperties.All)>
            Public Property V1() As Double
                Get
                    Return MyBase.Owner.Value.V.T1
                End Get
                Set(ByVal value As Double)
                    Dim dom As UVInterval = MyBase.Owner.Value
                    dom.V1 = value
                    MyBase.Owner.Value = dom
                End Set
            End Property

            <Description("Signed area of 2D domain")>
            <Category("Properties")>
            Public ReadOnly Property Area() As Double
                Get
                    ' Signed because Length is T1 - T0, e.g. U = (0, 2) and V = (5, 1) give 2 * -4
                    ' = -8.
                    Return ULength * VLength
                End Get
            End Property

            <Description("Middle of numeric domain")>
            <Category("U Properties")>
            <DisplayName("Middle")>
            Public ReadOnly Property UMiddle() As Double
                Get
                    Return MyBase.Owner.Value.U.Mid
                End Get
            End Property

            <Description("Length of numeric domain")>
            <Category("U Properties")>
            <DisplayName("Length")>
            Public ReadOnly Property ULength() As Double
                Get
                    Return MyBase.Owner.Value.U.Length
                End Get
            End Property

            <Description("Increasing interval bounds")>
            <Category("U Properties")>
            <DisplayName("IsIncreasing")>
            Public Property UIsIncreasing() As Boolean
                Get
                    Return MyBase.Owner.Value.U.IsIncreasing
                End Get
                Set(ByVal value As Boolean)
                    ' Puts the bounds in increasing order first, then swaps them if a decreasing
                    ' domain was requested. For example, U = (5, 2) set to True becomes (2, 5),
                    ' and U = (2, 5) set to False becomes (5, 2).
                    Dim dom As UVInterval
                    dom = MyBase.Owner.Value
                    dom.m_u.MakeIncreasing()
                    If value = False Then dom.m_u.Swap()
                    MyBase.Owner.Value = dom
                End Set
            End Property

            <Description("Increasing interval bounds")>
            <Category("U Properties")>
            <DisplayName("IsNormalized")>
            Public Property UIsNormalized() As Boolean
                Get
                    ' Compares exactly with 1.0, so a decreasing domain of length -1, or one that
                    ' is off by rounding, reports False.
                    Return ULength = 1.0
                End Get
                Set(ByVal value As Boolean)
                    ' Only True has an effect: U becomes (U0, U0 + 1) and keeps its start, e.g.
                    ' (2, 7) becomes (2, 3). Assigning False is ignored.
                    If value = True Then
                        Dim dom As UVInterval
                        dom = MyBase.Owner.Value
                        dom.m_u = New Interval(U0, U0 + 1.0)
                        MyBase.Owner.Value = dom
                    End If
                End Set
            End Property

            <Description("Middle of numeric domain")>
            <Category("V Properties")>
            <DisplayName("Middle")>
            Public ReadOnly Property VMiddle() As Double
                Get
                    Return MyBase.Owner.Value.V.Mid
                End Get
            End Property

            <Description("Length of numeric domain")>
            <Category("V Properties")>
            <DisplayName("Length")>
            Public ReadOnly Property VLength() As Double
                Get
                    Return MyBase.Owner.Value.V.Length
                End Get
            End Property

            <Description("Increasing interval bounds")>
            <Category("V Properties")>
            <DisplayName("IsIncreasing")>
            Public Property VIsIncreasing() As Boolean
                Get
                    Return MyBase.Owner.Value.V.IsIncreasing
                End Get
                Set(ByVal value As Boolean)
                    ' Uses the same order-then-swap steps as UIsIncreasing, applied to the V
                    ' field.
                    Dim dom As UVInterval
                    dom = MyBase.Owner.Value
                    dom.m_v.MakeIncreasing()
                    If value = False Then dom.m_v.Swap()
                    MyBase.Owner.Value = dom
                End Set
            End Property

            <Description("Increasing interval bounds")>
            <Category("V Properties")>
            <DisplayName("IsNormalized")>
            Public Property VIsNormalized() As Boolean
                Get
                    Return VLength = 1.0
                End Get
                Set(ByVal value As Boolean)
                    ' As for U: V becomes (V0, V0 + 1), and assigning False is ignored.
                    If value = True Then
                        Dim dom As UVInterval
                        dom = MyBase.Owner.Value
                        dom.m_v = New Interval(V0, V0 + 1.0)
                        MyBase.Owner.Value = dom
                    End If
                End Set
            End Property

#End Region

        End Class

    End Class

End Namespace
