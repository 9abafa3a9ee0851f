Namespace My.Resources

  ''' <summary>
  ''' The library's images; the icons are blank placeholders.
  ''' </summary>
  Friend Module Resources

    Friend ReadOnly Property Default_24x24_Sweep1() As System.Drawing.Bitmap
      Get
        Return New System.Drawing.Bitmap(24, 24)
      End Get
    End Property

  End Module

End Namespace
