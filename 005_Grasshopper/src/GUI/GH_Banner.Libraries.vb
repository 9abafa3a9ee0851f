Namespace Grasshopper.GUI
  Partial Public Class GH_Banner
    ''' <summary>
    ''' Filled by AddAllAssemblyInfo and read by OnPaint and OnMouseClick. The Libraries property
    ''' returns this same list, so a caller that changes it must call Invalidate to see the banner
    ''' change.
    ''' </summary>
    Private ReadOnly m_libraries As New List(Of Kernel.GH_AssemblyInfo)

    ''' <summary>The libraries listed on the banner.</summary>
    Public ReadOnly Property Libraries As List(Of Kernel.GH_AssemblyInfo)
      Get
        Return m_libraries
      End Get
    End Property
    ''' <summary>Lists every loaded library on the banner.</summary>
    Public Sub AddAllAssemblyInfo()
      ' Clearing first makes repeated calls replace the list rather than append duplicates. With
      ' no component server the banner lists nothing.
      m_libraries.Clear()
      If Instances.ComponentServer IsNot Nothing Then m_libraries.AddRange(Instances.ComponentServer.Libraries)
      Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As Windows.Forms.PaintEventArgs)
      MyBase.OnPaint(e)
      Dim g As Drawing.Graphics = e.Graphics
      g.DrawRectangle(Drawing.Pens.DimGray, 0, 0, Width - 1, Height - 1)
      Using title As New Drawing.Font(Font.FontFamily, 20, Drawing.FontStyle.Bold)
        g.DrawString("Grasshopper", title, Drawing.Brushes.Black, 16, 12)
      End Using
      g.DrawString(GetType(GH_Banner).Assembly.GetName().Version.ToString(), Font, Drawing.Brushes.DimGray, 18, 50)
      ' Rows start at y = 80 and step 18 px whether or not icons are drawn. OnMouseClick uses the
      ' same numbers to find the clicked row.
      Dim y As Single = 80
      For Each library As Kernel.GH_AssemblyInfo In m_libraries
        ' At the default height of 280 the loop stops once y passes 260, so at most 11 rows are
        ' drawn, at y = 80 to 260.
        If y > Height - 20 Then Exit For
        Dim x As Single = 18
        If ShowLibraryIcons AndAlso library.Icon IsNot Nothing Then
          g.DrawImage(library.Icon, x, y, 16, 16)
          x += 20
        End If
        g.DrawString(String.Format("{0} {1}", library.Name, library.Version), Font, Drawing.Brushes.Black, x, y)
        y += 18
      Next
    End Sub
    ''' <summary>A click on a library line shows that library's information; any other click closes the banner.</summary>
    Protected Overrides Sub OnMouseClick(ByVal e As Windows.Forms.MouseEventArgs)
      MyBase.OnMouseClick(e)
      ' The division is floating point and is then floored. Y = 100 gives 20 / 18 = 1.1, which is
      ' row 1. Y = 79 gives -0.06, which floors to -1 and is not a row.
      Dim row As Integer = CInt(Math.Floor((e.Y - 80) / 18))
      If row >= 0 AndAlso row < m_libraries.Count Then
        Using info As New GH_AssemblyInfoDialog With {.Assembly = m_libraries(row)}
          info.ShowDialog(Me)
        End Using
      ElseIf Modal Then
        ' Closing applies only when the banner was shown with ShowDialog; otherwise a click
        ' outside the rows does nothing.
        Close()
      End If
    End Sub
  End Class
End Namespace
