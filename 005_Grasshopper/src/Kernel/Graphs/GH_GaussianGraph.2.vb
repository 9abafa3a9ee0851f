' Shows a Gaussian bell curve as an editable graph whose shape comes from three fields: mean,
' standard deviation and a scale factor. Four grips are built from those fields. When a grip is
' dragged, Internal_GripChanged keeps the grips consistent and then UpdateEquation copies their
' positions back into the fields, which ValueAt evaluates. Serialization stores only the three
' fields and rebuilds the grips from them on Read.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports GH_IO.Serialization
Namespace Grasshopper.Kernel.Graphs
  Public Class GH_GaussianGraph
    Inherits GH_AbstractGraph

#Region "constructors"
    Public Sub New()
      MyBase.New("Gaussian", "Gaussian (normal) distribution")
      mean = 0.5
      sdev = 0.1
      f = 0.2
    End Sub
#End Region

#Region "properties"
    ''' <summary>
    ''' Centre of the curve, and the X of grip 0.
    ''' </summary>
    Private mean As Double
    ''' <summary>
    ''' Standard deviation, which is half the spacing between grips 2 and 3.
    ''' </summary>
    Private sdev As Double
    ''' <summary>
    ''' Scale applied to the density, and the Y of grip 1.
    ''' </summary>
    Private f As Double
#End Region

#Region "virtual overrides"

    Protected Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim graph As New GH_GaussianGraph()
      graph.mean = Me.mean
      graph.sdev = Me.sdev
      graph.f = Me.f
      Return graph
    End Function

    ''' <summary>
    ''' Returns f times the normal density at t. With the defaults at t = 0.5, the leading term is
    ''' 1/(0.1·2.5066) ≈ 3.989 and the exponent is 0, so the result is ≈ 0.798.
    ''' </summary>
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      ' A NaN or zero deviation would divide by zero or give NaN, so 0 is returned instead; a zero
      ' factor gives 0 without any computation.
      If (Double.IsNaN(sdev)) Then Return 0.0
      If (sdev = 0.0) Then Return 0.0
      If (f = 0.0) Then Return 0.0

      ' A Static local is set on the first call and kept for later calls.
      Static square_root_2pi As Double = System.Math.Sqrt(2.0 * Math.PI)
      Dim v As Double = 1.0 / (sdev * square_root_2pi)
      Dim a As Double = -1.0 * (Math.Pow((t - mean), 2.0) / (2.0 * Math.Pow(sdev, 2.0)))

      Return f * (v * Math.Pow(Math.E, a))
    End Function

    ''' <summary>
    ''' Grip order matters, because UpdateEquation and Internal_GripChanged read grips by index: 0
    ''' is the mean, 1 is the factor, and 2 and 3 sit one deviation to each side of the mean.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
      MyBase.ClearGrips()
      MyBase.AddGrip(New GH_GraphGrip(Me.mean, 0.5, GH_GripConstraint.horizontal))
      MyBase.AddGrip(New GH_GraphGrip(0.1, Me.f, GH_GripConstraint.vertical))
      MyBase.AddGrip(New GH_GraphGrip(Me.mean - Me.sdev, 0.0, GH_GripConstraint.horizontal))
      MyBase.AddGrip(New GH_GraphGrip(Me.mean + Me.sdev, 0.0, GH_GripConstraint.horizontal))
    End Sub

    Protected Overrides Sub UpdateEquation()
      Me.mean = Me.Grips(0).X
      Me.f = Me.Grips(1).Y
      ' Abs keeps the deviation positive whichever side grips 2 and 3 are on; for example, X
      ' values 0.4 and 0.6 give 0.1.
      Me.sdev = 0.5 * Math.Abs(Me.Grips(2).X - Me.Grips(3).X)
    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' The moved grip is first clamped to the unit square, and then its partner grips are adjusted
    ''' so the curve stays symmetric.
    ''' </summary>
    Protected Overrides Sub Internal_GripChanged(ByVal grip As GH_GraphGrip, ByVal bIntermediate As Boolean)
      grip.LimitToUnitDomain(True, True)
      Select Case grip.Index
        Case 0
          ' Moving the mean shifts both deviation grips by the same half-spacing d, so the
          ' deviation is unchanged.
          Dim d As Double = 0.5 * (Me.Grips(2).X - Me.Grips(3).X)
          Me.Grips(2).X = Me.Grips(0).X - d
          Me.Grips(3).X = Me.Grips(0).X + d
        Case 2
          ' Grip 3 mirrors grip 2 about the mean; for example, with the mean at 0.5 and grip 2 at
          ' 0.35, grip 3 goes to 0.65.
          Me.Grips(3).X = Me.Grips(0).X + (Me.Grips(0).X - grip.X)
        Case 3
          Me.Grips(2).X = Me.Grips(0).X + (Me.Grips(0).X - grip.X)
      End Select
      Me.UpdateEquation()
    End Sub

    Public Overrides ReadOnly Property GraphTypeID() As System.Guid
      Get
        Return New Guid("{FC8A272C-7C77-4916-90D8-926409E00B74}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Gaussian_16x16
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("mean", mean)
      writer.SetDouble("sdev", sdev)
      writer.SetDouble("factor", f)
      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' The grips are cleared first and rebuilt after the fields are read, so they match the
      ' loaded values.
      MyBase.ClearGrips()
      mean = reader.GetDouble("mean")
      sdev = reader.GetDouble("sdev")
      f = reader.GetDouble("factor")
      Me.CreateGrips()
      Return True
    End Function

#End Region

  End Class
End Namespace
