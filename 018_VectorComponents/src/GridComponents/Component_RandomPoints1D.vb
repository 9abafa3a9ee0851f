Option Infer On

Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types

Namespace VectorComponents.GridComponents
''' <summary>
''' Component for inserting points randomly within a 1D domain
''' </summary>
Public Class Component_RandomPoints1D
  Inherits GH_Component

  Public Sub New()
    MyBase.New("Random Points 1D", "RndPts1D", "Create a set of distributed random points", "Vector", "Grids")
  End Sub

  ''' <summary>Exposure determines in which tab, and at what position inside that tab this component will be placed.</summary>
  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      Return GH_Exposure.hidden
    End Get
  End Property

  ''' <summary>Guid is unique to this component, it ensures component serialization is handled correctly.</summary>
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{DFA49FFC-EA8D-4865-B065-73D1B4765DD4}")
    End Get
  End Property

  ''' <summary>Icon of this component.</summary>
  Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
    Get
      Return MyBase.Icon
    End Get
  End Property

  ''' <summary>Registers all the input parameters for this component.</summary>
  ''' <param name="pManager"></param>
  Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
    pManager.Register_LineParam("Line", "L", "Line for linear distribution", New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)))
    pManager.Register_IntegerParam("Count", "N", "Number of points to insert", 40)
    pManager.Register_DoubleParam("Randomness", "R", "Randomness of distribution (0.0 = not random, 1.0 = fully random)", 0.5)
    pManager.Register_IntegerParam("Seed", "S", "Seed for random distribution", 1)
  End Sub

  ''' <summary>Registers all the output parameters for this component.</summary>
  ''' <param name="pManager"></param>
  Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
    pManager.Register_PointParam("Points", "P", "Random point distribution")
  End Sub

  ''' <summary>
  ''' This is the method that actually does the work.
  ''' </summary>
  ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
  Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
    Dim inputLine As Line = Line.Unset
    Dim numSamples As Integer = 0
    Dim randomness As Double = 0
    Dim seed As Integer = 0
    ' Any missing input or an invalid line ends the solve with no output.
    If Not DA.GetData(0, inputLine) Then Return
    If Not DA.GetData(1, numSamples) Then Return
    If Not DA.GetData(2, randomness) Then Return
    If Not DA.GetData(3, seed) Then Return
    If Not inputLine.IsValid Then Return

    If numSamples < 2 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Count must be 2 or higher")
    If randomness < 0.0 Then randomness = 0 : AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Spread must be a value between 0.0 and 1.0")
    If randomness > 1.0 Then randomness = 1 : AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Spread must be a value between 0.0 and 1.0")
    ' Halving maps randomness to the half-width of the split window. For example, 0.5 gives the
    ' interval [0.25, 0.75], and 0 gives [0.5, 0.5], which always bisects.
    randomness *= 0.5
    Dim param_interval As New Interval(0.5 - randomness, 0.5 + randomness)
    ' A fixed seed replays the same sequence, so equal inputs give equal points.
    Dim randomizer As New Random(seed)

    Dim params As List(Of Double) = New List(Of Double)(Math.Max(numSamples, 0))
    ' The parameters 0 and 1 are always the line ends, so every new value falls strictly inside
    ' them.
    params.Add(0.0)
    params.Add(1.0)
    'First: fill the list of parameters:
    While params.Count < numSamples
      ' Each pass splits the widest gap. On a tie, the strict comparison keeps the first gap.
      Dim maxSpacingIndex As Integer = -1
      Dim maxSpacing As Double = Double.MinValue
      For i As Integer = 0 To params.Count - 2
        Dim spacing As Double = params(i + 1) - params(i) 'Measure distance between 2 parameters (they are always sorted)
        If spacing > maxSpacing Then
          maxSpacing = spacing
          maxSpacingIndex = i
        End If
      Next
      Dim r As Double = param_interval.ParameterAt(randomizer.NextDouble())
      Dim t0 As Double = params(maxSpacingIndex + 0)
      Dim t1 As Double = params(maxSpacingIndex + 1)
      ' new_t lies between its two neighbours, so inserting it at maxSpacingIndex + 1 keeps the
      ' list sorted. For example, with the gap [0, 1] and r = 0.6, new_t is 0.6.
      Dim new_t As Double = New Interval(t0, t1).ParameterAt(r)
      params.Insert(maxSpacingIndex + 1, new_t)
    End While

    Dim points As New List(Of Point3d)
    ' The exact end points are used instead of evaluating the line at 0 and 1.
    points.Add(inputLine.From)
    For i As Integer = 1 To params.Count - 2
      points.Add(inputLine.PointAt(params(i)))
    Next
    points.Add(inputLine.To)
    DA.SetDataList(0, points)
  End Sub
End Class
End Namespace
