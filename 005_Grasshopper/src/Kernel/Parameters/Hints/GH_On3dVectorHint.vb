' Type hint that turns incoming data into an OpenNURBS On3dVector. GH_Convert tries the conversion
' in GH_Conversion.Both mode; a Nothing result fails the cast and leaves target untouched.
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_On3dVectorHint
  Implements IGH_TypeHint

  Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
    Get
      Return "On3dVector"
    End Get
  End Property
  Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
    Get
      Return New Guid("{98AFCB7B-4CE7-4a96-82BA-BB48F607D09C}")
    End Get
  End Property
  Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
    Dim vec As RMA.OpenNURBS.IOn3dVector = GH_Convert.ToOn3dVector(data, GH_Conversion.Both)
    If vec Is Nothing Then Return False
    ' A new vector object is built from the interface, so the receiver gets its own instance.
    target = New RMA.OpenNURBS.On3dVector(vec)
    Return True
  End Function
End Class
End Namespace
