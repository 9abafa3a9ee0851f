' Provides a toggle button that, while enabled, shrinks the script editor when it loses focus and
' restores it when focus returns. FormHandleCreated reads the stored setting and hooks the focus
' events of whichever implementation the editor uses, an Eto window or a WinForms Form, and
' FormHandleDestroyed unhooks them. Shrink is the user's choice, Shrunk records whether the window
' is currently reduced, and Frame holds the bounds to restore. Only the WinForms path draws a
' thumbnail; the Eto path records the frame and marks it shrunk without resizing.
Namespace Grasshopper.GUI.Script

  Public Class GH_ShrinkEditorButton
    Inherits GH_ScriptEditorButton

    Private m_icon As Bitmap
    ''' <summary>
    ''' User setting, stored under ScriptEditor:ShrinkOnDeactivate, that also drives Highlight so
    ''' the button reads as checked.
    ''' </summary>
    Private m_Shrink As Boolean
    ''' <summary>
    ''' True only between a shrinking deactivation and the next activation, and WindowActivated
    ''' changes nothing unless it is set.
    ''' </summary>
    Private m_Shrunk As Boolean
    ''' <summary>
    ''' Screen bounds captured just before shrinking, kept as a System.Drawing rectangle even for
    ''' Eto windows and converted back on restore.
    ''' </summary>
    Private m_Frame As Rectangle

    Private Sub WindowActivated(sender As Object, e As EventArgs)
      Dim window = TryCast(sender, GH_ScriptEditor)
      If window Is Nothing Then Return

      Dim etoWin = TryCast(window.EditorImplementation, Eto.Forms.Window)
      If etoWin IsNot Nothing Then
        If Me.Shrunk Then
          Dim rect As New Eto.Drawing.Rectangle(Me.Frame.X, Me.Frame.Y, Me.Frame.Width, Me.Frame.Height)
          ' A frame never captured is empty, so restoration uses the window's current location
          ' with a 600 by 400 size instead.
          If rect.IsEmpty Then
            rect = New Eto.Drawing.Rectangle(etoWin.Location.X, etoWin.Location.Y, 600, 400)
          End If

          etoWin.Bounds = rect
          Me.Shrunk = False
          etoWin.MinimumSize = New Eto.Drawing.Size(320, 200)
        End If
      End If

      Dim winForm = TryCast(window.EditorImplementation, Form)
      If winForm IsNot Nothing Then
        If Me.Shrunk Then
          ' The thumbnail is detached from the form before it is disposed, so the form never holds
          ' a disposed image.
          Dim oldImage = winForm.BackgroundImage
          winForm.BackgroundImage = Nothing
          If oldImage IsNot Nothing Then oldImage.Dispose()
          winForm.FormBorderStyle = FormBorderStyle.Sizable

          Dim bounds As Rectangle = Me.Frame
          If bounds.IsEmpty Then
            bounds = New Rectangle(winForm.Left, winForm.Top, 600, 400)
          End If

          winForm.SetBounds(bounds.X, bounds.Y, bounds.Width, bounds.Height)

          ' Every direct child control is made visible, whatever its visibility was before
          ' shrinking.
          For Each ctrl As Control In winForm.Controls
            ctrl.Visible = True
          Next

          Me.Shrunk = False
          ' Raises the minimum back to 320 by 200, undoing the 10 by 10 used while the thumbnail
          ' was shown.
          winForm.MinimumSize = New Size(320, 200)
        End If
      End If
    End Sub

    Private Sub WindowDeactivated(sender As Object, e As EventArgs)
      Dim window = TryCast(sender, GH_ScriptEditor)
      If window Is Nothing Then Return

      Dim etoWin = TryCast(window.EditorImplementation, Eto.Forms.Window)
      If etoWin IsNot Nothing Then
        If Me.Shrink Then
          ' If focus is lost while the cursor is still over the window, the window is left
          ' untouched and Shrunk stays as it was.
          If etoWin.Bounds.Contains(Eto.Drawing.Point.Round(Eto.Forms.Mouse.Position)) Then
            Return
          End If
          Me.Frame = New Rectangle(etoWin.Bounds.X, etoWin.Bounds.Y, etoWin.Bounds.Width, etoWin.Bounds.Height)
          Me.Shrunk = True
        End If
      End If

      Dim winForm = TryCast(window.EditorImplementation, Form)
      If winForm IsNot Nothing AndAlso Me.Shrink Then
        If winForm.Bounds.Contains(Cursor.Position) Then
          Return
        End If

        Me.Frame = winForm.Bounds

        ' Renders the full form at its current size and then scales it to a quarter in each
        ' dimension with bicubic filtering and a one-pixel black border. The full-size bitmap and
        ' the Graphics are disposed once the thumbnail is drawn.
        Dim map = New Bitmap(winForm.Width, winForm.Height, Imaging.PixelFormat.Format24bppRgb)
        winForm.DrawToBitmap(map, New Rectangle(0, 0, winForm.Width, winForm.Height))

        Dim thumbnail = New Bitmap(CInt(winForm.Width * 0.25), CInt(winForm.Height * 0.25), Imaging.PixelFormat.Format24bppRgb)
        Dim g = Graphics.FromImage(thumbnail)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.DrawImage(map, 0, 0, thumbnail.Width, thumbnail.Height)
        g.DrawRectangle(Pens.Black, 0, 0, thumbnail.Width - 1, thumbnail.Height - 1)
        g.Dispose()
        map.Dispose()

        ' Lowered first because WinForms MinimumSize would otherwise clamp the thumbnail-sized
        ' bounds set below.
        winForm.MinimumSize = New Size(10, 10)
        winForm.FormBorderStyle = FormBorderStyle.None

        For Each ctrl As Control In winForm.Controls
          ctrl.Visible = False
        Next

        ' Keeps the shrunk window centred on the old one. For example, an 800 by 600 form at (100,
        ' 100) has centre (500, 400) and a 200 by 150 thumbnail, giving bounds (400, 325, 200,
        ' 150).
        Dim center = New PointF(0.5F * (winForm.Left + winForm.Right), 0.5F * (winForm.Top + winForm.Bottom))
        winForm.SetBounds(CInt(center.X - 0.5 * thumbnail.Width), CInt(center.Y - 0.5 * thumbnail.Height), thumbnail.Width, thumbnail.Height)

        ' The form now holds the thumbnail, and WindowActivated disposes it on restore.
        winForm.BackgroundImage = thumbnail
        winForm.BackgroundImageLayout = ImageLayout.Center

        Me.Shrunk = True
      End If
    End Sub


#Region "Properties"
    Public Property Shrink() As Boolean
      Get
        Return m_Shrink
      End Get
      Set(value As Boolean)
        m_Shrink = value
      End Set
    End Property

    Public Property Shrunk As Boolean
      Get
        Return m_Shrunk
      End Get
      Set(value As Boolean)
        m_Shrunk = value
      End Set
    End Property

    Public Property Frame As Rectangle
      Get
        Return m_Frame
      End Get
      Set(value As Rectangle)
        m_Frame = value
      End Set
    End Property


    ''' <summary>
    ''' Highlighting follows the Shrink toggle rather than hover, so the button shows its on/off
    ''' state.
    ''' </summary>
    Public Overrides ReadOnly Property HighlightOnHover() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property Highlight() As Boolean
      Get
        Return Shrink
      End Get
    End Property


    Public Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return m_icon
      End Get
    End Property
#End Region

    Public Overrides Sub FormHandleCreated(window As GH_ScriptEditor)
      ' Defaults to True when the setting was never stored, and Shrunk is reset because a newly
      ' created window starts at full size.
      Me.Shrink = Instances.Settings.GetValue("ScriptEditor:ShrinkOnDeactivate", True)
      Me.Shrunk = False
      m_icon = My.Resources.Res_CanvasToolbar.ShrinkWindow_24x24

      Dim etoWin = TryCast(window.EditorImplementation, Eto.Forms.Window)
      If etoWin IsNot Nothing Then
        ' Both casts are tried, so the button works with either an Eto or a WinForms editor
        ' implementation.
        AddHandler etoWin.GotFocus, AddressOf WindowActivated
        AddHandler etoWin.LostFocus, AddressOf WindowDeactivated
      End If

      Dim winForm = TryCast(window.EditorImplementation, Form)
      If winForm IsNot Nothing Then

        AddHandler winForm.GotFocus, AddressOf WindowActivated
        AddHandler winForm.LostFocus, AddressOf WindowDeactivated
      End If

    End Sub

    Public Overrides Sub FormHandleDestroyed(window As GH_ScriptEditor)
      If m_icon IsNot Nothing Then
        m_icon.Dispose()
        m_icon = Nothing
      End If

      Dim etoWin = TryCast(window.EditorImplementation, Eto.Forms.Window)
      If etoWin IsNot Nothing Then
        ' Removing by AddressOf on the same instance detaches the handlers added in
        ' FormHandleCreated.
        RemoveHandler etoWin.GotFocus, AddressOf WindowActivated
        RemoveHandler etoWin.LostFocus, AddressOf WindowDeactivated
      End If

      Dim winForm = TryCast(window.EditorImplementation, Form)
      If winForm IsNot Nothing Then
        RemoveHandler winForm.GotFocus, AddressOf WindowActivated
        RemoveHandler winForm.LostFocus, AddressOf WindowDeactivated
      End If
    End Sub

    Public Overrides Sub PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs)
      e.Icon = Me.Icon
      e.Title = "Shrink Script Editor"
      e.Text = "When checked, the editor will be shrunk if it loses focus"
    End Sub

    Public Overrides Sub RespondToMouseDown(window As GH_ScriptEditor, e As System.Windows.Forms.MouseEventArgs)
      ' Toggling only changes and stores the preference, and the window shrinks or restores at its
      ' next focus change.
      Me.Shrink = Not Me.Shrink
      Instances.Settings.SetValue("ScriptEditor:ShrinkOnDeactivate", Me.Shrink)
    End Sub
  End Class
End Namespace
