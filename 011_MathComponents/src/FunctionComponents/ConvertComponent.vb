' Two Grasshopper components convert a single angle value between radians and degrees in the Math
' > Trig group. Each registers one number input and one number output. SolveInstance reads input
' 0, converts it with RhinoCommon's RhinoMath helper and writes output 0. Both also accept an init
' code, which is passed to their only input.
Imports Grasshopper.Kernel

Namespace FunctionComponents
  ''' <summary>
  ''' Convert radians to degrees.
  ''' </summary>
  Public Class FuncToDegrees
    Inherits GH_Component
    Implements IGH_InitCodeAware

#Region "constructors/destructors"

    ''' <summary>
    ''' Name, nickname, description, then the Math tab and Trig panel where the component is listed.
    ''' </summary>
    Public Sub New()
      MyBase.New("Degrees", "Deg", "Convert an angle specified in radians to degrees", "Math", "Trig")
    End Sub

    ''' <summary>
    ''' The init code string is handed to input 0, the only input, so text supplied when the
    ''' component is placed becomes the angle to convert.
    ''' </summary>
    Public Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
      Me.AssignInitCodeToInputParameter(0, code)
    End Sub

#End Region

#Region "Access"

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ToDegrees
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Grasshopper identifies the component by this ID in saved documents, so it must stay
        ' fixed and differ from every other component's.
        Return New Guid("{0D77C51E-584F-44e8-AED2-C2DDF4803888}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property

#End Region

#Region "Input and output"

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_DoubleParam("Radians", "R", "Angle in radians")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_DoubleParam("Degrees", "D", "Angle in degrees")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      Dim P As Double
      ' GetData returns False when input 0 holds no usable value; returning then leaves output 0
      ' unset for this solution.
      If Not DA.GetData(0, P) Then Return
      ' Example: P = π gives 180, and P = -π/2 gives -90.
      Dim R As Double = Rhino.RhinoMath.ToDegrees(P)
      DA.SetData(0, R)
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Convert degrees to radians.
  ''' </summary>
  Public Class FuncToRadians
    Inherits GH_Component
    Implements IGH_InitCodeAware

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("Radians", "Rad", "Convert an angle specified in degrees to radians", "Math", "Trig")
    End Sub

    Public Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
      Me.AssignInitCodeToInputParameter(0, code)
    End Sub

#End Region

#Region "Access"

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ToRadians
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Like the degrees converter, this ID must stay constant for saved documents to find the
        ' component.
        Return New Guid("{A4CD2751-414D-42ec-8916-476EBF62D7FE}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property

#End Region

#Region "Input and output"

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_DoubleParam("Degrees", "D", "Angle in degrees")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_DoubleParam("Radians", "R", "Angle in radians")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      Dim P As Double
      ' Same early return as the degrees converter: no input value means no output value.
      If Not DA.GetData(0, P) Then Return
      ' Example: P = 180 gives π (about 3.14159), and P = 45 gives about 0.7854.
      Dim R As Double = Rhino.RhinoMath.ToRadians(P)
      DA.SetData(0, R)
    End Sub

#End Region

  End Class

End Namespace
