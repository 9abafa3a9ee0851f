' Exposes a string parameter whose values are attribute-key expressions. A base expression chosen
' from a menu tree is prefixed onto every incoming string. The menu builds a map from type display
' names to dotted property paths. It does this by reflecting over the known model types and by
' gathering user-text keys from the active Rhino document. A combo box picks the type and a tree
' lists that type's paths. Picking a tree node sets BaseProperty and re-solves, and
' OnVolatileDataCollected then combines BaseProperty with each input. ShowExpresion decides
' whether the nickname mirrors BaseProperty, and Read/Write persist all three settings.
Imports System.Text
Imports System.Reflection
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Windows.Forms
Imports System.Linq
Imports System.Drawing
Imports Grasshopper.Kernel.Parameters.Hints
Imports System.ComponentModel
Imports Rhino
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' Strings cannot be typed or prompted for. Values arrive from wires, from internalised data, or
  ''' from BaseProperty alone.
  ''' </summary>
  Public NotInheritable Class Param_ModelAttributeKey
    Inherits GH_PersistentParam(Of GH_String)

    ''' <summary>
    ''' Default set of model types whose reflected properties populate the menu. The constructor
    ''' assigns it to BaseDataTypes.
    ''' </summary>
    Public Shared ReadOnly KnownDataTypes As Type() = {
        GetType(Model.ModelObject),
        GetType(Model.ModelLayer),
        GetType(Annotations.ModelAnnotationStyle),
        GetType(Drafting.ModelLinetype),
        GetType(Drafting.ModelHatchPattern),
        GetType(Model.ModelInstanceDefinition),
        GetType(Render.ModelRenderMaterial),
        GetType(Render.ModelRenderTexture),
        GetType(Render.ModelRenderEnvironment),
        GetType(Display.ModelStandardViewport),
        GetType(Display.ModelPageViewport)
    }

    ''' <summary>
    ''' Display name of the type selected in the combo box. It is serialized and used to restore the
    ''' combo selection the next time the menu opens.
    ''' </summary>
    Public BaseType As String
    ''' <summary>
    ''' Types reflected by BuildAttributesList. If it is Nothing, KnownDataTypes is used; if it is
    ''' empty, a fixed "Model Content" list is used.
    ''' </summary>
    Public BaseDataTypes As Type()
    ''' <summary>
    ''' Maps a type display name to dotted property paths. A "$" in an entry separates a UserText
    ''' path from a user-text key, e.g. "UserText$Height".
    ''' </summary>
    Private PropertyAttributes As Dictionary(Of String, List(Of String))

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{17223436-22ea-4192-a683-0f97f9014d8c}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The dropdown flag groups this parameter with its siblings in a ribbon drop-down.
        Return GH_Exposure.primary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelAttributeKey_24x24
      End Get
    End Property
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Attribute Key", "Key", "Contains a collection of attribute keys", "Params", "Rhino"))

      BaseType = "Model Object"
      BaseProperty = String.Empty
      PropertyAttributes = New Dictionary(Of String, List(Of String))()
      BaseDataTypes = KnownDataTypes
    End Sub
    ''' <summary>
    ''' Re-applies the nickname rules of the ShowExpresion setter on insertion, since loading can
    ''' set state without going through that setter's change branch.
    ''' </summary>
    Public Overrides Sub AddedToDocument(ByVal document As GH_Document)
      If ShowExpresion Then
        If String.IsNullOrWhiteSpace(BaseProperty) Then
          NickName = If(CentralSettings.CanvasFullNames, Name, Name.Substring(0, 1))
          MutableNickName = True
          IconDisplayMode = GH_IconDisplayMode.application
        Else
          NickName = BaseProperty
          MutableNickName = False
          IconDisplayMode = GH_IconDisplayMode.name
        End If
      End If

      MyBase.AddedToDocument(document)
    End Sub
    ''' <summary>
    ''' Only raw String input is wrapped directly. Returning Nothing leaves every other input to the
    ''' base class conversion.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_String
      If TypeOf data Is String Then
        Return New GH_String(CStr(data))
      End If

      Return Nothing
    End Function
    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    ''' <summary>
    ''' Adds an expression tag when a base expression is set, so BaseProperty is visible on the
    ''' canvas even when ShowExpresion is off.
    ''' </summary>
    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim ret As GH_StateTagList = MyBase.StateTags

        If Not String.IsNullOrEmpty(BaseProperty) Then
          ret.Add(New GH_StateTag_Expression(BaseProperty) With {
            .StateDescription = BaseProperty
          })
        End If

        Return ret
      End Get
    End Property

    ''' <summary>
    ''' Dotted expression such as "Geometry" or "Layer.UserText" that prefixes every output value.
    ''' An empty string disables prefixing.
    ''' </summary>
    Public Property BaseProperty As String
    ''' <summary>
    ''' Setting this only acts on a change. When on, the nickname is locked to BaseProperty, with
    ''' the icon replaced by the name when one exists. When off, the default nickname is restored:
    ''' the full Name or its first letter, per CanvasFullNames.
    ''' </summary>
    Private Property ShowExpresion As Boolean
      Get
        Return _ShowExpression
      End Get
      Set(ByVal value As Boolean)
        If _ShowExpression <> value Then
          If value Then
            NickName = BaseProperty
            MutableNickName = False
            IconDisplayMode = If(String.IsNullOrEmpty(BaseProperty), GH_IconDisplayMode.application, GH_IconDisplayMode.name)
          Else
            NickName = If(CentralSettings.CanvasFullNames, Name, Name.Substring(0, 1))
            MutableNickName = True
            IconDisplayMode = GH_IconDisplayMode.application
          End If

          _ShowExpression = value

          ' The nickname width changes, so the top-level attributes must recompute their layout
          ' before the next redraw.
          Attributes?.GetTopLevel.ExpireLayout()
        End If
      End Set
    End Property
    Private _ShowExpression As Boolean

    ''' <summary>
    ''' Rewrites volatile data before the base class processes it.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      If Not String.IsNullOrEmpty(BaseProperty) Then
        ' With no input at all, the expression itself becomes the single output value.
        If m_data.IsEmpty Then
          m_data.Append(New GH_String(BaseProperty))
        ElseIf SourceCount > 0 Then
          For Each branch As IList(Of GH_String) In m_data.Branches
            For i As Integer = 0 To branch.Count - 1
              Dim item As GH_String = branch(i)
              If item IsNot Nothing Then
                branch(i) = New GH_String(Combine(item.Value))
              End If
            Next
          Next
        End If
      End If

      MyBase.OnVolatileDataCollected()
    End Sub
    ''' <summary>
    ''' Example: with BaseProperty "Layer.UserText" and key "Height", the result is
    ''' Layer.UserText["Height"]. With BaseProperty "Geometry" and key "IsValid", the result is
    ''' "Geometry.IsValid".
    ''' </summary>
    Private Function Combine(ByVal key As String) As String
      Dim steps As String() = BaseProperty.Split("."c)
      If steps(steps.Length - 1) = "UserText" Then
        Return $"{BaseProperty}[""{key}""]"
      End If

      Return $"{BaseProperty}.{key}"
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' An older file stores only an "AttributesSource" byte, where 1 selects the UserText property
      ' and any other value selects none.
      Dim source As Byte
      reader.TryGetByte("AttributesSource", source)

      ' If a key is missing, BaseType falls back to "Model Object" and BaseProperty to the legacy
      ' UserText setting, else an empty string.
      If Not reader.TryGetString("BaseType", BaseType) Then
        BaseType = "Model Object"
      End If
      If Not reader.TryGetString("BaseProperty", BaseProperty) Then
        BaseProperty = If(source = 1, "UserText", String.Empty)
      End If

      ' A missing flag falls back to whether the nickname is currently locked. Write only stores
      ' the flag when it is true.
      If Not reader.TryGetBoolean("ShowExpresion", ShowExpresion) Then
        ShowExpresion = Not MutableNickName
      End If

      Return MyBase.Read(reader)
    End Function
    ''' <summary>
    ''' Blank settings are omitted, and Read restores them to their defaults.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      If Not String.IsNullOrWhiteSpace(BaseType) Then
        writer.SetString("BaseType", BaseType)
      End If
      If Not String.IsNullOrWhiteSpace(BaseProperty) Then
        writer.SetString("BaseProperty", BaseProperty)
      End If

      If ShowExpresion Then
        writer.SetBoolean("ShowExpresion", ShowExpresion)
      End If

      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' The expression picker is shown only when there is no internal data or the parameter is
    ''' wired. It also needs an active Rhino document, because the property list reads user-text
    ''' keys from that document.
    ''' </summary>
    Protected Overrides Sub Menu_AppendDestroyPersistent(ByVal menu As ToolStripDropDown)
      If PersistentData.IsEmpty OrElse SourceCount <> 0 Then
        If Instances.ActiveRhinoDoc IsNot Nothing Then
          Dim combo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = CInt(250 * GH_GraphicsUtil.UiScale)}
          ' The combo's Tag carries the tree, so ComboBox_SelectedIndexChanged can repopulate it
          ' without holding extra state.
          Dim tree As New TreeView With {.BorderStyle = BorderStyle.FixedSingle, .Width = CInt(250 * GH_GraphicsUtil.UiScale), .Height = CInt(150 * GH_GraphicsUtil.UiScale), .HideSelection = False, .FullRowSelect = True, .[Sorted] = False}
          combo.Tag = tree

          ' RefreshPropertyList removes and re-adds this handler. That keeps exactly one
          ' subscription and stops its own selection changes from firing it.
          AddHandler tree.AfterSelect, AddressOf PropertyList_SelectionChanged
          BuildAttributesList()
          RefreshComboBox(combo)
          If combo.Items.Count = 0 Then
            Return
          End If

          ' Setting SelectedIndex fires ComboBox_SelectedIndexChanged, which stores BaseType and
          ' fills the tree. FindString returns -1 for an unknown name, so the first entry is used
          ' instead.
          combo.SelectedIndex = combo.FindString(If(BaseType, "Model Object"))
          If combo.SelectedIndex < 0 Then
            combo.SelectedIndex = 0
          End If

          Menu_AppendCustomItem(menu, combo)
          Menu_AppendCustomItem(menu, tree)
          RefreshPropertyList(tree, CStr(combo.SelectedItem))

          Menu_AppendItem(menu, "Clear expression", AddressOf Menu_ClearExpression, Not String.IsNullOrWhiteSpace(BaseProperty))
          Menu_AppendItem(menu, "Show expression", AddressOf Menu_ShowExpression, True, ShowExpresion)
          Menu_AppendSeparator(menu)
        End If
      End If

      MyBase.Menu_AppendDestroyPersistent(menu)
    End Sub
    ''' <summary>
    ''' Leaves ShowExpresion unchanged but resets the nickname directly. The re-solve then stops
    ''' prefixing outputs.
    ''' </summary>
    Private Sub Menu_ClearExpression(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Clear Expression")

      BaseProperty = String.Empty
      NickName = If(CentralSettings.CanvasFullNames, Name, Name.Substring(0, 1))
      MutableNickName = True
      IconDisplayMode = GH_IconDisplayMode.application

      OnObjectChanged(GH_ObjectEventType.Custom)
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Only the displayed nickname changes, not the output, so a redraw is enough and no re-solve
    ''' is needed.
    ''' </summary>
    Private Sub Menu_ShowExpression(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Show Expression")

      ShowExpresion = Not ShowExpresion

      OnObjectChanged(GH_ObjectEventType.Custom)
      OnDisplayExpired(False)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole map each time the menu opens, so user-text keys reflect the document's
    ''' current contents.
    ''' </summary>
    Private Sub BuildAttributesList()
      PropertyAttributes.Clear()

      Dim dataTypes As New HashSet(Of Type)(If(BaseDataTypes, KnownDataTypes))
      If dataTypes.Count = 0 Then
        ' Fallback when BaseDataTypes is an empty array.
        Dim names As New List(Of String) From {
          "Id",
          "Path",
          "Parent",
          "Name",
          "Notes",
          "Tags"
        }

        PropertyAttributes.Add("Model Content", names)
        Return
      End If

      For Each dataType As Type In dataTypes
        Dim names As New List(Of String)
        GetPropertySet(dataType, names, Nothing)

        ' Each type must carry a TypeNameAttribute. Two types sharing a name would make Add throw.
        PropertyAttributes.Add(dataType.GetCustomAttribute(Of TypeNameAttribute)().TypeName, names)
      Next

      ' Object paths gain Geometry entries. Block instances, annotations and hatches then get
      ' composite lists: their own head entries, then the full object list, then the related
      ' definition, style or pattern properties under a prefix.
      If dataTypes.Contains(GetType(Model.ModelObject)) Then
        Dim names As New List(Of String)(New String() {"Geometry", "Geometry.IsValid"})
        GetPropertySet(GetType(Model.ModelObject), names, Nothing)

        PropertyAttributes(GetType(Model.ModelObject).GetCustomAttribute(Of TypeNameAttribute)().TypeName) = names

        Dim blockInstance As New List(Of String)(New String() {"Instance", "Instance.Definition"})
        blockInstance.AddRange(names)
        ' Properties of the definition type appear under "Instance.Definition", e.g.
        ' "Instance.Definition.Name". Their user-text keys come from the document's instance
        ' definitions.
        GetPropertySet(GetType(Model.ModelInstanceDefinition), blockInstance, "Instance.Definition")
        PropertyAttributes.Add("Model Block Instance", blockInstance)

        Dim annotation As New List(Of String)(New String() {"Annotation", "Annotation.Style"})
        annotation.AddRange(names)
        GetPropertySet(GetType(Annotations.ModelAnnotationStyle), annotation, "Annotation.Style")
        PropertyAttributes.Add("Model Annotation", annotation)

        Dim hatch As New List(Of String)(New String() {"Hatch",
                                                       "Hatch.Pattern",
                                                       "Hatch.Rotation",
                                                       "Hatch.Scale",
                                                       "Hatch.ShowBoundary",
                                                       "Hatch.Background"})
        hatch.AddRange(names)
        GetPropertySet(GetType(Drafting.ModelHatchPattern), hatch, "Hatch.Pattern")
        PropertyAttributes.Add("Model Hatch", hatch)
      End If
    End Sub
    Private Sub RefreshComboBox(ByVal combo As ComboBox)
      ' Detaching during the rebuild stops Items.Clear from changing the selection and overwriting
      ' BaseType.
      RemoveHandler combo.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

      combo.BeginUpdate()
      combo.Items.Clear()

      Dim cache As Dictionary(Of String, List(Of String)) = PropertyAttributes
      ' Three fixed group names are listed first when present, then every other key in
      ' alphabetical order.
      If cache.ContainsKey("User Text") Then
        combo.Items.Add("User Text")
      End If
      If cache.ContainsKey("Common Properties") Then
        combo.Items.Add("Common Properties")
      End If
      If cache.ContainsKey("All Properties") Then
        combo.Items.Add("All Properties")
      End If

      For Each item As KeyValuePair(Of String, List(Of String)) In cache.OrderBy(Function(x) x.Key)
        If item.Key = "User Text" OrElse item.Key = "Common Properties" OrElse item.Key = "All Properties" Then
          Continue For
        End If

        combo.Items.Add(item.Key)
      Next

      combo.EndUpdate()

      AddHandler combo.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Example: parent "Hatch.Pattern" with name "Name" gives "Hatch.Pattern.Name". A blank parent
    ''' returns the name alone.
    ''' </summary>
    Private Shared Function JoinNames(ByVal parent As String, ByVal name As String) As String
      If Not String.IsNullOrWhiteSpace(parent) Then
        Return String.Join(".", New String() {parent, name})
      End If

      Return name
    End Function
    ''' <summary>
    ''' Walks public instance properties recursively, skipping those marked Browsable(False). It
    ''' descends only into property types that implement IGH_Goo, adding each path it finds.
    ''' </summary>
    Private Shared Sub GetPropertySet(ByVal dataType As Type, ByVal propertySet As IList(Of String), ByVal path As String)
      If dataType Is Nothing Then
        Return
      End If

      Dim properties As PropertyInfo() = dataType.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
      For Each property_ As PropertyInfo In properties
        Dim browsable As BrowsableAttribute = property_.GetCustomAttribute(Of BrowsableAttribute)()
        If browsable IsNot Nothing AndAlso Not browsable.Browsable Then
          Continue For
        End If

        propertySet.Add(JoinNames(path, property_.Name))

        ' A UserText property gets one extra entry per user-text key in the active document, for
        ' items of the type being reflected. It is never descended into.
        If property_.Name = "UserText" Then
          For Each key As String In GetUserTextSet(GetItems(Instances.ActiveRhinoDoc, dataType))
            propertySet.Add($"{JoinNames(path, property_.Name)}${key}")
          Next

          Continue For
        End If

        Dim t As Type = property_.PropertyType
        If Not t.GetInterfaces.Contains(GetType(IGH_Goo)) Then
          Continue For
        End If

        GetPropertySet(t, propertySet, JoinNames(path, property_.Name))
      Next
    End Sub
    ''' <summary>
    ''' Only these six kinds yield document items; every other type yields none, and so contributes
    ''' no user-text keys. Deleted and reference items are excluded. Object queries also drop block
    ''' definition geometry.
    ''' </summary>
    Private Shared Function GetItems(ByVal document As RhinoDoc, ByVal dataType As Type) As IEnumerable(Of ModelComponent)
      If dataType Is GetType(Model.ModelObject) Then
        Return document.Objects.Where(Function(x) Not x.IsDeleted AndAlso Not x.IsReference AndAlso Not x.IsInstanceDefinitionGeometry)
      End If

      If dataType Is GetType(Model.ModelInstanceDefinition) Then
        Return document.InstanceDefinitions.Where(Function(x) Not x.IsDeleted AndAlso Not x.IsReference)
      End If

      If dataType Is GetType(Model.ModelLayer) Then
        Return document.Layers.Where(Function(x) Not x.IsDeleted AndAlso Not x.IsReference)
      End If

      If dataType Is GetType(Drafting.ModelLinetype) Then
        Return document.Linetypes.Where(Function(x) Not x.IsDeleted AndAlso Not x.IsReference)
      End If

      If dataType Is GetType(Drafting.ModelHatchPattern) Then
        Return document.HatchPatterns.Where(Function(x) Not x.IsDeleted AndAlso Not x.IsReference)
      End If

      If dataType Is GetType(Annotations.ModelAnnotationStyle) Then
        Return document.DimStyles.Where(Function(x) Not x.IsDeleted AndAlso Not x.IsReference)
      End If

      Return Array.Empty(Of ModelComponent)()
    End Function
    Private Shared Function GetUserTextSet(Of T As ModelComponent)(ByVal items As IEnumerable(Of T)) As HashSet(Of String)
      ' Keys are merged across all items, and ModelUserText.KeyComparer decides which keys count
      ' as duplicates.
      Dim keys As New HashSet(Of String)(ModelUserText.KeyComparer)

      For Each component As T In items
        If component.IsDeleted OrElse component.IsReference Then
          Continue For
        End If

        Dim userStrings As System.Collections.Specialized.NameValueCollection = Nothing
        Dim obj As RhinoObject = TryCast(component, RhinoObject)
        If obj IsNot Nothing Then
          userStrings = obj.Attributes.GetUserStrings
        ElseIf TypeOf component Is InstanceDefinition Then
          ' Instance definitions are read through their InstanceDefinitionGeometry form.
          ' Components of any unlisted kind leave userStrings as Nothing and are skipped.
          userStrings = CType(TryCast(component, InstanceDefinition), Rhino.Geometry.InstanceDefinitionGeometry).GetUserStrings
        ElseIf TypeOf component Is Layer Then
          userStrings = TryCast(component, Layer).GetUserStrings
        ElseIf TypeOf component Is Linetype Then
          userStrings = TryCast(component, Linetype).GetUserStrings
        ElseIf TypeOf component Is HatchPattern Then
          userStrings = TryCast(component, HatchPattern).GetUserStrings
        ElseIf TypeOf component Is DimensionStyle Then
          userStrings = TryCast(component, DimensionStyle).GetUserStrings
        End If
        If userStrings Is Nothing Then
          Continue For
        End If

        ' Keys starting with "." are left out of the list.
        For Each key As String In userStrings.Cast(Of String)().Where(Function(k) Not k.StartsWith("."))
          keys.Add(key)
        Next
      Next

      Return keys
    End Function
    ''' <summary>
    ''' Inserts a space before an uppercase letter that follows a non-uppercase one. For example,
    ''' "ShowBoundary" becomes "Show Boundary" and "IsValid" becomes "Is Valid", while "ID" stays
    ''' "ID".
    ''' </summary>
    Private Shared Function PascalCaseToText(ByVal pascal As String) As String
      If pascal = String.Empty Then
        Return "<empty>"
      End If

      Dim sb As New StringBuilder(pascal.Length)
      Dim i As Integer = 0
      For Each c In pascal
        If i > 0 AndAlso Char.IsUpper(c) AndAlso Not Char.IsUpper(pascal(i - 1)) Then
          sb.Append(" "c)
        End If
        sb.Append(c)

        i += 1
      Next

      Return sb.ToString()
    End Function
    Private Sub ComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim combo As ComboBox = TryCast(sender, ComboBox)
      If combo IsNot Nothing Then
        BaseType = combo.SelectedItem?.ToString()

        RefreshPropertyList(TryCast(combo.Tag, TreeView), BaseType)
      End If
    End Sub
    ''' <summary>
    ''' Builds the tree from dotted paths, using each segment as the node key and a spaced version
    ''' as the label. It then pre-selects a node matching a persistent value.
    ''' </summary>
    Private Sub RefreshPropertyList(ByVal tree As TreeView, ByVal sourceType As String)
      ' Setting SelectedNode below would otherwise fire the handler, which closes the menu and
      ' overwrites BaseProperty.
      RemoveHandler tree.AfterSelect, AddressOf PropertyList_SelectionChanged

      tree.BeginUpdate()
      tree.Nodes.Clear()
      tree.[Sorted] = False

      Dim names As List(Of String) = Nothing
      If PropertyAttributes.TryGetValue(If(sourceType, String.Empty), names) Then
        For Each attrib As String In names
          ' Example: "UserText$a.b" splits into {"UserText", "a.b"}. The key stays a single node
          ' even if it contains dots.
          Dim i As Integer = attrib.IndexOf("$"c)
          Dim path As String() = If(i < 0,
                                    attrib.Split("."c),
                                    attrib.Substring(0, i).Split("."c).Append(attrib.Substring(i + 1, attrib.Length - i - 1)).ToArray)

          Dim nodes As TreeNodeCollection = tree.Nodes
          For j As Integer = 0 To path.Length - 1
            ' Find by key reuses an existing node, so shared prefixes such as "Hatch" merge into
            ' one branch.
            Dim n As TreeNode() = nodes.Find(path(j), False)
            If n.Length > 0 Then
              nodes = n(0).Nodes
            Else
              nodes = nodes.Add(path(j), PascalCaseToText(path(j))).Nodes
            End If
          Next
        Next

        ' Searches all levels by node key. When several persistent values match, the last one
        ' wins.
        For Each input As GH_String In PersistentData.OfType(Of GH_String)()
          Dim found As TreeNode() = tree.Nodes.Find(input.Value, True)
          If found.Count > 0 Then
            tree.SelectedNode = found(0)
          End If
        Next
      End If

      tree.EndUpdate()

      AddHandler tree.AfterSelect, AddressOf PropertyList_SelectionChanged
    End Sub
    ''' <summary>
    ''' Joins node keys from the root down. For example, a "Style" node under "Annotation" gives
    ''' "Annotation.Style".
    ''' </summary>
    Private Shared Function TreeNodePath(ByVal node As TreeNode) As String
      If node Is Nothing Then
        Return Nothing
      End If

      Dim path As String = TreeNodePath(node.Parent)
      If path Is Nothing Then
        Return node.Name
      End If

      Return $"{path}.{node.Name}"
    End Function
    Private Sub PropertyList_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim tree As TreeView = TryCast(sender, TreeView)
      If tree Is Nothing Then
        Return
      End If
      ' The tree is hosted inside the context menu's drop-down, so picking a node also dismisses
      ' the menu.
      TryCast(tree.Parent, ToolStripDropDown).Close()

      Dim expression As String = TreeNodePath(tree.SelectedNode)

      ' Stops before the last segment, so a bare "UserText" stays dotted and Combine indexes it
      ' later. Otherwise the segments after UserText are rejoined as one key. For example,
      ' "UserText.a.b" becomes UserText[...] with "a.b" passed through ToStringLiteral.
      Dim path As String() = expression.Split("."c)
      For i As Integer = 0 To path.Length - 2
        If String.Equals(path(i), "UserText", StringComparison.OrdinalIgnoreCase) Then
          Dim key As String = String.Join(".", path.Skip(i + 1))
          expression = String.Join(".", path.Take(i + 1)) & $"[{key.ToStringLiteral}]"
          Exit For
        End If
      Next

      RecordUndoEvent($"Set Expression: {expression}")
      BaseProperty = expression

      ' The ShowExpresion setter only acts on a change, so the locked nickname is refreshed here
      ' by hand.
      If ShowExpresion Then
        NickName = BaseProperty
        MutableNickName = False
        IconDisplayMode = If(String.IsNullOrEmpty(BaseProperty), GH_IconDisplayMode.application, GH_IconDisplayMode.name)
      End If

      OnObjectChanged(GH_ObjectEventType.Custom)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' These three overrides are empty, so the set-one, set-multiple and manage-collection menu
    ''' items are dropped. Values come from wires or from the expression picker instead.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
    ''' <summary>
    ''' Enabled only when wired, because only then is there volatile data to capture.
    ''' </summary>
    Protected Overrides Sub Menu_AppendInternaliseData(ByVal menu As ToolStripDropDown)
      Menu_AppendItem(menu, "Internalise data", AddressOf Menu_InternaliseDataClicked, Not SourceCount = 0).ToolTipText = "Make volatile data permanent and disconnect all sources"
    End Sub
    Private Sub Menu_InternaliseDataClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Internalise Data")

      ' With no sources and existing persistent data, there is nothing new to capture, so the
      ' click only re-solves.
      If SourceCount = 0 AndAlso PersistentDataCount > 0 Then
        ExpireSolution(True)
      Else
        ' The copied volatile data already holds the combined expressions. Once the sources are
        ' removed, OnVolatileDataCollected passes those values through unchanged.
        PersistentData.Clear()
        PersistentData.MergeStructure(m_data.Duplicate)

        m_data.Clear()

        RemoveAllSources()
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Both prompts cancel at once, because interactive entry of keys is not supported.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
  End Class
End Namespace
