' Models a scaled Gaussian bell curve defined by a mean, a standard deviation and a scale factor
' f, each edited through four grips. CreateGrips places the grips from these three fields. After
' each drag, Internal_GripChanged keeps the two spread grips mirrored about the mean grip, and
' UpdateEquation reads the fields back from the grip positions. Write and Read store the same
' three values, and Read rebuilds the grips from them.
Imports System
Imports System.Drawing
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Graphs

    Public Class EH_GaussianGraph
        Inherits EH_AbstractGraph

        Protected Overrides Function CreateDerivedDuplicate() As EH_AbstractGraph
            Dim dup As EH_GaussianGraph = New EH_GaussianGraph()
            dup.mean = mean
            dup.sdev = sdev
            dup.f = f
            Return dup
        End Function
        Sub New()
            MyBase.New("Gaussian", "Gaussian (normal) distribution")

            mean = 0.5
            sdev = 0.1
            f = 0.2
        End Sub

        ''' <summary>
        ''' Evaluates f / (sdev·√(2π)) · e^(−(t−mean)²/(2·sdev²)). It returns 0 when sdev is NaN or
        ''' zero, which avoids dividing by zero, or when f is zero. With the defaults mean 0.5, sdev
        ''' 0.1 and f 0.2, t = 0.5 gives 0.2 × 3.989 ≈ 0.798.
        ''' </summary>
        Public Overrides Function ValueAt(ByVal t As Double) As Double
            If (Double.IsNaN(sdev) = True) Then Return 0.0R
            If (sdev = 0.0R) Then Return 0.0R
            If (f = 0.0R) Then Return 0.0R
            Static sq As Double = Math.Sqrt(2 * Math.PI)
            Dim factor As Double = 1.0R / (sdev * sq)
            Dim nom As Double = -1.0R * (Math.Pow(t - Me.mean, 2) / (2 * Math.Pow(Me.sdev, 2)))
            Dim res As Double = Me.f * (factor * Math.Pow(Math.E, nom))
            Return res
        End Function

        ''' <summary>
        ''' Grip order is fixed and is relied on by index in UpdateEquation and
        ''' Internal_GripChanged: 0 is the mean, 1 is the factor (its Y is f itself, not the peak
        ''' height), and 2 and 3 sit at mean ∓ sdev.
        ''' </summary>
        Protected Overrides Sub CreateGrips()
            ClearGrips()

            'grip 0 ~> mean
            AddGrip(New EH_GraphGrip(mean, 0.5, EH_GripConstraint.horizontal))

            'grip 1 ~> factor
            AddGrip(New EH_GraphGrip(0.1, f, EH_GripConstraint.vertical))

            'grip 2 & 3 ~> left and right sdev
            AddGrip(New EH_GraphGrip(mean - sdev, 0.0R, EH_GripConstraint.horizontal))
            AddGrip(New EH_GraphGrip(mean + sdev, 0.0R, EH_GripConstraint.horizontal))
        End Sub

        ''' <summary>
        ''' Inverse of CreateGrips. sdev is half the distance between grips 2 and 3, so their order
        ''' does not matter; X values 0.3 and 0.7 give sdev 0.2.
        ''' </summary>
        Protected Overrides Sub UpdateEquation()
            mean = Grips(0).X
            f = Grips(1).Y
            sdev = 0.5 * Math.Abs(Grips(2).X - Grips(3).X)
        End Sub

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Dragging the mean grip moves both spread grips with it at the same half-distance.
        ''' Dragging either spread grip mirrors the other about the mean: with mean 0.5, grip 2
        ''' dragged to 0.35 puts grip 3 at 0.65. UpdateEquation runs last so the fields follow the
        ''' adjusted grips.
        ''' </summary>
        Protected Overrides Sub Internal_GripChanged(ByVal grip As EH_GraphGrip, ByVal bIntermediate As Boolean)
            grip.LimitToUnitDomain(True, True)
            Select Case grip.Index
                Case 0
                    Dim dist As Double = 0.5 * (Grips(2).X - Grips(3).X)
                    Grips(2).X = Grips(0).X - dist
                    Grips(3).X = Grips(0).X + dist
                Case 2
                    Grips(3).X = Grips(0).X + (Grips(0).X - grip.X)
                Case 3
                    Grips(2).X = Grips(0).X + (Grips(0).X - grip.X)
            End Select
            UpdateEquation()
        End Sub

        Public Overrides ReadOnly Property GraphTypeID() As Guid
            Get
                Dim guid As New Guid("{FC8A272C-7C77-4916-90D8-926409E00B74}")
                Return guid
            End Get
        End Property

        Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
            Get
                Return My.Resources.Resources.Graph_Gaussian_16x16
            End Get
        End Property


        ''' <summary>
        ''' Keys must match those in Read; f is stored under "factor".
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            writer.SetDouble("mean", Me.mean)
            writer.SetDouble("sdev", Me.sdev)
            writer.SetDouble("factor", Me.f)
            Return True
        End Function

        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            ' Grips are cleared before the fields load and rebuilt afterwards so they reflect the
            ' stored values.
            ClearGrips()
            Me.mean = reader.GetDouble("mean")
            Me.sdev = reader.GetDouble("sdev")
            Me.f = reader.GetDouble("factor")
            CreateGrips()
            Return True
        End Function

        Private mean As Double
        Private sdev As Double
        Private f As Double

    End Class

End Namespace
