Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' What a component sees of its inputs and outputs while it solves one iteration.
  ''' </summary>
  Public Interface IGH_DataAccess
    ''' <summary>Number of the current iteration, 0 for the first call of a solution.</summary>
    ReadOnly Property Iteration As Integer

    ''' <summary>Gets whether output index has received data during this iteration.</summary>
    ReadOnly Property Assignment(ByVal index As Integer) As Boolean

    ''' <summary>Stops placeholders being written for outputs that get no data in this iteration.</summary>
    Sub DisableGapLogic()
    Sub DisableGapLogic(ByVal index As Integer)
    '''<summary>Path that output index writes to in this iteration.</summary>
    Function ParameterTargetPath(ByVal index As Integer) As GH_Path
    '''<summary>Item index that output index writes to in this iteration.</summary>
    Function ParameterTargetIndex(ByVal index As Integer) As Integer

    Function GetData(Of T)(ByVal name As String, ByRef destination As T) As Boolean
    Function GetData(Of T)(ByVal index As Integer, ByRef destination As T) As Boolean
    Function GetDataList(Of T)(ByVal name As String, ByVal list As List(Of T)) As Boolean
    Function GetDataList(Of T)(ByVal index As Integer, ByVal list As List(Of T)) As Boolean
    Function GetDataTree(Of T As IGH_Goo)(ByVal name As String, <System.Runtime.InteropServices.Out()> ByRef tree As GH_Structure(Of T)) As Boolean
    Function GetDataTree(Of T As IGH_Goo)(ByVal index As Integer, <System.Runtime.InteropServices.Out()> ByRef tree As GH_Structure(Of T)) As Boolean

    Function SetData(ByVal paramName As String, ByVal data As Object) As Boolean
    Function SetData(ByVal paramIndex As Integer, ByVal data As Object) As Boolean
    Function SetData(ByVal paramIndex As Integer, ByVal data As Object, ByVal itemIndexOverride As Integer) As Boolean
    Function SetDataList(ByVal paramName As String, ByVal data As IEnumerable) As Boolean
    Function SetDataList(ByVal paramIndex As Integer, ByVal data As IEnumerable) As Boolean
    Function SetDataList(ByVal paramIndex As Integer, ByVal data As IEnumerable, ByVal childIndexOverride As Integer) As Boolean
    Function SetDataTree(ByVal paramIndex As Integer, ByVal tree As IGH_DataTree) As Boolean
    Function SetDataTree(ByVal paramIndex As Integer, ByVal tree As IGH_Structure) As Boolean
    Function BlitData(Of Q As IGH_Goo)(ByVal paramIndex As Integer, ByVal source As GH_Structure(Of Q), ByVal overwrite As Boolean) As Boolean
  End Interface
End Namespace
