' Defines the hidden parameters that carry annotation arrow types, and the model data for arrow,
' dimension and leader settings. The arrow type parameter gets its values in two ways: an integer
' typed at the Rhino command prompt, or a multi-select list added to its context menu. That list
' is filled from every DimensionStyle.ArrowType member and shows which values are already stored
' in PersistentData. Changing the list selection replaces the persistent data, records an undo
' event and expires the solution. The three settings parameters only set their identity, icon and
' naming, and say how Attributes objects are cast into their goo types.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Persistent parameter whose stored values are GH_AnnotationArrow items; it is kept off the
  ''' toolbar and edited through its context menu or the command prompt.
  ''' </summary>
  Public Class Param_AnnotationArrow
    Inherits GH_PersistentParam(Of GH_AnnotationArrow)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' The fixed Guid identifies this parameter type in saved definitions, so changing it stops
        ' existing files from resolving to this class.
        Return New Guid("{a6035ecc-5551-4ea2-ac00-56ec5c6b0dcf}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ArrowType_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Arrow", "Arrow", "Arrow type", "Rhino", "Annotations"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_AnnotationArrow
      ' Only a GH_AnnotationArrow.Attributes instance is taken here, turned into the goo through
      ' the conversion the return type requires; any other input gives Nothing.
      Return TryCast(data, GH_AnnotationArrow.Attributes)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_AnnotationArrow) As GH_GetterResult
      Dim gs As New Input.Custom.GetString
      gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
      gs.AcceptNothing(True)

      Dim rc As Input.GetResult = gs.Get()
      ' Only a typed string is handled; an empty entry or an aborted prompt cancels.
      If rc = Input.GetResult.String Then
        Dim str_value As String = gs.StringResult()
        Dim int_value As Integer
        ' The reply must parse as an integer in 0 through 9. For example, "4" becomes ArrowType 4
        ' through the enum cast and then the GH_AnnotationArrow conversion, while "12" or "abc"
        ' cancels and leaves value unchanged.
        If Not Integer.TryParse(str_value, int_value) Then Return GH_GetterResult.cancel
        If (int_value < 0 Or int_value > 9) Then
          Return GH_GetterResult.cancel
        Else
          value = CType(CType(int_value, DimensionStyle.ArrowType), GH_AnnotationArrow)
          Return GH_GetterResult.success
        End If
      Else
        Return GH_GetterResult.cancel
      End If
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_AnnotationArrow)) As GH_GetterResult
      ' Several arrow types are set through the list box instead, so the plural prompt always
      ' cancels.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      ' Without an active Rhino document no list is added.
      If Instances.ActiveRhinoDoc Is Nothing Then Return

      Dim slide As New ListBox
      slide.BorderStyle = BorderStyle.FixedSingle
      slide.Width = CInt(200 * GH_GraphicsUtil.UiScale)
      slide.Height = CInt(100 * GH_GraphicsUtil.UiScale)
      ' Multi-extended selection lets several arrow types be stored at once; Sorted stays off so
      ' entries keep enum order.
      slide.SelectionMode = SelectionMode.MultiExtended
      slide.Sorted = False

      AddHandler slide.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)

      GH_DocumentObject.Menu_AppendCustomItem(menu, slide)

      ' The list is filled only after it is appended to the menu; RefreshList detaches and
      ' reattaches the handler itself.
      RefreshList(slide)
    End Sub

    Private Sub RefreshList(ByVal listBox As ListBox)
      ' Detaching first keeps the programmatic selection below from firing
      ' ListBox_SelectedIndexChanged. That handler would otherwise clear PersistentData, record an
      ' undo event and expire the solution while the data is still being read.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      listBox.Items.Clear()

      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc

      ' One fresh entry per ArrowType member, so the list always offers every type whatever is
      ' stored.
      For Each tp As DimensionStyle.ArrowType In [Enum].GetValues(GetType(DimensionStyle.ArrowType))
        listBox.Items.Add(New GH_AnnotationArrow(tp))
      Next

      ' Stored values are marked by adding them to SelectedItems, which matches them against the
      ' new entries by equality.
      For Each item In PersistentData.OfType(Of GH_AnnotationArrow)
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()

      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      ' The undo record is taken before PersistentData is cleared, so it captures the previous
      ' selection.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))

      PersistentData.Clear()
      ' The whole selection replaces the stored data; deselecting everything leaves it empty.
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_AnnotationArrow)())

      OnObjectChanged(GH_ObjectEventType.PersistentData)

      ' Listeners are told of the data change first, then the solution is recomputed.
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Overridden empty so the base collection-management items do not appear.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
      'Display no items here.
    End Sub
  End Class


  ''' <summary>
  ''' Model data parameter for arrow settings; only identity, icon, naming and the Attributes cast
  ''' are set here.
  ''' </summary>
  Public Class Param_AnnotationArrowSettings
    Inherits Rhinoceros.Params.GH_ModelDataParam(Of GH_AnnotationArrowSettings)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{1a3cc1fa-9f8b-4537-b0ac-74f1688cd6fd}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ArrowSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Arrow Settings", "Arrows", "Contains a collection of arrows and their properties", "Rhino", "Annotations"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_AnnotationArrowSettings
      Return TryCast(data, GH_AnnotationArrowSettings.Attributes)
    End Function

  End Class


  ''' <summary>
  ''' Model data parameter for dimension settings, built the same way as the arrow settings
  ''' parameter.
  ''' </summary>
  Public Class Param_AnnotationDimensionSettings
    Inherits Rhinoceros.Params.GH_ModelDataParam(Of GH_AnnotationDimensionSettings)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{5de23a52-b490-4d85-9c87-fbc0e353ecaf}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DimensionSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Dimension Settings", "Dimension", "Contains a collection of dimension settings", "Rhino", "Annotations"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_AnnotationDimensionSettings
      Return TryCast(data, GH_AnnotationDimensionSettings.Attributes)
    End Function

  End Class


  ''' <summary>
  ''' Model data parameter for leader settings, built the same way as the arrow settings parameter.
  ''' </summary>
  Public Class Param_AnnotationLeaderSettings
    Inherits Rhinoceros.Params.GH_ModelDataParam(Of GH_AnnotationLeaderSettings)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{9f6e7314-7a4b-4b93-ad0d-54e1375ec24a}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_LeaderSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Leader Settings", "Leaders", "Contains a collection of leader settings", "Rhino", "Annotations"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_AnnotationLeaderSettings
      Return TryCast(data, GH_AnnotationLeaderSettings.Attributes)
    End Function

  End Class

End Namespace
