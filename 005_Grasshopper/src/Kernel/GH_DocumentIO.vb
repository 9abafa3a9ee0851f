' Loads, saves and copies a GH_Document through GH_Archive. The GUI methods (Save, SaveAs,
' SaveCopy, Open) ask the user for paths, turn .wrm paths into .ghx, and then call Save(file_path)
' or ReadFromFile_GH_IO, which write or read an archive whose document node is named "Definition".
' Copy and Paste serialise objects to XML under a "Clipboard" node, kept either in a per-instance
' string or on the system clipboard. Failures go through the ShowMessages overloads, which offer
' to open a message log. The instance holds one Document, and Paste and each file read replace it
' with a new one.
Imports Grasshopper.Plugin
Imports Grasshopper.GUI

Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special

Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression

Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
Public Class GH_DocumentIO

#Region " Members "
    Protected m_Definition As GH_Document
    ''' <summary>
    ''' Holds the XML from the last Local copy. It is Nothing until such a copy succeeds, and until
    ''' then Paste with the Local type returns False.
    ''' </summary>
    Private m_localClipboard As String

#End Region

#Region " Constructors "
    ''' <summary>
    ''' Leaves Document as Nothing, so IsDocument is False and the copy and save methods return
    ''' False until a document is assigned. Open and Paste assign one themselves.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal document As GH_Document)
        m_Definition = document
    End Sub
#End Region

#Region " Properties "

    Public ReadOnly Property IsDocument() As Boolean
        Get
            Return (Not Me.Document Is Nothing)
        End Get
    End Property
    Public Property Document() As GH_Document
        Get
            Return m_Definition
        End Get
        Set(ByVal Value As GH_Document)
            m_Definition = Value
        End Set
    End Property

#End Region

#Region " Save Definition Dialog functions (GUI) "

    ''' <summary>
    ''' The proposed path falls back from the argument, to the document's FilePath, to "unnamed".
    ''' The function returns Nothing when the dialog reports False, and otherwise returns path as it
    ''' stands after the call.
    ''' </summary>
    Public Function SaveDocumentDialog(Optional ByVal path As String = Nothing, Optional ByVal title As String = "Save…") As String
        If path Is Nothing Then path = String.Empty
        If String.IsNullOrEmpty(path) And Me.IsDocument Then path = Me.Document.FilePath
        If String.IsNullOrEmpty(path) Then path = "unnamed"
        If GH_Archive.SaveFileDialog(title, path, Nothing) = False Then Return Nothing Else Return path
    End Function
    Public Function SaveAsDocumentDialog(Optional ByVal path As String = Nothing) As String
        Return SaveDocumentDialog(path, "Save As…")
    End Function
    Public Function SaveAsCopyDocumentDialog(Optional ByVal path As String = Nothing) As String
        Return SaveDocumentDialog(path, "Save As Copy…")
    End Function
    Public Function OpenDocumentDialog(Optional ByVal path As String = Nothing, Optional ByVal title As String = "Open…") As String
        If path Is Nothing Then path = String.Empty
        ' Only a folder is proposed: the directory of the document's file when the document has a
        ' defined path, otherwise the argument or an empty string.
        If path.Length = 0 And Me.IsDocument AndAlso Me.Document.IsFilePathDefined Then path = System.IO.Path.GetDirectoryName(Me.Document.FilePath)
        If GH_Archive.OpenFileDialog(title, path, True, Nothing) = False Then Return Nothing Else Return path
    End Function
    ''' <summary>
    ''' Fills {0} in the prompt with the archive's message count. The count is not checked here; the
    ''' read path checks MessageCount itself before calling.
    ''' </summary>
    Private Sub ShowMessages(ByVal archive As GH_Archive, Optional ByVal prompt As String = Nothing, Optional ByVal title As String = Nothing)
        If archive Is Nothing Then Exit Sub

        If String.IsNullOrEmpty(prompt) Then prompt = "IO generated {0} messages, would you like to see them?"
        If String.IsNullOrEmpty(title) Then title = "Grasshopper IO"

        prompt = String.Format(prompt, archive.MessageCount())
        Dim res As DialogResult = MessageBox.Show(prompt, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If res = DialogResult.Yes Then archive.ShowMessageLog()
    End Sub
    ''' <summary>
    ''' Wraps the single exception message in a list so it goes through the list overload and its
    ''' dialog.
    ''' </summary>
    Private Sub ShowMessages(ByVal ex As Exception, Optional ByVal prompt As String = Nothing, Optional ByVal title As String = Nothing)
        If ex Is Nothing Then Exit Sub

        Dim messages As New List(Of String)
        messages.Add(ex.Message)
        ShowMessages(messages, prompt, title)
    End Sub
    ''' <summary>
    ''' A Nothing or empty list shows nothing. On Yes, a new archive is filled with the strings as
    ''' error messages only so that its message log window can be shown.
    ''' </summary>
    Private Sub ShowMessages(ByVal errors As List(Of String), Optional ByVal prompt As String = Nothing, Optional ByVal title As String = Nothing)
        If (errors Is Nothing) Then Exit Sub
        If errors.Count = 0 Then Exit Sub

        If String.IsNullOrEmpty(prompt) Then prompt = "IO generated {0} messages, would you like to see them?"
        If String.IsNullOrEmpty(title) Then title = "Grasshopper IO"

        prompt = String.Format(prompt, errors.Count)
        Dim res As DialogResult = MessageBox.Show(prompt, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If res = DialogResult.Yes Then
            Dim archive As New GH_Archive
            For Each message As String In errors
                archive.AddMessage(message, GH_Message_Type.error)
            Next
            archive.ShowMessageLog()
        End If
    End Sub

#End Region

#Region " Clipboard functions (GUI) "

    ''' <summary>
    ''' Writes a single space in both the default and the Unicode text formats, replacing whatever
    ''' the system clipboard held before.
    ''' </summary>
    Public Shared Sub ClearClipboard()
        Clipboard.SetText(" ")
        Clipboard.SetText(" ", TextDataFormat.UnicodeText)
    End Sub
    ''' <summary>
    ''' Writes either all document objects or only the selection into a "Clipboard" node, then
    ''' serialises the archive to XML. A Local copy stays in this instance and leaves the system
    ''' clipboard alone; any other type is put on the system clipboard as Unicode text. A write
    ''' failure, empty XML or an exception returns False after offering messages.
    ''' </summary>
    Public Function Copy(ByVal type As GH_ClipboardType, Optional ByVal limit_to_selection As Boolean = False) As Boolean
        Try
            If Not Me.IsDocument Then Return False
            Dim subset As IList(Of IGH_DocumentObject) = Me.Document.Objects
            If limit_to_selection = True Then subset = Me.Document.SelectedObjects
            Dim archive As New GH_Archive
            Dim n As GH_IWriter = archive.CreateTopLevelNode("Clipboard")
            If Not Me.Document.Write(n, subset) Then
                Me.ShowMessages(archive)
                Return False
            End If

            Dim xml_text As String = archive.Serialize_Xml()
            If String.IsNullOrEmpty(xml_text) Then
                Me.ShowMessages(archive)
                Return False
            End If
            If type = GH_ClipboardType.Local Then
                m_localClipboard = xml_text
                Return True
            End If
            GH_DocumentIO.ClearClipboard()
            Clipboard.SetText(xml_text, TextDataFormat.UnicodeText)

            Return True
        Catch ex As Exception
            Me.ShowMessages(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the local string or the system clipboard's Unicode text, deserialises it, and extracts
    ''' the "Clipboard" node into a new Document that replaces the previous one. Failures return
    ''' False without any message. Because the replacement happens before extraction, a failed
    ''' extraction still leaves the new document assigned.
    ''' </summary>
    Public Function Paste(ByVal type As GH_ClipboardType) As Boolean
        Try
            Dim clip As String = m_localClipboard
            If type <> GH_ClipboardType.Local Then
                If Not Clipboard.ContainsText(TextDataFormat.UnicodeText) Then Return False
                clip = Clipboard.GetText(TextDataFormat.UnicodeText)
            End If
            If String.IsNullOrEmpty(clip) Then Return False
            Dim archive As New GH_Archive
            If Not archive.Deserialize_Xml(clip) Then Return False

            Me.Document = New GH_Document()
            If Not archive.ExtractObject(Me.Document, "Clipboard") Then Return False

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region " SaveAs (GUI) "

    Public Function SaveAs() As Boolean
        If Not Me.IsDocument Then Return False

        Dim def_path As String = Me.Document.FilePath
        ' A .wrm path is proposed to the dialog in its .ghx form.
        If Not String.IsNullOrEmpty(def_path) AndAlso Path.GetExtension(def_path).Equals(".wrm", StringComparison.OrdinalIgnoreCase) Then
            def_path = Path.ChangeExtension(def_path, ".ghx")
        End If

        'Ask the user for a new path.
        def_path = Me.SaveAsDocumentDialog(def_path)
        If String.IsNullOrEmpty(def_path) Then Return False

        'Set the actual path and save.
        Me.Document.FilePath = def_path
        ' FilePath is changed before writing, so if the write fails the document keeps the new
        ' path and IsModified keeps its old value.
        If Not Me.Save(def_path) Then Return False

        'Set IsModified to false
        Me.Document.IsModified = False
        Return True
    End Function
    ''' <summary>
    ''' Writes to the chosen path without clearing IsModified. Afterwards FilePath is set to
    ''' def_path, which for a .wrm document is the .ghx form of its path; for example, box.wrm
    ''' becomes box.ghx.
    ''' </summary>
    Public Function SaveCopy() As Boolean
        If Not Me.IsDocument Then Return False
        Dim copy_path As String
        Dim def_path As String = Me.Document.FilePath
        If Not String.IsNullOrEmpty(def_path) AndAlso Path.GetExtension(def_path).Equals(".wrm", StringComparison.OrdinalIgnoreCase) Then
            def_path = Path.ChangeExtension(def_path, ".ghx")
        End If
        copy_path = Me.SaveAsCopyDocumentDialog(def_path)
        If String.IsNullOrEmpty(copy_path) Then Return False
        Dim res As Boolean = Me.Save(copy_path)
        Me.Document.FilePath = def_path
        Return res
    End Function
    Public Function Save() As Boolean
        If Not Me.IsDocument Then Return False

        Dim def_path As String = Me.Document.FilePath
        ' A document without a path asks for one once and stores it before saving.
        If String.IsNullOrEmpty(def_path) Then
            def_path = Me.SaveDocumentDialog()
            If String.IsNullOrEmpty(def_path) Then Return False
            Me.Document.FilePath = def_path
        End If

        If Path.GetExtension(def_path).Equals(".wrm", StringComparison.OrdinalIgnoreCase) Then
            'If the document currently references a wrm file, we want to replace it with some other file.
            'We'll just bump a number in the file name until the file doesn't exist anymore.
            def_path = Path.ChangeExtension(def_path, ".ghx")

            ' Example: for box.wrm the loop tries box.ghx, then box1.ghx, box2.ghx and so on in
            ' the same folder until a name is free. Because num starts at 0, the first candidate
            ' carries no number.
            Dim num As Int32 = 0
            Dim alt_path As String = def_path
            While File.Exists(alt_path)
                num += 1
                alt_path = String.Format("{0}\{1}{2}{3}", Path.GetDirectoryName(def_path), Path.GetFileNameWithoutExtension(def_path), num, Path.GetExtension(def_path))
            End While
            def_path = alt_path

            Dim res As DialogResult = MessageBox.Show(String.Format("The *.wrm file format is no longer supported. The file will be saved as {0}", alt_path), "Legacy Format dropped", MessageBoxButtons.OKCancel, MessageBoxIcon.Information)
            ' Cancelling returns False before FilePath is set to the new .ghx name and before
            ' anything is written.
            If res <> DialogResult.OK Then Return False

            Me.Document.FilePath = def_path
        End If

        If Not Me.Save(def_path) Then Return False
        ' IsModified is cleared only after the write succeeds.
        Me.Document.IsModified = False

        Return True
    End Function

#Region " Save to file (IO) "

    ''' <summary>
    ''' The document goes in as "Definition", and an optional bitmap goes in as a "Thumbnail" chunk
    ''' on the root node, the same chunk GetDocumentThumbnail reads back. A successful write adds
    ''' the path to the recent-files list with the current time.
    ''' </summary>
    Public Function Save(ByVal file_path As String) As Boolean
        If Not Me.IsDocument Then Return False
        Try
            Dim archive As New GH_Archive
            If Not archive.AppendObject(Me.Document, "Definition") Then
                Me.ShowMessages(archive)
                Return False
            End If
            If Me.Document.Thumbnail IsNot Nothing Then
                archive.GetRootNode.CreateChunk("Thumbnail").SetDrawingBitmap("Thumbnail", Me.Document.Thumbnail)
            End If

            If Not archive.WriteToFile(file_path, True, True) Then
                Me.ShowMessages(archive)
                Return False
            End If

            Instances.MruServer.AppendRecentFileRecord(Date.Now, file_path)
            Return True
        Catch ex As Exception
            Me.ShowMessages(ex)
            Return False
        End Try
    End Function

#End Region

#End Region

#Region " Open (GUI) "

    Public Function Open() As Boolean
        'Request Definition filename! This is done here.
        Dim def_path As String = Me.OpenDocumentDialog()
        ' Returns False only when the dialog gives Nothing; an empty string still reaches
        ' Open(file_path), which also returns False for it.
        If def_path Is Nothing Then Return False

        Return Open(def_path)
    End Function
    ''' <summary>
    ''' Empty, missing and .wrm paths return False, and a .wrm path gets a notice first. A
    ''' successful read updates FilePath and the recent-files list. Because ReadFromFile_GH_IO
    ''' replaces Document before reading, a failed open still leaves an empty new document assigned.
    ''' </summary>
    Public Function Open(ByVal file_path As String) As Boolean
        Try
            If String.IsNullOrEmpty(file_path) Then Return False
            If Not File.Exists(file_path) Then Return False

            If Path.GetExtension(file_path).Equals(".wrm", StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show("The *.wrm file format is no longer supported as of Grasshopper 0.6", "Legacy Format dropped", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            If ReadFromFile_GH_IO(file_path) Then
                Me.Document.FilePath = file_path
                Instances.MruServer.AppendRecentFileRecord(Date.Now, file_path)
                Return True
            End If
        Catch ex As Exception
            Me.ShowMessages(ex)
            Return False
        End Try
        Return False
    End Function

#Region " Open from file (IO) "
    ''' <summary>
    ''' Messages can be offered at two points: after the file read and after the extraction.
    ''' ClearMessages between them keeps the read's messages out of the second count. The extraction
    ''' result is returned even when extraction produced messages.
    ''' </summary>
    Private Function ReadFromFile_GH_IO(ByVal file_path As String) As Boolean
        Try
            Me.Document = New GH_Document()
            Dim archive As New GH_Archive
            If Not archive.ReadFromFile(file_path) Then
                Me.ShowMessages(archive)
                Return False
            End If
            If archive.MessageCount(False, True, True) > 0 Then
                Me.ShowMessages(archive)
            End If
            archive.ClearMessages()

            Dim rc As Boolean = archive.ExtractObject(Me.Document, "Definition")
            If archive.MessageCount(False, True, True) > 0 Then Me.ShowMessages(archive)
            Return rc
        Catch ex As Exception
            Me.ShowMessages(ex)
            Return False
        End Try
    End Function
#End Region

#End Region

#Region " Local clipboard, thumbnails and icons "
    ''' <summary>
    ''' Gets the xml of the last Copy to the local clipboard of this instance.
    ''' </summary>
    Public ReadOnly Property LocalClipboardContent() As String
        Get
            ' Reading does not clear the held text, so repeated local pastes reuse the same copy.
            Return m_localClipboard
        End Get
    End Property

    ''' <summary>
    ''' Reads the thumbnail stored in a *.gh or *.ghx file, or Nothing if it has none.
    ''' </summary>
    Public Shared Function GetDocumentThumbnail(ByVal file_path As String) As Bitmap
        Try
            ' Every failure, including an exception, gives Nothing, so callers cannot tell a
            ' missing file from an unreadable one or from a file without a thumbnail.
            If String.IsNullOrEmpty(file_path) OrElse Not File.Exists(file_path) Then Return Nothing
            Dim archive As New GH_Archive
            If Not archive.ReadFromFile(file_path) Then Return Nothing
            Dim chunk As GH_IReader = archive.GetRootNode.FindChunk("Thumbnail")
            If chunk Is Nothing Then Return Nothing
            Dim bmp As Bitmap = Nothing
            If chunk.TryGetDrawingBitmap("Thumbnail", bmp) Then Return bmp
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Decodes a document icon (base64 image data) and scales it to the given size.
    ''' </summary>
    Public Shared Function GetDocumentIconFromImageData(ByVal data As String, ByVal size As Size) As Bitmap
        If String.IsNullOrWhiteSpace(data) Then Return Nothing
        Try
            ' The decoded image is disposed when its Using block ends, but the returned bitmap is
            ' a separate scaled copy, so it stays valid. Invalid base64 or image data returns
            ' Nothing.
            Using stream As New MemoryStream(Convert.FromBase64String(data))
                Using image As Image = Image.FromStream(stream)
                    Return New Bitmap(image, size)
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

End Class
End Namespace
