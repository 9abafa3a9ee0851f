Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Namespace OperatorComponents
  ''' <summary>
  ''' Takes one double and turns it into three Int32 values, each found by a different rounding
  ''' rule; for a whole number such as 4.0, all three outputs are 4.
  ''' </summary>
  Public Class Function_Round
    Inherits GH_Component

    Public Sub New()
      ' The arguments are the name, the nickname, the description, and then the category "Math"
      ' and subcategory "Util", under which the component is listed.
      MyBase.New("Round", "Round", "Round a floating point value.", "Math", "Util")
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Round
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' This fixed GUID identifies the component type, so it must stay unchanged for saved
        ' documents to keep finding it.
        Return New Guid("{A50C4A3B-0177-4c91-8556-DB95DE6C56C8}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      ' Registered first, so this input is index 0, which GetData(0, x) reads.
      pManager.Register_DoubleParam("Number", "x", "Number to round")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      ' The registration order sets output indices 0, 1 and 2, which SetData uses in
      ' SolveInstance.
      pManager.Register_IntegerParam("Nearest", "N", "Integer nearest to x")
      pManager.Register_IntegerParam("Floor", "F", "First integer smaller than or equal to x")
      pManager.Register_IntegerParam("Ceiling", "C", "First integer larger than or equal to x")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      Dim x As Double = 0.0

      ' With no input, the method returns before any SetData call, so all three outputs stay empty
      ' and the initial 0.0 is never used.
      If Not DA.GetData(0, x) Then Return

      ' AwayFromZero sends halves outward, so 2.5 gives 3 and -2.5 gives -3. Default rounding
      ' would give 2 and -2.
      DA.SetData(0, Convert.ToInt32(Math.Round(x, MidpointRounding.AwayFromZero)))
      ' Floor and Ceiling differ for negatives: -2.3 gives -3 and -2. x must lie within the Int32
      ' range, or Convert.ToInt32 throws OverflowException.
      DA.SetData(1, Convert.ToInt32(Math.Floor(x)))
      ' For 2.3, Ceiling gives 3 while Floor gives 2.
      DA.SetData(2, Convert.ToInt32(Math.Ceiling(x)))
    End Sub
  End Class
End Namespace
