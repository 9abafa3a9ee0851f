Imports System

Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components

  Public Class GH_ShiftDataPathComponent
    Inherits GH_Component
    ''' <summary>
    ''' Initializes a new instance of the GH_ShiftDataPathComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Shift Paths", "PShift", "Shift the indices in all data tree paths", "Sets", "Tree")
    End Sub

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ShiftDataPaths_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{2D61F4E0-47C5-41d6-A41D-6AFA96EE63AF}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data to modify", GH_ParamAccess.tree)
      pManager.AddIntegerParameter("Offset", "O", "Offset to apply to each branch", GH_ParamAccess.item, -1)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Shifted data", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">
    '''   The DA object can be used to retrieve data from input parameters and
    '''   to store data in output parameters.
    ''' </param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim data As GH_Structure(Of IGH_Goo) = Nothing
      Dim offset As Integer = 0

      ' Nothing is output when either input cannot be collected.
      If Not DA.GetDataTree(0, data) OrElse Not DA.GetData(1, offset) Then Return

      Dim output As New GH_Structure(Of IGH_Goo)
      For i = 0 To data.PathCount - 1
        Dim path = data.Path(i)         'Branch path
        Dim branch = data.Branches(i)   'Branch contents

        'Perform branch shifting on 'path'
        If offset <> 0 Then

          ' A negative offset removes indices from the end and a positive one from the start,
          ' |offset| times. Example: {1;2;3} becomes {1;2} with -1 and {2;3} with 1. An offset of
          ' 0 leaves every path unchanged.
          For j = 1 To Math.Abs(offset)
            If offset < 0 Then
              'For each offset point, cull the last element
              path = path.CullElement()
            Else
              'For each offset point, cull the first element
              path = path.CullFirstElement()
            End If
          Next

          'Ensure that path still contains at least one element
          If path.Length = 0 Then
            ' The branch is dropped, an error is reported, and the remaining branches are still
            ' processed.
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Path {0} was shifted out of existence", data.Path(i)))
            Continue For
          End If
        End If

        ' Shifted paths can coincide. Example: {0;1} and {1;1} both become {1} with offset 1.
        ' AppendRange then adds their contents to the same branch in input order.
        output.AppendRange(branch, path)
      Next

      DA.SetDataTree(0, output)
    End Sub
  End Class
End Namespace
