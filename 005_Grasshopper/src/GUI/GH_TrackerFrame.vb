Imports System
Imports System.Windows.Forms
Imports System.Drawing

Namespace Grasshopper.GUI
''' <summary>
''' Represents a mouse tracker frame where moves, clicks and keys are registered.
''' </summary>
Public Structure GH_TrackerFrame

  ''' <summary>
  ''' Canvas relative mouse control position.
  ''' </summary>
  Public PositionControl As Point

  ''' <summary>
  ''' Screen relative mouse position
  ''' </summary>
  Public PositionScreen As Point

  ''' <summary>
  ''' Local time when frame was captured.
  ''' </summary>
  Public Time As DateTime

  ''' <summary>
  ''' Current state of the keys.
  ''' </summary>
  Public Keys As Keys

  ''' <summary>
  ''' Current state of the mouse buttons.
  ''' </summary>
  Public Buttons As MouseButtons

  ''' <summary>
  ''' User-defined state.
  ''' </summary>
  Public Tag As Object

  ''' <summary>
  ''' Constructs a new tracker frame with the specified position on the control.
  ''' </summary>
  ''' <param name="position">The position in control coordinates on which the mouse is currently operating</param>
  Public Sub New(ByVal position As Point)
    ' Everything except the position is read from global state here. Build the frame while
    ' handling the event, or the screen position, modifier keys and buttons may have changed.
    PositionControl = position
    PositionScreen = Cursor.Position
    Time = DateTime.Now
    Keys = Control.ModifierKeys
    Buttons = Control.MouseButtons
  End Sub

End Structure
End Namespace
