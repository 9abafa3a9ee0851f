' Type hint that turns incoming data into an OpenNURBS OnCircle. GH_Convert tries the conversion
' in GH_Conversion.Both mode; a Nothing result fails the cast, and a success yields a new
' OnCircle.
Imports RMA.OpenNURBS
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_OnCircleHint
  Implements IGH_TypeHint

  Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
    Get
      Return "OnCircle"
    End Get
  End Property
  Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
    Get
      Return New Guid("{7E623E5C-E348-4105-974F-F094E915F31B}")
    End Get
  End Property
  Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
    Dim crv As IOnCircle = GH_Convert.ToOnCircle(data, GH_Conversion.Both)
    If crv Is Nothing Then Return False
    ' Built from the converted circle, so target is a separate object.
    target = New OnCircle(crv)
    Return True
  End Function
End Class
End Namespace
