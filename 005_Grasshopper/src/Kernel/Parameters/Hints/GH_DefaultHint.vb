Imports System
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Namespace Grasshopper.Kernel.Parameters.Hints
''' <summary>
''' Unwraps Grasshopper goo into plain values or OpenNURBS geometry. Cast never returns False.
''' </summary>
Public Class GH_DefaultHint
    Implements IGH_TypeHint

    Public Function Cast(ByVal data As Object, <Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
        ' Nothing and non-goo data both succeed, with target left as the caller passed it.
        If data Is Nothing Then
            Return True
        End If
        If Not (TypeOf data Is IGH_Goo) Then
            Return True
        End If
        Dim goo As IGH_Goo = CType(data, IGH_Goo)
        ' Simple wrappers hand out their Value.
        If (TypeOf goo Is GH_Boolean) Then
            target = CType(goo, GH_Boolean).Value
            Return True
        End If
        If (TypeOf goo Is GH_Integer) Then
            target = CType(goo, GH_Integer).Value
            Return True
        End If
        If (TypeOf goo Is GH_Number) Then
            target = CType(goo, GH_Number).Value
            Return True
        End If
        If (TypeOf goo Is GH_String) Then
            target = CType(goo, GH_String).Value
            Return True
        End If
        If (TypeOf goo Is GH_Time) Then
            target = CType(goo, GH_Time).Value
            Return True
        End If
        If (TypeOf goo Is GH_Colour) Then
            target = CType(goo, GH_Colour).Value
            Return True
        End If
        If (TypeOf goo Is GH_Interval) Then
            ' Interval, vector, plane, line, circle and arc are each built into a new OpenNURBS
            ' instance from the goo.
            target = New RMA.OpenNURBS.OnInterval(CType(goo, GH_Interval))
            Return True
        End If
        If (TypeOf goo Is GH_Guid) Then
            target = CType(goo, GH_Guid).Value
            Return True
        End If
        If (TypeOf goo Is GH_Point) Then
            Dim pt As RMA.OpenNURBS.IOn3dPoint = CType(goo, GH_Point).Point
            ' An empty geometry wrapper leaves target unset but still reports success. The curve,
            ' mesh, surface and brep cases below do the same.
            If (pt Is Nothing) Then
                Return True
            End If
            target = New RMA.OpenNURBS.On3dPoint(pt)
            Return True
        End If
        If (TypeOf goo Is GH_Vector) Then
            target = New RMA.OpenNURBS.On3dVector(CType(goo, GH_Vector))
            Return True
        End If
        If (TypeOf goo Is GH_Plane) Then
            target = New RMA.OpenNURBS.OnPlane(CType(goo, GH_Plane))
            Return True
        End If
        If (TypeOf goo Is GH_Line) Then
            target = New RMA.OpenNURBS.OnLine(CType(goo, GH_Line))
            Return True
        End If
        If (TypeOf goo Is GH_Circle) Then
            target = New RMA.OpenNURBS.OnCircle(CType(goo, GH_Circle))
            Return True
        End If
        If (TypeOf goo Is GH_Arc) Then
            target = New RMA.OpenNURBS.OnArc(CType(goo, GH_Arc))
            Return True
        End If
        If (TypeOf goo Is GH_Curve) Then
            Dim crv As RMA.OpenNURBS.IOnCurve = CType(goo, GH_Curve).Curve
            If (crv Is Nothing) Then
                Return True
            End If
            target = crv.DuplicateCurve()
            Return True
        End If
        If (TypeOf goo Is GH_Mesh) Then
            Dim mesh As RMA.OpenNURBS.IOnMesh = CType(goo, GH_Mesh).Mesh
            If (mesh Is Nothing) Then
                Return True
            End If
            target = mesh.Duplicate()
            Return True
        End If
        ' Surface goo holds a brep, so the target here is a brep, not a surface.
        If (TypeOf goo Is GH_Surface) Then
            Dim srf As RMA.OpenNURBS.IOnBrep = CType(goo, GH_Surface).BRep
            If (srf Is Nothing) Then
                Return True
            End If
            target = srf.Duplicate()
            Return True
        End If
        If (TypeOf goo Is GH_Brep) Then
            Dim brp As RMA.OpenNURBS.IOnBrep = CType(goo, GH_Brep).BRep
            If (brp Is Nothing) Then
                Return True
            End If
            target = brp.Duplicate()
            Return True
        End If

        ' Any other goo type is passed on as its Duplicate.
        target = goo.Duplicate()
        Return True
    End Function
    Public ReadOnly Property HintID As System.Guid Implements IGH_TypeHint.HintID
        Get
            Return New Guid("{96C66611-C249-4591-A9D4-187C69C17DE5}")
        End Get
    End Property
    Public ReadOnly Property TypeName As String Implements IGH_TypeHint.TypeName
        Get
            Return "System.Object"
        End Get
    End Property
End Class
End Namespace
