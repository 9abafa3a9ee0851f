' Computes N! for a non-negative integer input in two component classes that share a name,
' nickname and icon but handle output differently. The hidden class multiplies in a Long and turns
' any arithmetic exception into an overflow warning. The other class tries Int32 first and falls
' back to Double when that throws. It warns only when the Double product is infinite or throws.
' Negative or missing input produces nothing, and 0! is written as 1 before any multiplication.
Imports Rhino.Geometry

Namespace FunctionComponents

  Public Class Component_Factorial_OBSOLETE
    Inherits Grasshopper.Kernel.GH_Component

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Factorial component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Factorial", "Fac", "Returns the factorial of an integer.", "Math", "Operators")
    End Sub

#End Region

#Region " Parameters "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_IntegerParam("Number", "N", "Input integer")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_IntegerParam("Factorial", "F", "Factorial of {N}")
    End Sub

#End Region

#Region " Main Method "

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      Dim N As Integer = -1
      If Not DA.GetData(0, N) Then Return
      ' Negative input is dropped with neither output nor message.
      If N < 0 Then Return
      If N = 0 Then DA.SetData(0, 1) : Return

      'With long multiplication, we can handle up to a factorial 20! without any overflows
      Dim F As Long = N

      ' F starts at N and is multiplied by N-1 down to 1. 20! = 2432902008176640000 still fits a
      ' Long, but 21! does not. An exception here leaves the output empty and posts the warning.
      Try
        If F > 0 Then
          For i As Long = F - 1 To 1 Step -1
            F *= i
          Next
        Else
          For i As Long = F + 1 To -1 Step 1
            F *= i
          Next
        End If
      Catch ex As Exception
        Me.AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning, String.Format("Factorial resulted in mathematical overflow ({0}!)", N))
        Return
      End Try

      DA.SetData(0, F)
    End Sub

#End Region

#Region " Component Variables "

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return Grasshopper.Kernel.GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Factorial
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{80DA90E3-3EA9-4cfe-B7CC-2B6019F850E3}")
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' The output is registered as a generic parameter so it can carry a GH_Integer for small results
  ''' and a GH_Number for larger ones.
  ''' </summary>
  Public Class Component_Factorial
    Inherits Grasshopper.Kernel.GH_Component
    Implements Grasshopper.Kernel.IGH_InitCodeAware

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Factorial component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Factorial", "Fac", "Returns the factorial of an integer.", "Math", "Operators")
    End Sub

#End Region

#Region " InitCode Control "

    Public Sub SetInitCode(ByVal code As String) Implements Grasshopper.Kernel.IGH_InitCodeAware.SetInitCode
      Me.AssignInitCodeToInputParameter(0, code)
    End Sub

#End Region

#Region " Parameters "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_IntegerParam("Number", "N", "Input integer")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_GenericParam("Factorial", "F", "Factorial of {N}")
    End Sub

#End Region

#Region " Main Method "

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      Dim N As Integer = 0
      If Not DA.GetData(0, N) Then Return
      If N < 0 Then Return
      If N = 0 Then DA.SetData(0, 1) : Return

      'Try integer computation first
      Try
        ' Int32 holds up to 12! = 479001600, but 13! = 6227020800 exceeds Int32.MaxValue. An
        ' exception thrown here is swallowed, and control moves on to the Double attempt.
        Dim F As Integer = Int32Factorial(N)
        DA.SetData(0, New Grasshopper.Kernel.Types.GH_Integer(F))
        Return
      Catch ex As Exception
      End Try

      'Integer overflow, fall back to double computation
      Try
        Dim F As Double = DoubleFactorial(N)
        ' Double holds up to 170!, about 7.3e306. From 171! the product becomes infinity, and Exit
        ' Try skips to the warning instead of emitting it.
        If Double.IsInfinity(F) Then Exit Try
        DA.SetData(0, New Grasshopper.Kernel.Types.GH_Number(F))
        Return
      Catch ex As Exception
      End Try

      Me.AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning, String.Format("Factorial too big to be computed ({0}!)", N))
    End Sub

    ''' <summary>
    ''' The parameter itself is the accumulator: for F = 4 it becomes 4*3 = 12, then 24, and stays
    ''' 24 after the final multiply by 1.
    ''' </summary>
    Private Function Int32Factorial(ByVal F As Integer) As Integer
      If F > 0 Then
        For i As Integer = F - 1 To 1 Step -1
          F *= i
        Next
      Else
        For i As Integer = F + 1 To -1 Step 1
          F *= i
        Next
      End If
      Return F
    End Function

    ''' <summary>
    ''' This is the same descending product as Int32Factorial, but accumulated in a Double so values
    ''' past 12! survive, rounded to double precision.
    ''' </summary>
    Private Function DoubleFactorial(ByVal F As Integer) As Double
      Dim result As Double = F
      If F > 0 Then
        For i As Integer = F - 1 To 1 Step -1
          result *= i
        Next
      Else
        For i As Integer = F + 1 To -1 Step 1
          result *= i
        Next
      End If
      Return result
    End Function

#End Region

#Region " Component Variables "

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return Grasshopper.Kernel.GH_Exposure.secondary Or Grasshopper.Kernel.GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Factorial
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{A0A38131-C5FC-4984-B05D-34CF57F0C018}")
      End Get
    End Property

#End Region

  End Class

End Namespace
