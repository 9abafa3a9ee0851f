' Lets the property grid show and edit the four vertex indices of a mesh face and reports whether
' the face is a quad or a triangle. MeshFace is a structure, so each setter copies MyCast.Value,
' changes one index and assigns the copy back. RefreshProperties.All makes the grid re-read Kind
' after an index edit.
Imports System
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Rhino.DocObjects
Imports GH_IO
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_MeshFace
    Inherits GH_Goo(Of MeshFace)

    Public Class GH_MeshFaceProxy
      Inherits GH_GooProxy(Of GH_MeshFace)
      Public Sub New()
        MyBase.New()
      End Sub

      <Description("Index of first corner"), Category("Indices")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property A As Integer
        Get
          Return MyCast.Value.A
        End Get
        Set(value As Integer)
          ' The face is copied, modified and written back; changing A from 0 to 7 on face (0, 1,
          ' 2, 3) stores (7, 1, 2, 3). Any integer is stored as given.
          Dim f As MeshFace = MyCast.Value
          f.A = value
          MyCast.Value = f
        End Set
      End Property

      <Description("Index of second corner"), Category("Indices")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property B As Integer
        Get
          Return MyCast.Value.B
        End Get
        Set(value As Integer)
          Dim f As MeshFace = MyCast.Value
          f.B = value
          MyCast.Value = f
        End Set
      End Property

      <Description("Index of third corner"), Category("Indices")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property C As Integer
        Get
          Return MyCast.Value.C
        End Get
        Set(value As Integer)
          Dim f As MeshFace = MyCast.Value
          f.C = value
          MyCast.Value = f
        End Set
      End Property

      <Description("Index of fourth corner"), Category("Indices")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public Property D As Integer
        Get
          Return MyCast.Value.D
        End Get
        Set(value As Integer)
          Dim f As MeshFace = MyCast.Value
          f.D = value
          MyCast.Value = f
        End Set
      End Property

      <Description("Index of fourth corner"), Category("Topology")> <RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
      Public ReadOnly Property Kind As String
        Get
          ' The result follows MeshFace.IsQuad, and a face counts as a triangle when its C and D
          ' indices are equal. For example, setting D to 2 on (0, 1, 2, 3) gives (0, 1, 2, 2), and
          ' Kind then reads "Triangle".
          If MyCast.Value.IsQuad Then Return "Quad"
          Return "Triangle"
        End Get
      End Property

    End Class
  End Class
End Namespace
