Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports GH_IO.Types

Namespace GH_IO.Serialization

  ''' <summary>
  ''' A named node of an archive: items (named values, each with an optional index) and child
  ''' chunks, kept in the order they were added. Names compare without regard to case. Setting an
  ''' item or creating a chunk with a name and index already present replaces the old one in place.
  ''' </summary>
  Partial Public Class GH_Chunk
    Implements GH_IReader, GH_IWriter

    ''' <summary>
    ''' Set by the constructor and replaced by both Read overloads; it is half of the key that the
    ''' parent chunk stores this chunk under.
    ''' </summary>
    Private m_name As String
    ''' <summary>
    ''' A value below zero means the chunk has no index. ToString and WriteElement then print or
    ''' write the name alone, and the XML Read sets -1 when the attribute is absent.
    ''' </summary>
    Private m_index As Integer
    ''' <summary>
    ''' May be Nothing, for a loose chunk. Child chunks created, copied or read by this chunk get
    ''' this same archive.
    ''' </summary>
    Private m_archive As GH_Archive
    ''' <summary>
    ''' m_items keeps insertion order for writing, and m_itemTable gives lookup by Key(name, index).
    ''' PutItem, RemoveItem and Clear always change both together, so any new code that edits one
    ''' must also edit the other.
    ''' </summary>
    Private ReadOnly m_items As New List(Of GH_Item)
    Private ReadOnly m_itemTable As New Dictionary(Of String, GH_Item)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Same pairing as the items: m_chunks keeps the order and m_chunkTable does the
    ''' case-insensitive lookup. PutChunk, RemoveChunk and Clear keep the two in step.
    ''' </summary>
    Private ReadOnly m_chunks As New List(Of GH_Chunk)
    Private ReadOnly m_chunkTable As New Dictionary(Of String, GH_Chunk)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Comments live only in the XML form. The binary Write drops them, and CopyValuesFromChunk
    ''' appends the other chunk's comments without checking for duplicates.
    ''' </summary>
    Private ReadOnly m_comments As New List(Of String)

    ''' <summary>
    ''' A null name is rejected here, so every chunk in m_chunks has a name that Key can join. The
    ''' index and the archive are taken as given.
    ''' </summary>
    Protected Friend Sub New(name As String, index As Integer, archive As GH_Archive)
      If name Is Nothing Then Throw New ArgumentNullException("name")
      m_name = name
      m_index = index
      m_archive = archive
    End Sub

#Region "Properties"
    Public ReadOnly Property Archive As GH_Archive Implements GH_IChunk.Archive
      Get
        Return m_archive
      End Get
    End Property

    Public ReadOnly Property ArchiveLocation As String Implements GH_IChunk.ArchiveLocation
      Get
        ' A loose chunk has no archive, so it has no location.
        If m_archive Is Nothing Then Return Nothing
        Return m_archive.Path
      End Get
    End Property

    Public ReadOnly Property Name As String Implements GH_IChunk.Name
      Get
        Return m_name
      End Get
    End Property

    Public ReadOnly Property Index As Integer Implements GH_IChunk.Index
      Get
        Return m_index
      End Get
    End Property

    Public ReadOnly Property ItemCount As Integer Implements GH_IChunk.ItemCount
      Get
        Return m_items.Count
      End Get
    End Property

    ''' <summary>A copy of the item list, in the order the items were set.</summary>
    Public ReadOnly Property Items As List(Of GH_Item) Implements GH_IChunk.Items
      Get
        ' Returning a copy keeps callers from reordering or adding to m_items behind m_itemTable's
        ' back. The GH_Item objects themselves are shared, not copied.
        Return New List(Of GH_Item)(m_items)
      End Get
    End Property

    Public ReadOnly Property ChunkCount As Integer Implements GH_IChunk.ChunkCount
      Get
        Return m_chunks.Count
      End Get
    End Property

    ''' <summary>A copy of the child chunk list, in the order the chunks were created.</summary>
    Public ReadOnly Property Chunks As List(Of GH_IChunk) Implements GH_IChunk.Chunks
      Get
        Return New List(Of GH_IChunk)(m_chunks)
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' For example, name "Curve" with index 2 and three items gives "Curve(2) [3 items, 0
      ' chunks]". With index -1 it gives "Curve [3 items, 0 chunks]".
      Dim key As String = If(m_index < 0, m_name, String.Format("{0}({1})", m_name, m_index))
      Return String.Format("{0} [{1} items, {2} chunks]", key, m_items.Count, m_chunks.Count)
    End Function
#End Region

#Region "Messages and comments"
    ''' <summary>Messages go to the archive; a chunk without one writes them to the trace log.</summary>
    Public Sub AddMessage(m As String, t As GH_Message_Type) Implements GH_IChunk.AddMessage
      ' With an archive, the message goes to the archive's own AddMessage.
      If m_archive IsNot Nothing Then
        m_archive.AddMessage(m, t)
      Else
        ' Without an archive, the message goes to System.Diagnostics.Trace, for example "Warning:
        ' text".
        Trace.WriteLine(String.Format("{0}: {1}", t, m))
      End If
    End Sub

    Public Sub AddComment(comment_text As String) Implements GH_IWriter.AddComment
      ' A Nothing comment is dropped, so WriteElement can call Replace on every stored comment.
      If comment_text Is Nothing Then Return
      m_comments.Add(comment_text)
    End Sub

#End Region

#Region "Items"
    Private Shared Function Key(name As String, index As Integer) As String
      ' The NUL character keeps name and index apart. ("A1", 2) gives "A1" + NUL + "2" and ("A",
      ' 12) gives "A" + NUL + "12", so they never collide. The invariant culture keeps the digits
      ' the same on every machine.
      Return name & ChrW(0) & index.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Sub StoreItem(name As String, index As Integer, type As GH_Types, value As Object)
      ' Every item set through the typed writer methods ends up in PutItem, so the
      ' replace-in-place rule below applies to all of them.
      PutItem(New GH_Item(name, index, type, value))
    End Sub

    Private Sub PutItem(item As GH_Item)
      Dim k As String = Key(item.Name, item.Index)
      Dim old As GH_Item = Nothing
      ' On a duplicate key, the new item takes the old one's position. For items A, B, C, setting
      ' B again gives A, B', C, and the written order is unchanged. IndexOf is a linear scan of
      ' the list.
      If m_itemTable.TryGetValue(k, old) Then
        m_items(m_items.IndexOf(old)) = item
      Else
        m_items.Add(item)
      End If
      ' The table entry is always overwritten, so it points at the same object as the list slot.
      m_itemTable(k) = item
    End Sub

    Public Function ItemExists(item_name As String) As Boolean Implements GH_IReader.ItemExists
      ' The one-argument overloads look up index -1. An item stored with index 0 is therefore not
      ' found by its name alone.
      Return FindItem(item_name, -1) IsNot Nothing
    End Function
    Public Function ItemExists(item_name As String, item_index As Integer) As Boolean Implements GH_IReader.ItemExists
      Return FindItem(item_name, item_index) IsNot Nothing
    End Function

    ''' <summary>The item of that name (and index), or Nothing.</summary>
    Public Function FindItem(item_name As String) As GH_Item Implements GH_IReader.FindItem
      Return FindItem(item_name, -1)
    End Function
    Public Function FindItem(item_name As String, item_index As Integer) As GH_Item Implements GH_IReader.FindItem
      ' A Nothing name gives Nothing. Otherwise the lookup ignores case, because the table uses
      ' StringComparer.OrdinalIgnoreCase.
      If item_name Is Nothing Then Return Nothing
      Dim item As GH_Item = Nothing
      m_itemTable.TryGetValue(Key(item_name, item_index), item)
      Return item
    End Function

    ''' <summary>
    ''' The message names the chunk, and adds "(index)" only when an index was asked for. For
    ''' example: Chunk 'Object' has no item 'Width(3)'.
    ''' </summary>
    Private Function FindItemOrThrow(item_name As String, item_index As Integer) As GH_Item
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item IsNot Nothing Then Return item
      If item_index < 0 Then
        Throw New KeyNotFoundException(String.Format("Chunk '{0}' has no item '{1}'.", m_name, item_name))
      End If
      Throw New KeyNotFoundException(String.Format("Chunk '{0}' has no item '{1}({2})'.", m_name, item_name, item_index))
    End Function

    Public Function RemoveItem(itemName As String) As Boolean Implements GH_IWriter.RemoveItem
      Return RemoveItem(itemName, -1)
    End Function
    Public Function RemoveItem(itemName As String, itemIndex As Integer) As Boolean Implements GH_IWriter.RemoveItem
      ' The lookup goes through FindItem, so a Nothing name or a missing item returns False
      ' without changing anything.
      Dim item As GH_Item = FindItem(itemName, itemIndex)
      If item Is Nothing Then Return False
      m_items.Remove(item)
      ' The item's own name and index are used to build the key. This matches the key PutItem
      ' stored, even if the caller's name differs in case.
      m_itemTable.Remove(Key(item.Name, item.Index))
      Return True
    End Function
#End Region

#Region "Chunks"
    Public Function ChunkExists(chunk_name As String) As Boolean Implements GH_IReader.ChunkExists
      Return FindChunk(chunk_name, -1) IsNot Nothing
    End Function
    Public Function ChunkExists(chunk_name As String, chunk_index As Integer) As Boolean Implements GH_IReader.ChunkExists
      Return FindChunk(chunk_name, chunk_index) IsNot Nothing
    End Function

    ''' <summary>The child chunk of that name (and index), or Nothing.</summary>
    Public Function FindChunk(chunk_name As String) As GH_IReader Implements GH_IReader.FindChunk
      Return FindChunk(chunk_name, -1)
    End Function
    Public Function FindChunk(chunk_name As String, chunk_index As Integer) As GH_IReader Implements GH_IReader.FindChunk
      If chunk_name Is Nothing Then Return Nothing
      Dim chunk As GH_Chunk = Nothing
      m_chunkTable.TryGetValue(Key(chunk_name, chunk_index), chunk)
      Return chunk
    End Function

    Public Function CreateChunk(chunk_name As String) As GH_IWriter Implements GH_IWriter.CreateChunk
      Return CreateChunk(chunk_name, -1)
    End Function
    Public Function CreateChunk(chunk_name As String, chunk_index As Integer) As GH_IWriter Implements GH_IWriter.CreateChunk
      ' The new chunk shares this chunk's archive. If a child with the same name and index exists,
      ' it is replaced together with all its content. A Nothing name throws ArgumentNullException
      ' from the constructor.
      Return PutChunk(New GH_Chunk(chunk_name, chunk_index, m_archive))
    End Function

    Private Function PutChunk(chunk As GH_Chunk) As GH_Chunk
      Dim k As String = Key(chunk.m_name, chunk.m_index)
      Dim old As GH_Chunk = Nothing
      If m_chunkTable.TryGetValue(k, old) Then
        ' A replacing chunk keeps the old one's position among the children, just as PutItem does
        ' for items.
        m_chunks(m_chunks.IndexOf(old)) = chunk
      Else
        m_chunks.Add(chunk)
      End If
      m_chunkTable(k) = chunk
      Return chunk
    End Function

    Public Function RemoveChunk(chunk_name As String) As Boolean Implements GH_IWriter.RemoveChunk
      Return RemoveChunk(FindChunk(chunk_name, -1))
    End Function
    Public Function RemoveChunk(chunk_name As String, chunk_index As Integer) As Boolean Implements GH_IWriter.RemoveChunk
      Return RemoveChunk(FindChunk(chunk_name, chunk_index))
    End Function
    Public Function RemoveChunk(chunk As GH_IChunk) As Boolean Implements GH_IWriter.RemoveChunk
      ' Only GH_Chunk instances that are actually in m_chunks can be removed. Any other GH_IChunk,
      ' or Nothing from a failed FindChunk, gives False.
      Dim c As GH_Chunk = TryCast(chunk, GH_Chunk)
      If c Is Nothing OrElse Not m_chunks.Remove(c) Then Return False
      ' The table entry is removed only after the list removal succeeded, so the two never
      ' disagree.
      m_chunkTable.Remove(Key(c.m_name, c.m_index))
      Return True
    End Function
#End Region

#Region "Copies"
    ''' <summary>A loose deep copy of this chunk: name, index, items, comments and all child chunks.</summary>
    Public Function CopyValuesToChunk() As GH_Chunk
      ' The copy starts empty. CopyValuesFromChunk then fills it, so child chunks become new
      ' objects while the GH_Item objects are shared with this chunk.
      Dim copy As New GH_LooseChunk(m_name, m_index)
      copy.CopyValuesFromChunk(Me)
      Return copy
    End Function

    ''' <summary>
    ''' Copies the items, comments and child chunks of another chunk into this one. Items and
    ''' chunks of the same name and index are replaced; others already here stay.
    ''' </summary>
    Public Sub CopyValuesFromChunk(other As GH_Chunk)
      If other Is Nothing Then Throw New ArgumentNullException("other")
      ' Copying a chunk into itself would make PutItem replace entries in m_items while that same
      ' list is being enumerated, which throws. It would also double the comments.
      If other Is Me Then Return
      For Each item As GH_Item In other.m_items
        PutItem(item)
      Next
      m_comments.AddRange(other.m_comments)
      For Each chunk As GH_Chunk In other.m_chunks
        ' Each child is copied recursively into a fresh chunk that takes this chunk's archive, not
        ' the source's.
        Dim copy As New GH_Chunk(chunk.m_name, chunk.m_index, m_archive)
        copy.CopyValuesFromChunk(chunk)
        PutChunk(copy)
      Next
    End Sub

    ''' <summary>Drops every item, comment and child chunk.</summary>
    Friend Sub Clear()
      ' The lists and tables are cleared together, so no stale key can point at a removed item.
      m_items.Clear()
      m_itemTable.Clear()
      m_chunks.Clear()
      m_chunkTable.Clear()
      m_comments.Clear()
    End Sub
#End Region

#Region "Binary form"
    ''' <summary>Writes name, index, items and child chunks. Comments are not kept in this form.</summary>
    Public Sub Write(writer As BinaryWriter) Implements GH_IChunk.Write
      ' The fields are written in this order: name, index, item count, items, chunk count, then
      ' each child recursively. The binary Read expects exactly this order.
      writer.Write(m_name)
      writer.Write(m_index)
      writer.Write(m_items.Count)
      For Each item As GH_Item In m_items
        item.Write(writer)
      Next
      writer.Write(m_chunks.Count)
      For Each chunk As GH_Chunk In m_chunks
        chunk.Write(writer)
      Next
    End Sub

    ''' <summary>Replaces the name, index and content of this chunk with the ones read.</summary>
    Public Sub Read(reader As BinaryReader) Implements GH_IChunk.Read
      ' Clearing first means the chunk ends up holding only what is read, and nothing that was in
      ' it before.
      Clear()
      m_name = reader.ReadString()
      m_index = reader.ReadInt32()
      Dim itemCount As Integer = reader.ReadInt32()
      ' A count of zero or less runs no iterations. If the stream holds a repeated name and index,
      ' the later item replaces the earlier one at the earlier one's position.
      For i As Integer = 1 To itemCount
        PutItem(GH_Item.Read(reader))
      Next
      Dim chunkCount As Integer = reader.ReadInt32()
      For i As Integer = 1 To chunkCount
        ' The empty name and -1 are placeholders that the child's own Read overwrites.
        Dim chunk As New GH_Chunk(String.Empty, -1, m_archive)
        chunk.Read(reader)
        PutChunk(chunk)
      Next
    End Sub
#End Region

#Region "XML form"
    ''' <summary>
    ''' Writes &lt;chunk name="" index=""&gt; holding the comments, &lt;items count=""&gt; and
    ''' &lt;chunks count=""&gt;.
    ''' </summary>
    Public Sub Write(writer As XmlWriter) Implements GH_IChunk.Write
      ' Nested chunks always use the element name "chunk". WriteElement lets the caller choose
      ' another name for the outermost element only.
      WriteElement(writer, "chunk")
    End Sub

    Friend Sub WriteElement(writer As XmlWriter, elementName As String)
      writer.WriteStartElement(elementName)
      writer.WriteAttributeString("name", m_name)
      ' A negative index writes no attribute. The XML Read maps that absence back to -1.
      If m_index >= 0 Then writer.WriteAttributeString("index", m_index.ToString(CultureInfo.InvariantCulture))
      ' Padding with spaces keeps a comment from ending in "-", which XML forbids. Read trims the
      ' padding away, but the "- -" replacement is not undone.
      For Each comment As String In m_comments
        ' "--" may not appear inside an XML comment.
        writer.WriteComment(" " & comment.Replace("--", "- -") & " ")
      Next
      ' Empty sections are left out entirely. Read treats a missing "items" or "chunks" element as
      ' empty.
      If m_items.Count > 0 Then
        writer.WriteStartElement("items")
        ' The count attribute is informational only. The XML Read ignores it and takes whatever
        ' item elements are present.
        writer.WriteAttributeString("count", m_items.Count.ToString(CultureInfo.InvariantCulture))
        For Each item As GH_Item In m_items
          item.Write(writer)
        Next
        writer.WriteEndElement()
      End If
      If m_chunks.Count > 0 Then
        writer.WriteStartElement("chunks")
        writer.WriteAttributeString("count", m_chunks.Count.ToString(CultureInfo.InvariantCulture))
        For Each chunk As GH_Chunk In m_chunks
          chunk.Write(writer)
        Next
        writer.WriteEndElement()
      End If
      writer.WriteEndElement()
    End Sub

    ''' <summary>Replaces the name, index and content of this chunk with those of a chunk element.</summary>
    Public Sub Read(node As XmlNode) Implements GH_IChunk.Read
      If node Is Nothing Then Throw New ArgumentNullException("node")
      Dim element As XmlElement = TryCast(node, XmlElement)
      ' A node that is not an element throws before Clear runs, so the chunk keeps its previous
      ' content.
      If element Is Nothing Then Throw New InvalidDataException("A chunk must be read from an XML element.")
      Clear()
      ' GetAttribute returns an empty string when the attribute is missing, so a chunk element
      ' without a name reads as the name "".
      m_name = element.GetAttribute("name")
      m_index = -1
      ' The index text is parsed in the invariant culture, matching WriteElement. Text that is not
      ' an Int32 throws FormatException or OverflowException.
      If element.HasAttribute("index") Then m_index = Integer.Parse(element.GetAttribute("index"), CultureInfo.InvariantCulture)
      For Each child As XmlNode In element.ChildNodes
        Select Case child.NodeType
          Case XmlNodeType.Comment
            ' Trim strips the spaces that WriteElement put around each comment.
            m_comments.Add(child.Value.Trim())
          Case XmlNodeType.Element
            ' Any other element, and any text or whitespace node, is skipped without error.
            Select Case child.Name
              Case "items"
                For Each sub_node As XmlNode In child.ChildNodes
                  ' Only "item" elements are read, so the DirectCast cannot fail. A repeated name
                  ' and index replaces the earlier item in place.
                  If sub_node.NodeType = XmlNodeType.Element AndAlso sub_node.Name = "item" Then
                    PutItem(GH_Item.Read(DirectCast(sub_node, XmlElement)))
                  End If
                Next
              Case "chunks"
                For Each sub_node As XmlNode In child.ChildNodes
                  If sub_node.NodeType = XmlNodeType.Element AndAlso sub_node.Name = "chunk" Then
                    ' The placeholder name and index are replaced when the child reads its own
                    ' element.
                    Dim chunk As New GH_Chunk(String.Empty, -1, m_archive)
                    chunk.Read(sub_node)
                    PutChunk(chunk)
                  End If
                Next
            End Select
        End Select
      Next
    End Sub
#End Region

#Region "Paths"
    ''' <summary>The folder a base path stands for: itself when it is a folder, else its parent.</summary>
    Private Shared Function BaseFolder(basePath As String) As String
      If String.IsNullOrEmpty(basePath) Then Return Nothing
      ' An existing directory is used as it is. Any other path is treated as a file, so
      ' "C:\work\def.gh" gives "C:\work". A directory that does not exist yet also counts as a
      ' file.
      If Directory.Exists(basePath) Then Return Path.GetFullPath(basePath)
      Return Path.GetDirectoryName(Path.GetFullPath(basePath))
    End Function

    ''' <summary>
    ''' The path of a file relative to a base folder, for example "..\images\a.png", or Nothing
    ''' when there is no base or the two share no root.
    ''' </summary>
    Private Shared Function RelativePath(absolutePath As String, basePath As String) As String
      If String.IsNullOrEmpty(absolutePath) Then Return Nothing
      Dim folder As String = BaseFolder(basePath)
      If folder Is Nothing Then Return Nothing
      Dim target As String = Path.GetFullPath(absolutePath)
      ' Paths compare case-insensitively where the separator is a backslash, as on Windows, and
      ' exactly elsewhere.
      Dim comparison As StringComparison = If(Path.DirectorySeparatorChar = "\"c, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
      ' Different roots, such as C:\ and D:\, give Nothing because no relative path can join them.
      If Not String.Equals(Path.GetPathRoot(folder), Path.GetPathRoot(target), comparison) Then Return Nothing

      Dim separators As Char() = {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}
      Dim from As String() = folder.Split(separators, StringSplitOptions.RemoveEmptyEntries)
      Dim [to] As String() = target.Split(separators, StringSplitOptions.RemoveEmptyEntries)
      Dim common As Integer = 0
      ' The loop stops one part short of the target's end, so the file name always lands in parts.
      ' For folder C:\work\defs and target C:\work\images\a.png, common becomes 2.
      While common < from.Length AndAlso common < [to].Length - 1 AndAlso String.Equals(from(common), [to](common), comparison)
        common += 1
      End While

      Dim parts As New List(Of String)
      ' Climbing from the base: with the example above, one ".." for "defs". The appended target
      ' parts then give "..\images\a.png".
      For i As Integer = common To from.Length - 1
        parts.Add("..")
      Next
      For i As Integer = common To [to].Length - 1
        parts.Add([to](i))
      Next
      Return String.Join(Path.DirectorySeparatorChar.ToString(), parts)
    End Function

    Private Shared Function ResolvePath(relativePath As String, basePath As String) As String
      If String.IsNullOrEmpty(relativePath) Then Return Nothing
      Dim folder As String = BaseFolder(basePath)
      If folder Is Nothing Then Return Nothing
      ' Both separator kinds are mapped to the local one, so a relative path stored on one system
      ' resolves on another.
      Dim local As String = relativePath.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
      ' GetFullPath collapses the "..". For base C:\work\defs\x.gh and "..\images\a.png", the
      ' result is C:\work\images\a.png.
      Return Path.GetFullPath(Path.Combine(folder, local))
    End Function
#End Region

  End Class

End Namespace
