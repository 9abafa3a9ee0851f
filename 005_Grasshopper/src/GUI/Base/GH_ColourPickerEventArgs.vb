' Carries a colour picker change to event handlers: the picker that raised it, the new colour, the
' colour it started from, and whether the change is intermediate.
Imports System.Drawing

Namespace Grasshopper.GUI.Base
  Public Class GH_ColourPickerEventArgs
    Inherits EventArgs

    Private m_picker As GH_ColourPickerBase
    Private m_value As Color
    Private m_original As Color
    Private m_intermediate As Boolean

    ''' <summary>
    ''' Friend, so only code in this assembly can create these arguments.
    ''' </summary>
    Friend Sub New(picker As GH_ColourPickerBase, value As Color, original As Color, intermediate As Boolean)
      m_picker = picker
      m_value = value
      m_original = original
      m_intermediate = intermediate
    End Sub

    Public ReadOnly Property ColourPicker As GH_ColourPickerBase
      Get
        Return m_picker
      End Get
    End Property
    Public ReadOnly Property Colour As Color
      Get
        Return m_value
      End Get
    End Property
    Public ReadOnly Property Original As Color
      Get
        Return m_original
      End Get
    End Property
    Public ReadOnly Property Intermediate As Boolean
      Get
        Return m_intermediate
      End Get
    End Property

  End Class
End Namespace
