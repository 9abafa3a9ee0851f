' Type hint that turns incoming data into an OpenNURBS On3dPoint. GH_Convert tries the conversion
' in GH_Conversion.Both mode; a Nothing result fails the cast, and a success yields a new
' On3dPoint built from the converted point.
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_On3dPointHint
  Implements IGH_TypeHint

  Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
    Get
      Return "On3dPoint"
    End Get
  End Property
  Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
    Get
      Return New Guid("{39471161-4C52-4971-B4C2-01722A57FF52}")
    End Get
  End Property
  Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
    Dim pt As RMA.OpenNURBS.IOn3dPoint = GH_Convert.ToOn3dPoint(data, GH_Conversion.Both)
    If pt Is Nothing Then Return False
    ' A new point object is built here, so the receiver does not share the converter's instance.
    target = New RMA.OpenNURBS.On3dPoint(pt)
    Return True
  End Function
End Class
End Namespace
