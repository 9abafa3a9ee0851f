' Shows tooltip content in four labels and sizes them by hand. The property setters write straight
' into the icon, header, description and block labels. ToolTipLayout then measures each text with
' EH_FontServer.MeasureString at the label's current width, sets the header panel, description
' label and image panel heights, and finally sets the form height. Content has to be set before
' ToolTipLayout runs, because every height comes from the text and image present at that moment.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI

  ''' <summary>
  ''' Represents a custom ToolTip
  ''' </summary>
  Public Class EH_ToolTipForm

#Region "Construction"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="EH_ToolTipForm"/> class.
    ''' </summary>
    Public Sub New()
      InitializeComponent()
    End Sub
#End Region

#Region "public interface"
    Public Property ToolTipIcon() As Image
      Get
        Return Me.lblIcon.Image
      End Get
      Set(ByVal value As Image)
        Me.lblIcon.Image = value
      End Set
    End Property

    Public Property ToolTipHeader() As String
      Get
        Return Me.lblHeader.Text
      End Get
      Set(ByVal value As String)
        Me.lblHeader.Text = value
      End Set
    End Property

    Public Property ToolTipDescription() As String
      Get
        Return Me.lblDescription.Text
      End Get
      Set(ByVal value As String)
        Me.lblDescription.Text = value
      End Set
    End Property

    Public Property ToolTipBlock() As String
      Get
        Return Me.lblBlock.Text
      End Get
      Set(ByVal value As String)
        Me.lblBlock.Text = value
      End Set
    End Property

    ' redundant: just set Me.Location
    Public Property ToolTipLocation() As Point
      Get
        Return Me.Location
      End Get
      Set(ByVal value As Point)
        Me.Location = value
      End Set
    End Property

    ' sets the layout manually.
    Public Sub ToolTipLayout()
      ' The block step goes last because it derives the whole form height from pnlImage.Bottom.
      ToolTipLayout_Header()
      ToolTipLayout_Description()
      ToolTipLayout_Block()
    End Sub

    ''' <summary>
    ''' Handles bounds for the icon as well as the content for the heading.
    ''' </summary>
    Private Sub ToolTipLayout_Header()
      ' Stays zero when there is neither an icon nor header text, which collapses the header
      ' panel.
      Dim minimumHeight As Integer = 0

      Dim textSize As SizeF = SizeF.Empty
      Dim icon As Label = lblIcon
      If (icon.Image IsNot Nothing) Then
        ' Six pixels of padding around the image: a 16 by 16 icon gives a width of 22 and a
        ' minimum height of 22.
        icon.Width = icon.Image.Width + 6
        minimumHeight = icon.Image.Height + 6
      Else
        icon.Width = 0
      End If

      Dim head As EH_Label = lblHeader
      If (head.Text.Length > 0) Then
        textSize = EH_FontServer.MeasureString(head.Text, head.Font, head.Width)
        ' The taller of icon and text wins: with that icon and a measured text height of 14.2, the
        ' text gives 19 and the panel stays at 22.
        minimumHeight = Math.Max(minimumHeight, Convert.ToInt32(textSize.Height + 5))
      End If

      pnlHeader.Height = minimumHeight
    End Sub

    Private Sub ToolTipLayout_Description()
      Dim textSize As SizeF = SizeF.Empty
      Dim txt As EH_Label = lblDescription
      If (txt.Text.Length = 0) Then
        txt.Height = 0
      Else
        textSize = EH_FontServer.MeasureString(txt.Text, txt.Font, txt.Width)
        txt.Height = Convert.ToInt32(textSize.Height + 10)
      End If
    End Sub

    Private Sub ToolTipLayout_Block()
      Dim textSize As SizeF = SizeF.Empty
      Dim txt As EH_Label = lblBlock
      If (txt.Text.Length = 0) Then
        pnlImage.Height = 0
      Else
        textSize = EH_FontServer.MeasureString(txt.Text, txt.Font, txt.Width)
        ' Keeps the existing gap between panel and label: a 40-high panel holding a 30-high label,
        ' with text measuring 18, becomes 23 + 10 = 33.
        pnlImage.Height = Convert.ToInt32(textSize.Height + 5) + (pnlImage.Height - txt.Height) ' padding
      End If

      ' Adds the non-client border back so the client area ends at the image panel; a form 100
      ' high with a 94-high client area gets pnlImage.Bottom + 6.
      Me.Height = pnlImage.Bottom + (Me.Height - Me.ClientRectangle.Height)
    End Sub

#End Region
  End Class

End Namespace
