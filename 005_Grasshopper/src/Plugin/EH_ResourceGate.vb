Namespace Grasshopper.Plugin
''' <summary>
''' Static access to bundled bitmaps; the private constructor blocks instances. Nothing is cached
''' here: each read calls into My.Resources again.
''' </summary>
Public NotInheritable Class EH_ResourceGate
  Private Sub New()
  End Sub
  ''' <summary>
  ''' The property name drops the 24x24 that the resource name carries.
  ''' </summary>
  Public Shared ReadOnly Property WhiteIcon() As Drawing.Bitmap
    Get
      ' Assigning to the property's own name sets the value that Get returns. The getter then
      ' ends, so the bitmap comes straight from the resource with no check or fallback.
      WhiteIcon = My.Resources.Default_24x24_WhiteIcon
    End Get
  End Property
  ''' <summary>
  ''' This follows the same pattern as WhiteIcon: the property returns the black 24x24 default icon,
  ''' and its name drops the size that the resource name carries.
  ''' </summary>
  Public Shared ReadOnly Property BlackIcon() As Drawing.Bitmap
    Get
      BlackIcon = My.Resources.Default_24x24_BlackIcon
    End Get
  End Property

  ''' <summary>
  ''' OK, Warning, Error and Info each come in four sizes, 40, 24, 16 and 12, named by suffix.
  ''' </summary>
  Public Shared ReadOnly Property OK_40x40() As Drawing.Bitmap
    Get
      ' Property and resource names match exactly here, unlike the two default icons, so each
      ' sized property maps one-to-one to a resource of the same name.
      OK_40x40 = My.Resources.OK_40x40
    End Get
  End Property
  Public Shared ReadOnly Property OK_24x24() As Drawing.Bitmap
    Get
      OK_24x24 = My.Resources.OK_24x24
    End Get
  End Property
  Public Shared ReadOnly Property OK_16x16() As Drawing.Bitmap
    Get
      OK_16x16 = My.Resources.OK_16x16
    End Get
  End Property
  Public Shared ReadOnly Property OK_12x12() As Drawing.Bitmap
    Get
      OK_12x12 = My.Resources.OK_12x12
    End Get
  End Property


  ''' <summary>
  ''' The Warning set repeats the 40, 24, 16, 12 order. Each getter names a generated My.Resources
  ''' member, so renaming or removing a resource entry breaks compilation here rather than failing
  ''' at run time.
  ''' </summary>
  Public Shared ReadOnly Property Warning_40x40() As Drawing.Bitmap
    Get
      Warning_40x40 = My.Resources.Warning_40x40
    End Get
  End Property
  Public Shared ReadOnly Property Warning_24x24() As Drawing.Bitmap
    Get
      Warning_24x24 = My.Resources.Warning_24x24
    End Get
  End Property
  Public Shared ReadOnly Property Warning_16x16() As Drawing.Bitmap
    Get
      Warning_16x16 = My.Resources.Warning_16x16
    End Get
  End Property
  Public Shared ReadOnly Property Warning_12x12() As Drawing.Bitmap
    Get
      Warning_12x12 = My.Resources.Warning_12x12
    End Get
  End Property


  ''' <summary>
  ''' The Error set keeps the same descending sizes as OK and Warning, which lets a caller pick a
  ''' size by suffix across all four groups.
  ''' </summary>
  Public Shared ReadOnly Property Error_40x40() As Drawing.Bitmap
    Get
      Error_40x40 = My.Resources.Error_40x40
    End Get
  End Property
  Public Shared ReadOnly Property Error_24x24() As Drawing.Bitmap
    Get
      Error_24x24 = My.Resources.Error_24x24
    End Get
  End Property
  Public Shared ReadOnly Property Error_16x16() As Drawing.Bitmap
    Get
      Error_16x16 = My.Resources.Error_16x16
    End Get
  End Property
  Public Shared ReadOnly Property Error_12x12() As Drawing.Bitmap
    Get
      Error_12x12 = My.Resources.Error_12x12
    End Get
  End Property


  ''' <summary>
  ''' The Info set completes the four groups. Its getters share no state, so reading one size never
  ''' affects another.
  ''' </summary>
  Public Shared ReadOnly Property Info_40x40() As Drawing.Bitmap
    Get
      Info_40x40 = My.Resources.Info_40x40
    End Get
  End Property
  Public Shared ReadOnly Property Info_24x24() As Drawing.Bitmap
    Get
      Info_24x24 = My.Resources.Info_24x24
    End Get
  End Property
  Public Shared ReadOnly Property Info_16x16() As Drawing.Bitmap
    Get
      Info_16x16 = My.Resources.Info_16x16
    End Get
  End Property
  Public Shared ReadOnly Property Info_12x12() As Drawing.Bitmap
    Get
      Info_12x12 = My.Resources.Info_12x12
    End Get
  End Property

End Class
End Namespace
