' Carries the colour before and after a colour picker change, plus the kind of change, as event
' data. All three values are set once in the constructor and only read afterwards.
Imports System.Drawing

Namespace Grasshopper.GUI.Colours
  Public Class GH_ColourPickerEventArgs
    Inherits EventArgs

    Protected m_original As Color
    Protected m_new As Color
    ''' <summary>
    ''' The constructor always overwrites this unset default.
    ''' </summary>
    Protected m_type As GH_ColourPickerEventType = GH_ColourPickerEventType.unset

#Region " ColourPickerEventArguments "
    ''' <summary>
    ''' The original colour comes before the new one.
    ''' </summary>
    Public Sub New(ByVal nOriginal As Color, ByVal nNew As Color, ByVal nType As GH_ColourPickerEventType)
      m_new = nNew
      m_original = nOriginal
      m_type = nType
    End Sub
#End Region

#Region " Methods "
    Public ReadOnly Property OriginalColour() As Color
      Get
        Return m_original
      End Get
    End Property
    Public ReadOnly Property NewColour() As Color
      Get
        Return m_new
      End Get
    End Property
    Public ReadOnly Property Type() As GH_ColourPickerEventType
      Get
        Return m_type
      End Get
    End Property
#End Region

  End Class
End Namespace
