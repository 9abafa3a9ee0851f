' Remote panel nodes are elements bound to a document object by a Guid fixed at construction. A
' right click outside edit mode asks the owner to fill a fresh context menu, and only the latest
' menu is kept. GH_PlaceHolder has no owner and a fixed height, and paints a cached checkerboard
' texture. GH_Group.RemovePlaceHolders removes these placeholder nodes and lays out the rest
' again.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.RemotePanel
  Public MustInherit Class GH_Node
    Inherits GH_Element

    '''<summary>Stores the owner ID.</summary>
    Private m_owner_id As Guid = Guid.Empty
    '''<summary>Stores the most recently created context menu.</summary>
    Private m_menu As ContextMenuStrip

#Region " Construction "

    Protected Sub New(ByVal frontend As IGH_ParentControl, ByVal owner_id As Guid)
      MyBase.New(frontend)
      m_owner_id = owner_id
    End Sub

#End Region

#Region " Public Properties "

    Public MustOverride ReadOnly Property Owner() As IGH_DocumentObject

    Public ReadOnly Property OwnerID() As Guid
      Get
        Return m_owner_id
      End Get
    End Property

#End Region

    Public Overrides Function RespondToMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs) As GH_ObjectResponse

      ' Placeholders return Nothing as Owner, so their right clicks fall through to the base
      ' handler.
      If Not Me.FrontEnd.EditMode AndAlso e.Button = Windows.Forms.MouseButtons.Right AndAlso (Me.Owner IsNot Nothing) Then
        ' Disposing the previous strip before building a new one means each node keeps at most one
        ' menu.
        If m_menu IsNot Nothing Then
          m_menu.Dispose()
          m_menu = Nothing
        End If
        Dim cms As New ContextMenuStrip
        Me.Owner.AppendMenuItems(cms)

        ' If the owner adds no items, no popup is shown and the click is reported as ignored
        ' instead of handled.
        If cms.Items.Count = 0 Then
          cms.Dispose()
          Return GH_ObjectResponse.Ignore
        End If

        m_menu = cms

        ' Cursor.Position is in screen coordinates, which Show expects, unlike the
        ' control-relative e.Location.
        cms.Show(Cursor.Position)
        Return GH_ObjectResponse.Handled
      End If
      Return MyBase.RespondToMouseClick(e)

    End Function
  End Class

  Public NotInheritable Class GH_PlaceHolder
    Inherits GH_Node

#Region " Memeber "

    Dim m_placeholder_height As Integer
    Dim m_texture As Bitmap

#End Region

#Region " Construction "

    ''' <summary>
    ''' fixed_height is returned unchanged as DesiredHeight, so GH_Group.LayoutObjects gives the
    ''' placeholder exactly this many pixels.
    ''' </summary>
    Public Sub New(ByVal frontend As IGH_ParentControl, ByVal fixed_height As Integer)
      MyBase.New(frontend, Guid.Empty)
      m_placeholder_height = fixed_height
    End Sub

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property DesiredHeight() As Integer
      Get
        Return m_placeholder_height
      End Get
    End Property

    Public Overrides ReadOnly Property Owner() As Grasshopper.Kernel.IGH_DocumentObject
      Get
        Return Nothing
      End Get
    End Property

#End Region

#Region " Drawing "

    Public Overrides Sub Render(ByVal G As System.Drawing.Graphics)
      ' The texture is rebuilt only when the client size differs from the cached bitmap.
      CreateTexture()
      G.DrawImage(m_texture, Me.ClientArea)
    End Sub

    Private Sub CreateTexture()
      Dim c_area As Rectangle = Me.ClientArea

      If Not m_texture Is Nothing Then
        If m_texture.Width = c_area.Width AndAlso m_texture.Height = c_area.Height Then Return
        m_texture.Dispose()
        m_texture = Nothing
      End If

      ' The client area must have positive width and height here, because a Bitmap cannot be
      ' created with a zero size.
      m_texture = New Bitmap(c_area.Width, c_area.Height, Imaging.PixelFormat.Format32bppArgb)
      Dim Graphics As Graphics = Graphics.FromImage(m_texture)
      Dim HatchB As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.LargeCheckerBoard, Color.FromArgb(250, 250, 250), Color.FromArgb(230, 230, 230))
      Graphics.FillRectangle(HatchB, 0, 0, c_area.Width, c_area.Height)
      HatchB.Dispose()
      Graphics.Dispose()

      Dim temp As New GH_MemoryBitmap(m_texture)
      temp.Filter_AlphaEdges(New Padding(3), 0)
      temp.Filter_BlurAlpha(3, 3, 2)
      temp.Release(True)
    End Sub

#End Region

  End Class
End Namespace
