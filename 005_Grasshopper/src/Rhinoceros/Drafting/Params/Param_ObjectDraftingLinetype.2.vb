' Defines a hidden persistent parameter that holds object linetypes, set either from a Rhino
' command-line prompt or from a multi-select list in the context menu. The prompt accepts ByLayer,
' ByParent or the name of a linetype in the active document. The list offers ByLayer, ByParent,
' Continuous and then every linetype of the active document sorted by name. A selection in the
' list replaces PersistentData after recording undo, then raises a change event and expires the
' solution.
Imports System
Imports System.Collections.Generic
Imports Rhino
Imports Rhino.DocObjects
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Render
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI

Namespace Grasshopper.Rhinoceros.Drafting.Params

  Public Class Param_ObjectDraftingLinetype
    Inherits GH_PersistentParam(Of GH_ObjectDraftingLinetype)

#Region "Common"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{8FF0C4B8-0798-49C0-8F2E-E726EDFE1B48}")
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
        Return My.Resources.Res_ObjectIcons.Param_DraftingLinetype_24x24
      End Get

    End Property

#End Region

#Region "Construction"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Linetype", "Linetype", "Contains a collection of object linetypes", "Params", "Objects"))
    End Sub


    Protected Overloads Overrides Function PreferredCast(data As Object) As GH_ObjectDraftingLinetype
      Return TryCast(data, GH_ObjectDraftingLinetype.Attributes)
    End Function

#End Region

#Region "Input"
    ''' <summary>
    ''' Loops until it returns. An option returns its linetype source. A name found by
    ''' doc.Linetypes.Find returns that linetype, wrapped. An unknown name prints a message and
    ''' prompts again. An option index that matches neither added option falls out of the Select and
    ''' also prompts again, and any other get result cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDraftingLinetype) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel

      While True
        Dim go As New GetString()
        go.SetCommandPrompt($"{TypeName} Name")
        Dim idxByLayer = go.AddOption("ByLayer")
        Dim idxByParent = go.AddOption("ByParent")
        Select Case (go.Get())
          Case GetResult.Option
            Dim idx = go.OptionIndex()
            If idx = idxByLayer Then
              value = CType(ObjectLinetypeSource.LinetypeFromLayer, GH_ObjectDraftingLinetype)
              Return GH_GetterResult.success
            End If
            If idx = idxByParent Then
              value = CType(ObjectLinetypeSource.LinetypeFromParent, GH_ObjectDraftingLinetype)
              Return GH_GetterResult.success
            End If
          Case GetResult.String
            ' Find gives a negative index when no linetype has this name, so a misspelled name
            ' leads to the message below.
            Dim idx = doc.Linetypes.Find(go.StringResult())
            If idx >= 0 Then
              value = CType(New GH_ModelLinetype(doc.Linetypes(idx)), GH_ObjectDraftingLinetype)
              Return GH_GetterResult.success
            End If

            Rhino.RhinoApp.WriteLine($"{TypeName} '{go.StringResult()}' is not present on active Rhino document.")
          Case Else
            Return GH_GetterResult.cancel
        End Select
      End While
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDraftingLinetype)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The single-value prompt item is left out without an active Rhino document, since
    ''' Prompt_Singular would cancel immediately.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      If Instances.ActiveRhinoDoc Is Nothing Then
        Return
      End If

      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' Only an unwired parameter with an active Rhino document gets the list.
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

    Private Sub RefreshList(box As ListBox)
      ' Detached while filling so the selection changes made here don't reach
      ' ListBox_SelectedIndexChanged and rewrite PersistentData.
      RemoveHandler box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      box.BeginUpdate()
      box.DisplayMember = NameOf(GH_ObjectDraftingLinetype.DisplayName)
      box.Items.Clear()

      box.Items.Add(CType(ObjectLinetypeSource.LinetypeFromLayer, GH_ObjectDraftingLinetype))
      box.Items.Add(CType(ObjectLinetypeSource.LinetypeFromParent, GH_ObjectDraftingLinetype))
      box.Items.Add(CType(GH_ModelLinetype.Continuous, GH_ObjectDraftingLinetype))

      ' The document's linetypes follow the three fixed entries, sorted by name and converted
      ' through GH_ModelLinetype.
      Using linetypeIterator = Instances.ActiveRhinoDoc.Linetypes.OrderBy(Function(x) x.Name).GetEnumerator()
        While linetypeIterator.MoveNext()
          box.Items.Add(CType(CType(linetypeIterator.Current, GH_ModelLinetype), GH_ObjectDraftingLinetype))
        End While
      End Using

      ' Preselects the stored values; this runs inside BeginUpdate and before the handler is
      ' re-attached.
      For Each item In Me.PersistentData.OfType(Of GH_ObjectDraftingLinetype)()
        box.SelectedItems.Add(item)
      Next

      box.EndUpdate()

      AddHandler box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Replaces PersistentData with the full current selection, recording undo first so the old
    ''' values can be restored.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim box = TryCast(sender, ListBox)
      If box IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")

        PersistentData.Clear()
        PersistentData.AppendRange(box.SelectedItems.OfType(Of GH_ObjectDraftingLinetype)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)

    End Sub


#End Region
  End Class
End Namespace
