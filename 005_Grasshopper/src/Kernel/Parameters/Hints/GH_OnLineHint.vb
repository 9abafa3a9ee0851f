' Type hint that turns incoming data into an OpenNURBS OnLine. GH_Convert tries the conversion in
' GH_Conversion.Both mode; a Nothing result fails the cast, and a success yields a new OnLine.
Imports RMA.OpenNURBS
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_OnLineHint
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName As String Implements IGH_TypeHint.TypeName
        Get
            Return "OnLine"
        End Get
    End Property
    Public ReadOnly Property HintID As System.Guid Implements IGH_TypeHint.HintID
        Get
            Return New Guid("{E6BFD14E-2096-43a2-BD40-78C493394544}")
        End Get
    End Property

    Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
        Dim crv As IOnLine = GH_Convert.ToOnLine(data, GH_Conversion.Both)
        If crv Is Nothing Then Return False
        ' Built from the converted line, so target is a separate object from what the converter
        ' returned.
        target = New OnLine(crv)
        Return True
    End Function
End Class
End Namespace
