Imports Eto.Drawing
Imports Eto.Forms
#If ETO_WPF Then
Imports Eto.Wpf
#End If

Imports sd = System.Drawing

Namespace Grasshopper
Public Module EtoExtensions
  Private ReadOnly Swf_Key As New Object()
  ''' <summary>
  ''' Convert winforms control to eto, caching so the same eto control is returned always for the same winforms control
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  <CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")>
  Public Function ToEto(control As System.Windows.Forms.Control) As Control
    ' The control's Tag doubles as the cache. Any other object in Tag that is not an Eto Control
    ' is replaced by the Eto wrapper. control must not be Nothing.
    Dim etoControl = TryCast(control.Tag, Control)
    If etoControl Is Nothing Then
#If ETO_WPF Then
      etoControl = Eto.Wpf.WinFormsHelpers.ToEto(control)
#Else
      etoControl = New NativeControlHost(control)
#End If
      control.Tag = etoControl
    End If
    Return etoControl
  End Function

  ''' <summary>
  ''' Convert winforms form or control to a borderless, transparent Eto window that fits the winforms control exactly
  ''' </summary>
  ''' <param name="control">Form or control</param>
  ''' <returns>Eto window or null if <paramref name="control"/> is null</returns>
  <Runtime.CompilerServices.Extension()>
  Public Function ToEto(control As System.Windows.Forms.Form) As Eto.Forms.Window
    If control Is Nothing Then Return Nothing
#If ETO_WPF Then
    Return Eto.Wpf.WinFormsHelpers.ToEto(control)
#Else
    ' Without the WPF platform no Eto window wraps a Windows Forms form; callers then have no owner.
    Return Nothing
#End If
  End Function
  ''' <summary>
  ''' Converts an <see cref="Eto.Forms.Window"/> to a class that implements 
  ''' <see cref="System.Windows.Forms.IWin32Window"/> for use with 
  ''' <see cref="System.Windows.Forms.CommonDialog.ShowDialog(IWin32Window)"/>
  ''' methods on window dialogs.
  ''' </summary>
  ''' <param name="window"><see cref="Eto.Forms.Window"/> to use as a parent 
  ''' for the form dialog.</param>
  ''' <returns>Instance of <see cref="System.Windows.Forms.IWin32Window"/> for 
  ''' use with windows forms <see cref="System.Windows.Forms.CommonDialog"/> 
  ''' dialogs ShowDialog method.</returns>
  ''' <remarks>If <paramref name="window"/> is disposed before the windows 
  ''' forms dialog is closed, this method can cause exceptions. When 
  ''' <paramref name="window"/> is disposed, the instance of 
  ''' <see cref="System.Windows.Forms.IWin32Window"/> will be invalid and will 
  ''' throw exceptions in Win32.
  ''' </remarks>
  <Runtime.CompilerServices.Extension()>
  Public Function ToWin32Window(window As Eto.Forms.Window) As System.Windows.Forms.IWin32Window
    ' The handle is not captured here. EtoWin32Window reads NativeHandle on every access. A
    ' Nothing window therefore fails only when Handle is read, not at this point.
    Return New EtoWin32Window(window)
  End Function

  ''' <summary>
  ''' Shows a windows forms dialog modally over the given parent window.
  ''' </summary>
  Public Function ShowDialog(dialog As System.Windows.Forms.Form, parent As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
    Return dialog.ShowDialog(parent)
  End Function

  ''' <summary>
  ''' Converts a windows forms or Component for a parent window, into an Eto 
  ''' Window for a parent, to be used in Eto forms calls.
  ''' </summary>
  ''' <param name="control">Winforms control that is the source of the Eto 
  ''' call.</param>
  ''' <returns>Eto form object.</returns>
  <Runtime.CompilerServices.Extension()>
  Public Function ToEtoWindow(control As System.Windows.Forms.IWin32Window) As Eto.Forms.Window
    If control Is Nothing Then Return Nothing
    ' The Eto window is built from the native handle alone. The argument can be a Form or anything
    ' else that exposes a Win32 handle.
#If ETO_WPF Then
    Return Eto.Wpf.WinFormsHelpers.ToEtoWindow(control.Handle)
#Else
    Return Nothing
#End If
  End Function

  ''' <summary>
  ''' Convert eto control to winforms
  ''' </summary>
#If ETO_WPF Then
  <Runtime.CompilerServices.Extension()>
  Public Function ToSwf(control As Eto.Forms.Control, Optional attach As Boolean = False) As System.Windows.Forms.Control

    If control Is Nothing Then Return Nothing
    Return New System.Windows.Forms.Integration.ElementHost With {
      .Child = control.ToNative(attach)
      }
  End Function
#End If

#Region "System.Drawing to Eto"
  ''' <summary>
  ''' Converts an Eto rectangle into an SD rectangle
  ''' </summary>
  ''' <param name="rectangle">Rectangle to convert</param>
  ''' <returns>Converted rectangle</returns>
  <Runtime.CompilerServices.Extension()>
  Public Function ToSD(rectangle As Rectangle) As sd.Rectangle
    Return New sd.Rectangle(rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height)
  End Function
  ''' <summary>
  ''' Converts an Eto size into an SD size
  ''' </summary>
  ''' <param name="size">Size to convert</param>
  ''' <returns>Converted size</returns>
  <Runtime.CompilerServices.Extension()>
  Public Function ToSD(size As Size) As sd.Size
    Return New sd.Size(size.Width, size.Height)
  End Function
  ''' <inheritdoc cref="ToSD(Size)"/>
  <Runtime.CompilerServices.Extension()>
  Public Function ToSD(size As SizeF) As sd.SizeF
    Return New sd.SizeF(size.Width, size.Height)
  End Function

  ''' <summary>
  ''' Converts an Eto point into an SD point
  ''' </summary>
  ''' <param name="point">Point to convert</param>
  ''' <returns>Converted point</returns>
  <Runtime.CompilerServices.Extension()>
  Public Function ToSD(point As Point) As sd.Point
    Return New sd.Point(point.X, point.Y)
  End Function
  ''' <inheritdoc cref="ToSD(Point)"/>
  <Runtime.CompilerServices.Extension()>
  Public Function ToSD(point As PointF) As sd.PointF
    Return New sd.PointF(point.X, point.Y)
  End Function

  Private Function ToSwf(e As MouseEventArgs) As System.Windows.Forms.MouseEventArgs
    Dim buttons As System.Windows.Forms.MouseButtons = System.Windows.Forms.MouseButtons.None
    If e.Buttons.HasFlag(MouseButtons.Primary) Then buttons = buttons Or System.Windows.Forms.MouseButtons.Left
    If e.Buttons.HasFlag(MouseButtons.Alternate) Then buttons = buttons Or System.Windows.Forms.MouseButtons.Right
    If e.Buttons.HasFlag(MouseButtons.Middle) Then buttons = buttons Or System.Windows.Forms.MouseButtons.Middle

    Return New System.Windows.Forms.MouseEventArgs(buttons, 1, CInt(e.Location.X), CInt(e.Location.Y), CInt(e.Delta.Height))
  End Function
  ''' <summary>
  ''' Converts an sd color into an eto color
  ''' </summary>
  ''' <param name="sdcolor">Color to convert</param>
  ''' <returns>Converted color</returns>
  <Runtime.CompilerServices.Extension()>
  Public Function ToEto(sdcolor As sd.Color) As Color
    ' ToArgb packs all four channels, so alpha survives the round trip. The result of
    ' sd.Color.FromArgb is never a named colour, so sd.Color.Red.ToEto().ToSD() has the same ARGB
    ' as sd.Color.Red but does not Equal it.
    Return Color.FromArgb(sdcolor.ToArgb())
  End Function

  ''' <summary>
  ''' Converts an eto color to an sd color
  ''' </summary>
  ''' <param name="color">Color to convert</param>
  ''' <returns>Converted color</returns>
  <Runtime.CompilerServices.Extension()>
  Public Function ToSD(color As Eto.Drawing.Color) As sd.Color
    Return sd.Color.FromArgb(color.ToArgb())
  End Function

  ''' <summary>
  ''' Converts an sd bitmap into an eto bitmap
  ''' </summary>
  ''' <param name="bitmap">Bitmap to convert</param>
  ''' <returns>Converted bitmap</returns>
  <Runtime.CompilerServices.Extension()>
  <Obsolete("Use Rhino.UI.EtoExtensions.ToEto instead")>
  Public Function ToEto(bitmap As sd.Bitmap) As Eto.Drawing.Bitmap
    Return Rhino.UI.EtoExtensions.ToEto(bitmap)
  End Function
  ''' <summary>
  ''' Converts an eto font into an sd font
  ''' </summary>
  ''' <param name="font">Font to convert</param>
  ''' <returns>Converted font</returns>
  <Runtime.CompilerServices.Extension()>
  Public Function ToSD(font As Font) As sd.Font
    Dim style = sd.FontStyle.Regular
    If font.Bold Then style = style Or sd.FontStyle.Bold
    If font.Italic Then style = style Or sd.FontStyle.Italic
    If font.Underline Then style = style Or sd.FontStyle.Underline
    If font.Strikethrough Then style = style Or sd.FontStyle.Strikeout
    ' The size is always interpreted as points, matching the SizeInPoints used in the reverse
    ' conversion.
    Return New sd.Font(font.FamilyName, font.Size, style, System.Drawing.GraphicsUnit.Point)
  End Function
  ''' <summary>
  ''' Converts an sd font into an eto font
  ''' </summary>
  ''' <param name="font">Font to convert</param>
  ''' <returns>Converted font</returns>
  ''' <remarks>Non true type fonts will not be converted unless the name matches exactly, 
  ''' otherwise accessing the font such as when drawing will throw an exception</remarks>
  <Runtime.CompilerServices.Extension()>
  Public Function ToEto(font As sd.Font) As Font
    Dim style = FontStyle.None
    Dim decoration = FontDecoration.None
    If font.Bold Then style = style Or FontStyle.Bold
    If font.Italic Then style = style Or FontStyle.Italic
    If font.Underline Then decoration = decoration Or FontDecoration.Underline
    If font.Strikeout Then decoration = decoration Or FontDecoration.Strikethrough
    ' 1033 is the en-US language id. It requests the English family name, so localized family
    ' names do not reach Eto. SizeInPoints converts from whatever unit the sd font was created in.
    Return New Font(font.FontFamily.GetName(1033), font.SizeInPoints, style, decoration)
  End Function

#End Region
  ''' <summary>
  ''' Converts an SD point into an Eto point
  ''' </summary>
  ''' <param name="point">Point to convert</param>
  ''' <returns>Converted point</returns>
  <Runtime.CompilerServices.Extension()>
  Public Function ToEto(point As sd.Point) As Point
    Return New Point(point.X, point.Y)
  End Function
  ''' <inheritdoc cref="ToEto(sd.Point)"/>
  <Runtime.CompilerServices.Extension()>
  Public Function ToEto(point As sd.PointF) As PointF
    Return New PointF(point.X, point.Y)
  End Function
  ''' <summary>
  ''' Converts an SD size into an Eto size
  ''' </summary>
  ''' <param name="size">Size to convert</param>
  ''' <returns>Converted size</returns>
  <Runtime.CompilerServices.Extension()>
  Public Function ToEto(size As sd.Size) As Size
    Return New Size(size.Width, size.Height)
  End Function
  ''' <inheritdoc cref="ToEto(sd.Size)"/>
  <Runtime.CompilerServices.Extension()>
  Public Function ToEto(size As sd.SizeF) As SizeF
    Return New SizeF(size.Width, size.Height)
  End Function

  ''' <summary>
  ''' Runs the given task until it completes, processing the message loop
  ''' </summary>
  ''' <remarks>
  ''' This is useful to run the Eto message loop while a background task is running to keep the UI responsive.  
  ''' Note: Make sure any calls to the UI are marshalled from the UI thread or use async versions of the relevant methods in the UI thread.
  ''' </remarks>
  <Runtime.CompilerServices.Extension()>
  Friend Function RunWithMessageLoop(Of T)(task As System.Threading.Tasks.Task(Of T)) As T
    ' This pumps messages on the calling thread, so it must be called on the UI thread. If the
    ' task never completes, this loop never returns.
    While Not task.IsCompleted
      Application.Instance.RunIteration()
    End While
    ' The original cancellation token is not carried over. A faulted task's AggregateException is
    ' kept as InnerException. Result does not block here because the task has already completed.
    If task.IsCanceled Then Throw New System.Threading.Tasks.TaskCanceledException()
    If task.IsFaulted Then Throw New InvalidOperationException("Task failed", task.Exception)
    Return task.Result
  End Function

  Public Class EtoWin32Window : Implements System.Windows.Forms.IWin32Window

    Private m_window As Eto.Forms.Window

    Friend Sub New(EtoWindow As Eto.Forms.Window)
      m_window = EtoWindow
    End Sub

    ''' <summary>
    ''' NativeHandle is read on each access, so a disposed window yields an invalid handle rather
    ''' than a stale copy.
    ''' </summary>
    Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
      Get
        Return m_window.NativeHandle
      End Get
    End Property
  End Class

End Module
End Namespace
