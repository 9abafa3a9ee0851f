' Carries the colour a picker started with, the colour it now holds and the kind of change, as
' read-only event data set once at construction.
Namespace Grasshopper.GUI.Colours
  Public Class EH_ColourPickerEventArgs
    Inherits EventArgs

    Protected m_original As Drawing.Color
    Protected m_new As Drawing.Color
    ''' <summary>
    ''' Starts as unset, but the only constructor always overwrites it with the caller's type.
    ''' </summary>
    Protected m_type As EH_ColourPickerEventType = EH_ColourPickerEventType.unset

    Public Sub New(ByVal nOriginal As Drawing.Color, ByVal nNew As Drawing.Color, ByVal nType As EH_ColourPickerEventType)
      m_new = nNew
      m_original = nOriginal
      m_type = nType
    End Sub

    Public ReadOnly Property OriginalColour As Drawing.Color
      Get
        Return m_original
      End Get
    End Property

    Public ReadOnly Property NewColour As Drawing.Color
      Get
        Return m_new
      End Get
    End Property

    Public ReadOnly Property Type As EH_ColourPickerEventType
      Get
        Return m_type
      End Get
    End Property
  End Class
End Namespace
