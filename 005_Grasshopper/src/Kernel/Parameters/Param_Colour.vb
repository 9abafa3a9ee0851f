' Holds colour values and lets them be set from the canvas menu, either through a colour picker
' or, once named values are registered, from a checkable list of named colours. AddNamedValue
' fills one private list that the context menu, the value-list filler and the connect-source menu
' all read, so all three change together when names are added or cleared. The menu edits shown
' replace the persistent data with at most one colour. A value list that gets wired in as a
' source, or is created from the connect menu, is filled with the named colours as quoted hex
' strings.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports System.Windows.Forms
Imports System.Linq
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters

  <ParameterAutocomplete(GH_ParameterSide.Input, "{51A2EDE9-8F8C-4fdf-A375-999C2062EAB7}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  Public Class Param_Colour : Inherits GH_PersistentParam(Of GH_Colour) : Implements IGH_AutocompleteAwareParam

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Colour", "Col", "Contains a collection of RGB colours", "Params", "Primitive"))
    End Sub

#End Region

    Protected Overrides Function InstantiateT() As GH_Colour
      Return New GH_Colour
    End Function

    ''' <summary>
    ''' Wraps only System.Drawing.Color values; any other input yields Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Colour

      If (Not TypeOf data Is Color) Then
        Return Nothing
      Else
        Return New GH_Colour(CType(data, Color))
      End If
    End Function

#Region "Prompt Methods"
    ''' <summary>
    ''' Both prompt overrides return cancel, so there is no interactive prompting; values come from
    ''' the menu instead.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Colour) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Colour)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
#End Region

    ''' <summary>
    ''' The two flags are combined, so the object carries both the secondary and the dropdown
    ''' exposure.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Colour_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Colour"
      End Get
    End Property

    ''' <summary>
    ''' Pairs a display name with its colour; a boxed copy is stored in each menu item's Tag so the
    ''' click handler can recover both.
    ''' </summary>
    Private Structure NamedValue
      Public Sub New(name As String, value As Color)
        Me.Name = name
        Me.Value = value
      End Sub
      Public ReadOnly Name As String
      Public ReadOnly Value As Color
    End Structure

#Region "UI Methods"

    ''' <summary>
    ''' Without named values the inherited menu is used unchanged; with them, this rebuilds the menu
    ''' and inserts one swatch item per named colour ahead of the custom colour picker.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)

      If Not HasNamedValues Then
        MyBase.AppendAdditionalMenuItems(menu)
        Return
      End If

      Menu_AppendWireDisplay(menu)
      Menu_AppendConnectWires(menu)
      Menu_AppendDisconnectWires(menu)
      Menu_AppendReverseParameter(menu)
      Menu_AppendFlattenParameter(menu)
      Menu_AppendGraftParameter(menu)
      Menu_AppendSimplifyParameter(menu)
      Menu_AppendSeparator(menu)

      If Me.SourceCount = 0 Then
        If Me.Kind = GH_ParamKind.input OrElse Me.Kind = GH_ParamKind.floating Then
          ' A named item is shown as checked only when exactly one persistent colour exists and it
          ' equals that item's colour; otherwise preSelected stays Empty.
          Dim preSelected As Color = Color.Empty
          If Me.SourceCount = 0 AndAlso Me.PersistentDataCount = 1 Then
            Dim d As GH_Colour = Me.PersistentData.FirstItem(True)
            If d IsNot Nothing Then
              preSelected = d.Value
            End If
          End If

          For Each namedItem In m_namedValues

            ' Each item gets its own 14x14 bitmap filled solid with its colour, which serves as
            ' the menu icon.
            Dim image As New Drawing.Bitmap(14, 14)
            Using g As Graphics = Graphics.FromImage(image)
              Using b As New SolidBrush(namedItem.Value)
                g.FillRectangle(b, 0, 0, 14, 14)
              End Using
            End Using
            Dim item = Menu_AppendItem(
              menu,
              namedItem.Name,
              AddressOf Menu_NamedValueClicked,
              image,
              Me.SourceCount = 0,
              namedItem.Value = preSelected)
            item.Tag = namedItem
          Next

        End If
      End If
      Dim custom As ToolStripMenuItem = Menu_CustomSingleValueItem()
      If custom Is Nothing Then
        Menu_AppendPromptOne(menu)
      Else
        ' The picker item stays enabled only if it was already enabled and no wire feeds this
        ' parameter.
        custom.Enabled = custom.Enabled And (Me.SourceCount = 0)
        menu.Items.Add(custom)
      End If

      Menu_AppendManageCollection(menu)
      Menu_AppendSeparator(menu)
      Menu_AppendDestroyPersistent(menu)
      Menu_AppendInternaliseData(menu)
      Menu_AppendExtractParameter(menu)

    End Sub

    ''' <summary>
    ''' Works as a toggle: clicking an item that was checked when the menu was built clears the
    ''' persistent data, while clicking an unchecked one replaces it with that single colour.
    ''' </summary>
    Private Sub Menu_NamedValueClicked(ByVal sender As Object, ByVal e As EventArgs)

      Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      If item IsNot Nothing AndAlso item.Tag IsNot Nothing AndAlso TypeOf item.Tag Is NamedValue Then
        Dim obj As NamedValue = CType(item.Tag, NamedValue)
        ' The undo record is taken before the persistent data is cleared, so it is written ahead
        ' of the change.
        RecordUndoEvent("Set: " & obj.Name)
        Me.PersistentData.Clear()
        If Not item.Checked Then
          Me.PersistentData.Append(New GH_Colour(obj.Value))
        End If
        Me.ExpireSolution(True)
      End If

    End Sub

    ''' <summary>
    ''' The picker starts at the first persistent colour, at Transparent if that first item is
    ''' Nothing, or at White when there is no persistent data; it is labelled "Other" when named
    ''' values sit above it.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem

      Dim menuName = If(HasNamedValues, "Other", "Colour")

      Dim menuItem As New ToolStripMenuItem(menuName)
      Dim cp As New GH_ColourPicker()
      cp.AllowNumericInput = False

      If Me.PersistentDataCount > 0 Then
        Dim first As GH_Colour = Me.PersistentData.FirstItem(True)
        If first Is Nothing Then
          cp.Colour = Drawing.Color.Transparent
        Else
          cp.Colour = first.Value
        End If
      Else
        cp.Colour = Drawing.Color.White
      End If
      cp.BackColor = SystemColors.Window
      cp.Width = Global_Proc.UiAdjust(200)
      cp.Height = cp.DesiredHeight

      AddHandler cp.ColourChanged, AddressOf ColourPicker_ColourChanged
      Menu_AppendCustomItem(menuItem.DropDown, cp, Nothing, True, Global_Proc.UiAdjust(300), True)
      Return menuItem

    End Function

    ''' <summary>
    ''' Intermediate changes, such as those made while dragging, still replace the stored colour and
    ''' raise the change event but skip the undo record and the recompute; only the final change
    ''' records undo and expires the solution.
    ''' </summary>
    Private Sub ColourPicker_ColourChanged(sender As Object, e As GH_ColourPickerEventArgs)
      If (e.Intermediate <> True) Then Me.RecordPersistentDataEvent("Set Colour")
      Me.PersistentData.Clear()
      Me.PersistentData.Append(New GH_Colour(e.Colour))
      Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
      If (e.Intermediate <> True) Then Me.ExpireSolution(True)
    End Sub

    Protected Overrides Sub PrepareForPrompt()
      ' Nop
    End Sub
    Protected Overrides Sub RecoverFromPrompt()
      ' Nop
    End Sub

    ''' <summary>
    ''' Builds the help page from a title, a description and two fixed remarks about how input is
    ''' converted.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim html As New GH_HtmlFormatter(Me) With {
          .Title = "Colour parameter",
          .Description = "Represents a collection of colour values. Colour parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
          .ContactURI = "https://discourse.teltera.com/"
      }

      html.AddRemark("Colour parameters accept data in multiple formats. Strings, points and vectors can sometimes be converted into colours.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()

    End Function

#End Region
#Region "Named Values"

    Private m_namedValues As List(Of NamedValue)

    ''' <summary>
    ''' Any earlier entry whose name matches ignoring case is removed before the new one is
    ''' appended, so a redefined name moves to the end. With "Red", "Blue" stored, adding "red"
    ''' leaves "Blue", "red".
    ''' </summary>
    Public Sub AddNamedValue(name As String, value As Color)
      If m_namedValues Is Nothing Then
        m_namedValues = New List(Of NamedValue)
      End If
      ' Walks backwards so RemoveAt does not shift entries that have not yet been checked.
      For index = m_namedValues.Count - 1 To 0 Step -1
        If m_namedValues(index).Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then
          m_namedValues.RemoveAt(index)
        End If
      Next
      m_namedValues.Add(New NamedValue(name, value))
    End Sub

    ''' <summary>
    ''' Drops the list entirely; HasNamedValues reports False both for Nothing and for an empty
    ''' list.
    ''' </summary>
    Public Sub ClearNamedValues()
      m_namedValues = Nothing
    End Sub

    Public ReadOnly Property HasNamedValues As Boolean
      Get
        Return m_namedValues IsNot Nothing AndAlso m_namedValues.Count > 0
      End Get
    End Property

#End Region

#Region "IGH_AutocompleteAwareParam"

    ''' <summary>
    ''' Runs only when named values exist and the new source is a value list, in which case that
    ''' list's existing items are replaced.
    ''' </summary>
    Private Sub IGH_AutocompleteAwareParam_SourceWireConnected(source As IGH_Param) Implements IGH_AutocompleteAwareParam.SourceWireConnected
      If Me.HasNamedValues AndAlso TypeOf source Is GH_ValueList Then
        Me.PopulateValueList(DirectCast(source, GH_ValueList))
      End If
    End Sub

    ''' <summary>
    ''' Each value is the hex colour wrapped in double quotes, so it is a string literal. The list
    ''' is cleared first, so it holds only the named values, and the first of them is selected.
    ''' </summary>
    Private Sub PopulateValueList(list As GH_ValueList)
      list.ListItems.Clear()

      ' Both callers check HasNamedValues first, so the list is never Nothing when this loop runs.
      For Each namedItem In m_namedValues
        list.ListItems.Add(New GH_ValueListItem(namedItem.Name, $"""{GH_Format.FormatColourHex(namedItem.Value)}"""))
      Next
      If list.ListItems.Count > 0 Then
        list.ListItems(0).Selected = True
      End If

    End Sub

#End Region

#Region "Autoconnect"

    ''' <summary>
    ''' The first option is always offered, while the value-list option appears only when named
    ''' values exist; each menu item carries its object proxy in Tag.
    ''' </summary>
    Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)
      MyBase.Menu_AppendConnectSources(menu)

      '--- "Colour Swatch" ---'

      Dim option1 = Instances.ComponentServer.EmitObjectProxy(New Guid("{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}"))


      Menu_AppendItem(menu, option1.Desc.Name, AddressOf Menu_AppendConnectSource, option1.Icon).Tag = option1

      If Me.HasNamedValues Then
        '--- "Value List" ---'
        Dim option2 = Instances.ComponentServer.EmitObjectProxy(New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}"))
        Menu_AppendItem(menu, option2.Desc.Name, AddressOf Menu_AppendConnectSource, option2.Icon).Tag = option2
      End If

    End Sub

    ''' <summary>
    ''' The object created depends only on HasNamedValues: a value list filled with the named
    ''' colours, or a swatch named after this parameter.
    ''' </summary>
    Private Sub Menu_AppendConnectSource(sender As Object, e As System.EventArgs)
      Dim source As IGH_DocumentObject = Nothing

      If Me.HasNamedValues Then

        Dim valueList As New GH_ValueList()
        Me.PopulateValueList(valueList)
        source = valueList

      Else

        Dim swatch As New GH_ColourSwatch() With {.NickName = Me.Name}
        If VolatileDataCount = 1 Then
          ' With exactly one volatile item, the swatch takes the first GH_Colour found; if there
          ' is none, the null-conditional gives Nothing and White is used.
          swatch.SwatchColour = If(VolatileData.AllData(True).OfType(Of GH_Colour).FirstOrDefault?.Value, Color.White)
        End If
        source = swatch

      End If

      ' If connecting fails, the new object is neither renamed nor expired.
      If Not ConnectNewObject(source) Then
        Return
      End If

      ' After connecting, a value list gets an empty nickname and a swatch is given this
      ' parameter's name again.
      source.NickName = If(Me.HasNamedValues, String.Empty, Me.Name)

      source.ExpireSolution(True)

    End Sub

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{203A91C3-287A-43b6-A9C5-EBB96240A650}")
      End Get
    End Property

  End Class
End Namespace
