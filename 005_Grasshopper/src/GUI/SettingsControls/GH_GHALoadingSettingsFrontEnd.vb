' Builds a settings panel for loading plug-in assemblies and ties one of its options to the shared
' CentralSettings store. The constructor lays out a three-row table: the preload options control,
' an etched separator, and a row with an icon and a compatibility checkbox. The checkbox starts
' from CentralSettings.CheckPluginCompatibility, and its handler writes every change straight back
' to that setting.
Imports My.Resources

Namespace Grasshopper.GUI.SettingsControls


  Partial Public Class GH_GHALoadingSettingsFrontEnd
    Inherits UserControl

    ''' <summary>
    ''' ListHeight sets the preload row's share of the initial height and also the checkbox width.
    ''' </summary>
    Private Const ListHeight As Integer = 200
    Private Const SeparatorHeight As Integer = 16
    Private Const OptionHeight As Integer = 32

    ' *** CONSTRUCTOR ***

    Public Sub New()
      ' Layout stays suspended until all children are added, so the docked controls are laid out
      ' once at the end instead of after each addition.
      MyBase.SuspendLayout()
      ' 
      ' PreloadOptions
      ' 
      Dim preloadOptions As GH_GHALoadingOptionsFrontEnd
      preloadOptions = New GH_GHALoadingOptionsFrontEnd With {
         .Dock = System.Windows.Forms.DockStyle.Fill,
         .Margin = New System.Windows.Forms.Padding(0)
      }
      ' 
      ' Separator
      ' 
      Dim separator As GH_HorizontalSeparator
      separator = New GH_HorizontalSeparator With {
         .DisplayMode = GH_SeparatorDisplay.EtchedFading,
         .Dock = System.Windows.Forms.DockStyle.Fill,
         .Margin = New System.Windows.Forms.Padding(0)
      }
      ' 
      ' TitleIcon
      ' 
      Dim titleIcon As GH_Label
      titleIcon = New GH_Label With {
         .Image = Res_MainMenu.GHAPluginLoading_20x20,
         .ImageAlign = System.Drawing.ContentAlignment.MiddleCenter,
         .Dock = System.Windows.Forms.DockStyle.Fill,
         .Margin = New System.Windows.Forms.Padding(0),
         .Size = New System.Drawing.Size(OptionHeight, OptionHeight),
         .Text = Nothing
      }
      ' 
      ' CheckCompatibility
      ' 
      checkCompatibility = New CheckBox With {
         .Dock = System.Windows.Forms.DockStyle.Fill,
         .Margin = New System.Windows.Forms.Padding(20, 0, 4, 0),
         .Size = New System.Drawing.Size(ListHeight, OptionHeight),
         .Text = "Check plug-in compatibility",
         .Checked = CentralSettings.CheckPluginCompatibility,
         .UseVisualStyleBackColor = True
      }
      AddHandler checkCompatibility.CheckedChanged, AddressOf checkCompatibility_CheckedChanged

      ' An AutoPopDelay of 32000 ms keeps the two-line tooltip visible for about half a minute.
      toolTip = New ToolTip With {
        .AutoPopDelay = 32000,
        .InitialDelay = 500,
        .ReshowDelay = 100
      }
      toolTip.SetToolTip(checkCompatibility, "When checked, plug-ins built for a different version of Grasshopper" & vbCrLf & "are reported in the loading errors. Takes effect on next startup.")

      ' 
      ' Table
      ' 
      Dim table As TableLayoutPanel
      table = New TableLayoutPanel With {
         .ColumnCount = 2,
         .RowCount = 3,
         .Dock = System.Windows.Forms.DockStyle.Fill,
         .Margin = New System.Windows.Forms.Padding(0)
      }
      table.SuspendLayout()

      table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
      ' The icon column shrinks to the 32-pixel label, and the checkbox column takes the remaining
      ' width.
      table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

      ' The percent row takes whatever height the fixed separator row and the auto-sized option
      ' row leave, so only the preload options grow when the control is resized.
      table.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
      table.RowStyles.Add(New RowStyle(SizeType.Absolute, SeparatorHeight))
      table.RowStyles.Add(New RowStyle(SizeType.AutoSize))

      table.Controls.Add(preloadOptions, 0, 0)
      table.SetColumnSpan(preloadOptions, 2)
      table.Controls.Add(separator, 0, 1)
      table.SetColumnSpan(separator, 2)

      table.Controls.Add(titleIcon, 0, 2)
      table.Controls.Add(checkCompatibility, 1, 2)

      ' *** UserControl layout ***
      AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Controls.Add(table)
      ' The initial height is 200 + 16 + 1 × 32 = 248 pixels, where the factor counts the single
      ' option row.
      Size = New System.Drawing.Size(256, ListHeight + SeparatorHeight + 1 * OptionHeight)
      table.ResumeLayout(False)
      MyBase.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' The setting is written on every toggle, not when the settings window closes.
    ''' </summary>
    Private Sub checkCompatibility_CheckedChanged(sender As Object, e As EventArgs)
      CentralSettings.CheckPluginCompatibility = checkCompatibility.Checked
    End Sub

  End Class

End Namespace
