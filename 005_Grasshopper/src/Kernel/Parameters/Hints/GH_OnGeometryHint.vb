' Two type hints that turn arbitrary data into OpenNURBS objects. Each Cast returns False when
' conversion fails and otherwise sets target to a new object, so the caller never receives the
' converted source itself.
Namespace Grasshopper.Kernel.Parameters.Hints

Public Class GH_OnMeshHint
  Implements IGH_TypeHint
    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
        Get
            Return "OnMesh"
        End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
        Get
            Return New Guid("{A8D257BE-E688-44bb-A8E1-4567D845BFDA}")
        End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast

        ' The secondary conversion is tried only when the primary one yields Nothing, so the
        ' primary route wins whenever both would succeed.
        Dim mesh As RMA.OpenNURBS.IOnMesh = GH_Convert.ToOnMesh_Primary(data)
        If (mesh Is Nothing) Then mesh = GH_Convert.ToOnMesh_Secondary(data)
        If (mesh Is Nothing) Then Return False

        ' The mesh is wrapped in a new OnMesh built from the converted one, rather than returned
        ' as it is.
        target = New RMA.OpenNURBS.OnMesh(mesh)
        Return True

    End Function
End Class

Public Class GH_OnGeometryHint
  Implements IGH_TypeHint
    Public ReadOnly Property TypeName() As String Implements IGH_TypeHint.TypeName
        Get
            Return "OnGeometry"
        End Get
    End Property
    Public ReadOnly Property HintID() As Guid Implements IGH_TypeHint.HintID
        Get
            Return New Guid("{2D6E0B65-C494-46ed-90B0-047BAFCC88C7}")
        End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast

        ' Any input that cannot be converted to geometry fails the cast without touching target.
        Dim geom As RMA.OpenNURBS.IOnGeometry = GH_Convert.ToOnGeometry(data)
        If (geom Is Nothing) Then Return False

        ' The target receives a duplicate cast back to OnGeometry, not the geometry returned by
        ' the conversion.
        geom = RMA.OpenNURBS.OnGeometry.Cast(geom.DuplicateOnObject())

        target = geom
        Return True

    End Function
End Class

End Namespace
