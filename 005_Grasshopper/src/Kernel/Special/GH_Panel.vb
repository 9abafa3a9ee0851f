Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' A text panel. Without sources it gives its own text as data; with sources it shows the
  ''' data that flows into it, and can stream that data to a text file.
  ''' </summary>
  Public Class GH_Panel
    Inherits GH_Param(Of GH_String)

    ''' <summary>
    ''' Horizontal alignment of the panel text.
    ''' </summary>
    Public Enum Alignment
      ''' <summary>
      ''' Render sends Left, Default and any unnamed value to near alignment, so only Right and
      ''' Center change the layout.
      ''' </summary>
      Left = 0
      [Default] = 1
      Right = 2
      Center = 3
    End Enum

    ''' <summary>
    ''' Never Nothing, because the UserText setter and Read both replace Nothing with an empty
    ''' string.
    ''' </summary>
    Private m_text As String = String.Empty
    ''' <summary>
    ''' The getter returns this object itself. The setter builds a new GH_PanelProperties from the
    ''' given value instead of keeping that value.
    ''' </summary>
    Private m_properties As New GH_PanelProperties()

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Panel", String.Empty, "A panel for custom notes and text values", "Params", "Input"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_PanelAttributes(Me)
    End Sub

#Region "text"
    ''' <summary>
    ''' Gets or sets the text typed into the panel.
    ''' </summary>
    Public Property UserText As String
      Get
        Return m_text
      End Get
      Set(value As String)
        m_text = If(value, String.Empty)
      End Set
    End Property

    ''' <summary>
    ''' Sets the text, records it for undo and expires the solution.
    ''' </summary>
    Public Sub SetUserText(text As String)
      ' The undo record is taken before the text is replaced, so it holds the old text.
      RecordUndoEvent("Panel text")
      UserText = text
      If Attributes IsNot Nothing Then Attributes.ExpireLayout()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Gets the display and stream settings of the panel.
    ''' </summary>
    Public Property Properties As GH_PanelProperties
      Get
        Return m_properties
      End Get
      Set(value As GH_PanelProperties)
        m_properties = New GH_PanelProperties(value)
      End Set
    End Property

    ''' <summary>
    ''' Gets the text with special codes (\n, \t, \\) replaced, if the panel uses them.
    ''' </summary>
    Private Function ResolvedText() As String
      If Not m_properties.SpecialCodes Then Return m_text
      ' A double backslash is first swapped for character 0, so it is not read as the start of \n
      ' or \t, and is then turned back into one backslash. For example, the text a\nb becomes a, a
      ' line feed, then b.
      Return m_text.Replace("\\", ChrW(0)).Replace("\n", vbLf).Replace("\t", vbTab).Replace(ChrW(0), "\")
    End Function
#End Region

#Region "solution"
    ''' <summary>
    ''' The text becomes one item when the panel holds multiline data, otherwise one item per line.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      m_data.Clear()
      Dim text As String = ResolvedText()
      ' Empty text gives no data at all, not one empty item.
      If String.IsNullOrEmpty(text) Then Return
      If m_properties.Multiline Then
        m_data.Append(New GH_String(text), New GH_Path(0))
      Else
        ' CRLF is changed to LF before the split so no carriage returns are left. For example, "a"
        ' CRLF "b" LF gives "a", "b" and a trailing empty item.
        For Each line As String In text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
          m_data.Append(New GH_String(line), New GH_Path(0))
        Next
      End If
    End Sub

    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()
      ' When streaming is on, the file is rewritten after every collection of data.
      If m_properties.StreamContents Then StreamCurrentContent()
    End Sub

    ''' <summary>
    ''' Writes all current data, one item per line, to the stream file of the panel.
    ''' </summary>
    Public Function StreamCurrentContent() As Boolean
      Dim path As String = m_properties.StreamPath
      ' With no stream path nothing is written, and the call still reports success.
      If String.IsNullOrEmpty(path) Then Return True
      Try
        ' The False argument overwrites the file, so it holds only the latest content.
        Using writer As New StreamWriter(path, False)
          For Each branch As List(Of GH_String) In m_data.Branches
            For Each item As GH_String In branch
              ' Null items are skipped, so they do not produce blank lines.
              If item Is Nothing Then Continue For
              writer.WriteLine(item.Value)
            Next
          Next
        End Using
        Return True
      Catch ex As Exception
        ' Errors such as a bad path or a locked file become a runtime error, and the function
        ' returns False.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Cannot stream contents: " & ex.Message)
        Return False
      End Try
    End Function

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        ' With sources there is no description. Otherwise the text is cut to 500 characters
        ' followed by an ellipsis.
        If SourceCount <> 0 Then Return Nothing
        Dim text As String = m_text
        If text.Length > 500 Then text = text.Substring(0, 500) & "…"
        Return text
      End Get
    End Property
#End Region

#Region "properties"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{DD5015C8-F0DF-44DC-B525-9C68639AEC5C}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_TextPanel_24x24
      End Get
    End Property
#End Region

#Region "serialization"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetString("UserText", m_text)
      m_properties.Write(writer.CreateChunk("PanelProperties"))
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim text As String = String.Empty
      reader.TryGetString("UserText", text)
      UserText = text
      Dim chunk As GH_IReader = reader.FindChunk("PanelProperties")
      ' Without a PanelProperties chunk the current properties are kept.
      If chunk IsNot Nothing Then m_properties.Read(chunk)
      Return MyBase.Read(reader)
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Canvas attributes of a panel: a coloured sheet showing the text or the incoming data.
  ''' </summary>
  Public Class GH_PanelAttributes
    Inherits GH_Attributes(Of GH_Panel)

    ''' <summary>
    ''' The panel has a fixed size that is not derived from its text. It starts at 160 by 100, and
    ''' in this code only Read changes it.
    ''' </summary>
    Private m_size As New SizeF(160, 100)

    Public Sub New(owner As GH_Panel)
      MyBase.New(owner)
    End Sub

    Protected Overrides Sub Layout()
      Bounds = New RectangleF(Pivot, m_size)
    End Sub

    ''' <summary>
    ''' Gets the lines shown on the panel.
    ''' </summary>
    Public Function DisplayLines() As List(Of String)
      Dim lines As New List(Of String)
      ' With no sources the raw UserText is shown, without special code replacement, split at line
      ' breaks.
      If Owner.SourceCount = 0 Then
        lines.AddRange(Owner.UserText.Replace(vbCrLf, vbLf).Split(ControlChars.Lf))
        Return lines
      End If
      Dim data As GH_Structure(Of GH_String) = DirectCast(Owner.VolatileData, GH_Structure(Of GH_String))
      For p As Integer = 0 To data.PathCount - 1
        ' With DrawPaths, each branch begins with a line for its path.
        If Owner.Properties.DrawPaths Then lines.Add(data.Paths(p).ToString())
        Dim branch As List(Of GH_String) = data.Branches(p)
        For i As Integer = 0 To branch.Count - 1
          ' A null item shows as "<null>". With DrawIndices each item gets its index in front, for
          ' example "2 foo".
          Dim text As String = If(branch(i) Is Nothing, "<null>", branch(i).Value)
          If Owner.Properties.DrawIndices Then text = String.Format("{0} {1}", i, text)
          lines.Add(text)
        Next
      Next
      Return lines
    End Function

    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' The editor opens only for a left double click on a panel without sources.
      If e.Button <> MouseButtons.Left OrElse Owner.SourceCount > 0 Then Return MyBase.RespondToMouseDoubleClick(sender, e)
      Using editor As New GH_PanelEditor()
        editor.PanelEditor.PanelProperties = Owner.Properties
        editor.PanelEditor.PanelContent = Owner.UserText
        If editor.ShowDialog(sender) = DialogResult.OK Then
          ' The properties are assigned back and the layout expired before the text. The text goes
          ' through SetUserText only if it changed, so an unchanged text records no undo and does
          ' not expire the solution.
          Owner.Properties = editor.PanelEditor.PanelProperties
          ExpireLayout()
          If editor.PanelEditor.PanelContent <> Owner.UserText Then Owner.SetUserText(editor.PanelEditor.PanelContent)
          sender.Refresh()
        End If
      End Using
      Return GH_ObjectResponse.Handled
    End Function

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      If channel = GH_CanvasChannel.Wires Then RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
      If channel <> GH_CanvasChannel.Objects Then Return
      If Not canvas.Viewport.IsVisible(Bounds, 10.0F) Then Return

      ' Selection chooses between the two inferred background colours and the two inferred text
      ' colours.
      Dim back As Color = If(Selected, Owner.Properties.InferredBackColourSelected, Owner.Properties.InferredBackColour)
      Dim fore As Color = If(Selected, Owner.Properties.InferredForeColourSelected, Owner.Properties.InferredForeColour)
      Using fill As New SolidBrush(back)
        graphics.FillRectangle(fill, Bounds)
      End Using
      graphics.DrawRectangle(Pens.Black, Bounds.X, Bounds.Y, Bounds.Width, Bounds.Height)

      Dim format As New StringFormat()
      Select Case Owner.Properties.Alignment
        Case GH_Panel.Alignment.Right
          format.Alignment = StringAlignment.Far
        Case GH_Panel.Alignment.Center
          format.Alignment = StringAlignment.Center
        Case Else
          format.Alignment = StringAlignment.Near
      End Select
      ' With wrapping off, lines are not broken at the width of the text area.
      If Not Owner.Properties.Wrap Then format.FormatFlags = StringFormatFlags.NoWrap

      Dim area As RectangleF = Bounds
      ' The text is kept 3 units inside the panel border.
      area.Inflate(-3, -3)
      Using text As New SolidBrush(fore)
        graphics.DrawString(String.Join(vbLf, DisplayLines()), Owner.Properties.Font, text, area, format)
      End Using
      format.Dispose()
    End Sub

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The panel size is saved with the attributes. Read keeps the current size when PanelSize is
      ' missing.
      writer.SetDrawingSizeF("PanelSize", m_size)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim size As SizeF = m_size
      If reader.TryGetDrawingSizeF("PanelSize", size) Then m_size = size
      Return MyBase.Read(reader)
    End Function
  End Class
End Namespace
