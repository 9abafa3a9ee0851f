' Builds a Fibonacci-style series from two numeric seeds and a count, where each new value is the
' sum of the previous two. SolveInstance reads and validates the seeds and the count. It posts a
' remark for a negative count and returns silently for zero. Otherwise it writes both seeds
' followed by count generated sums. Init code entered on placement is assigned to the Number
' input.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports System.Collections.Generic

Namespace SetComponents.SequenceLists

  Public Class Component_Fibonacci
    Inherits GH_Component
    Implements IGH_InitCodeAware

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Fibonacci component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Fibonacci", "Fib", "Creates a Fibonacci sequence.", "Sets", "Sequence")
    End Sub

#End Region

#Region " InitCode Control "

    Public Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
      ' Index 2 is the Number input; indices 0 and 1 are the seeds.
      Me.AssignInitCodeToInputParameter(2, code)
    End Sub

#End Region

#Region " Parameters "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_DoubleParam("Seed A", "A", "First seed number of the sequence", 0.0R)
      ' The seeds are Doubles, so seeds 0.5 and 1.5 continue as 2, 3.5, 5.5 and so on.
      pManager.Register_DoubleParam("Seed B", "B", "Second seed number of the sequence", 1.0R)
      pManager.Register_IntegerParam("Number", "N", "Number of values in the sequence", 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_DoubleParam("Series", "S", "First N numbers in this Fibonacci sequence")
    End Sub

#End Region

#Region " Main Method "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      'Temp declaration
      Dim a As GH_Number = Nothing
      Dim b As GH_Number = Nothing
      Dim count As GH_Integer = Nothing

      'Data collection
      If Not DA.GetData(0, a) Then Return 'No seed A -> abort
      If Not DA.GetData(1, b) Then Return 'No seed B -> abort
      If Not DA.GetData(2, count) Then Return 'No count -> abort

      'Data conditioning
      If Not a.IsValid Then Return 'Invalid seed A -> abort
      If Not b.IsValid Then Return 'Invalid seed B -> abort
      If Not count.IsValid Then Return 'Invalid count -> abort
      ' A negative count gets a visible remark, while zero just returns with no output and no
      ' message.
      If count.Value < 0 Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Sequence cannot have a negative length.")
        Return 'Invalid count -> abort
      ElseIf count.Value = 0 Then
        Return 'Empty data call -> abort
      End If

      'Declaration
      Dim n As Double = a.Value
      Dim m As Double = b.Value
      Dim list_out As New List(Of GH_Number)
      list_out.Add(New GH_Number(n))
      ' Both seeds are emitted before the loop, so the output holds count + 2 values in total.
      list_out.Add(New GH_Number(m))

      'Algorithm
      For i = 1 To count.Value
        ' This two-line update needs no temporary: m becomes the sum, then n = m - n recovers the
        ' old m. With seeds 0 and 1 and N = 3, m goes 1, 2, 3 while n goes 1, 1, 2, giving 0, 1,
        ' 1, 2, 3.
        m += n
        n = m - n
        list_out.Add(New GH_Number(m))
      Next

      'Get return
      DA.SetDataList(0, list_out)
    End Sub

#End Region

#Region " Component General "

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Fibonacci
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{FE99F302-3D0D-4389-8494-BD53F7935A02}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return MyBase.Description & " A <A href=""http://en.wikipedia.org/wiki/Fibonacci_number"" title=""Fibonacci on Wikipedia"" target=""_blank"">Fibonacci sequence</A> is a series of numbers where each value is the sum of the previous two. Since the first two values do not have sufficient predecessors, they are set manually. The default series uses either {0, 1} or {1, 1} as the Seed values."
      End Get
    End Property

#End Region

  End Class

End Namespace
