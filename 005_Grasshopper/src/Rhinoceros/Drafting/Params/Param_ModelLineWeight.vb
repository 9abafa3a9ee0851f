' A persistent Grasshopper parameter that holds print widths as GH_ModelLineWeight values. Numbers
' arrive by casting GH_Number input, from a Rhino command-line prompt, from the persistent data
' editor, or from a multi-select list of preset widths in the context menu. Every edit path
' follows the same order: record an undo event, replace PersistentData, raise an object-changed
' event, then expire the solution. Menu_AppendManageCollection is overridden empty, and
' Menu_AppendPromptMore calls the base version directly, so the manage item appears only after the
' preset list.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Drafting.Params

  ''' <summary>
  ''' Represents a stateful parameter that takes in double instances that represent
  ''' the broadly accepted type as the line width value
  ''' </summary>
  Public Class Param_ModelLineWeight
    Inherits GH_PersistentParam(Of GH_ModelLineWeight)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{fc8387c3-cc00-4d2d-b3f8-4f2bfa894d6d}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the component toolbar.
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DraftingLineweight_24x24
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_ModelLineWeight"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Print Width", "Print Width", "Contains a collection of model print widths", "Params", "Objects"))
    End Sub

    ''' <summary>
    ''' Only GH_Number converts, and its value becomes the width unchanged, so 0.25 gives a width of
    ''' 0.25. Every other input type returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelLineWeight
      If TypeOf data Is Types.GH_Number Then
        Return New GH_ModelLineWeight(CType(data, Types.GH_Number).Value)
      End If
      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As GH_ModelLineWeight
      Return New GH_ModelLineWeight()
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelLineWeight) As GH_GetterResult
      ' The prompt needs an active Rhino document. Menu_AppendPromptOne hides the menu item under
      ' the same condition.
      If Instances.ActiveRhinoDoc Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      Dim gn As Rhino.Input.Custom.GetNumber
      Dim num_ByLinetype As Integer
      Dim num_Hairline As Integer
      Dim num_NoPrint As Integer

      ' A new GetNumber is built on each pass, so the options are added again and their indices
      ' are read again. A negative number prints a message and loops back to the prompt, while
      ' zero or a positive number leaves the loop.
      Do
        gn = New Rhino.Input.Custom.GetNumber
        gn.SetCommandPrompt($"{TypeName}")
        num_ByLinetype = gn.AddOption("ByLinetype")
        num_Hairline = gn.AddOption("Hairline")
        num_NoPrint = gn.AddOption("NoPrint")
        Select Case gn.Get()
          Case Rhino.Input.GetResult.Option
            Select Case gn.OptionIndex
              Case num_ByLinetype
                ' The options write fixed values: ByLinetype gives 0.0, Hairline gives 0.0001 and
                ' NoPrint gives -1. The -1 value can come only from this option, because typed
                ' negatives are rejected.
                value.Value = 0.0
                Return GH_GetterResult.success
              Case num_Hairline
                value.Value = 0.0001
                Return GH_GetterResult.success
              Case num_NoPrint
                value.Value = -1
                Return GH_GetterResult.success
            End Select
          Case Rhino.Input.GetResult.Number
            If gn.Number < 0 Then
              Rhino.RhinoApp.WriteLine($"{TypeName} '{gn.Number}' is not valid on active Rhino document.")
            Else
              Exit Do
            End If
          ' Escape, an empty entry or any other result cancels without changing value.
          Case Else
            Return GH_GetterResult.cancel
        End Select
      Loop
      ' This line is reached only through Exit Do, so the number is non-negative. For example,
      ' typing 0.35 stores 0.35.
      value.Value = gn.Number
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelLineWeight)) As GH_GetterResult
      ' Prompting for several values is not offered, so this always cancels.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      If Not Instances.ActiveRhinoDoc Is Nothing Then
        MyBase.Menu_AppendPromptOne(menu)
      End If
    End Sub

    ''' <summary>
    ''' The editor works on GH_Number, so existing persistent items are copied into a GH_Number tree
    ''' first. The form is shown modeless, and the loop below pumps messages until DialogResult
    ''' changes. Canvas modifiers are turned off while the form is open and back on at both exits.
    ''' </summary>
    Protected Overrides Function Prompt_ManageCollection(values As Data.GH_Structure(Of GH_ModelLineWeight)) As Boolean
      Dim doc As GUI.GH_DocumentEditor = Instances.DocumentEditor
      If doc Is Nothing Then Return False

      Dim BaseValue = New Types.GH_Number
      Dim BaseData = New Data.GH_Structure(Of Types.GH_Number)

      If (PersistentData.Count > 0) Then
        For Each branch In PersistentData.Branches
          For Each item In branch
            BaseData.Append(CType(item, Types.GH_Number))
          Next
        Next
      End If

      Dim DataEditor As New GH_PersistentDataEditor()
      DataEditor.SetData(BaseData, BaseValue)

      GH_WindowsFormUtil.CenterFormOnCursor(DataEditor, True)
      DataEditor.Show(doc)

      doc.FormShepard.RegisterForm(DataEditor)
      doc.Canvas.ModifiersEnabled = False

      While True
        Select Case DataEditor.DialogResult
          Case DialogResult.None
            ' DoEvents keeps the canvas and the editor responsive while this method waits.
            Application.DoEvents()
          Case DialogResult.OK
            values.Clear()

            Dim data = DataEditor.GetData(Of Types.GH_Number)()
            Dim updatedValue As New Data.GH_Structure(Of GH_ModelLineWeight)
            For Each branch In data.Branches
              For Each item In branch
                ' Empty slots from the editor are dropped, so a branch holding {0.5, null} stores
                ' only 0.5.
                If item IsNot Nothing Then
                  updatedValue.Append(New GH_ModelLineWeight(item.Value))
                End If
              Next
            Next
            values.MergeStructure(updatedValue)

            doc.FormShepard.UnregisterForm(DataEditor)
            DataEditor.Close()
            doc.Canvas.ModifiersEnabled = True

            ' The undo record is taken before PersistentData is cleared, so undoing restores the
            ' previous set.
            RecordPersistentDataEvent($"Set: {NickName}")
            PersistentData.Clear()
            PersistentData.AppendRange(values)
            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)

            Return True
          ' Cancel or any other close discards the edits and leaves PersistentData untouched.
          Case Else
            doc.FormShepard.UnregisterForm(DataEditor)
            DataEditor.Close()
            doc.Canvas.ModifiersEnabled = True

            Return False
        End Select
      End While
      Return False
    End Function

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' The preset list is shown only when no wires feed the parameter and a Rhino document is
      ' active.
      If SourceCount = 0 AndAlso Not Instances.ActiveRhinoDoc Is Nothing Then
        Dim listBox As New ListBox() With {
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(200.0F * GH_GraphicsUtil.UiScale),
          .Height = CInt(100.0F * GH_GraphicsUtil.UiScale),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
        }
        AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(menu, listBox)
        RefreshList(listBox)
      End If
      MyBase.Menu_AppendManageCollection(menu)
    End Sub

    Private Sub RefreshList(listBox As ListBox)
      ' The handler is detached while the list is filled and pre-selected. Otherwise each
      ' SelectedItems.Add would rewrite PersistentData and expire the solution.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()
      ' The presets include 0.0, 0.0001 and -1.0, which match the values written by the
      ' ByLinetype, Hairline and NoPrint options in Prompt_Singular.
      listBox.Items.Add(New GH_ModelLineWeight(0.0))
      listBox.Items.Add(New GH_ModelLineWeight(0.0001))
      listBox.Items.Add(New GH_ModelLineWeight(0.13))
      listBox.Items.Add(New GH_ModelLineWeight(0.18))
      listBox.Items.Add(New GH_ModelLineWeight(0.25))
      listBox.Items.Add(New GH_ModelLineWeight(0.3))
      listBox.Items.Add(New GH_ModelLineWeight(0.35))
      listBox.Items.Add(New GH_ModelLineWeight(0.5))
      listBox.Items.Add(New GH_ModelLineWeight(0.6))
      listBox.Items.Add(New GH_ModelLineWeight(0.7))
      listBox.Items.Add(New GH_ModelLineWeight(0.8))
      listBox.Items.Add(New GH_ModelLineWeight(0.9))
      listBox.Items.Add(New GH_ModelLineWeight(1.0))
      listBox.Items.Add(New GH_ModelLineWeight(1.2))
      listBox.Items.Add(New GH_ModelLineWeight(1.4))
      listBox.Items.Add(New GH_ModelLineWeight(2.0))
      listBox.Items.Add(New GH_ModelLineWeight(-1.0))
      For Each item In PersistentData.OfType(Of GH_ModelLineWeight)
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        ' The selection becomes the whole persistent set, in list order. Clearing the selection
        ' leaves the parameter empty.
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelLineWeight))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Left empty so that the manage item is added only by the direct base call in
    ''' Menu_AppendPromptMore.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)

    End Sub

  End Class
End Namespace
