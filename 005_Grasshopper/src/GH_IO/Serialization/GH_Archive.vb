Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Namespace GH_IO.Serialization

  ''' <summary>
  ''' An archive: one root chunk, the file it belongs to, and the messages gathered while objects
  ''' were written into it or read from it. Objects go in and out as named top-level chunks.
  ''' Files ending in .ghx or .xml are written as XML, all others in the binary form; reading
  ''' recognises either form by its content.
  ''' </summary>
  Public Class GH_Archive
    Private Const RootName As String = "Root"

    Private m_root As GH_Chunk
    Private m_path As String
    Private ReadOnly m_messages As New List(Of KeyValuePair(Of GH_Message_Type, String))

    Public Sub New()
      m_root = New GH_Chunk(RootName, -1, Me)
    End Sub

#Region "Root and path"
    ''' <summary>The root chunk of the archive.</summary>
    Public ReadOnly Property GetRootNode As GH_Chunk
      Get
        Return m_root
      End Get
    End Property

    ''' <summary>
    ''' Starts a new empty root. With overwrite False an existing root that holds anything is kept
    ''' and False is returned.
    ''' </summary>
    Public Function CreateNewRoot(overwrite As Boolean) As Boolean
      If Not overwrite AndAlso (m_root.ItemCount > 0 OrElse m_root.ChunkCount > 0) Then Return False
      m_root = New GH_Chunk(RootName, -1, Me)
      Return True
    End Function

    ''' <summary>Adds a chunk directly below the root and returns it.</summary>
    Public Function CreateTopLevelNode(name As String) As GH_IWriter
      Return m_root.CreateChunk(name)
    End Function

    ''' <summary>The file this archive was read from or is written to. Chunks report it as ArchiveLocation.</summary>
    Public Property Path As String
      Get
        Return m_path
      End Get
      Set(value As String)
        m_path = value
      End Set
    End Property

    ''' <summary>True when the archive has a file path.</summary>
    Public ReadOnly Property IsPath As Boolean
      Get
        Return Not String.IsNullOrEmpty(m_path)
      End Get
    End Property
#End Region

#Region "Objects"
    ''' <summary>
    ''' Writes an object into a new top-level chunk of the given name. False (with an error
    ''' message) when the object reports failure or throws.
    ''' </summary>
    Public Function AppendObject(obj As GH_ISerializable, name As String) As Boolean
      If obj Is Nothing Then
        AddMessage(String.Format("No object to write as '{0}'.", name), GH_Message_Type.error)
        Return False
      End If
      Try
        If obj.Write(m_root.CreateChunk(name)) Then Return True
        AddMessage(String.Format("Writing '{0}' failed.", name), GH_Message_Type.error)
      Catch ex As Exception
        AddMessage(String.Format("Writing '{0}' failed: {1}", name, ex.Message), GH_Message_Type.error)
      End Try
      Return False
    End Function

    ''' <summary>
    ''' Reads an object from the top-level chunk of the given name. False (with an error message)
    ''' when there is no such chunk, or the object reports failure or throws.
    ''' </summary>
    Public Function ExtractObject(obj As GH_ISerializable, name As String) As Boolean
      If obj Is Nothing Then
        AddMessage(String.Format("No object to read '{0}' into.", name), GH_Message_Type.error)
        Return False
      End If
      Dim chunk As GH_IReader = m_root.FindChunk(name)
      If chunk Is Nothing Then
        AddMessage(String.Format("The archive holds no '{0}'.", name), GH_Message_Type.error)
        Return False
      End If
      Try
        If obj.Read(chunk) Then Return True
        AddMessage(String.Format("Reading '{0}' failed.", name), GH_Message_Type.error)
      Catch ex As Exception
        AddMessage(String.Format("Reading '{0}' failed: {1}", name, ex.Message), GH_Message_Type.error)
      End Try
      Return False
    End Function
#End Region

#Region "Forms"
    Public Function Serialize_Xml() As String
      Return GH_ArchiveFormat.ToXml(m_root)
    End Function

    ''' <summary>Replaces the content with that of an XML document. False when the text cannot be read.</summary>
    Public Function Deserialize_Xml(xml As String) As Boolean
      Dim root As New GH_Chunk(RootName, -1, Me)
      Try
        GH_ArchiveFormat.FromXml(root, xml)
      Catch ex As Exception
        AddMessage(String.Format("The XML text could not be read: {0}", ex.Message), GH_Message_Type.error)
        Return False
      End Try
      m_root = root
      Return True
    End Function

    Public Function Serialize_Binary() As Byte()
      Return GH_ArchiveFormat.ToBytes(m_root)
    End Function

    ''' <summary>Replaces the content with that of serialized bytes. False when they cannot be read.</summary>
    Public Function Deserialize_Binary(data As Byte()) As Boolean
      Dim root As New GH_Chunk(RootName, -1, Me)
      Try
        GH_ArchiveFormat.FromBytes(root, data)
      Catch ex As Exception
        AddMessage(String.Format("The data could not be read: {0}", ex.Message), GH_Message_Type.error)
        Return False
      End Try
      m_root = root
      Return True
    End Function

    Private Shared Function IsXmlPath(file_path As String) As Boolean
      Dim extension As String = IO.Path.GetExtension(file_path)
      Return String.Equals(extension, ".ghx", StringComparison.OrdinalIgnoreCase) OrElse
             String.Equals(extension, ".xml", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Writes the archive to a file and takes that file as its path. An existing file is replaced
    ''' only with overwrite; with createBackup it is first copied to a .ghbak file next to it.
    ''' </summary>
    Public Function WriteToFile(file_path As String, overwrite As Boolean, createBackup As Boolean) As Boolean
      If String.IsNullOrEmpty(file_path) Then
        AddMessage("No file path to write to.", GH_Message_Type.error)
        Return False
      End If
      Try
        If File.Exists(file_path) Then
          If Not overwrite Then
            AddMessage(String.Format("The file {0} already exists.", file_path), GH_Message_Type.error)
            Return False
          End If
          If createBackup Then File.Copy(file_path, IO.Path.ChangeExtension(file_path, ".ghbak"), True)
        End If
        m_path = file_path
        Dim data As Byte()
        If IsXmlPath(file_path) Then
          data = New UTF8Encoding(False).GetBytes(Serialize_Xml())
        Else
          data = Serialize_Binary()
        End If
        File.WriteAllBytes(file_path, data)
        Return True
      Catch ex As Exception
        AddMessage(String.Format("The file {0} could not be written: {1}", file_path, ex.Message), GH_Message_Type.error)
        Return False
      End Try
    End Function

    ''' <summary>Reads a file in either form and takes it as the archive path. False when it cannot be read.</summary>
    Public Function ReadFromFile(file_path As String) As Boolean
      If String.IsNullOrEmpty(file_path) OrElse Not File.Exists(file_path) Then
        AddMessage(String.Format("The file {0} does not exist.", file_path), GH_Message_Type.error)
        Return False
      End If
      Dim data As Byte()
      Try
        data = File.ReadAllBytes(file_path)
      Catch ex As Exception
        AddMessage(String.Format("The file {0} could not be read: {1}", file_path, ex.Message), GH_Message_Type.error)
        Return False
      End Try
      Dim previous As String = m_path
      m_path = file_path
      Dim ok As Boolean
      If GH_ArchiveFormat.IsBinary(data) Then
        ok = Deserialize_Binary(data)
      Else
        Dim text As String
        Using reader As New StreamReader(New MemoryStream(data), Encoding.UTF8, True)
          text = reader.ReadToEnd()
        End Using
        ok = Deserialize_Xml(text)
      End If
      If Not ok Then m_path = previous
      Return ok
    End Function
#End Region

#Region "Messages"
    Public Sub AddMessage(m As String, t As GH_Message_Type)
      m_messages.Add(New KeyValuePair(Of GH_Message_Type, String)(t, m))
    End Sub

    Public Sub ClearMessages()
      m_messages.Clear()
    End Sub

    Public Function MessageCount() As Integer
      Return m_messages.Count
    End Function

    ''' <summary>The number of messages of the chosen severities.</summary>
    Public Function MessageCount(info As Boolean, warning As Boolean, [error] As Boolean) As Integer
      Dim count As Integer = 0
      For Each message As KeyValuePair(Of GH_Message_Type, String) In m_messages
        Select Case message.Key
          Case GH_Message_Type.info : If info Then count += 1
          Case GH_Message_Type.warning : If warning Then count += 1
          Case GH_Message_Type.error : If [error] Then count += 1
        End Select
      Next
      Return count
    End Function

    ''' <summary>Shows the messages, one a line with their severity, in a modal window.</summary>
    Public Sub ShowMessageLog()
      Dim lines As New StringBuilder()
      For Each message As KeyValuePair(Of GH_Message_Type, String) In m_messages
        lines.AppendFormat("{0}: {1}", message.Key, message.Value).AppendLine()
      Next
      Using form As New Form()
        form.Text = "Archive messages"
        form.StartPosition = FormStartPosition.CenterScreen
        form.Size = New Drawing.Size(600, 400)
        Dim box As New TextBox With {
          .Multiline = True,
          .ReadOnly = True,
          .ScrollBars = ScrollBars.Both,
          .WordWrap = False,
          .Dock = DockStyle.Fill,
          .Text = lines.ToString()
        }
        form.Controls.Add(box)
        form.ShowDialog()
      End Using
    End Sub
#End Region

#Region "File dialogs"
    Private Const FileFilter As String = "Definition files (*.gh;*.ghx)|*.gh;*.ghx|Binary files (*.gh)|*.gh|XML files (*.ghx)|*.ghx|All files (*.*)|*.*"

    ''' <summary>Asks for a file to save to, starting from path. True (with the chosen path) unless cancelled.</summary>
    Public Shared Function SaveFileDialog(title As String, ByRef path As String, owner As IWin32Window) As Boolean
      Using dialog As New System.Windows.Forms.SaveFileDialog()
        dialog.Title = title
        dialog.Filter = FileFilter
        dialog.DefaultExt = "gh"
        dialog.AddExtension = True
        dialog.OverwritePrompt = True
        If Not String.IsNullOrEmpty(path) Then
          dialog.FileName = IO.Path.GetFileName(path)
          Dim folder As String = IO.Path.GetDirectoryName(path)
          If Not String.IsNullOrEmpty(folder) Then dialog.InitialDirectory = folder
        End If
        If dialog.ShowDialog(owner) <> DialogResult.OK Then Return False
        path = dialog.FileName
        Return True
      End Using
    End Function

    ''' <summary>
    ''' Asks for a file to open, starting in the folder path. True (with the chosen path) unless
    ''' cancelled.
    ''' </summary>
    Public Shared Function OpenFileDialog(title As String, ByRef path As String, checkFileExists As Boolean, owner As IWin32Window) As Boolean
      Using dialog As New System.Windows.Forms.OpenFileDialog()
        dialog.Title = title
        dialog.Filter = FileFilter
        dialog.CheckFileExists = checkFileExists
        If Not String.IsNullOrEmpty(path) Then dialog.InitialDirectory = path
        If dialog.ShowDialog(owner) <> DialogResult.OK Then Return False
        path = dialog.FileName
        Return True
      End Using
    End Function
#End Region

  End Class

End Namespace
