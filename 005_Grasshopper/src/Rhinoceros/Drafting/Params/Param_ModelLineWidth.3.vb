' Holds model print widths as a persistent Grasshopper parameter. Numbers are cast into widths. A
' user sets widths in one of two ways: a Rhino command-line prompt with named options or a typed
' number, or a context-menu list of preset widths. Both paths use the same special values: 0 for
' default, 0.0001 for hairline and -1 for no print. Picking in the list replaces all persisted
' data with the current selection, records an undo step and expires the solution. The default
' prompt and collection-management menu entries are suppressed, so those two paths are the only
' editors.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Drafting.Params
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Drafting.Params

  ''' <summary>
  ''' Represents model print width attribute parameter
  ''' </summary>
  Public Class Param_ModelLineWidth
    Inherits GH_PersistentParam(Of GH_ModelLineWidth)

#Region "Properties"

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{fc8387c3-cc00-4d2d-b3f8-4f2bfa894d6d}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DraftingLineweight_24x24
      End Get
    End Property
#End Region

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Print Width", "Print Width", "Contains a collection of model print widths", "Params", "Objects"))
    End Sub

#End Region

#Region "Collection management methods"

    ''' <summary>
    ''' Only GH_Number input is turned into a width, by copying its numeric value. Any other input
    ''' yields Nothing from this override.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelLineWidth
      '' To support casting from numbers. This enables user-input of numbers in popup boxes as well.
      Dim di As GH_Number = TryCast(data, GH_Number)
      If di IsNot Nothing Then
        Return New GH_ModelLineWidth(di.Value)
      End If
      Return Nothing
    End Function
    Protected Overrides Function InstantiateT() As GH_ModelLineWidth
      Return New GH_ModelLineWidth()
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelLineWidth) As GH_GetterResult
      ' Without an active Rhino document the prompt is cancelled at once.
      If Instances.ActiveRhinoDoc Is Nothing Then
        Return GH_GetterResult.cancel
      End If
      ' The prompt repeats until an option, an accepted number or a cancel ends it. An option
      ' index matching none of the three falls through the inner Select and prompts again.
      Do
        Dim gn As New GetNumber()
        gn.SetCommandPrompt(String.Format("{0}", TypeName))

        Dim optDefault = gn.AddOption("Default")
        Dim optHairline = gn.AddOption("Hairline")
        Dim optNoPrint = gn.AddOption("NoPrint")
        Select Case gn.Get
          Case GetResult.Option
            Select Case gn.OptionIndex
              Case optDefault
                ' These option values match the first, second and last presets in RefreshList, so
                ' the prompt and the list write the same numbers.
                value.Value = 0.000
                Return GH_GetterResult.success
              Case optHairline
                value.Value = 0.0001
                Return GH_GetterResult.success
              Case optNoPrint
                value.Value = -1
                Return GH_GetterResult.success
            End Select
          Case GetResult.Number
            ' Typed negatives are reported and the prompt repeats. The -1 no-print value can
            ' therefore only come from the NoPrint option.
            If gn.Number < 0 Then
              RhinoApp.WriteLine(String.Format("{0} '{1}' is not valid on active Rhino document.", TypeName, gn.Number))
              Continue Do
            End If
            value.Value = gn.Number
            Return GH_GetterResult.success
          Case Else
            Return GH_GetterResult.cancel
        End Select
      Loop
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelLineWidth)) As GH_GetterResult
      ' Prompting for several values at once is not offered and always cancels.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The preset list appears only when the parameter has no input sources and a Rhino document
      ' is active. Otherwise no menu item is returned.
      Dim bootstrapped = SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing
      If Not bootstrapped Then
        Return Nothing
      End If
      Dim item As New ToolStripMenuItem(String.Format("Set {0}", "Print Widths"))
      Dim listBox As New ListBox() With {
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150.0F * GH_GraphicsUtil.UiScale),
        .Height = CInt(150.0F * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      ' The handler is attached before RefreshList, which detaches it while filling the list and
      ' reattaches it afterwards.
      GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, listBox, Nothing, True, CInt(150.0F * GH_GraphicsUtil.UiScale), True)
      RefreshList(listBox)
      Return item
    End Function

    ''' <summary>
    ''' RefreshList rebuilds the 17 presets in fixed order and reselects the stored widths. The
    ''' handler is detached first so this programmatic selection does not rewrite persistent data.
    ''' Each stored width is passed to SelectedItems.Add, so whether it shows as selected depends on
    ''' how GH_ModelLineWidth compares for equality with the preset instances.
    ''' </summary>
    Private Sub RefreshList(ByVal listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()
      listBox.Items.Add(New GH_ModelLineWidth(0.000)) ' Default
      listBox.Items.Add(New GH_ModelLineWidth(0.0001)) '  Hairline
      listBox.Items.Add(New GH_ModelLineWidth(0.13))
      listBox.Items.Add(New GH_ModelLineWidth(0.18))
      listBox.Items.Add(New GH_ModelLineWidth(0.25))
      listBox.Items.Add(New GH_ModelLineWidth(0.3))
      listBox.Items.Add(New GH_ModelLineWidth(0.35))
      listBox.Items.Add(New GH_ModelLineWidth(0.5))
      listBox.Items.Add(New GH_ModelLineWidth(0.6))
      listBox.Items.Add(New GH_ModelLineWidth(0.7))
      listBox.Items.Add(New GH_ModelLineWidth(0.8))
      listBox.Items.Add(New GH_ModelLineWidth(0.9))
      listBox.Items.Add(New GH_ModelLineWidth(1.0))
      listBox.Items.Add(New GH_ModelLineWidth(1.2))
      listBox.Items.Add(New GH_ModelLineWidth(1.4))
      listBox.Items.Add(New GH_ModelLineWidth(2.0))
      listBox.Items.Add(New GH_ModelLineWidth(-1)) ' No print
      For Each item In Me.PersistentData.OfType(Of GH_ModelLineWidth)()
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Persistent data is replaced by every selected width, in list order. Recording the undo event
    ''' before Clear captures the previous widths. Expiring the solution makes downstream components
    ''' recompute with the new values.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then
        Return
      End If
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      Me.PersistentData.Clear()
      Me.PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelLineWidth)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Left empty so the default single-value prompt item does not appear in the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' Do nothing
    End Sub

    ''' <summary>
    ''' Left empty so the default collection-management items do not appear in the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' Do nothing
    End Sub

#End Region

  End Class

End Namespace
