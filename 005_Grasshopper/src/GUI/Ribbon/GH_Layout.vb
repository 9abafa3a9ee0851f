Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel

Imports System.IO

Namespace Grasshopper.GUI.Ribbon
''' <summary>
''' Defines the serialized layout of a Grasshopper ribbon
''' </summary>
Public Class GH_Layout
  Implements GH_IO.GH_ISerializable

  Private m_path As String = Nothing
  Private m_tabs As New List(Of GH_LayoutTab)

#Region " Construction "
  ''' <summary>
  ''' Initializes a new, empty layout.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Initializes a new layout as a duplicate of another layout.
  ''' </summary>
  Public Sub New(ByVal other As GH_Layout)
    ' Each tab is wrapped in a new GH_LayoutTab, so the two layouts do not share a tab list.
    FilePath = other.FilePath
    For Each t In other.Tabs
      Tabs.Add(New GH_LayoutTab(t))
    Next
  End Sub
#End Region

#Region " Properties "

  ''' <summary>
  ''' Attemps to extract the name of this Layout file, or defaults to "unnamed" if unsuccessful.
  ''' </summary>
  Public ReadOnly Property Name As String
    Get
      ' GetFileNameWithoutExtension can throw on invalid path characters, and the catch maps that
      ' to "unnamed".
      If (String.IsNullOrEmpty(FilePath)) Then Return "unnamed"

      Try
        Return Path.GetFileNameWithoutExtension(FilePath)
      Catch ex As Exception
        Return "unnamed"
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets the path to the file where this layout is saved. The value may be null.
  ''' </summary>
  Public Property FilePath As String
    Get
      Return m_path
    End Get
    Set(value As String)
      m_path = value
    End Set
  End Property

  ''' <summary>
  ''' Gets the tab definitions in this layout. To add tabs, use the AddTab() method.
  ''' </summary>
  Public ReadOnly Property Tabs As List(Of GH_LayoutTab)
    Get
      Return m_tabs
    End Get
  End Property
  Public Function FindTab(name As String) As GH_LayoutTab
    For Each t In m_tabs
      ' Names match case-insensitively, and the first match wins.
      If (t.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) Then Return t
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Gets the total number of tab definitions in this layout.
  ''' </summary>
  Public ReadOnly Property TabCount As Integer
    Get
      Return Tabs.Count
    End Get
  End Property
  ''' <summary>
  ''' Gets the total number of panel definitions in this layout.
  ''' </summary>
  Public ReadOnly Property PanelCount As Integer
    Get
      Dim cnt As Integer = 0
      For Each t In Tabs
        cnt += t.Panels.Count
      Next
      Return cnt
    End Get
  End Property
  ''' <summary>
  ''' Gets the total number of item definitions in this layout.
  ''' </summary>
  Public ReadOnly Property ItemCount As Integer
    Get
      Dim cnt As Integer = 0
      For Each t In Tabs
        For Each p In t.Panels
          cnt += p.Items.Count
        Next
      Next
      Return cnt
    End Get
  End Property

  ''' <summary>
  ''' Gets all item definitions in this layout.
  ''' </summary>
  Public ReadOnly Property Items As IEnumerable(Of GH_LayoutItem)
    Get
      Dim _list = New List(Of GH_LayoutItem)()
      For Each t In Tabs
        For Each p In t.Panels
          For Each i In p.Items
            _list.Add(i)
          Next
        Next
      Next
      _list.TrimExcess()
      Return _list.AsReadOnly()
    End Get
  End Property

#End Region

#Region " Methods "
  ''' <summary>
  ''' Adds a tab using the first unused name in the form 'Tab {0}' where '{0}' is an index.
  ''' </summary>
  Public Function AddTab() As GH_LayoutTab
    Dim tab_name = String.Empty
    ' Tries "Tab 1", "Tab 2" and so on, returning the first name not taken case-insensitively.
    For i = 1 To Int32.MaxValue
      tab_name = String.Format("Tab {0}", i)
      Dim Available = True
      For Each t In m_tabs
        If (t.Name.Equals(tab_name, StringComparison.OrdinalIgnoreCase)) Then
          Available = False
          Exit For
        End If
      Next

      If (Available) Then Return Me.AddTab(tab_name)
    Next

    ' The GUID name is reached only if no numbered name was free.
    Return Me.AddTab(Guid.NewGuid.ToString())
  End Function

  ''' <summary>
  ''' Adds a named tab.
  ''' </summary>
  ''' <param name="name">Name of the new tab. If a tab with the same name already exists, it is returned.</param>
  ''' <returns>Newly added tab.</returns>
  Public Function AddTab(ByVal name As String) As GH_LayoutTab
    ' A duplicate name returns the existing tab unchanged, leaving its Selected state as it was.
    For Each t In Tabs
      If (t.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) Then Return t
    Next

    Dim tab As New GH_LayoutTab(name)
    Tabs.Add(tab)
    ' Only the first tab ever added through this method becomes selected.
    If (Tabs.Count = 1) Then
      tab.Selected = True
    End If
    Return tab
  End Function

  ''' <summary>
  ''' Adds a new item to the layout.
  ''' </summary>
  ''' <param name="category">Category for this item.</param>
  ''' <param name="subcategory">Subcategory for this item.</param>
  ''' <param name="id">Unique Component ID</param>
  Public Sub AddItem(category As String, subcategory As String, id As Guid)
    AddItem(category, subcategory, New GH_LayoutItem(id, Kernel.GH_Exposure.primary))
  End Sub
  ''' <summary>
  ''' Adds a new item to the layout.
  ''' </summary>
  ''' <param name="category">Category for this item.</param>
  ''' <param name="subcategory">Subcategory for this item.</param>
  ''' <param name="id">Unique Component ID</param>
  ''' <param name="exposure">Exposure target for this item.</param>
  Public Sub AddItem(category As String, subcategory As String, id As Guid, exposure As GH_Exposure)
    AddItem(category, subcategory, New GH_LayoutItem(id, exposure))
  End Sub
  ''' <summary>
  ''' Adds a new item to the layout.
  ''' </summary>
  ''' <param name="category">Category for this item.</param>
  ''' <param name="subcategory">Subcategory for this item.</param>
  ''' <param name="item">Item to add.</param>
  Public Sub AddItem(category As String, subcategory As String, item As GH_LayoutItem)
    If (item Is Nothing) Then Throw New ArgumentNullException("item")
    ' Empty names fall back to "Misc" and "Default". Tab and panel lookups are case-insensitive
    ' and create only what is missing. Items are not checked for duplicates, so adding the same id
    ' twice lists it twice.
    If (String.IsNullOrEmpty(category)) Then category = "Misc"
    If (String.IsNullOrEmpty(subcategory)) Then subcategory = "Default"

    Dim target_tab As GH_LayoutTab = Nothing
    Dim target_panel As GH_LayoutPanel = Nothing

    For Each t In Tabs
      If (t.Name.Equals(category, StringComparison.OrdinalIgnoreCase)) Then
        target_tab = t
        Exit For
      End If
    Next
    If (target_tab Is Nothing) Then
      ' Tabs created here are never marked Selected, unlike tabs added through AddTab(name).
      target_tab = New GH_LayoutTab(category)
      m_tabs.Add(target_tab)
    End If

    For Each p In target_tab.Panels
      If (p.Name.Equals(subcategory, StringComparison.OrdinalIgnoreCase)) Then
        target_panel = p
        Exit For
      End If
    Next
    If (target_panel Is Nothing) Then
      target_panel = New GH_LayoutPanel(subcategory)
      target_tab.Panels.Add(target_panel)
    End If

    target_panel.Items.Add(item)
  End Sub
#End Region

#Region " Serialization "
  ''' <summary>
  ''' Serializes this layout into an XML string.
  ''' </summary>
  ''' <returns>XML string or nothing on failure.</returns>
  Public Function Serialize() As String
    Try
      Dim chunk = New GH_LooseChunk("RibbonLayout")
      ' Write failures and exceptions both return Nothing instead of throwing.
      If Write(chunk) = False Then Return Nothing
      Return chunk.Serialize_Xml()
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Serializes this layout to disk.
  ''' </summary>
  ''' <param name="filepath">Path to serialize to.</param>
  Public Function Serialize(ByVal filepath As String) As Boolean
    Try
      Dim serialization = Me.Serialize()
      If serialization Is Nothing Then Return False
      ' An existing file is overwritten. FilePath is not updated here, unlike in Deserialize.
      File.WriteAllText(filepath, serialization)
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Deserializes this layout from disk.
  ''' </summary>
  Public Function Deserialize(ByVal filepath As String) As Boolean
    Try
      If File.Exists(filepath) = False Then Return False

      Dim serialization = File.ReadAllText(filepath)
      If serialization Is Nothing Then Return False
      ' An empty file fails without touching the current tabs or path.
      If serialization.Length = 0 Then Return False

      Dim chunk = New GH_LooseChunk("RibbonLayout")
      ' Read clears the tabs first, so an exception inside Read can leave the layout partly
      ' filled. An exception in Deserialize_Xml leaves the old tabs in place.
      chunk.Deserialize_Xml(serialization)
      Dim res = Read(chunk)
      ' This must follow Read, because Read resets FilePath to Nothing.
      Me.FilePath = filepath
      Return res
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Serializes this layout using a GH_IWriter interface.
  ''' </summary>
  Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
    ' TabCount is written first, and tab chunks are indexed from 0 to Count - 1 so that Read can
    ' find them by index.
    writer.SetInt32("TabCount", m_tabs.Count)
    For i = 0 To m_tabs.Count - 1
      Dim chunk = writer.CreateChunk("Tab", i)
      Me.Tabs(i).Write(chunk)
    Next
    Return True
  End Function
  ''' <summary>
  ''' Deserializes this layout from a GH_IReader interface.
  ''' </summary>
  Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
    FilePath = Nothing
    Tabs.Clear()
    ' Missing tab chunks are skipped, so fewer tabs than TabCount may be loaded.
    For i = 0 To reader.GetInt32("TabCount") - 1
      Dim chunk = reader.FindChunk("Tab", i)
      If chunk IsNot Nothing Then
        Dim tab As New GH_LayoutTab()
        tab.Read(chunk)
        Tabs.Add(tab)
      End If
    Next

    Return True
  End Function
#End Region

  ''' <summary>
  ''' The signature matches Comparison(Of String), so it can be passed to List.Sort.
  ''' </summary>
  Public Shared Function StringSort(ByVal a As String, ByVal b As String) As Integer
    ' Sort on leading whitespace before sorting on trimmed content.
    ' Character 8203 (Zero Width Space) is not trimmed by the String.Trim() method,
    ' and can be registered as white space by the Char.IsWhiteSpace() method.
    ' It is used as a unicode in-band control character to sort components to the 
    ' very beginning of the ribbon.
    For i = 0 To Math.Min(a.Length, b.Length) - 1
      If IsWhiteSpace(a, i) Then
        If IsWhiteSpace(b, i) Then
          ' Ignore whitespace and continue to next character
          Continue For
        Else
          Return -1
        End If
      Else
        If IsWhiteSpace(b, i) Then
          Return 1
        Else
          ' The first position where neither string has whitespace ends the prefix check. The
          ' string with more leading whitespace sorts first: "  x" comes before " a".
          Exit For
        End If
      End If
    Next

    ' After the prefix check, trimmed content is compared case-insensitively, so "a" and "A" are
    ' equal.
    Return String.Compare(a.Trim, b.Trim, StringComparison.OrdinalIgnoreCase)
  End Function
  Private Shared Function IsWhiteSpace(ByVal text As String, ByVal index As Integer) As Boolean
    ' An index outside the string counts as whitespace.
    If index < 0 OrElse index >= text.Length Then Return True
    Dim c = text(index)
    Return Char.IsWhiteSpace(c) OrElse c = ChrW(8203)
  End Function

End Class
End Namespace
