' Type hint that turns incoming data into an OpenNURBS OnPlane. GH_Convert tries the conversion in
' GH_Conversion.Both mode; a Nothing result fails the cast and leaves target untouched.
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_OnPlaneHint
  Implements IGH_TypeHint

  Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
    Get
      Return "OnPlane"
    End Get
  End Property
  Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
    Get
      Return New Guid("{271B12AD-E843-4248-8C41-4AD688B07FF3}")
    End Get
  End Property
  Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
    Dim pln As RMA.OpenNURBS.IOnPlane = GH_Convert.ToOnPlane(data, GH_Conversion.Both)
    If pln Is Nothing Then Return False
    ' A new plane is built from the interface, so the receiver gets its own instance.
    target = New RMA.OpenNURBS.OnPlane(pln)
    Return True
  End Function
End Class
End Namespace
