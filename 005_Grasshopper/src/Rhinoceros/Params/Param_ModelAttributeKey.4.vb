' Lets the user choose attribute keys, stored as strings, from a right-click menu instead of
' typing them. Each time the menu opens, it rebuilds a table that maps a category name to a set of
' keys. The sets are the browsable property paths of several model types found by reflection, the
' properties those types share, all of them combined, and the user text keys on the active Rhino
' document's objects. A combo box picks the category, and a linked list box shows its keys;
' choosing a key replaces the persistent data and recomputes. The chosen combo index and the
' matching source are saved through Read and Write.
Imports System.Collections.Immutable
Imports System.Reflection
Imports System.Text
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects.Tables

Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_ModelAttributeKey
    Inherits GH_PersistentParam(Of GH_String)

#Region "Members"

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

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_AttributeType_24x24
      End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Attribute Key", "Attribute", "Contains a collection of attribute keys", "Params", "Rhino"))
    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Only a String becomes a GH_String here; any other input returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_String
      Dim s = TryCast(data, String)
      If s IsNot Nothing Then Return New GH_String(s)
      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String
    End Function

    ''' <summary>
    ''' Reads the two menu settings before the base data; files that lack them fall back to the
    ''' first category and the Property source, since byte 0 casts to the first enum member.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      If Not reader.TryGetInt32("SelectedIndex", _SelectedIndex) Then
        _SelectedIndex = 0
      End If

      Dim value As Byte
      If Not reader.TryGetByte("AttributesSource", value) Then
        value = 0
      End If
      Me.Source = CType(value, Param_ModelAttributeKey.AttributeSource)

      Return MyBase.Read(reader)
    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetInt32("SelectedIndex", _SelectedIndex)
      ' The source is stored as a byte, matching the TryGetByte call in Read.
      writer.SetByte("AttributesSource", CByte(_Source))
      Return MyBase.Write(writer)
    End Function
#End Region

#Region "Attributes"
    ''' <summary>
    ''' Index of the category last chosen in the combo box; it is saved to the file and used to
    ''' restore the combo when the menu reopens.
    ''' </summary>
    Private _SelectedIndex As Integer = 0
    ''' <summary>
    ''' UserText only when the chosen category is "User Text"; every other category counts as
    ''' Property.
    ''' </summary>
    Private _Source As AttributeSource = AttributeSource.Property

    Enum AttributeSource
      [Property]
      UserText
    End Enum

    Friend Property Source As AttributeSource
      Get
        Return _Source
      End Get
      Set(value As AttributeSource)
        If _Source <> value Then
          _Source = value
        End If
      End Set
    End Property
#End Region

#Region "UI Methods"

    ''' <summary>
    ''' Both prompts cancel, so values can be set only through the menu list.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function


    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' The menu is built only when no wires feed the parameter and a Rhino document is active.
      If SourceCount <> 0 Then Return
      If Instances.ActiveRhinoDoc Is Nothing Then Return

      Dim combo = New ComboBox() With {
      .DropDownStyle = ComboBoxStyle.DropDownList,
      .Width = CInt(250 * GH_GraphicsUtil.UiScale)
    }
      Dim listBox = New ListBox() With {
      .BorderStyle = BorderStyle.FixedSingle,
      .Width = CInt(250 * GH_GraphicsUtil.UiScale),
      .Height = CInt(150 * GH_GraphicsUtil.UiScale),
      .SelectionMode = SelectionMode.One,
      .Sorted = True
    }

      ' The list box is kept in the combo's Tag so the combo handler can find and refresh it.
      combo.Tag = listBox
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      AddHandler combo.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

      ' BuildAttributesList must run first, because ReloadComboBox fills the combo from the keys
      ' of PropertyAttributes.
      BuildAttributesList()
      ReloadComboBox(combo)

      If combo.Items.Count = 0 Then Return

      ' A stale index from an earlier file or a smaller document is reset; with at least one item,
      ' Math.Min(0, Count - 1) is 0, so the first entry is chosen.
      If _SelectedIndex >= combo.Items.Count Then
        _SelectedIndex = Math.Min(0, combo.Items.Count - 1)
      End If

      ' The handlers are already attached and a new combo starts at index -1, so this assignment
      ' raises ComboBox_SelectedIndexChanged, which sets Source and fills the list; the lines
      ' below repeat that work.
      combo.SelectedIndex = _SelectedIndex
      If combo.SelectedItem.ToString = "User Text" Then Me.Source = AttributeSource.UserText Else Me.Source = AttributeSource.Property

      GH_DocumentObject.Menu_AppendCustomItem(menu, combo)
      GH_DocumentObject.Menu_AppendCustomItem(menu, listBox)

      RefreshList(listBox, CStr(combo.SelectedItem))

    End Sub

    ''' <summary>
    ''' Maps each category name to its key set; it is cleared and rebuilt every time the menu opens.
    ''' </summary>
    Private ReadOnly PropertyAttributes As Dictionary(Of String, HashSet(Of String)) = New Dictionary(Of String, HashSet(Of String))()
    ''' <summary>
    ''' Model types whose browsable properties become categories; each must carry a
    ''' TypeNameAttribute, whose TypeName is used as the category name.
    ''' </summary>
    Private ReadOnly BaseDataTypes As Type() = {
      GetType(Grasshopper.Rhinoceros.Model.ModelObject),
      GetType(Grasshopper.Rhinoceros.Model.ModelLayer),
      GetType(Grasshopper.Rhinoceros.Annotations.ModelAnnotationStyle),
      GetType(Grasshopper.Rhinoceros.Drafting.ModelLinetype),
      GetType(Grasshopper.Rhinoceros.Drafting.ModelHatchPattern),
      GetType(Grasshopper.Rhinoceros.Model.ModelInstanceDefinition),
      GetType(Grasshopper.Rhinoceros.Render.ModelRenderMaterial),
      GetType(Grasshopper.Rhinoceros.Display.ModelStandardViewport),
      GetType(Grasshopper.Rhinoceros.Display.ModelPageViewport)
    }

    ''' <summary>
    ''' Fills PropertyAttributes from scratch: first one entry per base type, then the shared and
    ''' combined sets, then the user text keys.
    ''' </summary>
    Private Sub BuildAttributesList()
      PropertyAttributes.Clear()

      ' Collect all public properties - they are nodes in the tree
      Dim baseTypesSet As HashSet(Of Type) = New HashSet(Of Type)(BaseDataTypes)

      If baseTypesSet.Count > 0 Then
        For Each baseType As Type In baseTypesSet
          Dim propertySet As HashSet(Of String) = New HashSet(Of String)()
          GetPropertySet(baseType, propertySet, Nothing)
          PropertyAttributes.Add(baseType.GetCustomAttribute(Of Kernel.Types.TypeNameAttribute).TypeName, propertySet)
        Next
      Else ' no base data types - means all of them
        Dim common = New HashSet(Of String) From {"Id", "Path", "Parent", "Name", "Notes", "Tags"}
        PropertyAttributes.Add("Common Properties", common)
      End If

      ' If more than one category, add a collection of properties shared between categories
      If baseTypesSet.Count > 1 Then
        ' Common Properties is the intersection of all type sets and All Properties is their
        ' union; for example, sets {Name, Id} and {Name, Color} give {Name} and {Name, Id, Color}.
        Dim common As New HashSet(Of String)(PropertyAttributes.ElementAt(0).Value)
        For i As Integer = 1 To PropertyAttributes.Count - 1
          common.IntersectWith(PropertyAttributes.ElementAt(i).Value)
        Next
        PropertyAttributes.Add("Common Properties", common)

        PropertyAttributes.Add("All Properties", New HashSet(Of String)(PropertyAttributes.SelectMany(Function(x) x.Value)))
      End If

      ' Add the UserText attributes
      Dim activeDoc = Instances.ActiveRhinoDoc
      ' User text keys come only from objects that are not deleted, not reference objects and not
      ' instance definition geometry; a key used on several objects appears once in the set.
      If activeDoc IsNot Nothing Then
        Dim objects = activeDoc.Objects
        Dim keySet As HashSet(Of String) = New HashSet(Of String)()
        For Each obj As Rhino.DocObjects.RhinoObject In objects
          If Not obj.IsDeleted AndAlso Not obj.IsReference AndAlso Not obj.IsInstanceDefinitionGeometry Then
            For Each key As String In obj.Attributes.GetUserStrings.Cast(Of String)()
              keySet.Add(key)
            Next
          End If
        Next
        PropertyAttributes.Add("User Text", keySet)
      End If

    End Sub


    ''' <summary>
    ''' The order is fixed: User Text, Common Properties and All Properties come first when present,
    ''' then the type categories alphabetically. The saved index refers to a position in this order.
    ''' </summary>
    Private Sub ReloadComboBox(combo As ComboBox)
      If combo Is Nothing Then
        combo = New ComboBox() With {
          .DropDownStyle = ComboBoxStyle.DropDownList,
          .Width = CInt(250 * GH_GraphicsUtil.UiScale)
        }
      Else
        combo.Items.Clear()
      End If

      Dim attributeData = PropertyAttributes
      If attributeData.ContainsKey("User Text") Then combo.Items.Add("User Text")
      If attributeData.ContainsKey("Common Properties") Then combo.Items.Add("Common Properties")
      If attributeData.ContainsKey("All Properties") Then combo.Items.Add("All Properties")

      For Each kvp As KeyValuePair(Of String, HashSet(Of String)) In attributeData.OrderBy(Function(x) x.Key)
        If Not kvp.Key = "User Text" AndAlso Not kvp.Key = "Common Properties" AndAlso Not kvp.Key = "All Properties" Then
          combo.Items.Add(kvp.Key)
        End If
      Next
    End Sub


    ''' <summary>
    ''' Adds the name of each public, non-hidden instance property, prefixed by path. When a
    ''' property's type implements IGH_Goo, it recurses into that type with the dotted path, so a
    ''' goo property Material that has a property Name yields both Material and Material.Name.
    ''' </summary>
    Private Shared Sub GetPropertySet(type As Type, propertySet As ISet(Of String), path As String)
      If type Is Nothing Then Exit Sub
      Dim props = type.GetProperties(BindingFlags.Public Or BindingFlags.Instance)

      For Each pi In props
        ' check if property is browsable, skips all hidden properties
        Dim browsableAttribute = pi.GetCustomAttribute(Of System.ComponentModel.BrowsableAttribute)
        If browsableAttribute IsNot Nothing Then
          If browsableAttribute.Browsable = False Then
            Continue For
          End If
        End If
        propertySet.Add(If(String.IsNullOrWhiteSpace(path), pi.Name, String.Join(".", path, pi.Name)))
        Dim t = pi.PropertyType
        Dim isIGHGoo = t.GetInterfaces.Contains(GetType(IGH_Goo))
        If isIGHGoo Then
          GetPropertySet(t, propertySet, If(String.IsNullOrWhiteSpace(path), pi.Name, String.Join(".", path, pi.Name)))
        End If
      Next
    End Sub

    ''' <summary>
    ''' Inserts a space before each uppercase letter that follows a non-uppercase one, so
    ''' HatchPatternID becomes Hatch Pattern ID and runs of capitals stay together.
    ''' </summary>
    Private Shared Function PascalCaseToText(pascal As String) As String
      Dim sb As StringBuilder = New StringBuilder(pascal.Length)
      Dim startPosition = 0
      For Each c As Char In pascal
        If startPosition <> 0 AndAlso Char.IsUpper(c) AndAlso Not Char.IsUpper(pascal(startPosition - 1)) Then
          sb.Append(" "c)
        End If
        sb.Append(c)
        startPosition += 1
      Next
      Return sb.ToString()
    End Function


    Private Sub RefreshList(listBox As ListBox, sourceType As String)
      ' The selection handler is detached while the list is rebuilt, so clearing the list and
      ' restoring the stored selection neither overwrite PersistentData nor expire the solution.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.DisplayMember = "Value"
      listBox.Items.Clear()

      Dim propertyList As HashSet(Of String) = New HashSet(Of String)()
      ' Keys come from the chosen category's set; each is wrapped in a GH_String so that selected
      ' items can go straight into PersistentData.
      PropertyAttributes.TryGetValue(sourceType, propertyList)

      For Each s In propertyList
        Dim gh = New GH_String(s)
        listBox.Items.Add(gh)
      Next

      ' Hands each stored value to SelectedItems so the current choice shows when the menu opens.
      For Each item In PersistentData.OfType(Of GH_String)()
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      ' Records an undo step, replaces the persistent data with the selected keys, raises the
      ' change event and recomputes.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_String)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)

      ExpireSolution(True)
    End Sub

    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim comboBox = TryCast(sender, ComboBox)
      If comboBox Is Nothing Then Return
      ' Saved so that Write stores it and the combo reopens on this category.
      _SelectedIndex = comboBox.SelectedIndex
      If comboBox.SelectedItem.ToString = "User Text" Then Me.Source = AttributeSource.UserText Else Me.Source = AttributeSource.Property
      Dim listBox = TryCast(comboBox.Tag, ListBox)
      RefreshList(listBox, CStr(comboBox.SelectedItem))
    End Sub

    ''' <summary>
    ''' These empty overrides add no extra prompt or collection items to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

#End Region

  End Class
End Namespace
