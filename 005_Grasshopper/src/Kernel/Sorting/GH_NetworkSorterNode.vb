' Wraps one document object for the network sorter, sums two force vectors for it and then moves
' it by their sum. Link forces come from the wires entering the object's parameters, node forces
' from the bounds of every other object in the context, and AdjustTarget applies the damped,
' clamped total to the attributes' pivot. Each force method resets its own sum, so every Sort pass
' starts from zero.
Imports Grasshopper.Kernel
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Sorting
  Public Class GH_NetworkSorterNode

#Region "members"

    Protected m_target As IGH_DocumentObject

    ''' <summary>
    ''' Center of the object's bounds when the node is created; AdjustTarget moves the object but
    ''' does not update this value.
    ''' </summary>
    Protected m_pivot As PointF

    ' link (pull) forces
    Protected m_pull_x As Single
    Protected m_pull_y As Single

    ' node (push) forces
    Protected m_push_x As Single
    Protected m_push_y As Single

#End Region ' members

#Region "Construction"

    Public Sub New(ByVal obj_target As IGH_DocumentObject)

      m_target = obj_target

      Dim rec As RectangleF = obj_target.Attributes.Bounds
      m_pivot = New PointF(0.5F * (rec.Left + rec.Right), 0.5F * (rec.Top + rec.Bottom))

    End Sub

#End Region ' Construction

#Region "Methods"

    ''' <summary>
    ''' For every parameter in the object's attribute tree and each of its sources, adds a vector
    ''' pointing from the source's output grip toward this input grip with size 1000/d². Grips 3
    ''' apart on x and 4 on y give d²=25, d=5, force 40, unit (0.6, 0.8), adding (24, 32);
    ''' coincident grips add nothing.
    ''' </summary>
    Public Sub ConstructLinkForces()

      m_pull_x = 0.0F
      m_pull_y = 0.0F

      Dim list As New List(Of IGH_Attributes)()
      m_target.Attributes.AppendToAttributeTree(list)

      For Each att In list
        Dim param As IGH_Param = TryCast(att.DocObject, IGH_Param)

        If (param IsNot Nothing) Then

          Dim p0 As PointF = param.Attributes.InputGrip
          Dim p1 As PointF = PointF.Empty
          Dim length As Single

          Dim delta_x As Single
          Dim delta_y As Single
          Dim delta As Single

          For Each p As IGH_Param In param.Sources
            p1 = p.Attributes.OutputGrip

            delta_x = p0.X - p1.X
            delta_y = p0.Y - p1.Y
            delta = delta_x * delta_x + delta_y * delta_y
            If (delta = 0.0F) Then Continue For

            length = Convert.ToSingle(Math.Sqrt(CDbl(delta)))

            Dim force As Single = 1000.0F / delta

            delta_x = delta_x / length
            delta_y = delta_y / length

            delta_x = delta_x * force
            delta_y = delta_y * force

            m_pull_x = m_pull_x + delta_x
            m_pull_y = m_pull_y + delta_y
          Next
        End If
      Next

    End Sub

    ''' <summary>
    ''' Over every context object other than this one by InstanceGuid, adds a vector pointing from
    ''' the nearest point of its bounds toward the pivot with size 1000/d⁴; a nearest point 10 units
    ''' to the left gives d²=100, force 0.1, adding (0.1, 0). A squared distance under 0.1, which
    ''' includes a pivot inside those bounds, adds a fixed (100, 100) instead.
    ''' </summary>
    Public Sub ConstructNodeForces(ByVal objs As List(Of IGH_DocumentObject))

      m_push_x = 0.0F
      m_push_y = 0.0F

      Dim t_rec As New PointF()

      For Each obj In objs
        If (m_target.InstanceGuid <> obj.InstanceGuid) Then
          RectangleClosestPoint(obj.Attributes.Bounds, t_rec)

          Dim delta_x As Single = m_pivot.X - t_rec.X
          Dim delta_y As Single = m_pivot.Y - t_rec.Y
          Dim delta As Single = delta_x * delta_x + delta_y * delta_y

          If (delta < 0.1F) Then
            ' distance is zero, move to the bottom right
            m_push_x = m_push_x + 100.0F
            m_push_y = m_push_y + 100.0F
          Else
            Dim length As Single = Convert.ToSingle(Math.Sqrt(CDbl(delta)))
            Dim force As Single = 1000.0F / (delta * delta)

            delta_x = delta_x / length
            delta_y = delta_y / length

            delta_x = delta_x * force
            delta_y = delta_y * force

            m_push_x = m_push_x + delta_x
            m_push_y = m_push_y + delta_y
          End If
        End If
      Next

    End Sub
    ''' <summary>
    ''' Clamps the pivot into the rectangle on each axis, giving the nearest point on or in it; for
    ''' bounds (0,0)–(10,10) and pivot (15,5) the result is (10,5), and a pivot inside comes back
    ''' unchanged.
    ''' </summary>
    Protected Sub RectangleClosestPoint(ByVal rec As RectangleF, ByRef pt As PointF)

      If (m_pivot.X <= rec.Left) Then
        If (m_pivot.Y <= rec.Top) Then
          pt.X = rec.Left
          pt.Y = rec.Top
        ElseIf (m_pivot.Y >= rec.Bottom) Then
          pt.X = rec.Left
          pt.Y = rec.Bottom
        Else
          pt.X = rec.Left
          pt.Y = m_pivot.Y
        End If
      ElseIf (m_pivot.X >= rec.Right) Then
        If (m_pivot.Y <= rec.Top) Then
          pt.X = rec.Right
          pt.Y = rec.Top
        ElseIf (m_pivot.Y >= rec.Bottom) Then
          pt.X = rec.Right
          pt.Y = rec.Bottom
        Else
          pt.X = rec.Right
          pt.Y = m_pivot.Y
        End If
      Else
        If (m_pivot.Y <= rec.Top) Then
          pt.X = m_pivot.X
          pt.Y = rec.Top
        ElseIf (m_pivot.Y >= rec.Bottom) Then
          pt.X = m_pivot.X
          pt.Y = rec.Bottom
        Else
          pt.X = m_pivot.X
          pt.Y = m_pivot.Y
        End If
      End If

    End Sub
    ''' <summary>
    ''' Adds both forces, scales by bDamp and clamps each axis to ±bLimit, so a summed x of 130 with
    ''' the defaults moves 100. A zero step leaves the object alone; otherwise PerformLayout
    ''' recomputes the layout from the shifted pivot.
    ''' </summary>
    Public Sub AdjustTarget(Optional ByVal bDamp As Single = 1.0F, Optional ByVal bLimit As Single = 100.0F)

      Dim d_x As Single = m_pull_x + m_push_x
      Dim d_y As Single = m_pull_y + m_push_y

      d_x = d_x * bDamp
      d_y = d_y * bDamp

      d_x = Math.Min(Math.Max(-bLimit, d_x), bLimit)
      d_y = Math.Min(Math.Max(-bLimit, d_y), bLimit)

      If (d_x = 0.0F AndAlso d_y = 0.0F) Then
        Return
      End If

      m_target.Attributes.Pivot += New SizeF(d_x, d_y)
      m_target.Attributes.PerformLayout()

    End Sub

#End Region ' Methods

  End Class
End Namespace
