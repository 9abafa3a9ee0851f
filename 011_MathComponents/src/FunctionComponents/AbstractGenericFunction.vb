Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports MathComponents.OperatorComponents

Namespace FunctionComponents

  ''' <summary>
  ''' Base for the one-input functions. SolveInstance reads x, turns text into a value, then sends
  ''' it by type to one of the overridable methods below. Each default method reports the type as
  ''' unsupported and returns Nothing, so a subclass supports only the types it overrides.
  ''' </summary>
  Public MustInherit Class AbstractGenericFunction
    Inherits GH_Component

    ''' <summary>
    ''' The five strings pass to GH_Component unchanged, so each subclass sets its own name,
    ''' nickname, description, category and subcategory.
    ''' </summary>
    Protected Sub New(ByVal name As String, ByVal abbreviation As String, ByVal description As String, ByVal category As String, ByVal subcategory As String)
      MyBase.New(name, abbreviation, description, category, subcategory)
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      ' The input is generic, so any data type reaches SolveInstance; the quick-cast type then
      ' picks the method, and unusable types end in an error message.
      pManager.Register_GenericParam("Value", "x", "Input value")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      ' The output is generic because the methods return Object, which may hold a Double, Complex,
      ' Point3d, Vector3d or Interval depending on the subclass and the input.
      pManager.Register_GenericParam("Result", "y", "Output value")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim x As IGH_QuickCast = Nothing
      ' If no item can be read, the solve stops without setting the output or adding a message.
      If Not DA.GetData(0, x) Then Exit Sub

      ' Text is replaced by the quick-cast value that StringToQC returns, so it then takes the
      ' same type branches below as a value that arrived directly.
      If x.QC_Type = GH_QuickCastType.text Then
        x = AbstractGenericOperator.StringToQC(x.QC_Text)
        If x Is Nothing Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "String could not be evaluated as an expression")
          Exit Sub
        End If
      End If

      ' Booleans share the integer method, as they do in the operators.
      Select Case x.QC_Type
        Case GH_QuickCastType.bool, GH_QuickCastType.int : DA.SetData(0, Func_Int(x.QC_Int))
        Case GH_QuickCastType.num : DA.SetData(0, Func_Num(x.QC_Num))
        Case GH_QuickCastType.complex : DA.SetData(0, Func_Cpx(x.QC_Complex))
        Case GH_QuickCastType.pt : DA.SetData(0, Func_Pt(x.QC_Pt))
        Case GH_QuickCastType.vec : DA.SetData(0, Func_Vec(x.QC_Vec))
        Case GH_QuickCastType.interval : DA.SetData(0, Func_Dom(x.QC_Interval))
        ' Any other quick-cast type gets this error and no output is set.
        Case Else : AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for " + x.QC_Type.ToString())
      End Select
    End Sub

    ' Methods to be overridden
    Protected Overridable Function Func_Int(ByVal x As Integer) As Object
      ' A subclass that doesn't override a method falls back to these messages, which use Name;
      ' FuncSecant has no Func_Pt, so a point input there gives "Secant isn't defined for Points".
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for Integers")
      Return Nothing
    End Function
    Protected Overridable Function Func_Num(ByVal x As Double) As Object
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for Numbers")
      Return Nothing
    End Function
    Protected Overridable Function Func_Cpx(ByVal x As Complex) As Object
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for Complex Numbers")
      Return Nothing
    End Function
    Protected Overridable Function Func_Pt(ByVal p As Point3d) As Object
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for Points")
      Return Nothing
    End Function
    Protected Overridable Function Func_Vec(ByVal p As Vector3d) As Object
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for Vectors")
      Return Nothing
    End Function
    Protected Overridable Function Func_Dom(ByVal x As Interval) As Object
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for Domains")
      Return Nothing
    End Function

  End Class

End Namespace
