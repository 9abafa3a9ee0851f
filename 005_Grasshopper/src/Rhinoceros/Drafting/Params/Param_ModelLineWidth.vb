' Declares two Grasshopper parameter types. Param_ClippingDrawingSettings is a hidden model-data
' parameter whose PreferredCast accepts ClippingDrawingSettings.Attributes values.
' Param_ModelLineWidth holds print widths. Its PreferredCast defers to ModelLineWidth.Cast, and
' Prompt_Singular reads one width or a named option from the Rhino command line. Its context menu
' shows a multi-select list filled from the public Values field, or from DefaultLineWidths when
' Values is Nothing. The user's selection in that list replaces PersistentData and expires the
' solution.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports System.Runtime.InteropServices
Imports Grasshopper.Rhinoceros.Model

Namespace Grasshopper.Rhinoceros.Drafting.Params
  Public NotInheritable Class Param_ClippingDrawingSettings
    Inherits Global.Grasshopper.Rhinoceros.Params.ModelDataParam(Of ClippingDrawingSettings)

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ClippingPlane_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{B9E7C974-D8A0-433A-BD8E-3C02119B36D6}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
      Get
        ' Hidden exposure keeps this parameter off the component tabs.
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Clipping Drawing Settings", "Drawing Settings", "Contains a collection of clipping drawing settings", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As ClippingDrawingSettings
      ' Only ClippingDrawingSettings.Attributes input is recognised, because TryCast gives Nothing
      ' for every other type. The result is then converted to ClippingDrawingSettings with CType.
      Return CType(TryCast(data, ClippingDrawingSettings.Attributes), ClippingDrawingSettings)
    End Function

  End Class

  Public NotInheritable Class Param_ModelLineWidth
    Inherits GH_PersistentParam(Of ModelLineWidth)

    ''' <summary>
    ''' These seventeen widths fill the menu list in this order whenever Values is Nothing. The list
    ''' starts with 0.0 and 0.0001 and ends with -1.0.
    ''' </summary>
    Private Shared ReadOnly DefaultLineWidths As ModelLineWidth() = New ModelLineWidth() _
    {
      New ModelLineWidth(0.0), New ModelLineWidth(0.0001), New ModelLineWidth(0.13), New ModelLineWidth(0.18), New ModelLineWidth(0.25),
      New ModelLineWidth(0.3), New ModelLineWidth(0.35), New ModelLineWidth(0.5), New ModelLineWidth(0.6), New ModelLineWidth(0.7),
      New ModelLineWidth(0.8), New ModelLineWidth(0.9), New ModelLineWidth(1.0), New ModelLineWidth(1.2), New ModelLineWidth(1.4),
      New ModelLineWidth(2.0), New ModelLineWidth(-1.0)
    }

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelLineWidth_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Returns the same fixed GUID on every call, and Grasshopper uses it to identify this
        ' parameter type.
        Return New Guid("{FC8387C3-CC00-4D2D-B3F8-4F2BFA894D6D}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Print Width", "Print Width", "Contains a collection of model print widths", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As ModelLineWidth
      ' Converting any input is left entirely to ModelLineWidth.Cast.
      Return ModelLineWidth.Cast(data)
    End Function

    Protected Overrides Function InstantiateT() As ModelLineWidth
      Return Nothing
    End Function

    ''' <summary>
    ''' Cancels at once when no Rhino document is active. Otherwise it loops until it gets a valid
    ''' answer or a result that ends the prompt.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelLineWidth) As GH_GetterResult

      If Instances.ActiveRhinoDoc Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      ' Each iteration creates a new GetNumber and adds the three options again, reading their
      ' indices back from AddOption.
      While True
        Dim gn As New Rhino.Input.Custom.GetNumber
        gn.SetCommandPrompt(String.Format("{0}", TypeName))
        Dim default_index As Integer = gn.AddOption("Default")
        Dim hairline_index As Integer = gn.AddOption("Hairline")
        Dim noprint_index As Integer = gn.AddOption("NoPrint")
        Select Case gn.Get()
          Case Rhino.Input.GetResult.Option
            Dim index As Integer = gn.OptionIndex()

            If (index = default_index) Then
              ' The named options assign the shared ModelLineWidth.Default, Hairline and NoPrint
              ' values instead of building numbers.
              value = ModelLineWidth.Default
              Return GH_GetterResult.success
            End If
            If (index = hairline_index) Then
              value = ModelLineWidth.Hairline
              Return GH_GetterResult.success
            End If
            If (index = noprint_index) Then
              value = ModelLineWidth.NoPrint
              Return GH_GetterResult.success
            End If
            ' An option index that matches none of the three prompts again.
            Continue While
          Case Rhino.Input.GetResult.Number
            ' A negative number is reported and the prompt repeats: -0.5 prints the message and
            ' asks again, while 0.25 returns New ModelLineWidth(0.25).
            If (gn.Number() < 0) Then
              RhinoApp.WriteLine(String.Format("{0} '{1}' is not valid on active Rhino document.", TypeName, gn.Number()))
              Continue While
            End If
            value = New ModelLineWidth(gn.Number()) : Return GH_GetterResult.success
          Case Else
            ' Any other result leaves the Select, and Exit While then reaches the cancel return
            ' with value unchanged.
            Exit Select
        End Select
        Exit While
      End While
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelLineWidth)) As GH_GetterResult
      ' Several values can't be entered by prompting, so this always cancels.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' When set, these widths replace DefaultLineWidths as the list contents the next time the menu
    ''' is built, and Nothing keeps the defaults.
    ''' </summary>
    Public Values As IEnumerable(Of ModelLineWidth)

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The menu item appears only when the parameter has no sources and a Rhino document is open;
      ' otherwise the function returns Nothing.
      If (Me.SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing) Then
        Dim menuItem As New ToolStripMenuItem(String.Format("Set {0}", "Print Widths"))
        ' The box sizes scale with UiScale, so at 1.5 the box is 225 by 225 pixels.
        Dim listBox As New ListBox() With {
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CType(150 * GH_GraphicsUtil.UiScale, Integer),
          .Height = CType(150 * GH_GraphicsUtil.UiScale, Integer),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
        }
        AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(menuItem.DropDown, listBox, Nothing, True, CType(150 * GH_GraphicsUtil.UiScale, Integer), True)
        RefreshList(listBox)
        Return menuItem
      End If
      Return Nothing
    End Function

    Private Sub RefreshList(ByVal listBox As ListBox)

      ' The handler is detached during the rebuild because selecting items raises
      ' SelectedIndexChanged, which would otherwise rewrite PersistentData and expire the
      ' solution.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      listBox.Items.Clear()
      ' The list is taken from Values when it is set and from DefaultLineWidths when it is
      ' Nothing.
      Dim list As IEnumerable(Of ModelLineWidth) = Values
      If (list Is Nothing) Then list = DefaultLineWidths
      For Each item As ModelLineWidth In list
        listBox.Items.Add(item)
      Next
      ' The stored persistent values are reselected, so the list opens showing the current data.
      For Each item As ModelLineWidth In PersistentData.OfType(Of ModelLineWidth)()
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If (listBox IsNot Nothing) Then
        ' The undo record is taken before Clear so that it captures the previous values.
        Me.RecordPersistentDataEvent(String.Format("Set: {0}", Me.NickName))
        Me.PersistentData.Clear()
        ' Persistent data becomes exactly the selected widths, and an empty selection leaves it
        ' empty.
        Me.PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelLineWidth))
        Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
        ' The solution is expired with True after the change is announced, so it recomputes with
        ' the new data.
        Me.ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' This empty body and the two below replace the base menu entries for prompting one value,
    ''' prompting several values and managing the collection.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

  End Class

End Namespace
