' Defines a Grasshopper parameter that holds print-width values, which come from numbers, the
' Rhino command line or a pick list. PreferredCast wraps incoming GH_Number data and turns any
' other input into Nothing. Prompt_Singular asks for one number or one of three named options,
' while Prompt_Plural always cancels. When the parameter has no sources and a Rhino document is
' open, the context menu offers a multi-select list. The user's selection in that list replaces
' PersistentData. RefreshList and ListBox_SelectedIndexChanged work on the same list box, and
' RefreshList detaches the handler while it rebuilds the list so that rebuilding does not write
' data back.
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Drafting.Params
  ''' <summary>
  ''' Represents a Grasshopper parameter that manages a collection of <see cref="ModelLineWidth"/> values.
  ''' </summary>
  Public NotInheritable Class Param_ModelLineWidth
    Inherits GH_PersistentParam(Of ModelLineWidth)

    ''' <summary>
    ''' Returns the same fixed GUID on every call, and Grasshopper uses it to identify this
    ''' parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("fc8387c3-cc00-4d2d-b3f8-4f2bfa894d6d")
      End Get
    End Property

#Region "Exposure"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The flags are combined with Or, so both secondary and dropdown apply.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

#End Region

#Region "Icons"

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelLineWidth_24x24
      End Get
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
      ' The arguments are the name, nickname, description, category and subcategory.
      MyBase.New(New GH_InstanceDescription("Model Print Width", "Print Width", "Contains a collection of model print widths", "Params", "Rhino"))
    End Sub

#End Region

#Region "Casting"

    ''' <summary>
    ''' Only GH_Number input converts, and its Value becomes the width: the number 0.25 gives
    ''' ModelLineWidth(0.25). Any other input, including Nothing, gives Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As ModelLineWidth
      Dim cast As ModelLineWidth
      Dim ghNumber As Types.GH_Number = TryCast(data, Types.GH_Number)
      If ghNumber IsNot Nothing Then
        cast = New ModelLineWidth(ghNumber.Value)
      Else

        ' Can't cast from this data type.
        cast = Nothing
      End If
      Return cast
    End Function

#End Region

#Region "Instantiate"

    Protected Overrides Function InstantiateT() As ModelLineWidth
      Return New ModelLineWidth()
    End Function

#End Region

#Region "Input"

    ''' <summary>
    ''' Returns cancel at once when no Rhino document is active.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelLineWidth) As GH_GetterResult
      If Instances.ActiveRhinoDoc Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      Dim go As Rhino.Input.Custom.GetNumber
      ' Each pass builds a fresh GetNumber and adds the three options again. Option indices are
      ' read back from AddOption, so the comparisons below never depend on fixed numbers.
      Do
        go = New Rhino.Input.Custom.GetNumber()
        go.SetCommandPrompt(String.Format("{0}", TypeName))
        Dim index_default As Integer = CInt(go.AddOption("Default"))
        Dim index_hairline As Integer = CInt(go.AddOption("Hairline"))
        Dim index_noprint As Integer = CInt(go.AddOption("NoPrint"))
        Select Case go.Get()
          Case Rhino.Input.GetResult.Option
            Dim optionIndex As Integer = go.OptionIndex()
            If optionIndex = index_default Then
              ' Default maps to 0.0, Hairline to 0.0001 and NoPrint to -1. An option index that
              ' matches none of them falls out of the Select, and the loop prompts again.
              value.Value = 0.0
              Return GH_GetterResult.success
            ElseIf optionIndex = index_hairline Then
              value.Value = 0.0001
              Return GH_GetterResult.success
            ElseIf optionIndex = index_noprint Then
              value.Value = -1
              Return GH_GetterResult.success
            End If

          Case Rhino.Input.GetResult.Number

            ' A typed negative number is reported and the loop prompts again, so -1 can only be
            ' reached through the NoPrint option. For example, typing -0.5 prints the message and
            ' asks again.
            If go.Number() < 0 Then

              ' Print width cannot be negative
              Rhino.RhinoApp.WriteLine(String.Format("{0} '{1}' is not valid on active Rhino document.", TypeName, go.Number()))
            Else
              ' Leaving the loop keeps go holding the accepted number, which is read after the
              ' loop.
              Exit Do
            End If

          Case Else
            ' Any other result cancels and leaves value unchanged.
            Return GH_GetterResult.cancel
        End Select
      Loop

      value.Value = go.Number()
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelLineWidth)) As GH_GetterResult
      ' Several values can't be entered by prompting, so this always cancels.
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "Menu"

    ''' <summary>
    ''' Returns Nothing, so no menu item appears, whenever the parameter has sources or no Rhino
    ''' document is active.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As Windows.Forms.ToolStripMenuItem

      ' Show item only when the parameter is empty and we have an active Rhino document
      If SourceCount <> 0 Then
        Return Nothing
      End If
      If Instances.ActiveRhinoDoc Is Nothing Then
        Return Nothing
      End If

      ' Parent toolstrip menu item
      Dim menuItem As New Windows.Forms.ToolStripMenuItem(String.Format("Set {0}", "Print Widths"))

      ' Sub menu contents
      Dim listBox As New Windows.Forms.ListBox()
      listBox.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
      ' Both sizes scale with UiScale, so at 1.5 the box is 225 by 225 pixels.
      listBox.Width = CInt(GUI.GH_GraphicsUtil.UiScale * 150)
      listBox.Height = CInt(GUI.GH_GraphicsUtil.UiScale * 150)
      ' MultiExtended lets the user select several widths, and each selected width becomes one
      ' persistent value.
      listBox.SelectionMode = Windows.Forms.SelectionMode.MultiExtended
      listBox.Sorted = False

      ' Add sub menu
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menuItem.DropDown, listBox, Nothing, True, CInt(GUI.GH_GraphicsUtil.UiScale * 150), True)
      RefreshList(listBox)

      Return menuItem

    End Function

    ''' <summary>
    ''' The handler is detached while items are rebuilt and reselected. Adding to SelectedItems
    ''' raises SelectedIndexChanged, which would otherwise clear and rewrite PersistentData and
    ''' expire the solution in the middle of a refresh.
    ''' </summary>
    Private Sub RefreshList(ByVal listBox As Windows.Forms.ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      ' Seventeen fixed entries are shown in this order, because Sorted is False. The list ends
      ' with -1, the value the NoPrint option uses.
      listBox.Items.Add(New ModelLineWidth(0.0))
      listBox.Items.Add(New ModelLineWidth(0.0001))
      listBox.Items.Add(New ModelLineWidth(0.13))
      listBox.Items.Add(New ModelLineWidth(0.18))
      listBox.Items.Add(New ModelLineWidth(0.25))
      listBox.Items.Add(New ModelLineWidth(0.3))
      listBox.Items.Add(New ModelLineWidth(0.35))
      listBox.Items.Add(New ModelLineWidth(0.5))
      listBox.Items.Add(New ModelLineWidth(0.6))
      listBox.Items.Add(New ModelLineWidth(0.7))
      listBox.Items.Add(New ModelLineWidth(0.8))
      listBox.Items.Add(New ModelLineWidth(0.9))
      listBox.Items.Add(New ModelLineWidth(1.0))
      listBox.Items.Add(New ModelLineWidth(1.2))
      listBox.Items.Add(New ModelLineWidth(1.4))
      listBox.Items.Add(New ModelLineWidth(2.0))
      listBox.Items.Add(New ModelLineWidth(-1.0))

      ' The stored persistent values are reselected, so the list opens showing the current data.
      For Each item As ModelLineWidth In PersistentData.OfType(Of ModelLineWidth)
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox = TryCast(sender, Windows.Forms.ListBox)
      If listBox IsNot Nothing Then
        ' The undo record is taken before Clear so that it captures the previous values.
        RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
        PersistentData.Clear()
        ' Persistent data becomes exactly the selected widths in list order, and an empty
        ' selection leaves it empty.
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelLineWidth))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ' The change is announced first, then the solution is expired with True so it recomputes
        ' with the new data.
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' This empty body and the two below replace the base menu entries for prompting one value,
    ''' prompting several values and managing the collection.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As Windows.Forms.ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As Windows.Forms.ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As Windows.Forms.ToolStripDropDown)
    End Sub

#End Region

  End Class
End Namespace
