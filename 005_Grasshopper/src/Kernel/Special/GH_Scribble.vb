Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' A free text note drawn directly on the canvas.
  ''' </summary>
  Public Class GH_Scribble
    Inherits GH_DocumentObject

    ''' <summary>
    ''' Default text of a new scribble. Read seeds its local with the current value, so this text is
    ''' what gets passed to TryGetString when a file is read.
    ''' </summary>
    Private m_text As String = "Double click to edit text"
    ''' <summary>
    ''' Write saves only this font's family name, size and style, so those three are all that
    ''' round-trips through a file.
    ''' </summary>
    Private m_font As Font = GH_FontServer.NewFont("Arial", 25.0F, FontStyle.Regular)

    Public Sub New()
      ' The arguments are name, nickname, description, category "Params" and subcategory "Util".
      MyBase.New(New GH_InstanceDescription("Scribble", "Scribble", "A quick note", "Params", "Util"))
    End Sub

    Public Overrides Sub CreateAttributes()
      ' The attributes measure the text in Layout and draw it in Render; this class only holds the
      ' text and the font.
      m_attributes = New GH_ScribbleAttributes(Me)
    End Sub

    ''' <summary>
    ''' Gets or sets the text of the note.
    ''' </summary>
    Public Property Text As String
      Get
        Return m_text
      End Get
      Set(value As String)
        ' Nothing is stored as an empty string. The layout is then expired because Layout sizes
        ' Bounds from the measured text. The check is needed because attributes do not exist until
        ' CreateAttributes has run.
        m_text = If(value, String.Empty)
        If m_attributes IsNot Nothing Then m_attributes.ExpireLayout()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the font of the note.
    ''' </summary>
    Public Property Font As Font
      Get
        Return m_font
      End Get
      Set(value As Font)
        ' A Nothing font is ignored and the old font kept, since Write, Layout and Render all read
        ' members of m_font.
        If value Is Nothing Then Return
        m_font = value
        If m_attributes IsNot Nothing Then m_attributes.ExpireLayout()
      End Set
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A new Guid is built on every call, but the value is always the same, so every scribble
        ' reports one type identifier.
        Return New Guid("{CC0A2430-652B-43AF-A8CB-C014FADF5EE4}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Scribble_24x24
      End Get
    End Property

    ''' <summary>
    ''' The font is flattened into three plain values under the keys "Font", "Size" and "Style",
    ''' which Read uses to rebuild it. The base data is written after these fields.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetString("Text", m_text)
      writer.SetString("Font", m_font.FontFamily.Name)
      writer.SetDouble("Size", m_font.Size)
      writer.SetInt32("Style", CInt(m_font.Style))
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim text As String = m_text
      reader.TryGetString("Text", text)
      m_text = text
      Dim family As String = Nothing
      Dim size As Double = m_font.Size
      Dim style As Integer = CInt(m_font.Style)
      ' Size and style are only applied when a family name is present, and each one missing falls
      ' back to the current font. For example, a file holding only Font="Arial" gives Arial at the
      ' current 25 points, regular.
      If reader.TryGetString("Font", family) Then
        reader.TryGetDouble("Size", size)
        reader.TryGetInt32("Style", style)
        ' The stored Double is narrowed with CSng, and the Integer is cast back to the FontStyle
        ' flags written by Write.
        m_font = GH_FontServer.NewFont(family, CSng(size), CType(style, FontStyle))
      End If
      Return MyBase.Read(reader)
    End Function
  End Class

  ''' <summary>
  ''' Canvas attributes of a scribble: the text itself, edited with a double click.
  ''' </summary>
  Public Class GH_ScribbleAttributes
    Inherits GH_Attributes(Of GH_Scribble)

    Public Sub New(owner As GH_Scribble)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        ' A scribble has neither inputs nor outputs, so no grips are drawn or offered for wiring.
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' The scribble's text as an outline at its bounds (for overviews that draw it scaled);
    ''' Nothing when there is no text.
    ''' </summary>
    Public ReadOnly Property ScribblePath As Drawing2D.GraphicsPath
      Get
        ' Callers must handle Nothing, which comes back for both Nothing and empty text.
        If String.IsNullOrEmpty(Owner.Text) Then Return Nothing
        Dim path As New Drawing2D.GraphicsPath()
        ' AddString takes the em size in canvas units, so points are converted at 96 per 72; for
        ' example, 25 pt gives about 33.3 units. The origin is Bounds.Location, the same point
        ' Render draws at.
        path.AddString(Owner.Text, Owner.Font.FontFamily, CInt(Owner.Font.Style), Owner.Font.SizeInPoints * 96.0F / 72.0F, Bounds.Location, StringFormat.GenericDefault)
        Return path
      End Get
    End Property

    Protected Overrides Sub Layout()
      ' Each dimension is at least 10, so a scribble with empty text still has a box that can be
      ' picked.
      Dim size As SizeF = GH_FontServer.MeasureString(Owner.Text, Owner.Font)
      Bounds = New RectangleF(Pivot, New SizeF(Math.Max(10, size.Width), Math.Max(10, size.Height)))
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Only the left button opens the editor; any other double click goes to the base behaviour.
      If e.Button <> MouseButtons.Left Then Return MyBase.RespondToMouseDoubleClick(sender, e)
      ' The Using block disposes the form once the dialog closes, along with the text box it owns
      ' as a child control.
      Using editor As New Form() With {.Text = "Scribble", .Width = 400, .Height = 200}
        Dim box As New TextBox() With {.Multiline = True, .Dock = DockStyle.Fill, .Text = Owner.Text}
        editor.Controls.Add(box)
        ' ShowDialog blocks until the form closes. Whatever the box holds then is compared,
        ' however the dialog was closed.
        editor.ShowDialog(sender)
        ' The undo event is recorded only when the text really changed, and before the change, so
        ' undo brings back the old text and unchanged edits leave no entry.
        If box.Text <> Owner.Text Then
          Owner.RecordUndoEvent("Scribble text")
          Owner.Text = box.Text
          ' The Text setter has already expired the layout; Refresh redraws the canvas with the
          ' new size.
          sender.Refresh()
        End If
      End Using
      Return GH_ObjectResponse.Handled
    End Function

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      ' Text is drawn only in the Objects channel; nothing is drawn in wires or other channels.
      If channel <> GH_CanvasChannel.Objects Then Return
      Dim colour As Color = If(Selected, Color.DarkGreen, Color.Black)
      Using brush As New SolidBrush(colour)
        ' The text is drawn with the same font and origin that Layout measured, so it fills
        ' Bounds.
        graphics.DrawString(Owner.Text, Owner.Font, brush, Bounds.Location)
      End Using
    End Sub
  End Class
End Namespace
