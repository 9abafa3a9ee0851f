' Supplies gumball editing for Line parameters, creating one gumball for each non-null persistent
' line and positioning it from that line. Dragging a gumball rebuilds the GH_Line it wraps, so the
' edit lands directly in the persistent data.
Imports System.Collections.Generic
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Rhino.UI.Gumball

Namespace Grasshopper.Kernel.Parameters
  Friend Class Param_LineAttributes
    Inherits GH_FloatingGeometryParamAttributes(Of GH_Line)

    ''' <summary>
    ''' Initializes a new instance of the Param_LineAttributes class.
    ''' </summary>
    Public Sub New(param As Param_Line)
      MyBase.New(param)
    End Sub

    ''' <summary>
    ''' Yields nothing when the owner is not a Param_Line.
    ''' </summary>
    Protected Overrides Iterator Function GetGumballItems() As IEnumerable(Of ItemGumball)
      Dim param = TryCast(Me.Owner, Param_Line)
      If param IsNot Nothing Then
        For Each ghByValue In param.PersistentData.NonNulls
          Dim ghLine As GH_Line = ghByValue
          Dim gumball As GumballObject = New GumballObject()
          gumball.SetFromLine(ghLine.Value)
          Yield New Param_LineAttributes.LineGumball(ghLine, gumball)
        Next
      End If
    End Function

    Protected Class LineGumball
      Inherits ItemGumball

      ''' <summary>
      ''' All line gumballs share these settings, which allow only X scaling, Y and Z rotation and
      ''' XY translation.
      ''' </summary>
      Shared Sub New()
        Param_LineAttributes.LineGumball.Settings = New GumballAppearanceSettings() With {
                    .MenuEnabled = False,
                    .RotateXEnabled = False,
                    .RotateYEnabled = True,
                    .RotateZEnabled = True,
                    .ScaleXEnabled = True,
                    .ScaleYEnabled = False,
                    .ScaleZEnabled = False,
                    .TranslateXYEnabled = True,
                    .TranslateYZEnabled = False,
                    .TranslateZXEnabled = False,
                    .RelocateEnabled = False,
                    .Radius = 50
                }
      End Sub

      Public Sub New(value As GH_Line, gumball As GumballObject)
        MyBase.New(value, gumball, Param_LineAttributes.LineGumball.Settings)
      End Sub

      Public Overrides Function OnMouseMove(a As Rhino.UI.MouseCallbackEventArgs) As Boolean
        Dim p = Me.Conduit.Gumball.Frame.Plane
        Dim d As Double = Me.Conduit.Gumball.Frame.ScaleGripDistance.X
        ' The line is rebuilt symmetrically about the gumball plane's origin along its X axis,
        ' with half-length equal to the X scale grip distance; e.g. a distance of 5 gives a line
        ' of length 10.
        Me.Value.Value = New Line(p.PointAt(-d, 0), p.PointAt(d, 0))
        Return True
      End Function
    End Class
  End Class
End Namespace
