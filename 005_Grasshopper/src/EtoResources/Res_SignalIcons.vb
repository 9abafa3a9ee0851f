' Supplies the status signal images, Error, Info, OK and Warning, plus one No_Message image, built
' from resources embedded in the assembly that defines Res_SignalIcons. Each property hands a file
' name to a private helper that prefixes "Grasshopper." and wraps a freshly opened stream in a new
' Bitmap, so nothing is cached and every read returns a separate object. The sizes are separate
' files, not scaled copies of one image.
Option Explicit Off

Imports Eto.Drawing

Namespace Grasshopper.EtoResources
''' <summary>
''' Being Friend, this class and its images are visible only within its own assembly.
''' </summary>
Friend Class Res_SignalIcons

  Private Shared Function ResourceBitmap(name As String) As Bitmap
    name = String.Format("Grasshopper.{0}", name)
    ' GetType(Res_SignalIcons) fixes the search to the assembly that defines this class; a missing
    ' name makes GetManifestResourceStream return Nothing.
    Dim stream = GetType(Res_SignalIcons).Assembly.GetManifestResourceStream(name)
    Return New Bitmap(stream)
  End Function

  Private Shared Function ResourceIcon(name As String) As Icon
    name = String.Format("Grasshopper.{0}", name)
    Dim stream = GetType(Res_SignalIcons).Assembly.GetManifestResourceStream(name)
    Return New Icon(stream)
  End Function

  Private Shared Function ResourceString(name As String) As String
    name = String.Format("Grasshopper.{0}", name)
    Dim stream = GetType(Res_SignalIcons).Assembly.GetManifestResourceStream(name)
    Using reader As New IO.StreamReader(stream, System.Text.Encoding.UTF8)
      Return reader.ReadToEnd
    End Using
  End Function

  ''' <summary>
  ''' Each signal comes in 12x12, 16x16, 24x24 and 40x40, and each size is its own resource, so the
  ''' caller picks the size by choosing the property.
  ''' </summary>
  Friend Shared ReadOnly Property Error_12x12() As Bitmap
    Get
      Return ResourceBitmap("Error_12x12.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Error_16x16() As Bitmap
    Get
      Return ResourceBitmap("Error_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Error_24x24() As Bitmap
    Get
      Return ResourceBitmap("Error_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Error_40x40() As Bitmap
    Get
      Return ResourceBitmap("Error_40x40.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Info_12x12() As Bitmap
    Get
      Return ResourceBitmap("Info_12x12.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Info_16x16() As Bitmap
    Get
      Return ResourceBitmap("Info_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Info_24x24() As Bitmap
    Get
      Return ResourceBitmap("Info_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Info_40x40() As Bitmap
    Get
      Return ResourceBitmap("Info_40x40.png")
    End Get
  End Property


  ''' <summary>
  ''' No_Message exists only at 16x16, so a caller using another size for the other signals has no
  ''' matching no-message image in this class.
  ''' </summary>
  Friend Shared ReadOnly Property No_Message_16x16() As Bitmap
    Get
      Return ResourceBitmap("No_Message_16x16.png")
    End Get
  End Property


  Friend Shared ReadOnly Property OK_12x12() As Bitmap
    Get
      Return ResourceBitmap("OK_12x12.png")
    End Get
  End Property

  Friend Shared ReadOnly Property OK_16x16() As Bitmap
    Get
      Return ResourceBitmap("OK_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property OK_24x24() As Bitmap
    Get
      Return ResourceBitmap("OK_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property OK_40x40() As Bitmap
    Get
      Return ResourceBitmap("OK_40x40.png")
    End Get
  End Property

  ''' <summary>
  ''' The Warning set follows the same four-size pattern as Error, Info and OK; each string must
  ''' match its embedded file exactly, including case.
  ''' </summary>
  Friend Shared ReadOnly Property Warning_12x12() As Bitmap
    Get
      Return ResourceBitmap("Warning_12x12.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Warning_16x16() As Bitmap
    Get
      Return ResourceBitmap("Warning_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Warning_24x24() As Bitmap
    Get
      Return ResourceBitmap("Warning_24x24.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Warning_40x40() As Bitmap
    Get
      Return ResourceBitmap("Warning_40x40.png")
    End Get
  End Property
End Class
End Namespace
