Imports System.Drawing.Imaging
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect
Namespace Grasshopper.GUI
	''' <summary>
	''' Represents a sphere sampling space in 2D. This allows various sphere-space gadgets to retrieve pre-evaluated data
	''' from an efficient cache.
	''' 
	''' Use this class when you need to sample a 3D sphere with parameters that are pre-defined for a specific spatial partition.
	''' </summary>
	Public Class GH_SamplingSphere

		#Region "Members"
		ReadOnly m_size As Integer

		ReadOnly m_half As Integer
		Private m_points As Point3d(, )
		Private m_types As Boolean(, )
		Private m_valid As Boolean(,)
		#End Region

		#Region "Constructors"
		Public Sub New(size As Integer)
			If size < 4 Then
				Throw New IndexOutOfRangeException("Size must be at least 4")
			End If
			' An even size lets each lower-left quadrant cell mirror onto exactly one cell in each
			' other quadrant.
			If size Mod 2 = 1 Then
				Throw New IndexOutOfRangeException("Size must be an even number")
			End If

			m_size = size
			m_half = size \ 2

			Me.BuildCaches()
		End Sub

		Private Sub BuildCaches()
			' Create containers
			m_points = New Point3d(Size - 1, Size - 1) {}
			m_types = New Boolean(Size - 1, Size - 1) {}

			Dim unitSphere = New Sphere(Plane.WorldXY, 1)
			' A cell is 2/Size wide across [-1, 1], so this half-cell offset puts samples on cell
			' centres: Size 4 gives -0.75, -0.25, 0.25, 0.75.
			Dim off = 1 / Size

			' Deploy points on Z=0 plane
			For i = 0 To Size - 1
				Dim u = CDbl(i) / CDbl(Size)
				For j = 0 To Size - 1
					Dim v = CDbl(j) / CDbl(Size)

					Dim e = -1 + 2 * u + off
					Dim n = -1 + 2 * v + off

					m_points(i, j) = New Point3d(e, n, 0.0)
					m_types(i, j) = False

				Next
			Next

			' Deploy points on sphere
			For i = 0 To m_half - 1
				Dim mi As Integer = Size - 1 - i
				' j runs from the centre outward, so once a line misses the sphere every further
				' cell in that row misses too. Those cells keep type False.
				For j = m_half - 1 To 0 Step -1
					Dim mj As Integer = Size - 1 - j

					Dim pt0 As Point3d
					Dim pt1 As Point3d
					Dim res = Intersection.LineSphere(New Line(m_points(i, j).X, m_points(i, j).Y, 2, m_points(i, j).X, m_points(i, j).Y, 0), unitSphere, pt0, pt1)

					m_points(i, j).Z = pt0.Z
					m_points(i, mj).Z = pt0.Z
					m_points(mi, j).Z = pt0.Z
					m_points(mi, mj).Z = pt0.Z

					' Only a two-point hit marks a cell as on the sphere, so a tangent touch does
					' not count.
					If res = LineSphereIntersection.Multiple Then
						m_types(i, j) = True
						m_types(i, mj) = True
						m_types(mi, j) = True
						m_types(mi, mj) = True
						Continue For
					End If
					' Circle was empty
					Exit For
				Next
			Next

		End Sub
		#End Region

		#Region "Properties"
		''' <summary>
		''' Gets the complete size of this Sampling Space
		''' </summary>
		Public ReadOnly Property Size As Integer
			Get
				Return m_size
			End Get
		End Property
		''' <summary>
		''' Gets the total sample count of this space
		''' </summary>
		Public ReadOnly Property SampleCount As Integer
			Get
				Return Me.Size * Me.Size
			End Get
		End Property
		#End Region

		#Region "Methods"
		''' <summary>
		''' Generates UV points used when sampling the surface of a sphere.
		''' </summary>
		''' <param name="sphere">Sphere to sample</param>
		''' <returns>a 2D array of sphere parameters</returns>
		Public Function SampleSphere(sphere As Sphere) As Point2d(,)
			' Sphere is a structure passed by value, so this only changes the local copy to match
			' the unit sphere the cache was built for.
			sphere.Radius = 1

			Dim uvs = New Point2d(Size - 1, Size - 1) {}
			For i = 0 To Size - 1
				For j = 0 To Size - 1
					Dim u As Double
					Dim v As Double
					sphere.ClosestParameter(m_points(i, j), u, v)
					uvs(i, j) = New Point2d(u, v)
				Next
			Next

			Return uvs
		End Function
		''' <summary>
		''' Used to sample a color based on the texture of a specific sphere.
		''' </summary>
		''' <param name="sphere">The sphere to sample.</param>
		''' <param name="texture">The sampler for the sphere</param>
		''' <returns>A bitmap based on the results of this sphere sample</returns>
		Public Function SampleSphere(sphere As Sphere, texture As GH_MemoryBitmap) As Bitmap
			Dim bmp = New Bitmap(Size, Size, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
			Dim mem = New GH_MemoryBitmap(bmp)

			Dim uvs = Me.SampleSphere(sphere)
			' u is mapped from 0..2π and v from -π/2..π/2 to 0..1 and then to texture pixels, e.g.
			' u = π samples at Width/2.
			Dim domainU = New Interval(0, 2 * Math.PI)
			Dim domainV = New Interval(-Math.PI / 2, Math.PI / 2)

			For i = 0 To Size - 1
				For j = 0 To Size - 1
					Dim u As Double
					Dim v As Double
					u = uvs(i, j).X
					v = uvs(i, j).Y

					u = domainU.NormalizedParameterAt(u)
					v = domainV.NormalizedParameterAt(v)

					u *= texture.Width
					v *= texture.Height

					Dim col As Color
					texture.Sample(u, v, col)

					mem.Colour(i, j) = col
				Next
			Next

			mem.Release(True)

			Return bmp
		End Function
		#End Region

	End Class

End Namespace
