' Removes a given number of randomly chosen items from a list, using a seed so that a given seed
' repeats its choice of items. SolveInstance reads the list, the removal count and the seed, and
' rejects a negative count. It then removes one random index at a time from the shrinking list and
' writes what remains to the single output.
Imports System
Imports Grasshopper
Imports Grasshopper.Kernel
Imports System.Collections.Generic

Namespace ArrayComponents
  Public Class Component_RandomReduce
    Inherits Grasshopper.Kernel.GH_Component
    Implements IGH_InitCodeAware

    Public Sub New()
      MyBase.New("Random Reduce", "Reduce", "Randomly remove N items from a list", "Sets", "Sequence")
    End Sub

    ''' <summary>
    ''' Init code typed for this component goes to input index 1, which is the Reduction count.
    ''' </summary>
    Public Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
      AssignInitCodeToInputParameter(1, code)
    End Sub

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_RandomReduce
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{455925FD-23FF-4e57-A0E7-913A4165E659}")
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_GenericParam("List", "L", "List to reduce", GH_ParamAccess.list)
      pManager.Register_IntegerParam("Reduction", "R", "Number of items to remove")
      ' Seed defaults to 1, so the removal pattern repeats until a different seed is wired in.
      pManager.Register_IntegerParam("Seed", "S", "Random Generator Seed value", 1)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_GenericParam("List", "L", "Reduced list")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      Dim reduce As Integer
      Dim ls As New List(Of Types.IGH_Goo)

      'Inputs
      If Not DA.GetDataList(0, ls) Then Return
      If Not DA.GetData(1, reduce) Then Return
      Dim seed As Integer
      If Not DA.GetData(2, seed) Then Return

      ' A negative count raises an error and produces no output.
      If reduce < 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Reduction number cannot be negative")
        Return
      End If

      'No reduction, return inputs
      If reduce >= ls.Count Then Return
      If reduce = 0 Then
        DA.SetDataList(0, ls)
        Return
      End If

      Dim rg As New Random(seed)
      Dim r As Integer

      ' Each pass draws from the current count, so the index stays in range as the list shrinks.
      ' With 5 items and R = 2, the first draw falls in 0..4 and the second in 0..3.
      For i As Integer = 1 To reduce
        r = rg.Next(ls.Count)
        ls.RemoveAt(r)
      Next

      DA.SetDataList(0, ls)
    End Sub

  End Class
End Namespace
