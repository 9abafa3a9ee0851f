' Builds a coarse mesh from a Brep in which each face becomes exactly one triangle or one quad,
' using the corners of that face's single boundary loop. SolveInstance passes the Brep to
' MeshBrep, which handles the faces in order. For each face, MeshBrep turns the loop into a 3D
' curve and asks CurveCorners for its sharp points. CurveCorners steps through the G1
' discontinuities, builds a Kink for each one with its turning angle, and keeps the four sharpest
' when there are more, restored to curve order. Failures come back through the ByRef error string,
' which SolveInstance reports as a runtime error.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports System.Drawing

Namespace SurfaceComponents.MeshComponents

    Public Class Component_MeshSimple
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the Component_MeshSimple class.
        ''' </summary>
        Public Sub New()
            MyBase.New("Simple Mesh", "SMesh", _
                       "Create a mesh that represents a Brep as simply as possible", _
                       "Mesh", "Util")
        End Sub

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_SimpleMesh
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.primary Or GH_Exposure.obscure
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{C3F9CEA5-6FD4-4db5-959B-08CD08ED9FE1}")
            End Get
        End Property

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            pManager.AddBrepParameter("Brep", "B", "Brep to mesh, only breps with triangle or quad faces are supported.", GH_ParamAccess.item)
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.AddMeshParameter("Mesh", "M", "Mesh", GH_ParamAccess.item)
        End Sub

        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            Dim brep As Brep = Nothing
            If Not DA.GetData(0, brep) Then Return

            Dim errorMessage As String = Nothing
            Dim mesh As Mesh = MeshBrep(brep, errorMessage)
            ' The mesh is written to the output whether or not an error was reported, so a Nothing
            ' result from a failed face reaches the output together with the message.
            If Not String.IsNullOrEmpty(errorMessage) Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, errorMessage)
            End If

            DA.SetData(0, mesh)

        End Sub

        ''' <summary>
        ''' Mesh the Brep so that each BrepFace gets exactly 1 quad or 1 triangle
        ''' </summary>
        Public Shared Function MeshBrep(ByVal brep As Brep, ByRef errorMessage As String) As Mesh
            ' Faces never share vertices: each face appends its own corners, so a corner used by
            ' two faces appears twice in the mesh.
            Dim mesh As New Mesh()

            For f As Integer = 0 To brep.Faces.Count - 1
                Dim face As BrepFace = brep.Faces(f)
                ' Only a face with exactly one loop is meshed; a face with zero loops aborts the
                ' whole mesh and returns Nothing.
                Select Case face.Loops.Count
                    Case 0
                        errorMessage = String.Format("Face[{0}] in the brep has no loops and cannot be meshed.", f)
                        Return Nothing
                    Case 1
                        Dim [loop] As BrepLoop = face.Loops(0)
                        Dim curve As Curve = [loop].To3dCurve
                        Dim corners As List(Of Point3d) = CurveCorners(curve)
                        If corners Is Nothing Then
                            errorMessage = String.Format("Face[{0}] in the brep cannot be represented by a triangle or a quad.", f)
                            Return Nothing
                        End If

                        ' firstVertex moves the face indices past the vertices added by earlier
                        ' faces; for example, after one triangle it is 3, so a quad that follows
                        ' uses 3, 4, 5, 6.
                        Dim firstVertex As Integer = mesh.Vertices.Count
                        Select Case corners.Count
                            Case 3
                                mesh.Vertices.Add(corners(0))
                                mesh.Vertices.Add(corners(1))
                                mesh.Vertices.Add(corners(2))
                                mesh.Faces.AddFace(firstVertex, firstVertex + 1, firstVertex + 2)
                            Case 4
                                mesh.Vertices.Add(corners(0))
                                mesh.Vertices.Add(corners(1))
                                mesh.Vertices.Add(corners(2))
                                mesh.Vertices.Add(corners(3))
                                mesh.Faces.AddFace(firstVertex, firstVertex + 1, firstVertex + 2, firstVertex + 3)
                            Case Else
                                errorMessage = String.Format("Face[{0}] in the brep did not resolve to 3 or 4 loop kinks.", f)
                        End Select
                    Case Else
                        errorMessage = String.Format("Face[{0}] in the brep has more than one loop, it cannot be meshed.", f)
                End Select
            Next

            Return mesh
        End Function


        Private Shared Function CurveCorners(ByVal curve As Curve) As List(Of Point3d)
            ' find kinks in curve
            Dim kinks As New List(Of Kink)
            ' The start of the domain is always recorded as the first kink, whether or not the
            ' loop actually turns there.
            Dim t0 As Double = curve.Domain.T0
            Dim t1 As Double = curve.Domain.T1
            kinks.Add(New Kink(curve, t0))
            Dim kinkParam As Double
            ' Each discontinuity found becomes the new search start, so the search moves forward
            ' through the domain.
            While curve.GetNextDiscontinuity(Continuity.G1_locus_continuous, t0, t1, kinkParam)
                t0 = kinkParam
                ' A discontinuity at the end of the domain is the seam of the closed loop, which
                ' was already recorded as the start, so the search stops rather than adding it a
                ' second time.
                If Math.Abs(t1 - t0) < 1.0E-32 Then
                    Exit While
                End If
                kinks.Add(New Kink(curve, t0))
            End While

            ' curve must have 3 or 4 kinks
            If kinks.Count < 3 Then
                Return Nothing
            End If
            ' With more than four kinks, the four with the largest turning angles are kept and
            ' then sorted back by parameter so the corners stay in loop order; for example, angles
            ' of 90, 90, 5, 90, 90 degrees lose the 5 degree kink.
            If kinks.Count > 4 Then
                kinks.Sort(AddressOf Component_MeshSimple.CompareKinkAngle)
                kinks.RemoveRange(4, kinks.Count - 4)
                kinks.Sort(AddressOf Component_MeshSimple.CompareKinkParameter)
            End If

            Dim points As List(Of Point3d) = New List(Of Point3d)(4)
            For Each k As Kink In kinks
                points.Add(k.Point)
            Next
            Return points
        End Function

        ''' <summary>
        ''' The negated comparison sorts in descending order, putting the sharpest corner first.
        ''' </summary>
        Private Shared Function CompareKinkAngle(ByVal A As Kink, ByVal B As Kink) As Integer
            Return -(A.Angle.CompareTo(B.Angle))
        End Function

        Private Shared Function CompareKinkParameter(ByVal A As Kink, ByVal B As Kink) As Integer
            Return (A.Param.CompareTo(B.Param))
        End Function

        ''' <summary>
        ''' One candidate corner, holding its curve parameter, its position, and the angle between
        ''' the tangents on either side of it.
        ''' </summary>
        Private Structure Kink
            Public Angle As Double
            Public Param As Double
            Public Point As Point3d

            Public Sub New(ByVal curve As Curve, ByVal t As Double)
                Me.Param = t
                Me.Point = curve.PointAt(t)
                Dim tt0 As Vector3d, tt1 As Vector3d
                Dim domain As Interval = curve.Domain
                ' At either end of the domain, the tangents are taken just after the start and
                ' just before the end, treating the loop as closed across its seam.
                If t = domain.T0 OrElse t = domain.T1 Then
                    tt0 = curve.DerivativeAt(curve.Domain.T0, 1, CurveEvaluationSide.Above)(1)
                    tt1 = curve.DerivativeAt(curve.Domain.T1, 1, CurveEvaluationSide.Below)(1)
                Else
                    tt0 = curve.DerivativeAt(t, 1, CurveEvaluationSide.Below)(1)
                    tt1 = curve.DerivativeAt(t, 1, CurveEvaluationSide.Above)(1)
                End If
                ' The tangents must be unit length for the chord-to-angle formula below to hold.
                tt0.Unitize()
                tt1.Unitize()

                Dim p0 As Point3d = Me.Point + tt0
                Dim p1 As Point3d = Me.Point + tt1
                ' Two unit vectors at angle θ have tips 2·sin(θ/2) apart, so this recovers θ in
                ' radians; for example, perpendicular tangents are √2 apart and give π/2, and
                ' parallel tangents give 0.
                Me.Angle = 2.0 * Math.Asin(p0.DistanceTo(p1) * 0.5)
            End Sub
        End Structure
    End Class

End Namespace
