Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel
  Public Class GH_DocumentProperties
    Implements GH_ISerializable

    Private _name As String = String.Empty
    Private _description As String = String.Empty
    Private _copyright As String = String.Empty
    Private _date As DateTime = DateTime.Now
    Private _keepOpen As Boolean = False
    ''' <summary>
    ''' These are the starting canvas target and zoom; Read overwrites both with the values from the
    ''' Projection chunk.
    ''' </summary>
    Private _viewTarget As Drawing.Point = New Drawing.Point(UiAdjust(10), UiAdjust(10))
    Private _viewZoom As Single = GH_Viewport.ZoomDefault
    ''' <summary>
    ''' Both lists are ReadOnly references that are exposed directly, so callers edit them in place,
    ''' and Read clears and refills these same instances rather than replacing them.
    ''' </summary>
    Private ReadOnly _viewList As New List(Of GH_NamedView)
    Private ReadOnly _revisions As New List(Of GH_Revision)
    Private _iconImageData As String = String.Empty

    Public Sub DisplayProperties()

      ' The editor is given this instance, ShowDialog blocks until the form closes with
      ' Instances.DocumentEditor as its owner, and Using disposes the form afterwards.
      Using _edit As New GH_DocumentPropertiesEditor
        _edit.SetDocumentProperties(Me)
        GH_WindowsFormUtil.CenterFormOnCursor(_edit, True)
        _edit.ShowDialog(Instances.DocumentEditor)
      End Using

    End Sub

    <System.ComponentModel.Description("Description of the project"), System.ComponentModel.Category("Properties"), System.ComponentModel.Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Description As String
      Get
        Return _description
      End Get
      Set
        _description = Value
      End Set
    End Property
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    <System.ComponentModel.Browsable(False)>
    Public Property CopyRight As String
      Get
        Return _copyright
      End Get
      Set
        _copyright = Value
      End Set
    End Property
    <System.ComponentModel.Description("Revision messages"), System.ComponentModel.Category("Revisions")>
    Public ReadOnly Property Revisions As List(Of GH_Revision)
      Get
        Return _revisions
      End Get
    End Property
    Public Property IconImageData As String
      Get
        Return _iconImageData
      End Get
      Set
        _iconImageData = Value
      End Set
    End Property
    Public Property KeepOpen As Boolean
      Get
        Return _keepOpen
      End Get
      Set
        _keepOpen = Value
      End Set
    End Property
    <ComponentModel.Browsable(False)>
    Public Property ProjectFileName As String
      Get
        Return _name
      End Get
      Set
        ' A null or empty value is stored as "unnamed", so setting the name never leaves it empty,
        ' although before any set it is still String.Empty.
        _name = Value
        If String.IsNullOrEmpty(_name) Then _name = "unnamed"
      End Set
    End Property
    ''' <summary>
    ''' Date is the browsable, read-only face of _date, and DateTag below is the hidden, writable
    ''' alias of the same field.
    ''' </summary>
    <System.ComponentModel.Description("Last saved modification"), System.ComponentModel.Category("Properties")>
    Public ReadOnly Property [Date] As DateTime
      Get
        Return _date
      End Get
    End Property
    <ComponentModel.Browsable(False)>
    Public Property DateTag As DateTime
      Get
        Return _date
      End Get
      Set
        _date = Value
      End Set
    End Property
    <ComponentModel.Browsable(False)>
    Public Property ViewTarget As Drawing.Point
      Get
        Return _viewTarget
      End Get
      Set
        _viewTarget = Value
      End Set
    End Property
    <ComponentModel.Browsable(False)>
    Public Property ZoomFactor As Single
      Get
        Return _viewZoom
      End Get
      Set
        _viewZoom = Value
      End Set
    End Property
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property ViewList As List(Of GH_NamedView)
      Get
        Return _viewList
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no icon data is stored (null, empty or whitespace); otherwise it hands
    ''' the decoding at the requested size to GH_DocumentIO.
    ''' </summary>
    Public Function IconBitmap(size As Drawing.Size) As Drawing.Bitmap
      If (String.IsNullOrWhiteSpace(_iconImageData)) Then Return Nothing
      Return GH_DocumentIO.GetDocumentIconFromImageData(_iconImageData, size)
    End Function

#Region "IO methods"
    Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write


      ' Read finds each value here by the same name, so any key or chunk name changed here must
      ' change there too.
      With writer.CreateChunk("DefinitionProperties")
        .SetString("Name", ProjectFileName)
        .SetString("Description", Description)
        .SetDate("Date", [Date])
        .SetBoolean("KeepOpen", KeepOpen)
        ' Icon data is written only when it is not blank, and Read's TryGetString leaves it empty
        ' when the entry is absent.
        If Not String.IsNullOrWhiteSpace(_iconImageData) Then .SetString("IconImageData", _iconImageData)

        With .CreateChunk("Revisions")
          ' Each list stores its count, then one chunk per item keyed by name plus index; for
          ' example, three revisions give RevisionCount 3 and Revision chunks 0 to 2, which Read
          ' walks by the same indices.
          .SetInt32("RevisionCount", Revisions.Count)

          For i = 0 To Revisions.Count - 1
            Dim RevisionChunk As GH_IWriter = .CreateChunk("Revision", i)
            Revisions(i).Write(RevisionChunk)
          Next i
        End With

        With .CreateChunk("Projection")
          .SetDrawingPoint("Target", ViewTarget)
          .SetSingle("Zoom", ZoomFactor)
        End With

        With .CreateChunk("Views")
          .SetInt32("ViewCount", ViewList.Count)

          For i = 0 To ViewList.Count - 1
            Dim ViewChunk As GH_IWriter = .CreateChunk("View", i)
            ViewList(i).Write(ViewChunk)
          Next i
        End With
      End With

      Return True
    End Function
    Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read

      ' Defaults are set before reading so that optional entries that are absent keep a known
      ' value. They differ from the field initialisers: KeepOpen becomes True, and the target is a
      ' plain (10,10) with no UiAdjust.
      Me._name = "unnamed"
      Me._description = ""
      Me._copyright = ""
      Me._viewTarget = New Drawing.Point(10, 10)
      Me._viewZoom = 1.0F
      Me._iconImageData = ""
      Me._keepOpen = True


      ' Clearing first means that reading into an existing instance replaces the lists instead of
      ' appending duplicates.
      Me._revisions.Clear()
      Me._viewList.Clear()


      With reader.FindChunk("DefinitionProperties")
        ' This goes through the property setter, so an empty stored name becomes "unnamed".
        Me.ProjectFileName = .GetString("Name")
        Me.Description = .GetString("Description")
        .TryGetString("CopyRight", Me._copyright)
        Me._date = .GetDate("Date")
        .TryGetBoolean("KeepOpen", Me._keepOpen)
        .TryGetString("IconImageData", Me._iconImageData)


        Dim RevisionsChunk As GH_IReader = .FindChunk("Revisions")

        If (RevisionsChunk IsNot Nothing) Then
          ' The loop trusts RevisionCount. An index with no chunk is reported as an error on the
          ' reader and skipped, so the list can end up shorter than the stored count.
          For i = 0 To RevisionsChunk.GetInt32("RevisionCount") - 1
            Dim RevisionChunk As GH_IReader = RevisionsChunk.FindChunk("Revision", i)

            If (RevisionChunk Is Nothing) Then
              reader.AddMessage("Missing revision entry. File might be corrupt.", GH_Message_Type.error)
              Continue For
            End If

            Dim Revision As New GH_Revision()
            Revision.Read(RevisionChunk)

            Me._revisions.Add(Revision)
          Next i
        End If

        Dim ProjectionChunk = .FindChunk("Projection")
        Me._viewTarget = ProjectionChunk.GetDrawingPoint("Target")
        Me._viewZoom = ProjectionChunk.GetSingle("Zoom")


        Dim ViewsChunk = .FindChunk("Views")

        If (ViewsChunk IsNot Nothing) Then
          ' This uses the same scheme as the revisions: a missing View chunk is reported and
          ' skipped, and the rest still load.
          For i As Integer = 0 To ViewsChunk.GetInt32("ViewCount") - 1
            Dim ViewChunk = ViewsChunk.FindChunk("View", i)

            If (ViewChunk Is Nothing) Then
              reader.AddMessage("Missing named view entry. File might be corrupt.", GH_Message_Type.error)
              Continue For
            End If

            Dim View As New GH_NamedView()
            View.Read(ViewChunk)

            Me._viewList.Add(View)
          Next
        End If
      End With

      Return True
    End Function
#End Region

  End Class

  Public Class GH_Revision
    Implements GH_ISerializable

    ''' <summary>
    ''' Date and DateTag both expose this field, which starts as the time the revision object is
    ''' constructed.
    ''' </summary>
    Protected m_Date As DateTime = DateTime.Now
    Protected m_Description As String = ""

    <System.ComponentModel.Description("Revision message"), System.ComponentModel.Category("Properties"), System.ComponentModel.Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Description As String
      Get
        Return m_Description
      End Get
      Set
        m_Description = Value
        ' Null is normalised to an empty string so that Write always has text to store; Read
        ' assigns the field directly and does not pass through this setter.
        If (m_Description Is Nothing) Then m_Description = ""
      End Set
    End Property
    <ComponentModel.Browsable(False)>
    Public Property DateTag As DateTime
      Get
        Return m_Date
      End Get
      Set
        m_Date = Value
      End Set
    End Property
    <System.ComponentModel.Description("Revision date"), System.ComponentModel.Category("Properties")>
    Public ReadOnly Property [Date] As DateTime
      Get
        Return m_Date
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' Shows the long date followed by the short time, both formatted by the current culture.
      Return m_Date.ToLongDateString + " " + m_Date.ToShortTimeString
    End Function

#Region "IO methods"
    Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      ' The readable comment is written alongside Date and Content, but Read uses only those two
      ' keys.
      writer.AddComment("Revision made on: " + [Date].ToLongDateString & " " & [Date].ToLongTimeString)
      writer.SetDate("Date", [Date])
      writer.SetString("Content", Description)
      Return True
    End Function
    Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      m_Date = reader.GetDate("Date")
      m_Description = reader.GetString("Content")
      Return True
    End Function
#End Region

  End Class

End Namespace
