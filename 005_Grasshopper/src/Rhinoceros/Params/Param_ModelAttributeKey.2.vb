' Holds text keys that name attributes of Rhino model content, and lets the user choose a property
' path (BaseProperty) from the context menu. OnVolatileDataCollected either emits that path alone
' or puts it in front of each incoming key. When the menu opens, BuildAttributesList reflects over
' the model types to fill PropertyAttributes. RefreshComboBox then lists the type names, and
' RefreshPropertyList lists the paths for the chosen type. Picking a path sets BaseProperty,
' optionally shows it as the nickname, and expires the solution. Read and Write persist BaseType,
' BaseProperty and the expression flag.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Reflection
Imports System.Text

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Annotations
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports Grasshopper.Rhinoceros.Display

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Params

  ''' <summary>
  ''' Represents a param that contains a collection of model attribute keys.
  ''' </summary>
  Partial Public NotInheritable Class Param_ModelAttributeKey
    Inherits GH_PersistentParam(Of GH_String)

    ''' <summary>
    ''' Default model types whose public properties are offered in the menu; BuildAttributesList
    ''' falls back to these when BaseDataTypes is Nothing. Each type is expected to carry a
    ''' TypeNameAttribute, because its TypeName becomes the PropertyAttributes key.
    ''' </summary>
    Shared ReadOnly KnownDataTypes As Type() = {
      GetType(ModelObject),
      GetType(ModelLayer),
      GetType(ModelAnnotationStyle),
      GetType(ModelLinetype),
      GetType(ModelHatchPattern),
      GetType(ModelInstanceDefinition),
      GetType(ModelRenderMaterial),
      GetType(ModelRenderTexture),
      GetType(ModelRenderEnvironment),
      GetType(ModelStandardViewport),
      GetType(ModelPageViewport)
    }

    ''' <summary>
    ''' A fixed Guid identifies this param type in saved documents, so changing it stops existing
    ''' files from matching this class.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{17223436-22ea-4192-a683-0f97f9014d8c}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelAttributeKey_24x24
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the Model Attribute Key class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Attribute Key", "Key", "Contains a collection of attribute keys", "Params", "Rhino"))
      ' "Model Object" is also the fallback BaseType used by Read and by the combo selection in
      ' the menu.
      Me.BaseType = "Model Object"
      ' Make sure we start with something!
      Me.BaseProperty = String.Empty
      ' Maps a type name shown in the combo box to its list of dotted property paths; it is
      ' cleared and rebuilt each time the menu is built.
      Me.PropertyAttributes = New Dictionary(Of String, List(Of String))
      Me.BaseDataTypes = KnownDataTypes
    End Sub

    ''' <summary>
    ''' Re-applies the nickname and icon state for expression mode before the base registration, but
    ''' only while ShowExpresion is on; a blank BaseProperty falls back to the ordinary nickname.
    ''' </summary>
    Public Overrides Sub AddedToDocument(ByVal document As GH_Document)
      If (Me.ShowExpresion) Then
        If (String.IsNullOrWhiteSpace(Me.BaseProperty)) Then
          ' The nickname is the full Name or only its first letter ("Model Attribute Key" gives
          ' "M"), depending on the canvas full-names setting.
          Me.NickName = If(CentralSettings.CanvasFullNames, Me.Name, Me.Name.Substring(0, 1))
          Me.MutableNickName = True
          Me.IconDisplayMode = GH_IconDisplayMode.application
        Else
          Me.NickName = Me.BaseProperty
          Me.MutableNickName = False
          Me.IconDisplayMode = GH_IconDisplayMode.name
        End If
      End If
      MyBase.AddedToDocument(document)
    End Sub

    ''' <summary>
    ''' Only String instances are wrapped; any other input yields Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_String
      Dim text = TryCast(data, String)
      If (text Is Nothing) Then Return Nothing
      Return New GH_String(text)
    End Function

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    ''' <summary>
    ''' Adds an expression tag showing BaseProperty whenever one is set, whether or not it is shown
    ''' as the nickname.
    ''' </summary>
    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim list = MyBase.StateTags
        If Not String.IsNullOrEmpty(Me.BaseProperty) Then
          list.Add(New GH_StateTag_Expression(Me.BaseProperty) With {
            .StateDescription = Me.BaseProperty
          })
        End If
        Return list
      End Get
    End Property

    ''' <summary>
    ''' A dotted property path such as "Hatch.Pattern"; an empty string means no expression, and the
    ''' data passes through unchanged.
    ''' </summary>
    Public Property BaseProperty As String
      Get
        Return _BaseProperty
      End Get
      Set
        _BaseProperty = Value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets whether or not to show this param as an expression.
    ''' </summary>
    Private Property ShowExpresion As Boolean
      Get
        Return Me._ShowExpression
      End Get
      Set(ByVal value As Boolean)

        ' Acts only on a real change. It switches between the locked BaseProperty nickname and the
        ' editable default nickname, then expires the layout because the nickname and icon mode
        ' alter the attribute size.
        If (Me._ShowExpression <> value) Then
          If (value) Then
            ' Show as an expression
            Me.NickName = Me.BaseProperty
            Me.MutableNickName = False
            ' With expression mode on but no BaseProperty, the icon is kept so the param is not
            ' drawn with an empty name.
            Me.IconDisplayMode = If(String.IsNullOrEmpty(Me.BaseProperty), GH_IconDisplayMode.application, GH_IconDisplayMode.name)
          Else
            ' Show as a normal param
            Me.NickName = If(CentralSettings.CanvasFullNames, Me.Name, Me.Name.Substring(0, 1))
            Me.MutableNickName = True
            Me.IconDisplayMode = GH_IconDisplayMode.application
          End If
          Me._ShowExpression = value
          ' Attributes can be Nothing here, so the layout expiry is skipped in that case.
          Me.Attributes?.GetTopLevel.ExpireLayout()
        End If
      End Set
    End Property
    ''' <summary>
    ''' With a BaseProperty set, no data at all yields one item equal to BaseProperty. Data from
    ''' sources has BaseProperty prefixed to each non-null key, for example "Layer" with "Name"
    ''' gives "Layer.Name". Persistent data with no sources is left as it is.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      If Not String.IsNullOrEmpty(Me.BaseProperty) Then
        If m_data.IsEmpty Then
          m_data.Append(New GH_String(Me.BaseProperty))
        ElseIf Me.SourceCount > 0 Then
          For Each branch In m_data.Branches
            For i As Integer = 0 To branch.Count - 1
              Dim item = branch(i)
              If item IsNot Nothing Then
                branch(i) = New GH_String(Me.Combine(item.Value))
              End If
            Next
          Next
        End If
      End If
      MyBase.OnVolatileDataCollected()
    End Sub

    ''' <summary>
    ''' The key becomes an indexer when the path's last segment is UserText: "Attributes.UserText"
    ''' with "Color" gives Attributes.UserText["Color"]. Otherwise the key is dot-joined. Split
    ''' always returns at least one element, so the last-part lookup cannot run out of range.
    ''' </summary>
    Private Function Combine(ByVal key As String) As String
      Dim parts = Me.BaseProperty.Split("."c)
      If (parts(parts.Length - 1) = "UserText") Then
        Return String.Format("{0}[""{1}""]", Me.BaseProperty, key)
      Else
        Return String.Format("{0}.{1}", Me.BaseProperty, key)
      End If
    End Function

    ''' <summary>
    ''' Reads UserDictionary from disk.
    ''' </summary>
    ''' <param name="reader"></param>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' An older file stores only an "AttributesSource" byte, where 1 selects the UserText property
      ' and any other value selects none.
      Dim oldSource As Byte
      ' A missing entry leaves oldSource at 0, which maps to no BaseProperty below.
      reader.TryGetByte("AttributesSource", oldSource)
      ' VB passes these properties ByRef by copy-in and copy-out, so their setters run after each
      ' call; for ShowExpresion this applies the nickname and icon logic on load.
      If (Not reader.TryGetString("BaseType", Me.BaseType)) Then
        Me.BaseType = "Model Object"
      End If
      If Not reader.TryGetString("BaseProperty", Me.BaseProperty) Then
        Me.BaseProperty = If(oldSource = 1, "UserText", String.Empty)
      End If
      ' When no flag is stored, expression mode is inferred from MutableNickName as it stands at
      ' this point.
      If (Not reader.TryGetBoolean("ShowExpresion", Me.ShowExpresion)) Then
        Me.ShowExpresion = Not Me.MutableNickName
      End If
      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Writes UserDictionary to disk.
    ''' </summary>
    ''' <param name="writer"></param>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Only non-blank values and a true flag are written. Read's fallbacks supply "Model Object",
      ' an empty path and the MutableNickName inference for anything omitted.
      If Not String.IsNullOrWhiteSpace(Me.BaseType) Then
        writer.SetString("BaseType", Me.BaseType)
      End If
      If Not String.IsNullOrWhiteSpace(Me.BaseProperty) Then
        writer.SetString("BaseProperty", Me.BaseProperty)
      End If
      If (Me.ShowExpresion) Then
        writer.SetBoolean("ShowExpresion", Me.ShowExpresion)
      End If
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Appends a custom menu item to this element.
    ''' </summary>
    ''' <param name="menu"></param>
    Protected Overrides Sub Menu_AppendDestroyPersistent(ByVal menu As ToolStripDropDown)
      ' Don't offer expression if the object has persistent data
      If (Me.PersistentData.IsEmpty OrElse Me.SourceCount <> 0) Then

        ' Only add the expression if we have a doc.
        If (Instances.ActiveRhinoDoc IsNot Nothing) Then

          ' Sizes are scaled by UiScale so the controls match the display scaling of the canvas.
          Dim combo As New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = CInt(250.0F * GH_GraphicsUtil.UiScale)
          }
          Dim list As New ListBox With {
            .BorderStyle = BorderStyle.FixedSingle,
            .Width = CInt(250.0F * GH_GraphicsUtil.UiScale),
            .Height = CInt(150.0F * GH_GraphicsUtil.UiScale),
            .SelectionMode = SelectionMode.One,
            .Sorted = True
          }
          ' The Tag links the combo box to its list, so ComboBox_SelectedIndexChanged can find the
          ' list to refill.
          combo.Tag = list
          AddHandler list.SelectedIndexChanged, AddressOf Me.PropertyList_SelectionChanged

          ' Populate the combo box.
          Me.BuildAttributesList()
          ' RefreshComboBox re-attaches the combo handler, so the SelectedIndex assignment below
          ' already fires ComboBox_SelectedIndexChanged, which writes BaseType and fills the list.
          Me.RefreshComboBox(combo)
          If combo.Items.Count = 0 Then
            Return
          End If

          ' Set the selected entry.
          combo.SelectedIndex = combo.FindString(If(Me.BaseType, "Model Object"))
          ' FindString matches by prefix; if BaseType matches no entry, the first entry is chosen
          ' instead.
          If combo.SelectedIndex < 0 Then
            combo.SelectedIndex = 0
          End If

          GH_DocumentObject.Menu_AppendCustomItem(menu, combo)
          GH_DocumentObject.Menu_AppendCustomItem(menu, list)

          ' Populate the list.
          Me.RefreshPropertyList(list, combo.SelectedItem)
          ' "Clear expression" is enabled only when a path is set, and "Show expression" is
          ' checked according to the current mode.
          GH_DocumentObject.Menu_AppendItem(menu, "Clear expression", AddressOf Me.Menu_ClearExpression, Not String.IsNullOrWhiteSpace(Me.BaseProperty))
          GH_DocumentObject.Menu_AppendItem(menu, "Show expression", AddressOf Me.Menu_ShowExpression, True, Me.ShowExpresion)
          GH_DocumentObject.Menu_AppendSeparator(menu)
        End If
      End If
      MyBase.Menu_AppendDestroyPersistent(menu)
    End Sub

    ''' <summary>
    ''' Allows the user to clear an expression.
    ''' </summary>
    Private Sub Menu_ClearExpression(ByVal sender As Object, ByVal e As EventArgs)
      ' The undo event is recorded before any state changes, so undo restores the previous path
      ' and nickname.
      Me.RecordUndoEvent("Clear Expression")
      Me.BaseProperty = String.Empty
      Me.NickName = If(CentralSettings.CanvasFullNames, Me.Name, Me.Name.Substring(0, 1))
      Me.MutableNickName = True
      Me.IconDisplayMode = GH_IconDisplayMode.application
      Me.OnObjectChanged(GH_ObjectEventType.Custom)
      ' Expiring the solution makes OnVolatileDataCollected run again without a prefix.
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Allows the user to show an expression or not
    ''' </summary>
    Private Sub Menu_ShowExpression(ByVal sender As Object, ByVal e As EventArgs)
      Me.RecordUndoEvent("Show Expression")
      ' The setter updates the nickname, icon and layout. Only the display is expired because the
      ' output data does not depend on this flag.
      Me.ShowExpresion = Not Me.ShowExpresion
      Me.OnObjectChanged(GH_ObjectEventType.Custom)
      Me.OnDisplayExpired(False)
    End Sub

#Region "attribute selection"

    ''' <summary>
    ''' The list is rebuilt from scratch on each menu build, and duplicate types are dropped by the
    ''' HashSet. When ModelObject is present, its entry is replaced by one headed by the Geometry
    ''' paths. Three combined entries are then added, each starting with that object list followed
    ''' by a related type's paths under a prefix; a ModelHatchPattern property P, for example,
    ''' appears as "Hatch.Pattern.P". With no types at all, only a fixed "Model Content" list is
    ''' offered.
    ''' </summary>
    Private Sub BuildAttributesList()
      Me.PropertyAttributes.Clear()
      Dim types As New HashSet(Of Type)(If(Me.BaseDataTypes, KnownDataTypes))
      If (types.Count > 0) Then
        For Each type In types
          Dim propertySet As New List(Of String)
          Param_ModelAttributeKey.GetPropertySet(type, propertySet, Nothing)
          ' Dictionary.Add throws ArgumentException if two types share a TypeName.
          Me.PropertyAttributes.Add(type.GetCustomAttribute(Of TypeNameAttribute).TypeName, propertySet)
        Next
        If (types.Contains(GetType(ModelObject))) Then
          Dim modelObjectSet As New List(Of String) From {
            "Geometry",
            "Geometry.IsValid"
          }
          Param_ModelAttributeKey.GetPropertySet(GetType(ModelObject), modelObjectSet, Nothing)
          ' The indexer is used because this key was already added in the loop above.
          Me.PropertyAttributes(GetType(ModelObject).GetCustomAttribute(Of TypeNameAttribute).TypeName) = modelObjectSet

          Dim definitionSet As New List(Of String) From {
            "Instance",
            "Instance.Definition"
          }
          definitionSet.AddRange(modelObjectSet)
          Param_ModelAttributeKey.GetPropertySet(GetType(ModelInstanceDefinition), definitionSet, "Instance.Definition")
          Me.PropertyAttributes.Add("Model Block Instance", definitionSet)

          Dim dimensionSet As New List(Of String) From {
            "Annotation",
            "Annotation.Style"
          }
          dimensionSet.AddRange(modelObjectSet)
          Param_ModelAttributeKey.GetPropertySet(GetType(ModelAnnotationStyle), dimensionSet, "Annotation.Style")
          Me.PropertyAttributes.Add("Model Annotation", dimensionSet)

          Dim hatchSet As New List(Of String) From {
            "Hatch",
            "Hatch.Pattern",
            "Hatch.Rotation",
            "Hatch.Scale",
            "Hatch.ShowBoundary",
            "Hatch.Background"
          }
          hatchSet.AddRange(modelObjectSet)
          Param_ModelAttributeKey.GetPropertySet(GetType(ModelHatchPattern), hatchSet, "Hatch.Pattern")
          Me.PropertyAttributes.Add("Model Hatch", hatchSet)
        End If
      Else
        Dim propertySet As New List(Of String) From {
          "Id",
          "Path",
          "Parent",
          "Name",
          "Notes",
          "Tags"
        }

        Me.PropertyAttributes.Add("Model Content", propertySet)
      End If
    End Sub

    ''' <summary>
    ''' The handler is detached while the box is filled, so clearing and adding items triggers no
    ''' selection logic. "User Text", "Common Properties" and "All Properties" are pinned first in
    ''' that order, and the rest follow sorted by key.
    ''' </summary>
    Private Sub RefreshComboBox(ByVal combo As ComboBox)
      RemoveHandler combo.SelectedIndexChanged, AddressOf Me.ComboBox_SelectedIndexChanged
      combo.BeginUpdate()
      combo.Items.Clear()

      Dim items = Me.PropertyAttributes
      If items.ContainsKey("User Text") Then
        combo.Items.Add("User Text")
      End If
      If items.ContainsKey("Common Properties") Then
        combo.Items.Add("Common Properties")
      End If
      If items.ContainsKey("All Properties") Then
        combo.Items.Add("All Properties")
      End If
      For Each keyvalue In items.OrderBy(Function(x) x.Key)
        If (keyvalue.Key = "User Text" OrElse keyvalue.Key = "Common Properties" OrElse keyvalue.Key = "All Properties") Then Continue For
        combo.Items.Add(keyvalue.Key)
      Next

      combo.EndUpdate()
      AddHandler combo.SelectedIndexChanged, AddressOf Me.ComboBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' ("Hatch.Pattern", "Name") gives "Hatch.Pattern.Name", while a blank parent returns the name
    ''' alone.
    ''' </summary>
    Private Shared Function JoinNames(ByVal parent As String, ByVal name As String) As String
      If (Not String.IsNullOrWhiteSpace(parent)) Then
        Return String.Join(".", parent, name)
      Else
        Return name
      End If
    End Function

    ''' <summary>
    ''' Recursively collects dotted paths for public instance properties that have no
    ''' BrowsableAttribute or are marked browsable. A UserText property also gets one "path$key"
    ''' entry per user-text key found in the active Rhino document. A property whose type implements
    ''' IGH_Goo is descended into using its own path as the prefix. GetItems reads the active
    ''' document, which the menu code checks for Nothing before building.
    ''' </summary>
    Private Shared Sub GetPropertySet(ByVal type As Type, ByVal propertySet As IList(Of String), ByVal path As String)
      If (type IsNot Nothing) Then
        ' Reflect the model object properties
        For Each prop In type.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
          Dim browse As BrowsableAttribute = prop.GetCustomAttribute(Of BrowsableAttribute)
          If (browse Is Nothing OrElse browse.Browsable) Then
            propertySet.Add(JoinNames(path, prop.Name))
            ' Look for user text
            If (prop.Name = "UserText") Then
              ' This is the user text attribute - expand the dictionary of items
              For Each ut In GetUserTextSet(GetItems(Instances.ActiveRhinoDoc, type))
                ' "$" separates the property path from a user-text key; RefreshPropertyList splits
                ' on it, so "UserText$Color" keeps a key containing dots intact.
                propertySet.Add(String.Format("{0}${1}", JoinNames(path, prop.Name), ut))
              Next
            Else
              ' Look for other Goo properties
              Dim t = prop.PropertyType
              ' GetInterfaces also returns interfaces inherited from base types, so goo subclasses
              ' are expanded as well.
              If t.GetInterfaces.Contains(GetType(IGH_Goo)) Then
                Param_ModelAttributeKey.GetPropertySet(t, propertySet, JoinNames(path, prop.Name))
              End If
            End If
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Live, non-reference components of the matching table; objects also exclude block definition
    ''' geometry. Other types return an empty array and so contribute no user-text keys.
    ''' </summary>
    Private Shared Function GetItems(ByVal document As Rhino.RhinoDoc, ByVal type As Type) As IEnumerable(Of Rhino.DocObjects.ModelComponent)
      If (type Is GetType(ModelObject)) Then
        Return document.Objects.Where(Function(x) Not (x.IsDeleted OrElse x.IsReference OrElse x.IsInstanceDefinitionGeometry))
      ElseIf (type Is GetType(ModelInstanceDefinition)) Then
        Return document.InstanceDefinitions.Where(Function(x) Not (x.IsDeleted OrElse x.IsReference))
      ElseIf (type Is GetType(ModelLayer)) Then
        Return document.Layers.Where(Function(x) Not (x.IsDeleted OrElse x.IsReference))
      ElseIf (type Is GetType(ModelLinetype)) Then
        Return document.Linetypes.Where(Function(x) Not (x.IsDeleted OrElse x.IsReference))
      ElseIf (type Is GetType(ModelHatchPattern)) Then
        Return document.HatchPatterns.Where(Function(x) Not (x.IsDeleted OrElse x.IsReference))
      ElseIf (type Is GetType(ModelAnnotationStyle)) Then
        Return document.DimStyles.Where(Function(x) Not (x.IsDeleted OrElse x.IsReference))
      Else
        Return Array.Empty(Of ModelComponent)
      End If
    End Function

    ''' <summary>
    ''' Collects distinct user-text keys across the items, comparing them with
    ''' ModelUserText.KeyComparer. Keys starting with "." are skipped. The user strings are fetched
    ''' according to each item's runtime type.
    ''' </summary>
    Private Shared Function GetUserTextSet(Of T As ModelComponent)(ByVal items As IEnumerable(Of T)) As HashSet(Of String)
      Dim keys As New HashSet(Of String)(ModelUserText.KeyComparer)
      For Each sourceItem In items
        If (sourceItem.IsDeleted OrElse sourceItem.IsReference) Then Continue For
        ' Get the correct list of user strings for this item
        Dim userStrings As System.Collections.Specialized.NameValueCollection = Nothing
        Dim objectItem = TryCast(sourceItem, RhinoObject)
        If (objectItem IsNot Nothing) Then
          userStrings = objectItem.Attributes.GetUserStrings
        ElseIf (TypeOf sourceItem Is InstanceDefinition) Then
          userStrings = TryCast(sourceItem, Rhino.Geometry.InstanceDefinitionGeometry).GetUserStrings
        ElseIf (TypeOf sourceItem Is Layer) Then
          userStrings = TryCast(sourceItem, Layer).GetUserStrings
        ElseIf (TypeOf sourceItem Is Linetype) Then
          userStrings = TryCast(sourceItem, Linetype).GetUserStrings
        ElseIf (TypeOf sourceItem Is HatchPattern) Then
          userStrings = TryCast(sourceItem, HatchPattern).GetUserStrings
        ElseIf (TypeOf sourceItem Is DimensionStyle) Then
          userStrings = TryCast(sourceItem, DimensionStyle).GetUserStrings
        End If
        If (userStrings IsNot Nothing) Then
          ' Now add the filtered keys to our hashset
          For Each key In userStrings.Cast(Of String).Where(Function(k) Not k.StartsWith("."c))
            keys.Add(key)
          Next
        End If
      Next
      Return keys
    End Function

    ''' <summary>
    ''' Inserts a space before an uppercase letter that follows a non-uppercase one: "ShowBoundary"
    ''' gives "Show Boundary", while "ID" stays "ID". In VB, Nothing compares equal to String.Empty,
    ''' so Nothing also gives "&lt;empty&gt;".
    ''' </summary>
    Private Shared Function PascalCaseToText(ByVal pascal As String) As String
      If (pascal = String.Empty) Then
        Return "<empty>"
      End If
      Dim sb As New StringBuilder(pascal.Length)
      Dim index As Integer = 0
      For Each c In pascal
        If (index <> 0) Then
          If (Char.IsUpper(c) AndAlso Not Char.IsUpper(pascal(index - 1))) Then
            sb.Append(" "c)
          End If
        End If
        sb.Append(c)
        index += 1
      Next
      Return sb.ToString
    End Function

    ''' <summary>
    ''' The chosen type name is stored in BaseType, so Write persists it and the next menu build
    ''' reselects it.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim combo = TryCast(sender, ComboBox)
      If (combo IsNot Nothing) Then
        ' Update the selected entry.
        Me.BaseType = combo.SelectedItem?.ToString
        ' Update the list entries
        Me.RefreshPropertyList(TryCast(combo.Tag, ListBox), Me.BaseType)
      End If
    End Sub

    ''' <summary>
    ''' Fills the list from the paths stored for sourceType and rewrites "$" entries into indexer
    ''' form. "Hatch.Pattern.UserText$K" splits into [Hatch, Pattern, UserText, K] and becomes
    ''' "Hatch.Pattern.UserText[" followed by K through ToStringLiteral and "]". The loop stops one
    ''' part before the end, so a trailing UserText with no key stays unchanged.
    ''' </summary>
    Private Sub RefreshPropertyList(ByVal listBox As ListBox, ByVal sourceType As String)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf Me.PropertyList_SelectionChanged

      listBox.BeginUpdate()
      listBox.DisplayMember = "Value"
      listBox.Items.Clear()

      Dim attributes As New List(Of String)
      ' TryGetValue replaces the new list through its ByRef argument; a Nothing type maps to the
      ' empty key, so the list stays empty.
      If (Me.PropertyAttributes.TryGetValue(If(sourceType, String.Empty), attributes)) Then
        For Each item In attributes
          Dim index As Integer = item.IndexOf("$"c)
          Dim parts = If(index < 0, item.Split("."c), item.Substring(0, index).Split("."c).Append(item.Substring(index + 1, item.Length - index - 1)).ToArray)

          For i As Integer = 0 To parts.Length - 2
            If string.Equals(parts(i), "UserText", StringComparison.OrdinalIgnoreCase) Then
              item = string.Concat(String.Join("."c, parts.Take(i + 1)), String.Format("[{0}]", parts(i + 1).ToStringLiteral))
              Exit For
            End If
          Next
          Dim gh As New GH_String(item)
          listBox.Items.Add(gh)
        Next
        ' The selection handler is still detached, so marking persistent entries here does not set
        ' an expression.
        For Each entry In Me.PersistentData.OfType(Of GH_String)()
          listBox.SelectedItems.Add(entry)
        Next
      End If

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf Me.PropertyList_SelectionChanged
    End Sub

    ''' <summary>
    ''' The menu is closed first, then the path is set or cleared under an undo record. The nickname
    ''' is touched only in expression mode, and the solution is expired so the new prefix applies.
    ''' </summary>
    Private Sub PropertyList_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim list = TryCast(sender, ListBox)
      If (list Is Nothing) Then
        Return
      End If
      ' Hide the drop down.
      TryCast(list.Parent, ToolStripDropDown).Close()

      Dim selectedItem As GH_String = TryCast(list.SelectedItem, GH_String)
      If (selectedItem Is Nothing) Then
        ' Nothing is selected - so clear the expression
        Me.RecordUndoEvent("Clear Expression")
        Me.BaseProperty = String.Empty
        If (Me.ShowExpresion) Then
          ' Revert to a normal param
          Me.NickName = If(CentralSettings.CanvasFullNames, Me.Name, Me.Name.Substring(0, 1))
          Me.MutableNickName = True
          Me.IconDisplayMode = GH_IconDisplayMode.application
        End If
      Else
        Dim prop = selectedItem.Value
        Me.RecordUndoEvent($"Set Expression: {prop}")
        Me.BaseProperty = prop
        If (Me.ShowExpresion) Then
          Me.NickName = Me.BaseProperty
          Me.MutableNickName = False
          Me.IconDisplayMode = If(String.IsNullOrEmpty(Me.BaseProperty), GH_IconDisplayMode.application, GH_IconDisplayMode.name)
        End If
      End If
      Me.OnObjectChanged(GH_ObjectEventType.Custom)
      Me.ExpireSolution(True)
    End Sub

#End Region

    ''' <summary>
    ''' These empty overrides drop the prompt and collection items, so values come only from
    ''' sources, the expression or internalised data.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)

    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)

    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)

    End Sub


    Protected Overrides Sub Menu_AppendInternaliseData(menu As ToolStripDropDown)
      ' Enabled only while sources are connected.
      Dim internalise = GH_DocumentObject.Menu_AppendItem(menu, "Internalise data", AddressOf Menu_InternaliseDataClicked, SourceCount <> 0)
      internalise.ToolTipText = "Make volatile data permanent and disconnect all sources"
    End Sub

    ''' <summary>
    ''' With no sources but stored data, the handler only recomputes. Otherwise the current output,
    ''' with the prefix already applied, becomes persistent data and the sources are removed;
    ''' "Layer" with "Name" stores "Layer.Name". Afterwards there are no sources and the data is not
    ''' empty, so OnVolatileDataCollected leaves the stored strings unprefixed a second time.
    ''' </summary>
    Private Sub Menu_InternaliseDataClicked(sender As Object, e As EventArgs)
      Me.RecordUndoEvent("Internalise Data")
      If (SourceCount = 0) Then
        ' Allow to internalise once we have an expression
        If (PersistentDataCount > 0) Then
          ExpireSolution(True)
          Return
        End If
      End If
      PersistentData.Clear()
      PersistentData.MergeStructure(m_data.Duplicate)
      m_data.Clear()
      RemoveAllSources()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Both prompts cancel at once, so there is no interactive way to set values.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

  End Class

End Namespace
