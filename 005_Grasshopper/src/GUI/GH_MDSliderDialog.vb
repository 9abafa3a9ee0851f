' Sets up a dialog for a multi-dimensional slider's mode and its X, Y and Z domains. LoadSettings
' copies these into a check box and three text boxes, and SaveSettings writes them back. While the
' user types, a shared handler turns a domain box's text red if it cannot be parsed as an
' interval.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Rhino.Geometry
Namespace Grasshopper.GUI
''' <summary>
''' Implements a multi-dimensional slider settings window.
''' </summary>
Public Class GH_MDSliderDialog
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Loads settings from slider owner into GUI.
    ''' </summary>
    ''' <param name="owner">Slider owner.</param>
    Public Sub LoadSettings(owner As GH_MultiDimensionalSlider)
        chkThreeDee.Checked = owner.SliderMode = GH_MDSliderMode._3d
        txtXDomain.Text = GH_Format.FormatInterval(owner.XInterval)
        txtYDomain.Text = GH_Format.FormatInterval(owner.YInterval)
        txtZDomain.Text = GH_Format.FormatInterval(owner.ZInterval)
        ' The Z domain box can only be edited when the owner is already in 3D mode, and its label
        ' follows the box's enabled state.
        txtZDomain.Enabled = owner.SliderMode = GH_MDSliderMode._3d
        lblZDomain.Enabled = txtZDomain.Enabled

    End Sub
    ''' <summary>
    ''' Saves settings from GUI to slider owner.
    ''' </summary>
    ''' <param name="owner">Slider owner.</param>
    Public Sub SaveSettings(owner As GH_MultiDimensionalSlider)
        ' The mode is applied in every case, even if a domain's text fails to parse.
        If chkThreeDee.Checked Then
            owner.SliderMode = GH_MDSliderMode._3d
        Else
            owner.SliderMode = GH_MDSliderMode._2d
        End If

        Dim inp_interval As Interval
        ' A domain is written only if its text parses, so text that fails leaves that interval
        ' unchanged.
        If GH_Convert.ToInterval(txtXDomain.Text, inp_interval, GH_Conversion.Secondary) Then
            owner.XInterval = inp_interval
        End If

        If GH_Convert.ToInterval(txtYDomain.Text, inp_interval, GH_Conversion.Secondary) Then
            owner.YInterval = inp_interval
        End If

        ' The Z interval is saved whether or not 3D mode is checked.
        If GH_Convert.ToInterval(txtZDomain.Text, inp_interval, GH_Conversion.Secondary) Then
            owner.ZInterval = inp_interval
        End If

    End Sub
    ''' <summary>
    ''' Perform text clean-up.
    ''' </summary>
    Private Sub txtXDomain_TextChanged(sender As Object, e As EventArgs) Handles txtXDomain.TextChanged, txtYDomain.TextChanged, txtZDomain.TextChanged
        ' This one handler serves all three domain boxes, so the sender is the box that changed.
        Dim txt As TextBox = DirectCast(sender, TextBox)

        ' Empty text is treated as neutral rather than invalid.
        If txt.TextLength = 0 Then
            txt.ForeColor = Me.ForeColor
            Return
        End If

        Dim inp_interval As Interval
        If GH_Convert.ToInterval(txt.Text, inp_interval, GH_Conversion.Secondary) Then
            txt.ForeColor = Me.ForeColor
            Return
        End If

        ' Red marks text that SaveSettings would ignore.
        txt.ForeColor = Color.Red
    End Sub

End Class
End Namespace
