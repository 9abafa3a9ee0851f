' Base for components that take one number and return one number. It registers input x and output
' y, reads x in SolveInstance, passes it to the subclass's PerformOperation and writes the result.
' Each subclass must provide the formula, the icon and the GUID. Exposure hides these components
' unless a subclass overrides it.
Imports System

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace FunctionComponents
  Public MustInherit Class Component_AbstractFunction
    Inherits GH_Component

    Public Sub New(ByVal iName As String, ByVal iAbbreviation As String, ByVal iDescription As String, ByVal sCategory As String, ByVal sSubCategory As String)
      MyBase.New(iName, iAbbreviation, iDescription, sCategory, sSubCategory)
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_DoubleParam("Input", "x", "Input value")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_DoubleParam("Output", "y", "Output value")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
      Dim x As GH_Number = Nothing

      If (Not DA.GetData(0, x)) Then Return
      ' A missing or invalid input leaves the output empty for that item.
      If (Not x.IsValid) Then Return

      Dim std_Result As Double = PerformOperation(x.Value)
      ' A NaN result leaves the output empty, so a subclass signals an undefined value by
      ' returning NaN. Infinities are not filtered and are written as they are.
      If (Not Double.IsNaN(std_Result)) Then
        DA.SetData(0, New GH_Number(std_Result))
      End If
    End Sub

    Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <summary>
    ''' Receives the raw double from input x. The returned double goes to output y unless it is NaN.
    ''' </summary>
    Protected MustOverride Function PerformOperation(ByVal x As Double) As Double
    Protected MustOverride Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Public MustOverride Overrides ReadOnly Property ComponentGuid() As System.Guid

  End Class

End Namespace
