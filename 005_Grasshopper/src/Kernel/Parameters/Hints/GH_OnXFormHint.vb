' Type hint for OpenNURBS transforms. Unlike the other hints it does no GH_Convert conversion:
' only data that already implements IOnXform is accepted, and it is copied into a new OnXform.
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_OnXFormHint
  Implements IGH_TypeHint

  Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
    Get
      Return "OnXForm"
    End Get
  End Property
  Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
    Get
      Return New Guid("{DF2390F2-9B16-4ae2-8B7E-16D38EEC3716}")
    End Get
  End Property
  Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
    ' Nothing, and any data that is not a transform, fails the cast with target left untouched.
    If data Is Nothing Then Return False
    If TypeOf (data) Is RMA.OpenNURBS.IOnXform Then
      Dim xf As RMA.OpenNURBS.IOnXform = CType(data, RMA.OpenNURBS.IOnXform)
      target = New RMA.OpenNURBS.OnXform(xf)
      Return True
    End If
    Return False
  End Function
End Class
End Namespace
