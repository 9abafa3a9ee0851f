' Defines a parameter whose persistent data is a set of model attribute keys chosen by name. Two
' public dictionaries map a category name to the attribute names it offers, one for object
' properties and one for user text, and AttributeSource picks which of them the menu shows.
' GetAttributesList can build such name sets by reflection. The menu builds a combo box of
' categories and a multi-select list box of that category's names. Every change in the list box
' replaces the persistent data and expires the solution, while the chosen category index and the
' source are saved with the parameter so the menu reopens in the same state.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Special
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.Geometry
Imports My.Resources
Imports Rhino.Input.Custom
Imports Grasshopper.Rhinoceros.Model.Params
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_ModelAttributeKey
    Inherits GH_PersistentParam(Of GH_ModelAttributeKey)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{17223436-22ea-4192-a683-0f97f9014d8c}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_AttributeType_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Attribute Key",
                                            "Attribute",
                                            "Contains a collection of attribute keys",
                                            "Rhino",
                                            "Model"))
    End Sub

    ''' <summary>
    ''' Only GH_String input becomes a key, through a conversion from its string value; any other
    ''' data returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelAttributeKey
      Dim ghs As GH_String = TryCast(data, GH_String)
      If ghs IsNot Nothing Then
        Dim key As GH_ModelAttributeKey = CType(ghs.Value, GH_ModelAttributeKey)
        Return key
      End If

      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As GH_ModelAttributeKey
      Return New GH_ModelAttributeKey
    End Function

    ''' <summary>
    ''' Index of the category selected in the menu combo box; it indexes the keys of whichever
    ''' dictionary AttributeSource names.
    ''' </summary>
    Private _SelectedIndex As Integer = 0

    ''' <summary>
    ''' This parameter's own fields are read before the base data. Absent entries fall back to index
    ''' 0 and to a source value of 0.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' the input sources we selected
      If Not reader.TryGetInt32("SelectedIndex", _SelectedIndex) Then _SelectedIndex = 0

      Dim i0 As Byte = Nothing
      If Not reader.TryGetByte("AttributesSource", i0) Then i0 = 0
      Me._AttributeSource = CType(i0, GH_ModelAttributeKey.Source)

      Return MyBase.Read(reader)
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' the input sources we selected
      writer.SetInt32("SelectedIndex", _SelectedIndex)

      ' The source is saved as a byte, so only enum values from 0 to 255 can be written.
      Dim i0 = CInt(_AttributeSource)
      writer.SetByte("AttributesSource", CByte(i0))

      Return MyBase.Write(writer)
    End Function

    Private _AttributeSource As GH_ModelAttributeKey.Source = GH_ModelAttributeKey.Source.Property
    Public Property AttributeSource As GH_ModelAttributeKey.Source
      Get
        Return _AttributeSource
      End Get
      Set(value As GH_ModelAttributeKey.Source)
        ' The index is reset only on a real change, because a category index from one dictionary
        ' means nothing in the other.
        If Not (Me._AttributeSource = value) Then
          Me._AttributeSource = value
          Me._SelectedIndex = 0
        End If
      End Set
    End Property
    ''' <summary>
    ''' Maps a category name to its attribute names for object properties; the menu shows the keys
    ''' as categories and a set's entries as list items.
    ''' </summary>
    Public PropertyAttributes As New Dictionary(Of String, HashSet(Of String))
    Public UserTextAttributes As New Dictionary(Of String, HashSet(Of String))

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelAttributeKey) As GH_GetterResult
      Dim go As New GetString()
      go.SetCommandPrompt($"{ TypeName } Attribute Name")
      go.AcceptNothing(True)
      Dim rc = go.Get()

      ' Only a typed string produces a key. Pressing Enter with nothing, which AcceptNothing
      ' allows, or cancelling returns cancel.
      If rc = Rhino.Input.GetResult.String Then
        Dim res = go.StringResult()
        value = New GH_ModelAttributeKey(res)
        Return GH_GetterResult.success
      End If

      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelAttributeKey)) As GH_GetterResult
      ' Several keys are chosen through the list box in the menu instead of by prompt.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' Prompting needs an active Rhino document, so without one the menu item is not added.
      If Grasshopper.Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' The lists appear only when nothing is wired into the parameter and a Rhino document is
      ' active.
      If Me.SourceCount > 0 Then Return
      If (Instances.ActiveRhinoDoc Is Nothing) Then Return

      Dim input_source_list As New System.Windows.Forms.ComboBox()
      input_source_list.DropDownStyle = ComboBoxStyle.DropDownList
      input_source_list.Width = CInt(250.0F * GH_GraphicsUtil.UiScale)

      Dim listBox As New ListBox()
      listBox.BorderStyle = BorderStyle.FixedSingle
      listBox.Width = CInt(300.0F * GH_GraphicsUtil.UiScale)
      listBox.Height = CInt(200.0F * GH_GraphicsUtil.UiScale)
      listBox.SelectionMode = SelectionMode.MultiExtended
      listBox.Sorted = True
      ' The list box is stored in the combo's Tag so ComboBox_SelectedIndexChanged can find the
      ' list to refresh.
      input_source_list.Tag = listBox

      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      AddHandler input_source_list.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

      ReloadComboBox(input_source_list)
      ' A saved index past the end falls back to the first category; for example, index 4 with
      ' three categories becomes 0.
      If _SelectedIndex >= input_source_list.Items.Count Then
        _SelectedIndex = 0
      End If
      If input_source_list.Items.Count > 0 Then
        ' The handlers are already attached, so setting the index here also runs
        ' ComboBox_SelectedIndexChanged.
        input_source_list.SelectedIndex = _SelectedIndex
      End If
      Grasshopper.Kernel.GH_DocumentObject.Menu_AppendCustomItem(menu, input_source_list)
      Grasshopper.Kernel.GH_DocumentObject.Menu_AppendCustomItem(menu, listBox)
      ' Fills the list box with the names of the selected category and marks the stored keys.
      If input_source_list.Items.Count > 0 Then RefreshList(listBox, CStr(input_source_list.SelectedItem))
    End Sub

    ''' <summary>
    ''' Clears the combo and refills it with the category names of the current source; a source
    ''' other than Property or UserText leaves it empty.
    ''' </summary>
    Public Sub ReloadComboBox(combo As ComboBox)
      If combo Is Nothing Then
        combo = New System.Windows.Forms.ComboBox()
        combo.DropDownStyle = ComboBoxStyle.DropDownList
        combo.Width = CInt(250.0F * GH_GraphicsUtil.UiScale)
      Else
        combo.Items.Clear()
      End If

      ' load in the attribute names
      Select Case AttributeSource
        Case GH_ModelAttributeKey.Source.Property
          For Each key In PropertyAttributes
            combo.Items.Add(key.Key)
          Next
        Case GH_ModelAttributeKey.Source.UserText
          For Each key In UserTextAttributes
            combo.Items.Add(key.Key)
          Next
      End Select
    End Sub

    ''' <summary>
    ''' Walks the public instance properties of objType by reflection, adds each name to propList
    ''' with path and a dot in front, and skips properties marked with HiddenPropertyAttribute.
    ''' Properties whose type implements IGH_Goo are walked in turn with the longer path. For
    ''' example, a property Layer of such a type that holds Name yields Layer and Layer.Name, and
    ''' the HashSet drops repeated names.
    ''' </summary>
    Public Sub GetAttributesList(objType As Type, propList As HashSet(Of String), path As String)
      If objType Is Nothing Then Return

      For Each propertyInfo As PropertyInfo In objType.GetProperties(BindingFlags.Instance Or BindingFlags.[Public])
        Dim hideProp As HiddenPropertyAttribute = propertyInfo.GetCustomAttribute(Of HiddenPropertyAttribute)()
        If hideProp IsNot Nothing Then Continue For
        propList.Add(If(String.IsNullOrWhiteSpace(path), propertyInfo.Name, String.Join(".", path, propertyInfo.Name)))
        Dim t As Type = propertyInfo.PropertyType
        If t.GetInterfaces().Contains(GetType(IGH_Goo)) Then
          GetAttributesList(t, propList, If(String.IsNullOrWhiteSpace(path), propertyInfo.Name, String.Join(".", path, propertyInfo.Name)))
        End If
      Next
    End Sub

    Private Sub RefreshList(listBox As ListBox, sourceType As String)
      ' The handler is detached during the refill so that programmatic clearing and selection
      ' don't overwrite the persistent data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.DisplayMember = "Value"
      listBox.Items.Clear()

      Dim innerTypes As New HashSet(Of String)

      If AttributeSource = GH_ModelAttributeKey.Source.Property Then
        PropertyAttributes.TryGetValue(sourceType, innerTypes)
      ElseIf AttributeSource = GH_ModelAttributeKey.Source.UserText Then
        UserTextAttributes.TryGetValue(sourceType, innerTypes)
      End If

      For Each propName As String In innerTypes
        Dim key As New GH_ModelAttributeKey(propName)
        listBox.Items.Add(key)
      Next

      ' Stored keys are selected again so the list reflects the current persistent data.
      For Each key As GH_ModelAttributeKey In PersistentData.OfType(Of GH_ModelAttributeKey)()
        listBox.SelectedItems.Add(key)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ' Selection has changed, so update the canvas
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      ' An undo record is taken before the data is replaced; the whole selection then becomes the
      ' new persistent data and the solution recomputes.
      RecordPersistentDataEvent($"Set: { NickName }")
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelAttributeKey)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim inputSourceBox As System.Windows.Forms.ComboBox = TryCast(sender, ComboBox)
      If inputSourceBox Is Nothing Then Return

      ' Remembering the index lets Write save it and lets the next menu reopen on this category.
      _SelectedIndex = inputSourceBox.SelectedIndex
      Dim listBox As ListBox = TryCast(inputSourceBox.Tag, ListBox)
      RefreshList(listBox, CStr(inputSourceBox.SelectedItem))
    End Sub

  End Class
End Namespace
