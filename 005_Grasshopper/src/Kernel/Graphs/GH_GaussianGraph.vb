' Models a graph as a scaled normal distribution curve defined by a mean, a standard deviation and
' a height factor. Four grips edit these values: one moves the mean, one sets the factor, and two
' mark mean minus and plus sdev. Internal_GripChanged keeps the two width grips symmetric about
' the mean grip, then calls UpdateEquation to read the three values back from the grip positions.
' No curve is cached, so ValueAt evaluates the formula directly each time.
Option Explicit On
Option Infer On


Imports System
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes


Namespace Grasshopper.Kernel.Graphs
  Public Class GH_GaussianGraph : Inherits GH_AbstractGraph

#Region "Fields and Properties"

    ''' <summary>
    ''' The defaults give a peak at t = 0.5 of 0.2 / (0.1·sqrt(2π)) ≈ 0.798.
    ''' </summary>
    Dim mean As Double = 0.5
    Dim sdev As Double = 0.1
    Dim f As Double = 0.2

#End Region

#Region "Construction"

    Protected Overrides Function CreateDerivedDuplicate() As Kernel.GH_AbstractGraph
      Dim gauss As New GH_GaussianGraph
      gauss.mean = Me.mean
      gauss.sdev = Me.sdev
      gauss.f = Me.f
      Return gauss
    End Function
    Public Sub New()
      MyBase.New("Gaussian", "Gaussian (normal) distribution")
    End Sub

#End Region

#Region "Evaluation"

    Public Overrides Function ValueAt(ByVal t As Double) As Double

      ' NaN, a zero standard deviation or a zero factor all return 0. The zero-sdev check also
      ' keeps div from dividing by zero.
      If (Double.IsNaN(Me.sdev)) Then Return 0
      If (Me.sdev = 0.0) Then Return 0.0
      If (Me.f = 0.0) Then Return 0.0

      ' A Static local in an instance method keeps one copy per instance, computed on the first
      ' call.
      Static sqrt2pi As Double = Math.Sqrt(Math.PI * 2.0)

      ' Example with the defaults at t = 0.6: div ≈ 3.989 and exp = -0.01 / 0.02 = -0.5. Then
      ' e^-0.5 ≈ 0.607, so the result is 0.2·3.989·0.607 ≈ 0.484.
      Dim div As Double = 1.0 / (Me.sdev * sqrt2pi)
      Dim exp As Double = -1.0 * ((t - Me.mean) ^ 2.0 / (2.0 * Me.sdev ^ 2.0))

      Return Me.f * (div * Math.E ^ exp)
    End Function

#End Region

#Region "Grips and stuff"

    Protected Overrides Sub CreateGrips()
      MyBase.ClearGrips()
      ' UpdateEquation and Internal_GripChanged rely on this order. Grip 0 is the mean at height
      ' 0.5, grip 1 is the factor at fixed x 0.1, and grips 2 and 3 are the width markers on the
      ' axis.
      MyBase.AddGrip(New GH_GraphGrip(Me.mean, 0.5, GH_GripConstraint.horizontal))
      MyBase.AddGrip(New GH_GraphGrip(0.1, Me.f, GH_GripConstraint.vertical))
      MyBase.AddGrip(New GH_GraphGrip(Me.mean - Me.sdev, 0.0, GH_GripConstraint.horizontal))
      MyBase.AddGrip(New GH_GraphGrip(Me.mean + Me.sdev, 0.0, GH_GripConstraint.horizontal))
    End Sub
    Protected Overrides Sub UpdateEquation()
      Me.mean = MyBase.Grips.Item(0).X
      Me.f = MyBase.Grips.Item(1).Y
      ' Half the distance between the width grips. Abs makes the result the same whichever grip
      ' lies to the left.
      Me.sdev = 0.5 * Math.Abs(MyBase.Grips.Item(2).X - Grips.Item(3).X)
    End Sub
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property

    Protected Overrides Sub Internal_GripChanged(grip As GH_GraphGrip, bIntermediate As Boolean)
      ' The moved grip is limited first, so its partner's position is computed from the limited
      ' coordinates.
      grip.LimitToUnitDomain(True, True)
      Dim diff As Double
      Select Case grip.Index
        Case 0
          'mean changes
          diff = 0.5 * (MyBase.Grips.Item(2).X - MyBase.Grips.Item(3).X)
          MyBase.Grips.Item(2).X = MyBase.Grips.Item(0).X - diff
          MyBase.Grips.Item(3).X = MyBase.Grips.Item(0).X + diff
        Case 2
          'left standard deviation changes
          MyBase.Grips.Item(3).X = MyBase.Grips.Item(0).X + (MyBase.Grips.Item(0).X - grip.X)
        Case 3
          'right standard deviation changes
          MyBase.Grips.Item(2).X = MyBase.Grips.Item(0).X + (MyBase.Grips.Item(0).X - grip.X)
      End Select
      ' Runs after every grip change, including the factor grip, which needs no partner
      ' adjustment.
      UpdateEquation()
    End Sub
#End Region

#Region "IO"

    Public Overrides ReadOnly Property GraphTypeID As System.Guid
      Get
        Return New Guid("{FC8A272C-7C77-4916-90D8-926409E00B74}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16 As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Gaussian_16x16
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Stored under the keys mean, sdev and factor.
      writer.SetDouble("mean", Me.mean)
      writer.SetDouble("sdev", Me.sdev)
      writer.SetDouble("factor", Me.f)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Grips are cleared, then rebuilt from the loaded values so they match.
      MyBase.ClearGrips()
      Me.mean = reader.GetDouble("mean")
      Me.sdev = reader.GetDouble("sdev")
      Me.f = reader.GetDouble("factor")
      Me.CreateGrips()
      Return True
    End Function
#End Region

  End Class
End Namespace
