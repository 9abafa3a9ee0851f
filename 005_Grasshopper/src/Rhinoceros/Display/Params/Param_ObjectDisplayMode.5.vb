' Defines a hidden Grasshopper parameter that holds ModelDisplayMode values, and runs all incoming
' data through ModelDisplayMode.Cast. A single value is picked on the Rhino command line, either
' by name or through a ByView option. Several values are set from a list box menu that lists
' ByView and each display mode that allows object assignment. Changing the selection there
' replaces persistent data and recomputes the solution, while the standard prompt and collection
' menu items are suppressed.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Params
Imports System.Linq
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>
  ''' Represents a Param utility class that holds object display mode values.
  ''' </summary>
  Public NotInheritable Class Param_ObjectDisplayMode : Inherits ModelContentParam(Of ModelDisplayMode)

#Region "strings"
    ''' <summary>
    ''' These strings feed the instance description built in the constructor.
    ''' </summary>
    Friend Const ParamName As String = "Object Display Mode"

    Friend Const ParamTypeName As String = "Display Mode"

    Friend Const ParamDescription As String = "Contains a collection of object display modes"

    Friend Const ParamCategory As String = "Params"

    Friend Const ParamSubcategory As String = "Visibility"
#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A fixed GUID identifies this parameter type in saved documents.
        Return New Guid("8AA197E1-20FC-4662-8C05-1474668D3636")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ObjectDisplayMode_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription(ParamName, ParamTypeName, ParamDescription, ParamCategory, ParamSubcategory))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ModelDisplayMode
      Return ModelDisplayMode.Cast(data)
    End Function

    ''' <summary>
    ''' Every branch returns, so the loop body runs only once. The default string is the Wireframe
    ''' mode's local name. A typed name is looked up with FindByName, and an unknown name cancels
    ''' rather than prompting again; the ByView option yields ModelDisplayMode.ByView, and any other
    ''' get result cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelDisplayMode) As GH_GetterResult
      Do
        Dim g As New Rhino.Input.Custom.GetString()
        g.SetDefaultString(DisplayModeDescription.GetDisplayMode(DisplayModeDescription.WireframeId).LocalName)
        g.SetCommandPrompt(String.Format("{0} Name", TypeName))
        g.AcceptNothing(True)
        g.AcceptNothing(True)

        Dim byview As Integer = g.AddOption("ByView")
        Select Case g.Get()

          Case Rhino.Input.GetResult.String
            Dim name As String = g.StringResult()
            Dim mode As DisplayModeDescription = DisplayModeDescription.FindByName(name)
            If mode Is Nothing Then Return GH_GetterResult.cancel
            value = New ModelDisplayMode(mode.Id)
            Return GH_GetterResult.success

          Case Rhino.Input.GetResult.Option
            ' ByView is the only option added, so any option result is treated as ByView.
            Debug.Assert(g.OptionIndex() = byview)
            value = ModelDisplayMode.ByView
            Return GH_GetterResult.success

          Case Else
            Return GH_GetterResult.cancel

        End Select
      Loop
    End Function

    ''' <summary>
    ''' Multiple values are set through the list box menu instead.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelDisplayMode)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The menu item appears only when no sources are wired in and a Rhino document is active;
    ''' otherwise Nothing means no item. The list box is sized by the UI scale and allows extended
    ''' multi-selection.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Prompt_Plural not implemented
      If SourceCount > 0 Then Return Nothing
      If Instances.ActiveRhinoDoc Is Nothing Then Return Nothing

      Dim m As New ToolStripMenuItem(String.Format("Set {0}", "Display Modes"))
      Dim listbox As New ListBox With {
        .DisplayMember = "DisplayName",
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150 * GH_GraphicsUtil.UiScale),
        .Height = CInt(150 * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      AddHandler listbox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(m.DropDown, listbox, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
      RefreshList(listbox)
      Return m
    End Function

    ''' <summary>
    ''' The handler is detached during the rebuild, so clearing and preselecting items do not
    ''' rewrite persistent data, and it is reattached after EndUpdate. ByView comes first, followed
    ''' by each object-assignable mode after PullReference(Nothing); items already in the current
    ''' content are then reselected.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)

      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      listBox.Items.Clear()
      listBox.Items.Add(ModelDisplayMode.ByView)

      Dim doc = Instances.ActiveRhinoDoc
      For Each displayMode As DisplayModeDescription In DisplayModeDescription.GetDisplayModes()
        If Not displayMode.AllowObjectAssignment Then
          Continue For
        End If

        Dim item As New ModelDisplayMode(displayMode.Id)
        item.PullReference(Nothing)

        listBox.Items.Add(item)
      Next

      For Each item As ModelDisplayMode In SelectedContent(listBox.Items.OfType(Of ModelDisplayMode))
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Any selection change records an undo event first, then replaces persistent data with the
    ''' selected modes in list order. It then raises the change, clears the document's reference
    ''' table when a document exists, and expires the solution with recompute.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listbox = TryCast(sender, ListBox)
      If listbox IsNot Nothing Then

        RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
        Me.PersistentData.Clear()
        Me.PersistentData.AppendRange(listbox.SelectedItems.OfType(Of ModelDisplayMode))
        OnObjectChanged(GH_ObjectEventType.PersistentData)

        OnPingDocument()?.ClearReferenceTable()
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' These empty overrides remove the default prompt and collection menu items, leaving the list
    ''' box as the menu route for setting values.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

  End Class

End Namespace
