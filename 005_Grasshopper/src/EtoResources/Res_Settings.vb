' Supplies the 48x48 settings-page images and one 16x16 image, built from resources embedded in
' the assembly that defines Res_Settings. Each property passes a file name to a private helper
' that prefixes "Grasshopper." and wraps a freshly opened stream in a new Bitmap. Nothing is
' cached, so each read opens the stream again and returns a separate object.
Option Explicit Off

Imports Eto.Drawing

Namespace Grasshopper.EtoResources
''' <summary>
''' Being Friend, this class and all of its images are visible only inside the assembly that defines
''' it.
''' </summary>
Friend Class Res_Settings

  Private Shared Function ResourceBitmap(name As String) As Bitmap
    name = String.Format("Grasshopper.{0}", name)
    ' Uses GetType(Res_Settings), so the images are found in this class's own assembly whichever
    ' assembly calls.
    Dim stream = GetType(Res_Settings).Assembly.GetManifestResourceStream(name)
    Return New Bitmap(stream)
  End Function

  Private Shared Function ResourceIcon(name As String) As Icon
    name = String.Format("Grasshopper.{0}", name)
    Dim stream = GetType(Res_Settings).Assembly.GetManifestResourceStream(name)
    Return New Icon(stream)
  End Function

  Private Shared Function ResourceString(name As String) As String
    name = String.Format("Grasshopper.{0}", name)
    Dim stream = GetType(Res_Settings).Assembly.GetManifestResourceStream(name)
    ' The Using block disposes the reader, and with it the stream, even though the method returns
    ' from inside it.
    Using reader As New IO.StreamReader(stream, System.Text.Encoding.UTF8)
      Return reader.ReadToEnd
    End Using
  End Function

  Friend Shared ReadOnly Property Author_48x48() As Bitmap
    Get
      Return ResourceBitmap("Author_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property AutoSave_48x48() As Bitmap
    Get
      Return ResourceBitmap("AutoSave_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Canvas_48x48() As Bitmap
    Get
      Return ResourceBitmap("Canvas_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Display_48x48() As Bitmap
    Get
      Return ResourceBitmap("Display_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Fonts_48x48() As Bitmap
    Get
      Return ResourceBitmap("Fonts_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Interface_48x48() As Bitmap
    Get
      Return ResourceBitmap("Interface_48x48.png")
    End Get
  End Property

  ''' <summary>
  ''' Nesting is the only 16x16 entry here; every other entry loads a file named _48x48.
  ''' </summary>
  Friend Shared ReadOnly Property Nesting_16x16() As Bitmap
    Get
      Return ResourceBitmap("Nesting_16x16.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Skin_48x48() As Bitmap
    Get
      Return ResourceBitmap("Skin_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Solver_48x48() As Bitmap
    Get
      Return ResourceBitmap("Solver_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Unset_48x48() As Bitmap
    Get
      Return ResourceBitmap("Unset_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Viewport_48x48() As Bitmap
    Get
      Return ResourceBitmap("Viewport_48x48.png")
    End Get
  End Property

  Friend Shared ReadOnly Property Widgets_48x48() As Bitmap
    Get
      Return ResourceBitmap("Widgets_48x48.png")
    End Get
  End Property
End Class
End Namespace
