' Defines a hidden persistent Grasshopper parameter that holds object print widths. Its values can
' be set three ways: a Rhino command-line prompt for one value, a multi-select list of preset
' widths in the context menu, or a table editor for the numeric values. Every path that changes
' the values follows the same order: it records an undo event, replaces PersistentData, raises a
' PersistentData change and then expires the solution. The prompt and the preset list are offered
' only while a Rhino document is active, and the list only when the parameter has no wired
' sources.
Imports System
Imports System.Collections.Generic
Imports Rhino
Imports Rhino.DocObjects
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports System.Drawing
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Render
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports GH_IO.Serialization
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Drafting.Params

  Public Class Param_ObjectDraftingLineWeight
    Inherits GH_PersistentParam(Of GH_ObjectDraftingLineWeight)

#Region "Common"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{22149BE8-8A95-4018-AF41-050D03D5709B}")
      End Get
    End Property


    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

#End Region

#Region "Icon"

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DraftingLineweight_24x24
      End Get

    End Property

#End Region

#Region "Construction"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Print Width", "Print Width", "Contains a collection of object print widths", "Params", "Objects"))
    End Sub


    Protected Overloads Overrides Function PreferredCast(data As Object) As GH_ObjectDraftingLineWeight
      Return TryCast(data, GH_ObjectDraftingLineWeight.Attributes)
    End Function

#End Region

#Region "Input"
    ''' <summary>
    ''' Keeps asking until it gets a usable answer. An option maps straight to a fixed value and
    ''' returns. A non-negative number leaves the loop and is wrapped below. A negative number
    ''' prints a message and asks again. Cancel or any other result returns cancel. Option values:
    ''' ByLayer and ByParent wrap their ObjectPlotWeightSource, ByLinetype is 0.0, Hairline is
    ''' 0.0001 and NoPrint is -1.0. An option index that matches none of these falls out of the
    ''' Select and prompts again.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDraftingLineWeight) As GH_GetterResult
      If Instances.ActiveRhinoDoc Is Nothing Then Return GH_GetterResult.cancel

      Dim go As GetNumber
      While True
        ' A fresh getter is built on each pass, so the options are re-added and their indices are
        ' compared against that same getter.
        go = New GetNumber()
        go.SetCommandPrompt($"{TypeName}")
        Dim idxByLayer = go.AddOption("ByLayer")
        Dim idxByParent = go.AddOption("ByParent")
        Dim idxByLinetype = go.AddOption("ByLinetype")
        Dim idxHairline = go.AddOption("Hairline")
        Dim idxNoPrint = go.AddOption("NoPrint")
        Select Case (go.Get())
          Case GetResult.Option
            Dim idx = go.OptionIndex()
            If idx = idxByLayer Then
              value = CType(ObjectPlotWeightSource.PlotWeightFromLayer, GH_ObjectDraftingLineWeight)
              Return GH_GetterResult.success
            End If
            If idx = idxByParent Then
              value = CType(ObjectPlotWeightSource.PlotWeightFromParent, GH_ObjectDraftingLineWeight)
              Return GH_GetterResult.success
            End If
            If idx = idxByLinetype Then
              value = CType(0.0, GH_ObjectDraftingLineWeight)
              Return GH_GetterResult.success
            End If

            If idx = idxHairline Then
              value = CType(0.0001, GH_ObjectDraftingLineWeight)
              Return GH_GetterResult.success
            End If

            If idx = idxNoPrint Then
              value = CType(-1.0, GH_ObjectDraftingLineWeight)
              Return GH_GetterResult.success
            End If

          Case GetResult.Number
            ' Zero is accepted. For example, 0.35 exits the loop and becomes the value, while -0.5
            ' prints the message below and the loop prompts again.
            If Not (go.Number() < 0) Then
              Exit While
            End If
            Rhino.RhinoApp.WriteLine($"{TypeName} '{go.Number()}' is not valid on active Rhino document.")
          Case Else
            Return GH_GetterResult.cancel
        End Select
      End While

      value = CType(go.Number(), GH_ObjectDraftingLineWeight)
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDraftingLineWeight)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The single-value prompt item is left out when no Rhino document is active, since
    ''' Prompt_Singular would cancel at once in that case.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      If Instances.ActiveRhinoDoc Is Nothing Then
        Return
      End If

      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    ''' <summary>
    ''' Opens the numeric data editor non-modally, then spins a message loop until its DialogResult
    ''' leaves None. On OK, the numbers replace the values tree path by path and also replace the
    ''' parameter's persistent data, and True is returned. On any other result the form is closed
    ''' and False is returned. The form registration and the canvas modifier switch are undone on
    ''' both exits.
    ''' </summary>
    Protected Overrides Function Prompt_ManageCollection(values As GH_Structure(Of GH_ObjectDraftingLineWeight)) As Boolean

      Dim editor As GH_DocumentEditor = Instances.DocumentEditor
      If editor Is Nothing Then
        Return False
      End If

      Dim tattler = New GH_Number()

      Dim data = New GH_Structure(Of GH_Number)()
      ' Only values whose Source is PlotWeightFromObject become numbers in the editor. ByLayer and
      ' ByParent entries are not shown, so confirming with OK drops them.
      If Me.PersistentData.Count > 0 Then
        For Each branch In PersistentData.Branches
          For Each item In branch
            If item.Source = ObjectPlotWeightSource.PlotWeightFromObject Then
              data.Append(New GH_Number(item.Value))
            End If
          Next
        Next
      End If

      Dim dataEditor = New GH_PersistentDataEditor()
      dataEditor.SetData(data, tattler)
      GH_WindowsFormUtil.CenterFormOnCursor(dataEditor, True)
      dataEditor.Show(editor)
      editor.FormShepard.RegisterForm(dataEditor)
      editor.Canvas.ModifiersEnabled = False

      While True
        Select Case dataEditor.DialogResult
          Case DialogResult.None
            ' Pumps window messages so the non-modal editor stays responsive while this loop waits
            ' for it to set DialogResult.
            Application.DoEvents()
          Case DialogResult.OK
            values.Clear()
            Dim range = dataEditor.GetData(Of GH_Number)()

            Dim repl = New GH_Structure(Of GH_ObjectDraftingLineWeight)()
            ' Each number is cast back into a print width and appended under its original path, so
            ' a 0.5 at path {0;1} ends up as a print width at {0;1}.
            For p As Integer = 0 To range.PathCount - 1
              Dim path = range.Paths(p)
              For Each num In range.Branches(p)
                repl.Append(CType(num.Value, GH_ObjectDraftingLineWeight), path)
              Next
            Next

            values.MergeStructure(repl)

            editor.FormShepard.UnregisterForm(dataEditor)
            dataEditor.Close()
            editor.Canvas.ModifiersEnabled = True

            ' The undo record is made before PersistentData is cleared, so it captures the old
            ' values.
            RecordPersistentDataEvent($"Set: {NickName}")
            PersistentData.Clear()
            PersistentData.AppendRange(values)
            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)

            Return True
          Case Else
            Exit While
        End Select
      End While

      editor.FormShepard.UnregisterForm(dataEditor)
      dataEditor.Close()
      editor.Canvas.ModifiersEnabled = True
      Return False
    End Function

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' The preset list appears only for an unwired parameter with an active Rhino document. Its
      ' size follows the UI scale; at a scale of 1.5 it is 300 by 150 pixels.
      If Me.SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        Dim box = New ListBox() With {
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(200 * GH_GraphicsUtil.UiScale),
          .Height = CInt(100 * GH_GraphicsUtil.UiScale),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
        }
        AddHandler box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(menu, box)
        RefreshList(box)
      End If
    End Sub

    ''' <summary>
    ''' Fills the box with 19 fixed entries in display order: ByLayer, ByParent, 0.0, 0.0001,
    ''' fourteen widths from 0.13 to 2.0, and -1.0 last. It then selects the entries that match the
    ''' current persistent values.
    ''' </summary>
    Private Sub RefreshList(box As ListBox)
      ' The handler is detached so the Items and SelectedItems changes below don't fire
      ' ListBox_SelectedIndexChanged and overwrite PersistentData partway through filling; it is
      ' re-attached at the end.
      RemoveHandler box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      box.BeginUpdate()
      box.DisplayMember = NameOf(GH_ObjectDraftingLineWeight.DisplayName)
      box.Items.Clear()

      box.Items.Add(CType(ObjectPlotWeightSource.PlotWeightFromLayer, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(ObjectPlotWeightSource.PlotWeightFromParent, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(0.0, GH_ObjectDraftingLineWeight)) ' by line type
      box.Items.Add(CType(0.0001, GH_ObjectDraftingLineWeight)) ' hairline
      box.Items.Add(CType(0.13, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(0.18, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(0.25, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(0.3, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(0.35, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(0.5, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(0.6, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(0.7, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(0.8, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(0.9, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(1.0, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(1.2, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(1.4, GH_ObjectDraftingLineWeight))
      box.Items.Add(CType(2.0, GH_ObjectDraftingLineWeight))

      box.Items.Add(CType(-1.0, GH_ObjectDraftingLineWeight)) ' NoPrint

      For Each item In Me.PersistentData.OfType(Of GH_ObjectDraftingLineWeight)()
        box.SelectedItems.Add(item)
      Next

      box.EndUpdate()

      AddHandler box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Makes the box's whole current selection the new persistent data, so deselecting everything
    ''' leaves the data empty. The undo record comes first so it holds the old values.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim box = TryCast(sender, ListBox)
      If box IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")

        PersistentData.Clear()
        PersistentData.AppendRange(box.SelectedItems.OfType(Of GH_ObjectDraftingLineWeight)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Empty body: this override appends nothing to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)

    End Sub


#End Region
  End Class
End Namespace
