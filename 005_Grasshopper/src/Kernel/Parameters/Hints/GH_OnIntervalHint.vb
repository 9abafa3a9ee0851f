' Type hint that turns incoming data into an OpenNURBS OnInterval. GH_Convert tries the conversion
' in GH_Conversion.Both mode; a Nothing result fails the cast, and a success yields a new
' OnInterval.
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_OnIntervalHint
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName As String Implements IGH_TypeHint.TypeName
        Get
            Return "OnInterval"
        End Get
    End Property
    Public ReadOnly Property HintID As System.Guid Implements IGH_TypeHint.HintID
        Get
            Return New Guid("{D651598D-BB74-4f1f-A748-4C23E5AF0641}")
        End Get
    End Property

    Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
        Dim dom As IOnInterval = GH_Convert.ToOnInterval(data, GH_Conversion.Both)
        If dom Is Nothing Then Return False
        ' Built from the converted interval, so target is a separate object from what the
        ' converter returned.
        target = New OnInterval(dom)
        Return True
    End Function
End Class
End Namespace
