' Exposes a Grasshopper component that splits one vector into its X, Y and Z numbers. Grasshopper
' calls the two Register methods to create one vector input and three number outputs, then calls
' SolveInstance for each incoming item. SolveInstance writes outputs by index, so the output
' indices must match the order in which the outputs were registered.
Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper
Imports Grasshopper.Kernel

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.Collections

Namespace VectorComponents.VectorComponents
Public Class Component_DecomposeVector
Inherits GH_Component

  '---------------------------------------------------------------------------------------------------------------------------------------------------------------
  ' initializer

  Public Sub New()
    ' The arguments are the display name, nickname, description, tab category and subcategory
    ' under which the component appears.
    MyBase.New("Decompose", "vComp", "Decompose a vector into its component parts.", "Vector", "Vector")
  End Sub

  '---------------------------------------------------------------------------------------------------------------------------------------------------------------
  ' RegisterInputParams()

  Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
    ' Item access makes Grasshopper call SolveInstance once per vector, so a list of vectors
    ' yields matching lists of X, Y and Z values.
    pManager.AddVectorParameter("Vector", "V", "Input vector", GH_ParamAccess.item)
  End Sub

  '---------------------------------------------------------------------------------------------------------------------------------------------------------------
  ' RegisterOutputParams(pManager As GH_OutputParamManager)

  Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
    ' Registration order fixes indices 0, 1 and 2, which SolveInstance uses. When a vector is
    ' missing or invalid, SolveInstance returns before writing, so that item gets no values.
    pManager.AddNumberParameter("X component", "X", "Vector {x} component", GH_ParamAccess.item)
    pManager.AddNumberParameter("Y component", "Y", "Vector {y} component", GH_ParamAccess.item)
    pManager.AddNumberParameter("Z component", "Z", "Vector {z} component", GH_ParamAccess.item)
  End Sub

  '---------------------------------------------------------------------------------------------------------------------------------------------------------------
  ' SolveInstance(ByVal DA As IGH_DataAccess)

  Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

    ' collect data
    Dim V As Vector3d = Vector3d.Unset : If Not DA.GetData(Of Vector3d)(0, V) Then Return

    ' abort on invalid inputs
    If Not V.IsValid Then Return

    ' compute
    DA.SetData(0, V.X)
    DA.SetData(1, V.Y)
    DA.SetData(2, V.Z)

  End Sub

  '---------------------------------------------------------------------------------------------------------------------------------------------------------------
  ' properties

  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      ' Primary exposure places the component in the first group of its subcategory panel.
      Return GH_Exposure.primary
    End Get
  End Property
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Default_24x24_VectorComponents
    End Get
  End Property
  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      ' Grasshopper uses this fixed identifier to match saved definitions to this component, so
      ' changing it stops existing files from finding it.
      Return New Guid("{A50FCD4A-CF42-4c3f-8616-022761E6CC93}")
    End Get
  End Property

End Class
End Namespace
