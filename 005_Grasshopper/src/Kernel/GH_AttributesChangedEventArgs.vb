Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Raised by a document object when its attributes were replaced or changed.
  ''' </summary>
  Public Class GH_AttributesChangedEventArgs
    Inherits EventArgs
  End Class
End Namespace
