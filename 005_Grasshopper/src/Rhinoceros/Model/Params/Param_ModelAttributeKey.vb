' Holds text keys that name attributes of model content, and lets the user pick one from a combo
' box and tree in the context menu. When the menu opens on an unconnected input,
' BuildAttributesList reads the volatile data of ContentParam and fills two dictionaries: property
' paths grouped by content type name, and user-text keys. ReloadComboBox lists the groups of
' whichever dictionary Source selects, and RefreshTreeView turns the chosen group's dotted paths
' into nested nodes. Picking a node replaces the persistent data with that node's key and expires
' the solution. Source and the combo's selected index are saved with the parameter, and changing
' Source resets that index to 0.
Imports System.ComponentModel
Imports System.Reflection
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model.Params
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_ModelAttributeKey
    Inherits GH_PersistentParam(Of GH_String)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{17223436-22EA-4192-A683-0F97F9014D8C}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_AttributeType_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Attribute Key", "Attribute", "Contains a collection of attribute keys", "Params", "Model"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As GH_String
      ' Only plain strings are wrapped; any other input yields Nothing.
      If TypeOf data Is String Then Return New GH_String(CStr(data))
      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    ''' <summary>
    ''' Index of the combo box group last chosen in the menu, persisted so the same group shows when
    ''' the menu reopens.
    ''' </summary>
    Dim _SelectedIndex As Integer = 0
    Public Overloads Overrides Function Read(reader As GH_IReader) As Boolean
      ' Missing keys fall back to index 0 and the Property source.
      If Not reader.TryGetInt32("SelectedIndex", _SelectedIndex) Then
        _SelectedIndex = 0
      End If
      Dim source_int As Byte
      If Not reader.TryGetByte("AttributesSource", source_int) Then
        source_int = 0
      End If
      ' Assigning through the property resets _SelectedIndex to 0 whenever the read source differs
      ' from the current one, so the read order matters: reading index 3 and then source UserText
      ' into a param still on Property leaves the index at 0.
      Source = source_int
      Return MyBase.Read(reader)
    End Function

    Public Overloads Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetInt32("SelectedIndex", _SelectedIndex)
      ' Stored as a byte, so Property is written as 0 and UserText as 1.
      writer.SetByte("AttributesSource", CByte(_Source))
      Return MyBase.Write(writer)
    End Function

    Enum AttributeSource
      [Property]
      UserText
    End Enum

    Dim _Source As AttributeSource = AttributeSource.Property
    Public Property Source As AttributeSource
      Get
        Return _Source
      End Get
      Set(value As AttributeSource)
        ' The index points into the previous source's group list, so it is reset only when the
        ' source actually changes.
        If _Source <> value Then
          _Source = value
          _SelectedIndex = 0
        End If
      End Set
    End Property

    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Dim goString As New GetString()
      goString.SetCommandPrompt($"{TypeName} Attribute Name")
      goString.AcceptNothing(True)
      Dim result = goString.Get()
      If result = GetResult.String Then
        Dim strValue = goString.StringResult()
        value = New GH_String(strValue)
        Return GH_GetterResult.success
      Else
        Return GH_GetterResult.cancel
      End If
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As Windows.Forms.ToolStripDropDown)
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As Windows.Forms.ToolStripDropDown)
      ' Only an unconnected input with an active Rhino document gets the picker.
      If SourceCount = 0 AndAlso Kind = GH_ParamKind.input AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        Dim comboBox = New Windows.Forms.ComboBox With {
          .DropDownStyle = Windows.Forms.ComboBoxStyle.DropDownList,
          .Width = 250 * GH_GraphicsUtil.UiScale
        }
        Dim treeView = New Windows.Forms.TreeView With {
          .BorderStyle = Windows.Forms.BorderStyle.FixedSingle,
          .Width = 250 * GH_GraphicsUtil.UiScale,
          .Height = 200 * GH_GraphicsUtil.UiScale,
          .HideSelection = False,
          .Sorted = True
        }
        ' The Tag lets the combo's handler find its tree without a field on this class.
        comboBox.Tag = treeView
        AddHandler treeView.AfterSelect, AddressOf TreeView_SelectionChanged
        AddHandler comboBox.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged
        ' The dictionaries must be rebuilt first because ReloadComboBox reads them.
        BuildAttributesList()
        ReloadComboBox(comboBox)
        ' An empty group list adds neither control to the menu.
        If comboBox.Items.Count <> 0 Then
          ' A saved index past the end is clamped; with 3 groups and index 5, Math.Min(0, 2) gives
          ' 0.
          If _SelectedIndex >= comboBox.Items.Count Then
            _SelectedIndex = Math.Min(0, comboBox.Items.Count - 1)
          End If
          ' Setting the index raises ComboBox_SelectedIndexChanged, which refreshes the tree once;
          ' the refresh below repeats it after both controls are in the menu.
          comboBox.SelectedIndex = _SelectedIndex
          GH_DocumentObject.Menu_AppendCustomItem(menu, comboBox)
          GH_DocumentObject.Menu_AppendCustomItem(menu, treeView)
          RefreshTreeView(treeView, comboBox.SelectedItem)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Supplies the content whose types and user text feed the dictionaries; when Nothing, both
    ''' dictionaries stay empty.
    ''' </summary>
    Friend Property ContentParam As IGH_Param

    ''' <summary>
    ''' Maps a group name (a content type's TypeName, Default, Common Properties or All Properties)
    ''' to its dotted property paths.
    ''' </summary>
    Friend PropertyAttributes As New Dictionary(Of String, HashSet(Of String))

    ''' <summary>
    ''' Maps a group name to user-text keys; only the All Keys group is ever added.
    ''' </summary>
    Friend UserTextAttributes As New Dictionary(Of String, HashSet(Of String))

    Private Sub BuildAttributesList()
      PropertyAttributes.Clear()
      UserTextAttributes.Clear()
      If ContentParam IsNot Nothing Then
        Dim content = ContentParam.VolatileData.AllData(True)
        Dim types = New HashSet(Of Type)
        For Each item In content
          types.Add(item.GetType())
        Next
        ' With no content, a fixed Default group of four properties is offered.
        If types.Count > 0 Then
          For Each contentType In types
            Dim properties = New HashSet(Of String)
            GetPropertySet(contentType, properties, Nothing)
            PropertyAttributes.Add(contentType.GetCustomAttribute(Of TypeNameAttribute).TypeName, properties)
          Next
        Else
          Dim properties = New HashSet(Of String) From {"Path", "Name", "Notes", "Tags"}
          PropertyAttributes.Add("Default", properties)
        End If
        ' Two or more types add intersection and union groups; types with {Name, Path} and {Name,
        ' Tags} give Common Properties {Name} and All Properties {Name, Path, Tags}.
        If types.Count > 1 Then
          Dim common_properties = New HashSet(Of String)(PropertyAttributes.ElementAt(0).Value)
          For i = 1 To PropertyAttributes.Count - 1
            common_properties.IntersectWith(PropertyAttributes.ElementAt(i).Value)
          Next
          PropertyAttributes.Add("Common Properties", common_properties)
          Dim all_properties = New HashSet(Of String)(Enumerable.SelectMany(Of KeyValuePair(Of String, HashSet(Of String)), String)(PropertyAttributes, Function(x) x.Value))
          PropertyAttributes.Add("All Properties", all_properties)
        End If
        If content IsNot Nothing Then
          ' OfType skips items that are not model component content, and items without user text
          ' contribute no keys.
          Dim allKeys = New HashSet(Of String)(Enumerable.SelectMany(Of GH_ModelComponentContent, String)(content.OfType(Of GH_ModelComponentContent)(), Function(x) If(x.UserText Is Nothing, Array.Empty(Of String)(), x.UserText.Keys)))
          UserTextAttributes.Add("All Keys", allKeys)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Fills the combo with the group names of the dictionary chosen by Source: Common Properties
    ''' and All Properties come first, then the rest sorted by name.
    ''' </summary>
    Private Sub ReloadComboBox(combo As Windows.Forms.ComboBox)
      If combo Is Nothing Then
        combo = New Windows.Forms.ComboBox With {
          .DropDownStyle = Windows.Forms.ComboBoxStyle.DropDownList,
          .Width = 250 * GH_GraphicsUtil.UiScale
        }
      Else
        combo.Items.Clear()
      End If
      Dim attributeDictionary As Dictionary(Of String, HashSet(Of String)) = Nothing
      Select Case Source
        Case AttributeSource.Property
          attributeDictionary = PropertyAttributes
        Case AttributeSource.UserText
          attributeDictionary = UserTextAttributes
      End Select
      If attributeDictionary.ContainsKey("Common Properties") Then
        combo.Items.Add("Common Properties")
      End If
      If attributeDictionary.ContainsKey("All Properties") Then
        combo.Items.Add("All Properties")
      End If
      For Each item As KeyValuePair(Of String, HashSet(Of String)) In Enumerable.OrderBy(Of KeyValuePair(Of String, HashSet(Of String)), String)(attributeDictionary, Function(x) x.Key)
        If item.Key <> "Common Properties" AndAlso item.Key <> "All Properties" Then
          combo.Items.Add(item.Key)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Recursively adds public instance property names not marked non-browsable, each prefixed by
    ''' its parent path; recursion only enters property types implementing IGH_Goo, so a goo-typed
    ''' property P whose type has Name yields both P and P.Name.
    ''' </summary>
    Private Shared Sub GetPropertySet(type As Type, propertySet As ISet(Of String), path As String)
      If type Is Nothing Then Return
      Dim properties() As PropertyInfo = type.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
      For Each prop In properties
        Dim browsable = prop.GetCustomAttribute(Of BrowsableAttribute)()
        If browsable Is Nothing OrElse browsable.Browsable Then
          propertySet.Add(If(String.IsNullOrWhiteSpace(path), prop.Name, String.Join(".", path, prop.Name)))
          Dim propType = prop.PropertyType
          Dim iGooInterfaces = propType.GetInterfaces
          If iGooInterfaces.Contains(GetType(IGH_Goo)) Then
            GetPropertySet(propType, propertySet, If(String.IsNullOrWhiteSpace(path), prop.Name, String.Join(".", path, prop.Name)))
          End If
        End If
      Next
    End Sub

    Private Sub RefreshTreeView(treeView As Windows.Forms.TreeView, sourceType As String)
      ' Detached during the rebuild so the programmatic selection below does not overwrite
      ' persistent data.
      RemoveHandler treeView.AfterSelect, AddressOf TreeView_SelectionChanged
      treeView.BeginUpdate()
      treeView.Nodes.Clear()
      Dim attributes = New HashSet(Of String)()
      If Source = AttributeSource.Property Then
        PropertyAttributes.TryGetValue(sourceType, attributes)
      ElseIf Source = AttributeSource.UserText Then
        UserTextAttributes.TryGetValue(sourceType, attributes)
      End If
      ' Each dotted path becomes a chain of nodes; a node's text is one segment and its key is the
      ' full path of the attribute that created it.
      For Each attribute In attributes
        Dim attributeTree = attribute.Split(".")
        If Not attribute.Contains(".") Or attributeTree.Length <= 1 Then
          treeView.Nodes.Add(attribute, attribute)
        End If
        Dim nextNode As Windows.Forms.TreeNode = Nothing
        Dim previousNodeString = attributeTree(0)
        For idx = 0 To attributeTree.Length - 1
          If nextNode IsNot Nothing Then
            previousNodeString = $"{nextNode.FullPath.Replace("\"c, "."c)}.{attributeTree(idx)}"
          End If
          ' Lookup is by key, so a prefix node already present is reused; for A.B after A, the A
          ' node is found and B is added under it with key A.B.
          Dim nodes = treeView.Nodes.Find(previousNodeString, True)
          If nodes.Length <= 0 Then
            If nextNode Is Nothing Then
              nextNode = treeView.Nodes.Add(attribute, attributeTree(idx))
            Else
              nextNode = nextNode.Nodes.Add(attribute, attributeTree(idx))
            End If
          Else
            nextNode = nodes(0)
          End If
        Next
      Next
      ' Re-selects the stored key so the tree shows the current value; with several stored values
      ' the last match wins.
      For Each item As GH_String In PersistentData.OfType(Of GH_String)
        Dim nodes = treeView.Nodes.Find(item.Value, True)
        If nodes.Count > 0 Then
          treeView.SelectedNode = nodes(0)
        End If
      Next
      treeView.EndUpdate()
      AddHandler treeView.AfterSelect, AddressOf TreeView_SelectionChanged
    End Sub

    ''' <summary>
    ''' Replaces persistent data with the selected node's key, recording an undo event first, then
    ''' expires the solution so the change propagates.
    ''' </summary>
    Private Sub TreeView_SelectionChanged(sender As Object, e As EventArgs)
      Dim treeView = TryCast(sender, Windows.Forms.TreeView)
      If treeView IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.Append(New GH_String(treeView.SelectedNode.Name))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim comboBox = TryCast(sender, Windows.Forms.ComboBox)
      If comboBox IsNot Nothing Then
        ' Remembered so reopening the menu shows the same group.
        _SelectedIndex = comboBox.SelectedIndex
        Dim treeView = TryCast(comboBox.Tag, Windows.Forms.TreeView)
        If treeView IsNot Nothing Then
          RefreshTreeView(treeView, comboBox.SelectedItem)
        End If
      End If
    End Sub
  End Class
End Namespace
