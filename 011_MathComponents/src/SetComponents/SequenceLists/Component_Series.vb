' Outputs Count numbers that begin at Start and change by Step each time, rather than spreading
' values over a fixed domain. SolveInstance reads and validates the three inputs and posts a
' remark for a negative count. It returns quietly for zero. Otherwise it builds the list by
' repeated addition. Init code entered on placement is assigned to the Count input at index 2.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports System.Collections.Generic

Namespace SetComponents.SequenceLists

  Public Class Component_Series
    Inherits GH_Component
    Implements IGH_InitCodeAware

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Series component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Series", "Series", "Create a series of numbers.", "Sets", "Sequence")
    End Sub

#End Region

#Region " InitCode Control "

    Public Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
      Me.AssignInitCodeToInputParameter(2, code)
    End Sub

#End Region

#Region " Parameters "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_DoubleParam("Start", "S", "First number in the series", 0.0R)
      ' A zero or negative step is accepted, giving a constant or descending series.
      pManager.Register_DoubleParam("Step", "N", "Step size for each successive number", 1.0R)
      pManager.Register_IntegerParam("Count", "C", "Number of values in the series", 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_DoubleParam("Series", "S", "Series of numbers")
    End Sub

#End Region

#Region " Main Method "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim start As GH_Number = Nothing
      Dim delta As GH_Number = Nothing
      Dim count As GH_Integer = Nothing

      'Data collection
      If Not DA.GetData(0, start) Then Return 'No start -> exit
      If Not DA.GetData(1, delta) Then Return 'No step -> exit
      If Not DA.GetData(2, count) Then Return 'No count -> exit

      'Data correctness
      If Not start.IsValid Then Return 'Invalid start -> exit
      If Not delta.IsValid Then Return 'Invalid delta -> exit
      ' A negative count is reported as a remark, while zero is treated as a valid empty request
      ' and returns silently.
      If count.Value < 0 Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Series with negative count ignored.")
        Return 'Invalid count -> exit
      End If
      If count.Value = 0 Then
        'Nothing to compute, no remark needed
        Return 'Nothing to compute -> exit
      End If

      'Data processing
      Dim list_out As New List(Of GH_Number)
      Dim result As Double = start.Value
      For i = 1 To count.Value
        ' The current value is added before stepping, so the first item is Start itself: Start 2,
        ' Step 0.5 and Count 4 give 2, 2.5, 3, 3.5.
        list_out.Add(New GH_Number(result))
        ' Values come from a running sum, so rounding accumulates. With Step 0.1, later items may
        ' differ slightly from Start + k * 0.1.
        result += delta.Value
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
        Return My.Resources.Default_24x24_Series
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{E64C5FB1-845C-4ab1-8911-5F338516BA67}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return MyBase.Description & " The numbers are spaced according to the {Step} value. If you need to distribute numbers inside a fixed numeric range, consider using the [Range] component instead."
      End Get
    End Property

#End Region

  End Class

End Namespace
