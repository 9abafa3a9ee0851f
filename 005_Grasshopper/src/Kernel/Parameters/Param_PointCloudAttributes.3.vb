' Supplies floating attributes for a point cloud parameter, with the same members as the plane and
' point attributes. GumballCount is always 0, HideAllGumballs and ShowAllGumballs have empty
' bodies, Selected passes straight through to the base, and the nested mouse callback forwards
' each event unchanged.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  Friend Class Param_PointCloudAttributes
    Inherits GH_FloatingParamAttributes

    Public Sub New(owner As IGH_Param)
      MyBase.New(owner)
    End Sub

    ''' <summary>
    ''' Down, move and up events go to the base MouseCallback with no handling added.
    ''' </summary>
    Private Class MouseHandler
      Inherits Rhino.UI.MouseCallback

      Protected Overrides Sub OnMouseDown(e As Rhino.UI.MouseCallbackEventArgs)
        MyBase.OnMouseDown(e)
      End Sub

      Protected Overrides Sub OnMouseMove(e As Rhino.UI.MouseCallbackEventArgs)
        MyBase.OnMouseMove(e)
      End Sub

      Protected Overrides Sub OnMouseUp(e As Rhino.UI.MouseCallbackEventArgs)
        MyBase.OnMouseUp(e)
      End Sub

    End Class

    Public Overrides Property Selected As Boolean
      Get
        Return MyBase.Selected
      End Get
      Set(value As Boolean)
        MyBase.Selected = value
      End Set
    End Property

    ''' <summary>
    ''' Fixed at 0, so any test of GumballCount = 0 is always true for these attributes.
    ''' </summary>
    Public ReadOnly Property GumballCount As Integer
      Get
        Return 0
      End Get
    End Property
    Public Sub HideAllGumballs()
    End Sub
    Public Sub ShowAllGumballs()
    End Sub
  End Class
End Namespace
