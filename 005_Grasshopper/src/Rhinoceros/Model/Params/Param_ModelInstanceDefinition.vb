' Grasshopper parameter that holds block (instance) definitions of the active Rhino document and
' previews its solved data in the viewports. There are two ways to set its value. The first is to
' type a definition name at the Rhino command line, which repeats until a name is found or the
' prompt is left. The second is a multi-select list in the context menu, which is rebuilt from the
' document each time the menu is built and only appears while the parameter has no sources.
' Changing the list selection records an undo event, replaces the persistent data and expires the
' solution.
Imports System.Drawing
Imports System.Linq
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Model.Params
  ''' <summary>
  ''' Represents a <see cref="ModelInstanceDefinition"/> parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{c4e64c79-9e77-410c-96f5-877928c65850}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{eacece94-a2fa-4c51-9461-2baa582bc403}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{72030d3d-12fc-4f1f-8565-c924781eef67}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{eacece94-a2fa-4c51-9461-2baa582bc403}")>
  Public NotInheritable Class Param_ModelInstanceDefinition : Inherits ModelContentParam(Of ModelInstanceDefinition)
    Implements IGH_PreviewObject

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_ModelInstanceDefinition"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Block Definition", "Block Definition", "Contains a collection of model block definitions", "Params", "Rhino"))
    End Sub

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelInstanceDefinition_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Listed in the primary section and also offered in the dropdown.
        Return GH_Exposure.primary Or GH_Exposure.dropdown
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{988FBDFD-D3EB-4EAD-AB83-D0DB9F2A36D9}")
      End Get
    End Property

    Protected Overrides Function PreferredCast(ByVal data As Object) As ModelInstanceDefinition
      Return ModelInstanceDefinition.Cast(data)
    End Function

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Preview is offered only once solved (volatile) data exists, so an empty tree draws
        ' nothing.
        Return Not VolatileData.IsEmpty
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Try
        ' An identity model transform is pushed so wires draw in world coordinates, and the
        ' Finally pop keeps the display's transform stack balanced even if drawing throws.
        args.Display.PushModelTransform(Transform.Identity)
        Preview_DrawWires(args)
      Finally
        args.Display.PopModelTransform()
      End Try
    End Sub
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As ModelInstanceDefinition) As GH_GetterResult
      Dim doc = Instances.ActiveRhinoDoc
      ' Without an active document there are no definitions to look up, so the prompt cancels at
      ' once.
      If doc Is Nothing Then Return GH_GetterResult.cancel

      Do
        Dim gs As New Input.Custom.GetString
        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
        ' Accepting nothing lets a bare Enter end the prompt, and that result falls into Case Else
        ' and cancels.
        gs.AcceptNothing(True)

        Dim gr = gs.Get()
        Select Case gr
          Case Input.GetResult.String
            ' An unknown name prints a message and loops back for another name, so only a found
            ' definition or leaving the prompt ends the loop.
            Dim instance = doc.InstanceDefinitions.Find(gs.StringResult)
            If instance IsNot Nothing Then
              value = New ModelInstanceDefinition(instance.Id)
              Return GH_GetterResult.success
            Else
              RhinoApp.WriteLine(String.Format("{0} '{1}' is not present on active Rhino document.", TypeName, gs.StringResult))
            End If

          Case Else
            Exit Do
        End Select
      Loop

      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelInstanceDefinition)) As GH_GetterResult
      ' Always cancels, so several definitions are chosen through the menu list instead.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' A wired parameter takes its data from sources, so no list item is built, and neither is
      ' one when no document is open to read definitions from.
      If SourceCount > 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return Nothing
      Dim oItem As New ToolStripMenuItem(String.Format("Set {0}", "Instance Definitions"))
      Dim oBox As New ListBox With {
        .DisplayMember = "DisplayName",
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150.0F * GH_GraphicsUtil.UiScale),
        .Height = CInt(150.0F * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      AddHandler oBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      ' The list box is hosted inside the item's dropdown, scaled to the UI, and then filled once
      ' while the menu is being built.
      GH_DocumentObject.Menu_AppendCustomItem(oItem.DropDown, oBox, Nothing, True, CInt(150.0F * GH_GraphicsUtil.UiScale), True)
      RefreshList(oBox)
      Return oItem
    End Function

    Private Sub RefreshList(ByVal listBox As ListBox)
      ' The handler is detached during the rebuild so that clearing and reselecting items does not
      ' write back into persistent data. It is reattached at the end.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      listBox.Items.Clear()

      Dim doc = Instances.ActiveRhinoDoc
      For Each definition In doc.InstanceDefinitions
        If Not definition.IsDeleted AndAlso Not definition.IsReference Then
          ' Definitions whose name starts with '*' are left out of the list.
          If definition.Name(0) = "*"c Then Continue For
          Dim p As New ModelInstanceDefinition(definition.Id)
          ' Each entry pulls its reference from the document before being added, and the list
          ' shows it through DisplayName.
          p.PullReference(doc)
          listBox.Items.Add(p)
        End If
      Next

      ' Reselects the entries that the base SelectedContent picks from the freshly built list.
      For Each p In SelectedContent(listBox.Items.OfType(Of ModelInstanceDefinition))
        listBox.SelectedItems.Add(p)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim obox = TryCast(sender, ListBox)
      If obox Is Nothing Then Return

      ' The undo record is taken before the data changes, so it captures the previous state.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      Me.PersistentData.Clear()
      ' Persistent data becomes exactly the current selection. For example, selecting three rows
      ' stores three definitions, and deselecting everything leaves it empty.
      Me.PersistentData.AppendRange(obox.SelectedItems.OfType(Of ModelInstanceDefinition))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ' The owning document's reference table, if there is a document, is cleared, and then the
      ' solution is expired so downstream results recompute with the new data.
      OnPingDocument()?.ClearReferenceTable()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' These empty bodies mean this class adds no prompt or collection-management items of its own.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class
End Namespace
