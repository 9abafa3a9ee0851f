' Shows a marker bitmap beside a target rectangle, placed according to the marker type.
' SetupMarker captures the screen area under the marker and draws the marker over that capture as
' the form's background. It then stores the bounds and shows the form, owned by the control's
' form. Load applies the stored bounds and disables the form so it takes no input.
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Grasshopper.GUI
Public Class GH_ComponentInfoForm
    Private m_dimensions As Rectangle
    Private m_markerType As GH_MarkerType

    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub GH_ComponentInfoForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' m_dimensions is set in SetupMarker just before Show raises Load, so the bounds come from
        ' that call.
        SetBounds(m_dimensions.X, m_dimensions.Y, m_dimensions.Width, m_dimensions.Height)
        Enabled = False
    End Sub

    Public Sub SetupMarker(ByVal control As Control, ByVal target As Rectangle, ByVal type As GH_MarkerType)
        Dim markerSource As Bitmap = Nothing
        Dim markerTarget As New Rectangle()
        m_markerType = type

        Select Case type
            Case GH_MarkerType.RibbonTab
                markerSource = My.Resources.Res_GUI.TabMarker_96x96
                markerTarget = New Rectangle(target.Location, markerSource.Size)
                ' Places the marker above the target so that its right edge falls at the target's
                ' horizontal centre, then nudges it 5 pixels down and right. For example, a
                ' 96-wide marker on a 40-wide target at X=100 lands at 100-(96-20)+5 = 29.
                markerTarget.X -= Convert.ToInt32(markerTarget.Width - 0.5 * target.Width)
                markerTarget.Y -= Convert.ToInt32(markerTarget.Height)
                markerTarget.X += 5
                markerTarget.Y += 5
            Case GH_MarkerType.RibbonIcon
                markerSource = My.Resources.Res_GUI.IconMarker_72x72
                markerTarget = New Rectangle(target.Location, markerSource.Size)
                ' Centres the marker on the target both horizontally and vertically.
                markerTarget.X -= Convert.ToInt32(0.5 * markerTarget.Width - 0.5 * target.Width)
                markerTarget.Y -= Convert.ToInt32(0.5 * markerTarget.Height - 0.5 * target.Height)
            Case GH_MarkerType.DocumentObject
                markerSource = My.Resources.Res_GUI.ObjectMarker_96x96
                markerTarget = New Rectangle(target.Location, markerSource.Size)
                markerTarget.X -= Convert.ToInt32(markerTarget.Width - 0.5 * target.Width)
                ' Places the marker just below the target instead of above it, then shifts it 5
                ' pixels right and up.
                markerTarget.Y += Convert.ToInt32(target.Height)
                markerTarget.X += 5
                markerTarget.Y -= 5
        End Select

        ' An unrecognised marker type leaves the rectangle empty and the source Nothing, so no
        ' form is shown.
        If (Not markerTarget.IsEmpty) AndAlso (markerSource IsNot Nothing) Then
            Dim backgroundBmp As New Bitmap(markerTarget.Width, markerTarget.Height, PixelFormat.Format24bppRgb)
            Dim backgroundGfx As Graphics = Graphics.FromImage(backgroundBmp)
            ' The screen is copied before the marker is drawn, so transparent parts of the marker
            ' image reveal the captured screen contents.
            backgroundGfx.CopyFromScreen(markerTarget.X, markerTarget.Y, 0, 0, markerTarget.Size)
            backgroundGfx.DrawImage(markerSource, 0, 0, markerTarget.Width, markerTarget.Height)
            backgroundGfx.Dispose()
            BackgroundImage = backgroundBmp
            m_dimensions = markerTarget
            TopMost = True
            Me.Show(control.FindForm)
        End If
    End Sub
    Public ReadOnly Property MarkerType() As GH_MarkerType
        Get
            Return m_markerType
        End Get
    End Property
End Class
End Namespace
