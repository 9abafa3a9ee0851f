' Supplies canvas attributes for the Point parameter, offering a gumball for each non-null
' persistent point. The gumball holds the GH_Point item itself, and a mouse move writes the
' gumball frame's origin back as the point's value while clearing its reference ID.
Imports System
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Rhino.Geometry


Namespace Grasshopper.Kernel.Parameters
  Friend Class Param_PointAttributes
    Inherits GH_FloatingGeometryParamAttributes(Of GH_Point)

    Public Sub New(param As Param_Point)
      MyBase.New(param)
    End Sub

    'Gumball enumerator
    Protected Overrides Iterator Function GetGumballItems() As IEnumerable(Of ItemGumball)
      Dim param As Param_Point = TryCast(Owner, Param_Point)
      ' When the owner is not a Param_Point, the iterator yields no gumballs.
      If param Is Nothing Then Exit Function

      For Each item In param.PersistentData.NonNulls
        ' A point has no orientation of its own, so the gumball frame is a world-aligned plane
        ' centred on the point.
        Dim newplane As New Plane(item.Value, Vector3d.XAxis, Vector3d.YAxis)
        Dim x As New Rhino.UI.Gumball.GumballObject
        x.SetFromPlane(newplane)
        Yield New PointGumball(item, x)
      Next
    End Function

    ''' <summary>
    ''' A basic implementation for a point gumball.
    ''' </summary>
    Protected Class PointGumball
      Inherits ItemGumball

      Shared Sub New()
        Settings = New Rhino.UI.Gumball.GumballAppearanceSettings With
          {
            .MenuEnabled = False,
            .RotateXEnabled = False,
            .RotateYEnabled = False,
            .RotateZEnabled = False,
            .ScaleXEnabled = False,
            .ScaleYEnabled = False,
            .ScaleZEnabled = False,
            .TranslateXYEnabled = False,
            .TranslateYZEnabled = False,
            .TranslateZXEnabled = False,
            .RelocateEnabled = False,
            .Radius = 50
          }
      End Sub

      Public Sub New(value As GH_Point, gumball As Rhino.UI.Gumball.GumballObject)
        MyBase.New(value, gumball, Settings)
      End Sub

      Public Overrides Function OnMouseMove(e As Rhino.UI.MouseCallbackEventArgs) As Boolean
        Value.ReferenceID = Nothing
        Dim gumballPlane = Conduit.Gumball.Frame.Plane
        ' Only the frame origin is kept; any rotation of the frame is discarded.
        Value.Value = gumballPlane.Origin

        Return True
      End Function
    End Class
  End Class


End Namespace
