' Generates Count pseudo-random numbers inside a numeric range, optionally rounded to integers.
' SolveInstance reads range, count, seed and the integer flag, and rejects an invalid range or a
' non-positive count. It then draws values from a System.Random seeded by the Seed input. A new
' generator is created on every solve, so the same seed, range and count reproduce the same list.
' Init code entered on placement goes to the Number input.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports System.Collections.Generic

Namespace SetComponents.SequenceLists

  Public Class Component_Random
    Inherits GH_Component
    Implements IGH_InitCodeAware

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Random component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Random", "Random", "Generate a list of pseudo random numbers.", "Sets", "Sequence")
    End Sub

#End Region

#Region " InitCode Control "

    Public Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
      ' Index 1 is the Number input, not the Range input at index 0.
      Me.AssignInitCodeToInputParameter(1, code)
    End Sub

#End Region

#Region " Parameters "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_IntervalParam("Range", "R", "Domain of random numeric range", New Interval(0.0R, 1.0R))
      pManager.Register_IntegerParam("Number", "N", "Number of random values", 1)
      pManager.Register_IntegerParam("Seed", "S", "Seed of random engine", 2)
      pManager.Register_BooleanParam("Integers", "I", "Limit to integers only", False)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_DoubleParam("Range", "R", "Range of random numbers")
    End Sub

#End Region

#Region " Main Method "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim range As GH_Interval = Nothing
      Dim limitsToInts As GH_Boolean = Nothing
      Dim count As GH_Integer = Nothing
      Dim seed As GH_Integer = Nothing

      'Data collection
      If Not DA.GetData(0, range) Then Return 'No range -> exit
      If Not DA.GetData(1, count) Then Return 'No count -> exit
      If Not DA.GetData(2, seed) Then Return 'No seed -> exit
      If Not DA.GetData(3, limitsToInts) Then Return 'No integer clamp -> exit

      'Data correctness
      If Not range.IsValid Then Return 'Invalid range -> exit
      ' A zero or negative count returns with no output and no message.
      If count.Value <= 0 Then Return 'Invalid count -> exit

      'Data processing
      Dim dom = range.Value
      If Not dom.IsIncreasing Then
        'Ensure correct input
        range = range.DuplicateInterval
        dom = range.Value
        dom.MakeIncreasing()
      End If
      Dim list_out As New List(Of GH_Number)
      ' The generator is seeded on every solve rather than stored on the component, which keeps
      ' the output repeatable across recomputes.
      Dim Rnd As New Random(seed.Value)
      For i = 1 To count.Value
        dom = range.Value

        ' NextDouble lies in [0, 1) and is scaled across the range. For a range of 2 to 6 and a
        ' draw of 0.25, the result is 2 + 0.25 * 4 = 3.
        Dim result As Double = dom.T0 + Rnd.NextDouble * range.Value.Length
        ' Convert.ToInt32 rounds to the nearest integer with ties going to even, so 2.5 becomes 2
        ' and 3.5 becomes 4. The value is still stored as a GH_Number.
        If limitsToInts.Value Then result = Convert.ToInt32(result)
        list_out.Add(New GH_Number(result))
      Next

      'Data return
      DA.SetDataList(0, list_out)
    End Sub

#End Region

#Region " Component Variables "

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.tertiary 'Advanced functions belong to the third tab
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_RandomEngine
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{B7E4E0EF-A01D-48c4-93BE-2A12D4417E22}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return MyBase.Description & " The number sequence is unique but stable for each seed value. If you do not like a random distribution, try different seed values."
      End Get
    End Property

#End Region

  End Class

End Namespace
