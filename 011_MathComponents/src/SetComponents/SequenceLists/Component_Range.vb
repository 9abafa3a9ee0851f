' Divides a numeric domain into N equal steps and outputs the N + 1 values at the step boundaries,
' both ends included. SolveInstance rejects an invalid domain or a step count below 1. It then
' evaluates the domain at evenly spaced normalized parameters. Init code entered on placement is
' assigned to the Steps input.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports System.Collections.Generic

Namespace SetComponents.SequenceLists

  Public Class Component_Range
    Inherits GH_Component
    Implements IGH_InitCodeAware

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Range component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Range", "Range", "Create a range of numbers.", "Sets", "Sequence")
    End Sub

#End Region

#Region " InitCode Control "

    Public Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
      Me.AssignInitCodeToInputParameter(1, code)
    End Sub

#End Region

#Region " Parameters "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_IntervalParam("Domain", "D", "Domain of numeric range", New Interval(0.0R, 1.0R))
      pManager.Register_IntegerParam("Steps", "N", "Number of steps", 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_DoubleParam("Range", "R", "Range of numbers")
    End Sub

#End Region

#Region " Main Method "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim DM As GH_Interval = Nothing
      Dim count As GH_Integer = Nothing

      'Data collection
      If Not DA.GetData(0, DM) Then Return 'No domain -> exit
      If Not DA.GetData(1, count) Then Return 'No count -> exit

      'Data correctness
      If Not DM.IsValid Then Return 'Invalid domain -> exit
      ' Counts below 1 stop here with no output, which also keeps the division below from ever
      ' dividing by zero.
      If count.Value <= 0 Then Return 'Invalid count -> exit

      'Data processing
      Dim list_out As New List(Of GH_Number)
      ' The loop runs count + 1 times, from 0 to count inclusive: domain 2 to 4 with N = 4 gives
      ' 2, 2.5, 3, 3.5, 4.
      For i = 0 To count.Value
        ' VB's / operator divides as Double even for integer operands, so t steps through 0, 1/N,
        ' ..., 1 without truncation.
        Dim t As Double = i / count.Value
        ' ParameterAt maps t linearly from the domain start to its end, so a reversed domain such
        ' as 4 to 2 yields a descending list.
        Dim result As Double = DM.Value.ParameterAt(t)
        list_out.Add(New GH_Number(result))
      Next

      'Data return
      DA.SetDataList(0, list_out)
    End Sub

#End Region

#Region " Component Variables "

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary 'Basic arimetics come in the second tab please!
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Range
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{9445CA40-CC73-4861-A455-146308676855}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return MyBase.Description & " The numbers are spaced equally inside a numeric domain. Use this component if you need to create numbers between extremes. If you need control over the interval between successive numbers, you should be using the [Series] component."
      End Get
    End Property

#End Region

  End Class

End Namespace
