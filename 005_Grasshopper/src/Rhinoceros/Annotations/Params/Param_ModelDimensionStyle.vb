' Defines a parameter holding references to annotation styles in the active Rhino document, each
' wrapped as GH_ModelDimensionStyle by document and style id. A single value is set by typing a
' style name at the Rhino command prompt. Several values can be set only through a list box placed
' in the param's context menu. RefreshList fills that list from the document and preselects the
' current persistent data. Selection changes then replace the persistent data and expire the
' solution, while plural prompting, the single-prompt menu entry and collection management are
' switched off.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports System.Drawing
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Annotations.Params
  ''' <summary>
  ''' Represents a param for model dimension styles.
  ''' </summary>
  Public Class Param_ModelDimensionStyle
    Inherits GH_ModelContentParam(Of GH_ModelDimensionStyle)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{5CA0914D-B372-4A5E-AEF3-137BD34ABB6F}")
      End Get
    End Property

    ''' <summary>
    ''' Exposure override for this param.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this param off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DimensionSettings_24x24
      End Get
    End Property

    '''<summary>
    ''' Initializes a param for model dimension styles.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Annotation Style", "Style", "Contains a collection of model annotation styles", "Params", "Annotations"))
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelDimensionStyle
      ' Casting is handed entirely to the shared PreferredCast of the wrapper type.
      Return GH_ModelDimensionStyle.PreferredCast(data)
    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelDimensionStyle) As GH_GetterResult
      Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc

      ' Without an active Rhino document there are no styles to look up, so the prompt cancels.
      If doc Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      Dim gs As New Rhino.Input.Custom.GetString()
      Dim dimstyle As Rhino.DocObjects.DimensionStyle = doc.DimStyles.Current
      If dimstyle IsNot Nothing Then
        ' When a current style exists, its name is offered as the default answer.
        gs.SetDefaultString(dimstyle.Name)
      End If
      gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
      gs.AcceptNothing(True)
      Dim result As Rhino.Input.GetResult = gs.Get()
      ' Only a typed string leads to a value, and every other GetResult falls through to the
      ' cancel at the end.
      Select Case result
        Case Rhino.Input.GetResult.String
          Dim styleName As String = gs.StringResult()
          Dim instance As Rhino.DocObjects.DimensionStyle = doc.DimStyles.FindName(styleName)

          ' A name that matches no style in the document cancels instead of storing a value.
          If instance Is Nothing Then
            Return GH_GetterResult.cancel
          End If

          ' The stored value keeps the document and the id of the style found by name, not the
          ' typed name itself.
          value = New GH_ModelDimensionStyle(doc, instance.Id)

          Return GH_GetterResult.success
      End Select

      Return GH_GetterResult.cancel
    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelDimensionStyle)) As GH_GetterResult
      ' Plural prompting always cancels, because several styles can be chosen only through the
      ' list box menu.
      Return GH_GetterResult.cancel
    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only when no wires feed the param and a Rhino document is active.
      ' RefreshList depends on the second check, because it reads the active document without
      ' testing it for Nothing.
      If SourceCount <> 0 Then Return Nothing
      If Instances.ActiveRhinoDoc Is Nothing Then Return Nothing

      Dim item As New ToolStripMenuItem(String.Format("Set {0}", "Annotation Styles"))
      Dim styleList As New ListBox()
      styleList.DisplayMember = "DisplayName"
      styleList.BorderStyle = BorderStyle.FixedSingle
      ' Both sizes are scaled by the UI scale, so for example 150 pixels become 225 at a scale of
      ' 1.5.
      styleList.Width = CInt(150 * GH_GraphicsUtil.UiScale)
      styleList.Height = CInt(150 * GH_GraphicsUtil.UiScale)
      ' MultiExtended selection lets the user pick several styles at once, and each selected style
      ' becomes one persistent value.
      styleList.SelectionMode = SelectionMode.MultiExtended
      styleList.Sorted = False
      AddHandler styleList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      ' The list is attached to the menu before RefreshList fills it, and RefreshList replaces the
      ' DisplayMember set above with Path.
      GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, styleList, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
      RefreshList(styleList)

      Return item
    End Function

    Private Sub RefreshList(ByVal listBox As ListBox)
      ' The handler is detached while items are filled and preselected. Otherwise each
      ' programmatic selection would run ListBox_SelectedIndexChanged, recording undo events and
      ' clearing PersistentData while the loop below enumerates it.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()

      listBox.DisplayMember = "Path"
      listBox.Items.Clear()

      Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc

      For Each style As Rhino.DocObjects.DimensionStyle In doc.DimStyles
        ' Deleted styles and reference styles are left out of the list.
        If style.IsDeleted OrElse style.IsReference Then
          Continue For
        End If

        Dim wrapper As New GH_ModelDimensionStyle(doc, style.Id)
        ' Each wrapper has its content pulled through ModelContentExtension before it is listed.
        ModelContentExtension.PullContent(wrapper)
        listBox.Items.Add(wrapper)
      Next

      ' Current persistent values are marked as selected, so the list opens showing the param's
      ' present value.
      For Each style As GH_ModelDimensionStyle In PersistentData.OfType(Of GH_ModelDimensionStyle)()
        listBox.SelectedItems.Add(style)
      Next

      listBox.EndUpdate()

      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)

      If listBox IsNot Nothing Then
        ' The undo record is taken before PersistentData changes, so undo can restore the previous
        ' set.
        Me.RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
        PersistentData.Clear()
        ' The persistent data becomes exactly the selected wrappers in list order, and an empty
        ' selection leaves it empty.
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelDimensionStyle)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ' Listeners are notified of the persistent data change first, and then the solution is
        ' expired and recomputed.
        ExpireSolution(True)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' We only support custom values
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' Nothing to manage
    End Sub
  End Class
End Namespace
