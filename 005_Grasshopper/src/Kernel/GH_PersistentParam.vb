' Holds values that a user types or picks directly into an input parameter, in a tree kept apart
' from the volatile data that arrives from upstream sources. Most edits go through the same steps:
' the SetPersistentData overloads, the menu handlers and the nested panel row record an undo
' event, change the tree, raise a PersistentData change event and expire the solution. At solve
' time CollectVolatileData_Custom copies a non-empty stored tree into the volatile data. Prompt
' handlers wrap user interaction in PrepareForPrompt and RecoverFromPrompt, which set and reset
' the document's fade, gumball and InGet state. Read and Write store the tree in a
' "PersistentData" chunk and still accept a flat "PersistentCount" layout.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Threading.Tasks
Imports System.ComponentModel

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI
Imports GH_IO.Serialization
Imports Rhino
Imports RhinoWindows.Forms

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Defines a base class for all persistent input parameters. <para/>
  ''' A persistent param can be populated with any amount of recognized items from the user interface.
  ''' </summary>
  ''' <typeparam name="T">Specification type.</typeparam>
  Public MustInherit Class GH_PersistentParam(Of T As {Class, IGH_Goo})
    Inherits GH_Param(Of T)

    ''' <summary>
    ''' The stored tree. Every constructor creates it once and nothing replaces it, so
    ''' PersistentData hands out this same instance and callers that mutate it change this parameter
    ''' directly.
    ''' </summary>
    Private ReadOnly m_dataPersistent As GH_Structure(Of T)

    ''' <summary>
    ''' Subclasses implement this to ask the user for one value. When it returns success,
    ''' Menu_PromptSingular replaces the stored data with the value passed back through the ByRef
    ''' argument.
    ''' </summary>
    Protected MustOverride Function Prompt_Singular(ByRef value As T) As GH_GetterResult
    ''' <summary>
    ''' Plural counterpart of Prompt_Singular. On success the returned list replaces the stored
    ''' data, and a Nothing list leaves the data empty.
    ''' </summary>
    Protected MustOverride Function Prompt_Plural(ByRef values As List(Of T)) As GH_GetterResult

#Region "constructors"
    ''' <summary>
    ''' Constructs a new persistent object.
    ''' </summary>
    ''' <param name="nTag">Name tag.</param>
    Protected Sub New(nTag As GH_InstanceDescription)
      MyBase.New(nTag)
      m_dataPersistent = New GH_Structure(Of T)
    End Sub

    ''' <summary>
    ''' Constructs a new persistent object.
    ''' </summary>
    ''' <param name="nTag">Name tag.</param>
    ''' <param name="bIsListParam">Persistent parameters are now always lists</param>
    <Obsolete("This constructor is Obsolete and will be removed in future versions of Grasshopper.")>
    Protected Sub New(nTag As GH_InstanceDescription, bIsListParam As Boolean)
      MyBase.New(nTag)
      m_dataPersistent = New GH_Structure(Of T)
      ' Maps the legacy flag onto the access mode. The other constructors leave Access at whatever
      ' the base class sets.
      MyBase.Access = If(bIsListParam, GH_ParamAccess.list, GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' Constructs a new persistent object.
    ''' </summary>
    ''' <param name="name">Name of the param</param>
    ''' <param name="nickname">Nickname of the param</param>
    ''' <param name="description">Description of the param</param>
    ''' <param name="category">Category to place the param in</param>
    ''' <param name="subcategory">Subcategory to place the param in</param>
    Protected Sub New(name As String, nickname As String, description As String, category As String,
                      subcategory As String)
      MyBase.New(New GH_InstanceDescription(name, nickname, description, category, subcategory))
      m_dataPersistent = New GH_Structure(Of T)
    End Sub
#End Region

#Region "data manipulation"
    ''' <summary>
    ''' Adds an existing object to the persistent data of this input parameter.
    ''' It is preferred to add persistent data using the prescribed methods for your class.
    ''' </summary>
    ''' <param name="data">Data object to add.</param>
    ''' <returns>True if the data were added successfully, False otherwise.</returns>
    <Obsolete("This method has been superceded by SetPersistenData overloads"),
     EditorBrowsable(EditorBrowsableState.Never)>
    Public Function AddPersistentData(data As Object) As Boolean
      ' Nothing is rejected before conversion, so Cast_Object is not called with it.
      If data Is Nothing Then
        Return False
      End If

      ' Cast_Object converts the raw object to T, and a Nothing result stops the call. A
      ' successful cast is appended through SetPersistentData(T), so existing data is kept.
      Dim cast As T = Cast_Object(data)
      If cast Is Nothing Then
        Return False
      End If
      SetPersistentData(cast)
      Return True
    End Function

    ''' <summary>
    ''' Adds an existing object to the persistent data of this input parameter.
    ''' It is preferred to add persistent data using the prescribed methods for your class.
    ''' </summary>
    ''' <param name="data">Data object to add.</param>
    ''' <returns>True if the data were added successfully, False otherwise.</returns>
    <Obsolete("This method has been superceded by SetPersistenData overloads"),
     EditorBrowsable(EditorBrowsableState.Never)>
    Public Function AddPersistentData(data As T) As Boolean
      If data Is Nothing Then
        Return False
      End If

      ' Appends directly without recording an undo event, unlike the SetPersistentData overloads.
      ' It also expires the solution before raising the change event, the reverse of their order.
      Me.PersistentData.Append(data)
      ExpireSolution(False)
      OnObjectChanged(GH_ObjectEventType.PersistentData)

      Return True
    End Function

    ''' <summary>
    ''' Flattens loose objects into one list. Each argument is converted with Cast_Object, an Array
    ''' argument contributes each of its elements, and a Nothing argument becomes a Nothing entry.
    ''' For example (a, {b, c}, Nothing) gives four entries before filtering. The IEnumerable
    ''' overload later drops the Nothing entries, including failed casts.
    ''' </summary>
    Public Overloads Sub SetPersistentData(ParamArray values() As Object)
      If values Is Nothing OrElse values.Length = 0 Then
        Return
      End If

      Dim items As New List(Of T)(values.Length)
      For Each itm As Object In values
        Dim obj As Object = itm
        If obj Is Nothing Then
          items.Add(Nothing)
        ElseIf TypeOf obj Is Array Then
          Dim arr As Array = CType(obj, Array)
          For Each element As Object In arr
            items.Add(Cast_Object(element))
          Next
        Else
          items.Add(Cast_Object(obj))
        End If
      Next

      ' The list binds to the IEnumerable(Of T) overload, which appends to the existing data
      ' instead of replacing it.
      SetPersistentData(items)
    End Sub

    ''' <summary>
    ''' Appends one item after recording an undo event named after its TypeName. A Nothing item
    ''' returns before any undo record or change event.
    ''' </summary>
    Public Overloads Sub SetPersistentData(item As T)
      If item Is Nothing Then
        Return
      End If

      Dim nm As String = "Data"
      If item IsNot Nothing Then nm = item.TypeName

      RecordPersistentDataEvent("Set " & nm)

      If item IsNot Nothing Then PersistentData.Append(item)
      ' The change event is raised before the solution is expired, so listeners see the new data
      ' first.
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(False)
    End Sub

    ''' <summary>
    ''' Appends the non-Nothing items of the sequence as one undoable step. If no item survives
    ''' filtering, there is no undo record, no event and no expiry. The undo label is "Set Multiple"
    ''' plus the plural TypeName of the first kept item.
    ''' </summary>
    Public Overloads Sub SetPersistentData(items As IEnumerable(Of T))
      If items Is Nothing Then
        Return
      End If

      Dim lst As New List(Of T)
      If items IsNot Nothing Then
        For Each itm As T In items
          If itm IsNot Nothing Then
            lst.Add(itm)
          End If
        Next
      End If
      If lst.Count = 0 Then
        Return
      End If

      Dim nm As String = "Data"
      If lst.Count > 0 Then
        nm = lst(0).TypeName
        nm = GH_Convert.ToPlural(nm)
      End If

      RecordPersistentDataEvent("Set Multiple " & nm)
      ' AppendRange adds to the existing tree; the tree is not cleared first.
      PersistentData.AppendRange(lst)
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(False)
    End Sub

    ''' <summary>
    ''' Unlike the other overloads, this replaces the whole tree. Nothing is treated as an empty
    ''' structure, so passing Nothing clears the stored data. The call is skipped only when both the
    ''' stored tree and the input are empty.
    ''' </summary>
    Public Overloads Sub SetPersistentData(items As GH_Structure(Of T))
      If items Is Nothing Then items = New GH_Structure(Of T)
      If m_dataPersistent.IsEmpty AndAlso items.IsEmpty Then
        Return
      End If

      Dim nm As String = "Data"
      ' The label comes from the first non-Nothing item in the input. If every item is Nothing, or
      ' the input is empty, the label stays "Set Multiple Data".
      For Each item As T In items
        If item IsNot Nothing Then
          nm = item.TypeName
          nm = GH_Convert.ToPlural(nm)
          Exit For
        End If
      Next

      RecordPersistentDataEvent("Set Multiple " & nm)
      Me.PersistentData.Clear()
      ' The input is duplicated before the merge, so the caller's structure object is not the one
      ' merged into this parameter.
      Me.PersistentData.MergeStructure(items.Duplicate())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(False)
    End Sub


    ''' <summary>
    ''' Gets the persistent data.
    ''' <para>This can be used to manually manipulate the persistent data.</para>
    ''' </summary>
    Public ReadOnly Property PersistentData As GH_Structure(Of T)
      Get
        ' Returns the live field, so edits made through this property skip undo recording, change
        ' events and expiry unless the caller adds them.
        Return m_dataPersistent
      End Get
    End Property

    ''' <summary>
    ''' Removes all persistent data.
    ''' </summary>
    Public Sub ClearPersistentData()
      ' Clears without an undo record, change event or expiry. Callers must expire the solution
      ' themselves if they need a recompute.
      m_dataPersistent.Clear()
    End Sub

    ''' <summary>
    ''' Gets the number of items contained in the persistent data.
    ''' </summary>
    Public ReadOnly Property PersistentDataCount As Integer
      Get
        ' DataCount counts the items across all branches of the tree.
        Return m_dataPersistent.DataCount
      End Get
    End Property

    ''' <summary>
    ''' Clears all persistent data.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub Script_ClearPersistentData()
      ' Same effect as ClearPersistentData: no undo record, no events.
      m_dataPersistent.Clear()
    End Sub

    ''' <summary>
    ''' Script entry point. The list is sent through the ParamArray overload, so nested arrays are
    ''' flattened and the items are appended to the existing data.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub Script_AddPersistentData(data As List(Of Object))
      If data Is Nothing OrElse data.Count = 0 Then
        Return
      End If
      SetPersistentData(data.ToArray())
    End Sub

    ''' <summary>
    ''' When the stored tree is empty this returns without touching m_data, so volatile data comes
    ''' only from the base collection. Otherwise m_data is emptied and refilled with a duplicate of
    ''' the stored tree, so the two are separate structures.
    ''' </summary>
    Protected NotOverridable Overrides Sub CollectVolatileData_Custom()
      If Me.PersistentData.IsEmpty Then
        Return
      End If
      Me.m_data.Clear()
      Me.m_data.MergeStructure(m_dataPersistent.Duplicate)
    End Sub

    Public NotOverridable Overrides ReadOnly Property DataType As GH_ParamData
      Get
        ' A connected source takes precedence: a parameter with both a source and stored data
        ' reports remote. It reports void only when it has neither.
        If SourceCount > 0 Then Return GH_ParamData.remote
        If PersistentDataCount > 0 Then Return GH_ParamData.local
        Return GH_ParamData.void
      End Get
    End Property
#End Region

#Region "menu item generation"
    ''' <summary>
    ''' Records a named undo step for the persistent data when the parameter belongs to a document.
    ''' An exception from the undo system is reported through Tracing.Assert and swallowed, so the
    ''' edit that follows still happens. Without a document nothing is recorded.
    ''' </summary>
    Protected Sub RecordPersistentDataEvent(name As String)
      Dim doc As GH_Document = OnPingDocument()

      If doc IsNot Nothing Then
        Try
          doc.UndoUtil.RecordPersistentDataEvent(name, Me)
        Catch ex As Exception
          Tracing.Assert(New Guid("{E76497B5-3E6E-4a5e-B393-4D3BCEC03D1A}"),
                         "Persistent Data record undo recording threw an exception: " & ex.Message)
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Shows the collection editor dialog for the given structure. On OK it replaces the
    ''' structure's contents in place with the edited data and returns True. It returns False
    ''' without showing anything when there is no document editor or when T yields no EmitProxy.
    ''' </summary>
    Protected Overridable Function Prompt_ManageCollection(values As GH_Structure(Of T)) As Boolean
      Dim ins As GH_DocumentEditor = Instances.DocumentEditor
      If ins Is Nothing Then
        Return False
      End If

      ' A fresh T supplies EmitProxy, which the dialog uses as the editor for items of this type.
      Dim proxy As IGH_Goo = InstantiateT()
      If proxy Is Nothing Then
        Return False
      End If
      If proxy.EmitProxy Is Nothing Then
        Return False
      End If

      ' Invalid items that are referenced geometry are loaded before the dialog opens, so it
      ' receives loaded geometry instead of bare references.
      For Each itm As T In values
        If itm IsNot Nothing AndAlso Not itm.IsValid Then
          Dim geo As IGH_GeometricGoo = TryCast(itm, IGH_GeometricGoo)
          If geo IsNot Nothing Then
            If geo.IsReferencedGeometry Then
              geo.LoadGeometry()
            End If
          End If
        End If
      Next

      Dim dlg As New GH_PersistentDataEditor()
      dlg.SetData(Of T)(values, proxy)
      GH_WindowsFormUtil.CenterFormOnCursor(dlg, True)

      AddHandler dlg.Load,
                 Sub(sender, args)
                   dlg.Owner.Enabled = False
                   dlg.Owner.Enabled = True
                 End Sub

      ' Canvas modifiers stay disabled while the semi-modal dialog is open. The Finally block
      ' turns them back on and unregisters the form, even if showing the dialog throws.
      Try
        ins.FormShepard.RegisterForm(dlg)
        ins.Canvas.ModifiersEnabled = False

        Dim rc As DialogResult = FormUtilities.ShowSemiModal(dlg, ins)
        If rc = DialogResult.OK Then
          ' The structure passed in is modified in place; this is how Menu_ManageCollection
          ' receives the edited data.
          values.Clear()
          values.MergeStructure(dlg.GetData(Of T))
          Return True
        Else
          Return False
        End If
      Finally
        ins.Canvas.ModifiersEnabled = True
        ins.FormShepard.UnregisterForm(dlg)
      End Try
    End Function

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' Output parameters get only the base menu items. For inputs, a subclass's custom item
      ' replaces the default prompt. It is forced disabled while sources are connected, and And
      ' keeps the subclass's own disabled state.
      If Kind <> GH_ParamKind.output Then
        ' Only add value provider method to volatile input parameters.
        Dim custom As ToolStripMenuItem = Menu_CustomSingleValueItem()
        If custom Is Nothing Then
          Menu_AppendPromptOne(menu)
        Else
          custom.Enabled = custom.Enabled And (SourceCount = 0)
          menu.Items.Add(custom)
        End If

        Dim custom_more As ToolStripMenuItem = Menu_CustomMultiValueItem()
        If custom_more Is Nothing Then
          Menu_AppendPromptMore(menu)
        Else
          custom_more.Enabled = custom_more.Enabled And (SourceCount = 0)
          menu.Items.Add(custom_more)
        End If

        Menu_AppendManageCollection(menu)

        Menu_AppendSeparator(menu)

        Menu_AppendDestroyPersistent(menu)
        Menu_AppendInternaliseData(menu)
        Menu_AppendExtractParameter(menu)
      End If
    End Sub

    ''' <summary>
    ''' Override this method to provide a menu item which allows to set the persistent data as a single value (if this makes sense for the parameter).
    ''' <para>The default implementation will call the Prompt_Singular(T Value) method when the user selects the menu item.</para>
    ''' </summary>
    ''' <returns>A menu item or Nothing to hide this option.</returns>
    Protected Overridable Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' The default Nothing makes AppendAdditionalMenuItems fall back to Menu_AppendPromptOne.
      Return Nothing
    End Function

    ''' <summary>
    ''' Override this method to provide a menu item which allows to set persistent data as an enumeration.
    ''' <para>The default incarnation will call the Prompt_Plural(List(Of T) values) when the user selects the menu item.</para>
    ''' </summary>
    ''' <returns>A menu item or Nothing to hide this option.</returns>
    Protected Overridable Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The default Nothing makes AppendAdditionalMenuItems fall back to Menu_AppendPromptMore.
      Return Nothing
    End Function

    ''' <summary>
    ''' Fades the editor out only when it is visible and showing this document. Hides gumballs on
    ''' the selected objects and sets InGet while a get runs. RecoverFromPrompt reverses each of
    ''' these steps.
    ''' </summary>
    Protected Overridable Sub PrepareForPrompt()
      Dim doc As GH_Document = OnPingDocument()

      If doc IsNot Nothing Then
        Dim ins As GH_DocumentEditor = Instances.DocumentEditor
        If ins IsNot Nothing AndAlso ins.Canvas.Document Is doc AndAlso ins.Visible Then
          doc.FadeOut = True
          ins.FadeOut()
        End If

        For Each obj As IGH_DocumentObject In doc.SelectedObjects()
          Dim handler As IGH_GumballAwareAttributes = TryCast(obj.Attributes, IGH_GumballAwareAttributes)
          If handler IsNot Nothing Then handler.ShowGumballs(False)
        Next

        doc.InGet = True
      End If
    End Sub

    ''' <summary>
    ''' Reverses PrepareForPrompt. Fading back in depends on the document's FadeOut flag rather than
    ''' on visibility, so the editor fades in only if PrepareForPrompt actually faded it out.
    ''' </summary>
    Protected Overridable Sub RecoverFromPrompt()
      Dim doc As GH_Document = OnPingDocument()

      If doc IsNot Nothing Then
        doc.InGet = False

        For Each obj As IGH_DocumentObject In doc.SelectedObjects()
          Dim handler As IGH_GumballAwareAttributes = TryCast(obj.Attributes, IGH_GumballAwareAttributes)
          If handler IsNot Nothing Then handler.ShowGumballs(True)
        Next

        Dim ins As GH_DocumentEditor = Instances.DocumentEditor
        If ins IsNot Nothing AndAlso ins.Canvas.Document Is doc AndAlso doc.FadeOut Then
          doc.FadeOut = False
          ins.FadeIn()
        End If
      End If
    End Sub

    Protected Overridable Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      Menu_AppendItem(menu, "Set one " & TypeName, AddressOf Menu_PromptSingular, SourceCount = 0, False)
    End Sub

    ''' <summary>
    ''' Menu handler for a single value. On success the stored data is cleared and replaced by the
    ''' one value; a successful prompt that yields Nothing leaves the data empty. Any other result
    ''' leaves the data unchanged. The Finally block restores the UI, clears the document's
    ''' reference table and expires with recompute, whether the prompt succeeded, was cancelled or
    ''' threw.
    ''' </summary>
    Private Sub Menu_PromptSingular(sender As Object, e As EventArgs)
      Try
        PrepareForPrompt()
        Dim val As T = Nothing
        Dim rc As GH_GetterResult = Prompt_Singular(val)
        If (rc = GH_GetterResult.success) Then
          ' This undo event is recorded before the clear. SetPersistentData then records a second
          ' "Set" event for the new value.
          RecordPersistentDataEvent("Change data")

          ' Clear persistent data.
          Me.PersistentData.Clear()

          ' Add single data entry.
          If val IsNot Nothing Then SetPersistentData(val)
        End If
      Catch ex As Exception
        ' Exceptions from a subclass prompt are reported and swallowed, so the Finally block still
        ' restores the UI.
        Tracing.Assert(New Guid("{F063E769-B609-4256-8C7F-18D0F6E2469C}"),
                       "Prompt_Singular threw an unhandled exception:" & Environment.NewLine & ex.Message)
      Finally
        RecoverFromPrompt()
        Dim doc = OnPingDocument()
        If doc IsNot Nothing Then doc.ClearReferenceTable()
        ExpireSolution(True)
      End Try
    End Sub

    Protected Overridable Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      Dim plural As String = GH_Convert.ToPlural(TypeName)
      Menu_AppendItem(menu, "Set many " & plural, AddressOf Menu_PromptPlural, SourceCount = 0, False)
    End Sub

    ''' <summary>
    ''' Plural menu handler. On success the list is appended with AppendRange instead of going
    ''' through SetPersistentData, so only the single "Change data" undo event is recorded. The
    ''' Finally block does the same UI restore, reference-table clear and recompute as the singular
    ''' handler.
    ''' </summary>
    Private Sub Menu_PromptPlural(sender As Object, e As EventArgs)
      Try
        PrepareForPrompt()
        Dim values As List(Of T) = Nothing
        Dim rc As GH_GetterResult = Prompt_Plural(values)

        If (rc = GH_GetterResult.success) Then
          RecordPersistentDataEvent("Change data")
          Me.PersistentData.Clear()
          If values IsNot Nothing Then
            PersistentData.AppendRange(values)
            OnObjectChanged(GH_ObjectEventType.PersistentData)
          End If
        End If
      Catch ex As Exception
        Tracing.Assert(New Guid("{172886AE-999A-4113-B5F3-88001A203BC5}"),
                       "Prompt_Plural threw an unhandled exception:" & Environment.NewLine & ex.Message)
      Finally
        RecoverFromPrompt()
        Dim doc = OnPingDocument()
        If doc IsNot Nothing Then doc.ClearReferenceTable()
        ExpireSolution(True)
      End Try
    End Sub

    Protected Overridable Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      Menu_AppendItem(menu, "Manage " & TypeName & " collection", AddressOf Menu_ManageCollection, SourceCount = 0)
    End Sub

    ''' <summary>
    ''' Works on a duplicate, so cancelling the dialog leaves the stored tree untouched. Only on OK
    ''' is the tree replaced by the edited copy, the reference table cleared and the solution
    ''' recomputed.
    ''' </summary>
    Private Sub Menu_ManageCollection(sender As Object, e As EventArgs)
      Dim data As GH_Structure(Of T) = Me.PersistentData.Duplicate
      If Prompt_ManageCollection(data) Then
        RecordPersistentDataEvent("Change data")
        Me.PersistentData.Clear()
        Me.PersistentData.MergeStructure(data)
        OnObjectChanged(GH_ObjectEventType.PersistentData)

        Dim doc = OnPingDocument()
        If doc IsNot Nothing Then doc.ClearReferenceTable()

        ExpireSolution(True)
      End If
    End Sub

    Protected Overridable Sub Menu_AppendExtractParameter(menu As ToolStripDropDown)
      Menu_AppendItem(menu, "Extract parameter", AddressOf Menu_ExtractParameterClicked, SourceCount = 0)
    End Sub

    ''' <summary>
    ''' Duplicates this parameter, places the copy 120 units to the left and adds it to the
    ''' document. It then connects the copy as a source of this parameter and recomputes. Without a
    ''' document it reports an assertion and does nothing.
    ''' </summary>
    Private Sub Menu_ExtractParameterClicked(sender As Object, e As EventArgs)
      Dim doc = OnPingDocument()
      If doc Is Nothing Then
        Tracing.Assert(New Guid("{D74F80C4-CA72-4dbd-8597-450D27098F55}"), "Document could not be located.")
        Return
      End If

      Dim source = TryCast(Duplicate(Me, New Size(-120, 0)), IGH_Param)
      If source IsNot Nothing Then
        doc.AddObject(source, False, Integer.MaxValue)
        AddSource(source)
        ExpireSolution(True)
      End If
    End Sub

    Protected Overridable Sub Menu_AppendInternaliseData(menu As ToolStripDropDown)
      ' On Rhino 4 a fixed set of component ids gets a disabled "Internalise data" item with an
      ' explanatory tooltip, and the method returns early.
      If Rhino.RhinoApp.ExeVersion = 4 Then
        Select Case ComponentGuid
          Case New Guid("{919E146F-30AE-4aae-BE34-4D72F555E7DA}"),
                 New Guid("{DEAF8653-5528-4286-807C-3DE8B8DAD781}"),
                 New Guid("{1E936DF3-0EEA-4246-8549-514CB8862B7A}"),
                 New Guid("{D5967B9F-E8EE-436b-A8AD-29FDCECF32D5}"),
                 New Guid("{AC2BC2CB-70FB-4dd5-9C78-7E1EA97FE278}")
            Menu_AppendItem(menu, "Internalise data", Nothing, False).ToolTipText =
              "This feature is not available on Rhino 4 due to many bug reports"
            Exit Sub
        End Select
      End If

      ' The item is enabled when sources are connected, or when there are none but at least one
      ' stored item is referenced geometry. For example, stored data with no IGH_GeometricGoo
      ' items and no sources gives a disabled item.
      Dim ok As Boolean = False
      If SourceCount = 0 Then
        For Each item As IGH_Goo In PersistentData
          If item IsNot Nothing AndAlso TypeOf (item) Is IGH_GeometricGoo Then
            Dim geo As IGH_GeometricGoo = DirectCast(item, IGH_GeometricGoo)
            If geo.IsReferencedGeometry Then
              ok = True
              Exit For
            End If
          End If
        Next
      Else
        ok = True
      End If

      Menu_AppendItem(menu, "Internalise data", AddressOf Menu_InternaliseDataClicked,
                      ok).ToolTipText = "Make volatile data permanent and disconnect all sources"
    End Sub

    ''' <summary>
    ''' The undo event is recorded before either path. With no sources and some stored data, only
    ''' the geometry references in the stored data are cut. Otherwise the current volatile data
    ''' becomes the stored data, its references are cut, the volatile data is cleared and all
    ''' sources are disconnected.
    ''' </summary>
    Private Sub Menu_InternaliseDataClicked(sender As Object, e As EventArgs)
      RecordUndoEvent("Internalise Data")
      If SourceCount = 0 AndAlso PersistentDataCount > 0 Then
        NaughtyDestroyPersistentReferences()
        ExpireSolution(True)
        Return
      End If

      ' The stored data is replaced by a duplicate of whatever the last solution left in m_data.
      PersistentData.Clear()
      PersistentData.MergeStructure(m_data.Duplicate)
      m_data.Clear()
      NaughtyDestroyPersistentReferences()
      RemoveAllSources()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' For each referenced geometry item, ReferenceID is set to Guid.Empty only once the geometry
    ''' is in memory. Unloaded geometry is loaded first, and if loading fails the reference is left
    ''' in place. Nothing items and items that are not geometric are skipped.
    ''' </summary>
    Private Sub NaughtyDestroyPersistentReferences()
      For Each item As T In PersistentData
        If item Is Nothing Then Continue For
        If TypeOf (item) IsNot IGH_GeometricGoo Then Continue For

        Dim geo As IGH_GeometricGoo = DirectCast(item, IGH_GeometricGoo)
        If Not geo.IsReferencedGeometry Then Continue For

        If geo.IsGeometryLoaded Then
          geo.ReferenceID = Guid.Empty
        ElseIf geo.LoadGeometry Then
          geo.ReferenceID = Guid.Empty
        End If
      Next
    End Sub

    Protected Overridable Sub Menu_AppendDestroyPersistent(menu As ToolStripDropDown)
      Menu_AppendItem(menu, "Clear values", AddressOf Menu_DestroyPersistentData, (PersistentData.Count > 0))
    End Sub

    ''' <summary>
    ''' Clears the data with an undo record, raises the change event, clears the reference table and
    ''' recomputes. When there are no items it returns first, so no empty undo step is recorded.
    ''' </summary>
    Private Sub Menu_DestroyPersistentData(sender As Object, e As EventArgs)
      If PersistentDataCount = 0 Then
        Return
      End If
      RecordPersistentDataEvent("Clear data")

      Me.PersistentData.Clear()
      OnObjectChanged(GH_ObjectEventType.PersistentData)

      Dim doc = OnPingDocument()
      If doc IsNot Nothing Then doc.ClearReferenceTable()

      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Builds a submenu item that hosts a multiline text editor preloaded with the stored tree.
    ''' Menu_MultiValueKeyDown applies the edits when Enter is pressed. A subclass can return this
    ''' item from Menu_CustomMultiValueItem.
    ''' </summary>
    Protected Function Menu_CreateMultilineTextEditItem() As ToolStripMenuItem
      Dim box As New GH_MultilineGooEditor()
      box.SetDataTree(PersistentData)

      Dim item As New ToolStripMenuItem("Set Multiple " & GH_Convert.ToPlural(TypeName))
      Menu_AppendCustomItem(item.DropDown, box, AddressOf Menu_MultiValueKeyDown)
      Return item
    End Function

    ''' <summary>
    ''' Enter reads the editor's contents back as a tree, replaces the stored data with it and
    ''' recomputes. The menu stays open for further edits unless Shift alone or Control alone is
    ''' held. Escape closes the whole menu and applies nothing.
    ''' </summary>
    Private Sub Menu_MultiValueKeyDown(sender As GH_MenuCustomControl, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim box As GH_MultilineGooEditor = TryCast(sender.Control, GH_MultilineGooEditor)
          If (box Is Nothing) Then
            Return
          End If
          RecordPersistentDataEvent("Set Multiple " & GH_Convert.ToPlural(TypeName))

          Dim dataTree As GH_Structure(Of T) = box.GetDataTree(Of T)
          Me.PersistentData.Clear()
          Me.PersistentData.MergeStructure(dataTree)
          OnObjectChanged(GH_ObjectEventType.PersistentData)

          If (Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If
          ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
#End Region

#Region "load/save"
    ''' <summary>
    ''' The base state is written first. The PersistentData chunk is added only when the tree has
    ''' data, so Read must cope with the chunk being absent. The return value reflects only the base
    ''' write.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)

      If Not Me.PersistentData.IsEmpty Then
        Dim sub_writer As GH_IWriter = writer.CreateChunk("PersistentData")
        Me.PersistentData.Write(sub_writer)
      End If

      Return rc
    End Function

    ''' <summary>
    ''' The stored data is cleared first, so a read replaces rather than adds. A reader with a
    ''' PersistentCount item uses the flat layout of numbered "Data" chunks. Otherwise the tree is
    ''' read from the PersistentData chunk if present, and left empty if not.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)

      Me.PersistentData.Clear()

      If reader.ItemExists("PersistentCount") Then
        For i As Integer = 0 To reader.GetInt32("PersistentCount") - 1
          Dim sub_reader As GH_IReader = reader.FindChunk("Data", i)
          ' A missing chunk is logged as an error but does not set rc to False; an item that fails
          ' to read does. For example, PersistentCount 3 with chunk 1 missing gives two items and
          ' leaves rc unchanged.
          If sub_reader Is Nothing Then
            reader.AddMessage("Missing persistent data entry.", GH_Message_Type.error)
            Continue For
          End If

          ' Each entry is read into a new instance of T. Entries that fail to read are left out of
          ' the stored data.
          Dim item As T = InstantiateT()

          If item.Read(sub_reader) Then
            m_dataPersistent.Append(item)
          Else
            rc = False
            reader.AddMessage("Persistent data deserialization failed.", GH_Message_Type.error)
          End If
        Next
      Else
        Dim pCh As GH_IReader = reader.FindChunk("PersistentData")
        If pCh IsNot Nothing Then PersistentData.Read(pCh)
      End If

      Return rc
    End Function
#End Region

    ''' <summary>
    ''' Draws the owning parameter as a row with its nickname, a field showing the volatile item
    ''' count and three buttons. Presses on the buttons are routed to the owner's singular prompt,
    ''' plural prompt and clear handlers. Owner can be Nothing, and every member checks for that.
    ''' </summary>
    Friend Class GH_PersistentParamPublishProxy
      Inherits Grasshopper.GUI.RemotePanel.RcpDocumentObjectItem(Of GH_PersistentParam(Of T))

      Public Sub New(owner As GH_PersistentParam(Of T))
        MyBase.New(owner)
      End Sub

#Region "size"
      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          ' Row height is 20 units, scaled by UiAdjust.
          Return UiAdjust(20)
        End Get
      End Property
#End Region

#Region "bounds"
      Protected ReadOnly Overloads Property HasName As Boolean
        Get
          If String.IsNullOrEmpty(Owner?.NickName) Then Return False

          Return True
        End Get
      End Property

      ''' <summary>
      ''' The name takes the left third of TextBounds, inset by one scaled unit. For example, a
      ''' width of 300 gives 100 minus UiAdjust(1). The name collapses to zero width when the
      ''' nickname is empty, so the value field spans the row.
      ''' </summary>
      Protected ReadOnly Overloads Property NameBounds As Rectangle
        Get
          Dim rc As Rectangle = TextBounds
          rc.Y += UiAdjust(1)
          rc.X += UiAdjust(1)
          rc.Height -= UiAdjust(1)
          rc.Width = rc.Width / 3
          rc.Width -= UiAdjust(1)

          If Not HasName Then rc.Width = 0

          Return rc
        End Get
      End Property

      ''' <summary>
      ''' The value field starts just right of the name and takes the rest of TextBounds, less a
      ''' small margin.
      ''' </summary>
      Protected ReadOnly Overloads Property ValueBounds As Rectangle
        Get
          Dim rc As Rectangle = TextBounds
          rc.Y += UiAdjust(1)
          rc.X = NameBounds.Right + UiAdjust(1)
          rc.Height -= UiAdjust(3)
          rc.Width -= NameBounds.Width
          rc.Width -= UiAdjust(3)

          Return rc
        End Get
      End Property

      Protected ReadOnly Overloads Property SingularBounds As Rectangle
        Get
          Dim rc As Rectangle = ClearBounds
          rc.X -= rc.Width * 1
          Return rc
        End Get
      End Property

      Protected ReadOnly Overloads Property PluralBounds As Rectangle
        Get
          Dim rc As Rectangle = ClearBounds
          rc.X -= rc.Width * 2
          Return rc
        End Get
      End Property

      ''' <summary>
      ''' The clear button is a square whose side equals the value field's height, aligned to the
      ''' field's right edge and narrowed by one unit on each side. SingularBounds and PluralBounds
      ''' are the same square shifted one and two widths left, so all three buttons sit inside the
      ''' right end of the value field.
      ''' </summary>
      Protected ReadOnly Overloads Property ClearBounds As Rectangle
        Get
          Dim rc As Rectangle = ValueBounds
          rc.X += rc.Width
          rc.X -= (rc.Height - UiAdjust(1))
          rc.Width = rc.Height
          rc.Inflate(UiAdjust(-1), 0)

          Return rc
        End Get
      End Property
#End Region

#Region "render"
      ''' <summary>
      ''' Without an owner, draws an error frame and the text "Parameter missing". Otherwise it
      ''' draws a highlight when the owner is selected and unlocked, then the nickname and a count
      ''' text such as 1 followed by the singular type name, or 5 followed by the plural. Buttons
      ''' are drawn only when there are no sources, and a translucent overlay when the owner is
      ''' locked. Smoothing is off while drawing and set to HighQuality afterwards.
      ''' </summary>
      Public Overrides Sub Render(G As Graphics)
        G.SmoothingMode = SmoothingMode.None
        If Owner Is Nothing Then
          Dim rc As Rectangle = ClientBounds
          Using errorPen As New Pen(ErrorHint, 2)
            G.DrawRectangle(errorPen, rc)
          End Using

          Using brush As New SolidBrush(ErrorHint)
            G.DrawString("Parameter missing", GH_FontServer.StandardBold, brush, TextBounds,
                         GH_TextRenderingConstants.NearCenter)
          End Using
        Else
          If Owner.Attributes.Selected AndAlso Not (Owner.Locked) Then
            GH_GraphicsUtil.RenderHighlightBox(G, Bounds, UiAdjust(3), ActiveFill,
                                               GH_GraphicsUtil.ForegroundColour(ActiveFill, 30))
          End If

          Using brush As New SolidBrush(NormalEdge)
            G.DrawString(Owner.NickName, GH_FontServer.StandardBold, brush, NameBounds,
                         GH_TextRenderingConstants.NearCenter)
          End Using

          Dim vdc As Integer = Owner.VolatileDataCount
          Dim txt As String = If(vdc = 0, Nothing, String.Format("{0} {1}", vdc,
                                                                 If(vdc = 1, Owner.TypeName,
                                                                    GH_Convert.ToPlural(Owner.TypeName))))
          RenderValue(G, ValueBounds, txt, Owner.SourceCount = 0)

          If Owner.SourceCount = 0 Then
            RenderButton(G, SingularBounds, SingleDown)
            RenderButton(G, PluralBounds, PluralDown)
            RenderButton(G, ClearBounds, ClearDown)

            RenderPickSymbol(G, NormalEdge, SingularBounds.Location)
            ' Three overlapping arrows offset by 4 units, drawn faint to solid, mark the plural
            ' button; the singular button has one solid arrow.
            RenderPickSymbol(G, Color.FromArgb(75, NormalEdge), PluralBounds.Location + New Size(UiAdjust(4), UiAdjust(0)))
            RenderPickSymbol(G, Color.FromArgb(150, NormalEdge), PluralBounds.Location + New Size(UiAdjust(0), UiAdjust(0)))
            RenderPickSymbol(G, NormalEdge, PluralBounds.Location + New Size(UiAdjust(-4), UiAdjust(0)))

            RenderClearSymbol(G, ErrorHint, ClearBounds)
          End If

          If Owner.Locked Then
            Using brush As New SolidBrush(Color.FromArgb(125, NormalFill))
              G.FillRectangle(brush, Bounds)
            End Using
          End If
        End If
        G.SmoothingMode = SmoothingMode.HighQuality
      End Sub

      ''' <summary>
      ''' The fill colour depends on enabled. The text is right-aligned in a rectangle narrowed by
      ''' three heights, so it ends to the left of the three buttons.
      ''' </summary>
      Private Shared Sub RenderValue(graphics As Graphics, rect As Rectangle, text As String, Optional enabled As Boolean = True)
        RenderRectangle(graphics, rect,
                        If(enabled, CType(20, Rhino.ApplicationSettings.PaintColor), Rhino.ApplicationSettings.PaintColor.PanelBackground),
                        Rhino.ApplicationSettings.PaintColor.NormalBorder)
        If Not String.IsNullOrWhiteSpace(text) Then
          Using txtBrush As New SolidBrush(RhinoColour(If(enabled, Rhino.ApplicationSettings.PaintColor.TextEnabled, Rhino.ApplicationSettings.PaintColor.TextDisabled)))
            rect.Width -= (3 * rect.Height)
            graphics.DrawString(text, GH_FontServer.Standard, txtBrush, rect, GH_TextRenderingConstants.FarCenter)
          End Using
        End If
      End Sub

      Private Shared Sub RenderButton(graphics As Graphics, rect As Rectangle, pressed As Boolean, Optional text As String = Nothing)
        ' Only pressed buttons get a drawn rectangle; unpressed buttons show the value field's
        ' background plus their symbol.
        If Not pressed Then Return
        RenderRectangle(graphics, rect,
                        If(pressed, Rhino.ApplicationSettings.PaintColor.PressedStart, Rhino.ApplicationSettings.PaintColor.NormalStart),
                        If(pressed, Rhino.ApplicationSettings.PaintColor.PressedBorder, Rhino.ApplicationSettings.PaintColor.NormalBorder))
        If Not String.IsNullOrEmpty(text) Then
          Using txtBrush As New SolidBrush(RhinoColour(If(pressed, Rhino.ApplicationSettings.PaintColor.PressedBorder, Rhino.ApplicationSettings.PaintColor.NormalBorder)))
            graphics.DrawString(text, GH_FontServer.StandardBold, txtBrush, rect, GH_TextRenderingConstants.NearCenter)
          End Using
        End If
      End Sub

      Private Shared Sub RenderRectangle(graphics As Graphics, rect As Rectangle, fill As Rhino.ApplicationSettings.PaintColor, edge As Rhino.ApplicationSettings.PaintColor)
        Using brush As New SolidBrush(RhinoColour(fill))
          graphics.FillRectangle(brush, rect)
        End Using
        Using pen As New Pen(RhinoColour(edge), UiAdjust(1))
          graphics.DrawRectangle(pen, rect)
        End Using
      End Sub

      ''' <summary>
      ''' Arrow-cursor glyph: a filled four-point shape for the head and a short stroke for the
      ''' tail, placed relative to the box's top-left corner.
      ''' </summary>
      Private Shared Sub RenderPickSymbol(graphics As Graphics, color As Color, box As PointF)
        Using brush As New SolidBrush(color)
          Dim triangle = {
                New PointF(box.X + UiAdjust(4), box.Y + UiAdjust(3)),
                New PointF(box.X + UiAdjust(11), box.Y + UiAdjust(10)),
                New PointF(box.X + UiAdjust(7), box.Y + UiAdjust(10)),
                New PointF(box.X + UiAdjust(4), box.Y + UiAdjust(12))
                         }
          graphics.FillPolygon(brush, triangle)
        End Using

        Using pen = New Pen(color, UiAdjust(1.5F))
          Dim a As New PointF(box.X + UiAdjust(6.5F), box.Y + UiAdjust(10))
          Dim b As New PointF(box.X + UiAdjust(8.5F), box.Y + UiAdjust(13))
          graphics.DrawLine(pen, a, b)
        End Using
      End Sub

      Private Shared Sub RenderClearSymbol(graphics As Graphics, color As Color, box As RectangleF)
        ' Draws an X whose arms reach a quarter of the box's width and height from its centre in
        ' each diagonal direction.
        Dim center As PointF = box.Location + New SizeF((box.Size.Width * 0.5F), (box.Size.Height * 0.5F))

        Dim length As Single = 0.25F
        Using pen = New Pen(color, UiAdjust(2.0F))
          Dim a As PointF = center + New SizeF(box.Size.Width * -length, box.Size.Height * length)
          Dim b As PointF = center + New SizeF(box.Size.Width * length, box.Size.Height * -length)
          Dim c As PointF = center + New SizeF(box.Size.Width * -length, box.Size.Height * -length)
          Dim d As PointF = center + New SizeF(box.Size.Width * length, box.Size.Height * length)
          graphics.DrawLine(pen, a, b)
          graphics.DrawLine(pen, c, d)
        End Using
      End Sub

      ''' <summary>
      ''' Pressed flag for each button. MouseDown sets it, MouseUp clears it, and Render uses it to
      ''' draw the pressed look.
      ''' </summary>
      Private SingleDown As Boolean = False
      Private PluralDown As Boolean = False
      Private ClearDown As Boolean = False
#End Region

#Region "mouse events"
      ''' <summary>
      ''' A left click inside the row but outside the value field toggles the owner's selection and
      ''' redraws. Clicks in the value field, which contains the buttons, fall through to the base
      ''' handler.
      ''' </summary>
      Public Overrides Function MouseClick(e As MouseEventArgs) As GH_ObjectResponse
        If Owner IsNot Nothing AndAlso Not Owner.Locked Then
          If Bounds.Contains(e.Location) Then
            If Not ValueBounds.Contains(e.Location) Then
              If e.Button = MouseButtons.Left Then
                Owner.Attributes.Selected = Not Owner.Attributes.Selected
                Owner.OnDisplayExpired(False)
                Owner.ExpirePreview(False)
                Return GH_ObjectResponse.Handled
              End If
            End If
          End If
        End If

        Return MyBase.MouseClick(e)
      End Function

      ''' <summary>
      ''' A left press on a button, when the owner is unlocked and has no sources, marks that button
      ''' pressed and captures the mouse so the matching MouseUp comes back here. Buttons are tested
      ''' in the order singular, plural, clear.
      ''' </summary>
      Public Overrides Function MouseDown(e As MouseEventArgs) As GH_ObjectResponse
        If Owner IsNot Nothing AndAlso Not Owner.Locked AndAlso e.Button = MouseButtons.Left AndAlso _
                                                                Owner.SourceCount = 0 Then
          If SingularBounds.Contains(e.Location) Then
            SingleDown = True
            Owner.OnDisplayExpired(False)
            Return GH_ObjectResponse.Capture
          End If

          If PluralBounds.Contains(e.Location) Then
            PluralDown = True
            Owner.OnDisplayExpired(False)
            Return GH_ObjectResponse.Capture
          End If

          If ClearBounds.Contains(e.Location) Then
            ClearDown = True
            Owner.OnDisplayExpired(False)
            Return GH_ObjectResponse.Capture
          End If
        End If

        Return MyBase.MouseDown(e)
      End Function

      ''' <summary>
      ''' Release clears the pressed flag, and the action runs only if the pointer is still over the
      ''' same button, so dragging off cancels it. The handler is queued through Task.Run and
      ''' InvokeOnUiThread, so it runs on the UI thread after this mouse event returns. Owner?.
      ''' covers an owner that has gone by then.
      ''' </summary>
      Public Overrides Function MouseUp(e As MouseEventArgs) As GH_ObjectResponse
        If Owner IsNot Nothing AndAlso e.Button = MouseButtons.Left Then
          If SingleDown Then
            SingleDown = False
            Owner.OnDisplayExpired(False)
            If SingularBounds.Contains(e.Location) Then
              Task.Run(Sub() RhinoApp.InvokeOnUiThread(Sub()
                                                         Owner?.Menu_PromptSingular(Nothing, New EventArgs())
                                                       End Sub))
            End If
            Return GH_ObjectResponse.Release
          End If

          If PluralDown Then
            PluralDown = False
            Owner.OnDisplayExpired(False)
            If PluralBounds.Contains(e.Location) Then
              Task.Run(Sub() RhinoApp.InvokeOnUiThread(Sub()
                                                         Owner?.Menu_PromptPlural(Nothing, New EventArgs())
                                                       End Sub))
            End If
            Return GH_ObjectResponse.Release
          End If

          If ClearDown Then
            ClearDown = False
            Owner.OnDisplayExpired(False)
            If ClearBounds.Contains(e.Location) Then
              Task.Run(Sub() RhinoApp.InvokeOnUiThread(Sub()
                                                         Owner?.Menu_DestroyPersistentData(Nothing,
                                                                                           New EventArgs())
                                                       End Sub))
            End If
            Return GH_ObjectResponse.Release
          End If
        End If

        Return MyBase.MouseUp(e)
      End Function
#End Region
    End Class
  End Class
End Namespace
