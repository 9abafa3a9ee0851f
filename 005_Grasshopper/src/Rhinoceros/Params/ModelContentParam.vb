' Provides a shared base for parameters carrying Rhino model content, plus a general Model Content
' parameter built on it. The base ties the parameter to the Rhino document: RegisterRemoteIDs
' files the content ids of referenced items in the guid table, and RemoteIdExpired reacts when
' those ids change by expiring either this parameter or only its downstream recipients. The
' nullable ExpireOnChange flag, saved with the file and toggled from the Synchronize menu item,
' decides whether outputs join that tracking. Baking hands each bake-aware item to Rhino and
' collects the new object ids.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino

Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' T must be a reference type implementing IGH_ModelContentData; where reference ids are needed
  ''' the data is filtered to ModelContent.
  ''' </summary>
  Public MustInherit Class ModelContentParam(Of T As {Class, IGH_ModelContentData})
    Inherits GH_PersistentReferenceParam(Of T)
    Implements IGH_BakeAwareObject
    Implements IGH_RemoteIDsAwareObject

    #Region "constructors"
    Protected Sub New(nTag As GH_InstanceDescription)
      MyBase.New(nTag)
    End Sub
    #End Region

    #Region "IGH_RemoteIDsAwareObject"
    ''' <summary>
    ''' Registers only when nothing is wired in. Inputs use persistent data and build ids from the
    ''' document plus each element's ReferenceID; outputs use computed data and each element's
    ''' runtime id, and register only when ExpireOnChange is True or unset.
    ''' </summary>
    Public Overrides Sub RegisterRemoteIDs(table As GH_GuidTable)
      If SourceCount <> 0 Then Return

      Dim isInput = SourceCount = 0 AndAlso Not Kind = GH_ParamKind.output
      If Not isInput AndAlso Not ExpireOnChange.GetValueOrDefault(True) Then Return

      'Get the document this param was added to.
      Dim doc = OnPingDocument()?.RhinoDocument
      If doc Is Nothing Then Return

      'Get the data to look at.
      Dim data = If(isInput, PersistentData, VolatileData)
      If data.DataCount = 0 Then Return

      'Gather content identifiers from all model content elements that have valid references.
      Dim ids As New HashSet(Of ModelContentId)
      For Each element In data.AllData(True).OfType(Of ModelContent)
        If Not element.IsReferencedData() Then Continue For

        If isInput Then
          ids.Add(New ModelContentId(doc, element.ReferenceID))
        Else
          Dim runtimeId = element.Attribs.RuntimeId
          If runtimeId.HasValue Then ids.Add(element.Attribs.RuntimeId.Value)
        End If
      Next

      'Register all references that belong to the same document as the input data.
      For Each id In ids
        ' ContainerId is compared with the document's RuntimeSerialNumber to make that
        ' same-document test.
        If id.ContainerId <> doc.RuntimeSerialNumber Then Continue For

        table.Add(id.ContentId, Me)
      Next
    End Sub

    #Disable Warning BC40000 ' Type or member is obsolete
    ''' <summary>
    ''' Runs when registered content changes. For an output whose owner has already computed, the
    ''' owner keeps its results: preview and messages are cleared, deletions add a warning, and each
    ''' recipient is expired so downstream objects re-solve. Otherwise this parameter itself is
    ''' expired. False means no new solution is started here. Returns True in both cases.
    ''' </summary>
    Protected Overridable Function RemoteIdExpired(document As RhinoDoc, id As Guid, change As GH_RemoteIdChange) As Boolean _
      Implements IGH_RemoteIDsAwareObject.RemoteIdExpired
    #Enable Warning BC40000 ' Type or member is obsolete
      ' The owner is the top-level object of the attributes when that is an active object,
      ' otherwise the parameter itself.
      Dim owner = If(TryCast(Attributes?.GetTopLevel?.DocObject, IGH_ActiveObject), Me)

      If Kind = GH_ParamKind.output AndAlso owner.Phase = GH_SolutionPhase.Computed Then
        owner.ExpirePreview(False)
        owner.ClearRuntimeMessages()
        Me.ClearRuntimeMessages()

        If change.HasFlag(GH_RemoteIdChange.Deleted) Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Referenced {TypeName} was deleted.")
        End If

        For Each recipient In Recipients
          recipient.ExpireSolution(False)
        Next
      Else
        ExpireSolution(False)
      End If

      Return True
    End Function
    #End Region

    #Region "IGH_BakeAwareObject"
    ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True as soon as any computed item can bake itself; null entries fail the TypeOf test.
        Return VolatileData.AllData(True).Any(Function(x) TypeOf x Is IGH_BakeAwareData)
      End Get
    End Property

    ''' <summary>
    ''' Bakes with default attributes by passing Nothing for them.
    ''' </summary>
    Overloads Sub BakeGeometry(doc As RhinoDoc, guids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, guids)
    End Sub

    Overloads Sub BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, guids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If doc Is Nothing Then Throw New ArgumentNullException("doc")
      If guids Is Nothing Then Throw New ArgumentNullException("guids")

      ' The meter is shown only when the bake command is baking this very object, neither
      ' Grasshopper nor Rhino runs headless, and the meter opens (the call returns 1).
      Dim show_progress = (Grasshopper.Plugin.Commands.BakeObject Is Me) AndAlso Not Instances.RunningHeadless AndAlso
        Not Rhino.RhinoApp.IsRunningHeadless AndAlso
        Rhino.UI.StatusBar.ShowProgressMeter(doc.RuntimeSerialNumber, 0, VolatileData.DataCount - 1, "Baking…", True, True) = 1

      Try
        ' Screen refresh is throttled: after each refresh the next waits at least 300 ms of
        ' TickCount, and Escape is checked only then, so cancelling can lag by up to that
        ' interval.
        Dim refresh_tc As Integer = System.Environment.TickCount

        ' AllData(False) keeps null entries, which are skipped below along with invalid items.
        For Each item In VolatileData.AllData(False)
          If show_progress Then
            Rhino.UI.StatusBar.UpdateProgressMeter(doc.RuntimeSerialNumber, 1, False)

            Dim tc = System.Environment.TickCount
            If tc >= refresh_tc Then
              RhinoApp.RefreshScreen()
              refresh_tc = tc + 300
              If GH_Document.IsEscapeKeyDown() Then Return
            End If
          End If

          If item Is Nothing OrElse Not item.IsValid Then Continue For

          ' An exception from one item is reported and baking moves on; only ids from items that
          ' report success reach guids.
          Try
            Dim rc_Guid As Guid
            Dim b_Bake As IGH_BakeAwareData = TryCast(item, IGH_BakeAwareData)
            If b_Bake IsNot Nothing AndAlso b_Bake.BakeGeometry(doc, att, rc_Guid) Then
              guids.Add(rc_Guid)
            End If
          Catch ex As Exception
            Rhino.Runtime.HostUtils.ExceptionReport(ex)
          End Try
        Next
      Finally
        ' Runs even when Escape returns early, so the meter is always hidden once shown.
        If show_progress Then
          Rhino.UI.StatusBar.HideProgressMeter(doc.RuntimeSerialNumber)
        End If
      End Try
    End Sub
    #End Region

    ''' <summary>
    ''' True or False is a stored choice, Nothing means none was stored or read. Nothing hides the
    ''' Synchronize menu item and the state tag, counts as True in RegisterRemoteIDs, and is not
    ''' written to file.
    ''' </summary>
    Friend Property ExpireOnChange As Boolean? = False

    #Region "form context menu"
    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim tags = MyBase.StateTags

        ' The synchronize tag appears only on outputs whose flag is True.
        If Kind = GH_ParamKind.output Then
          If ExpireOnChange.GetValueOrDefault Then
            tags.Add(New GH_StateTag_Synchronize())
          End If
        End If

        Return tags
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      If Kind = GH_ParamKind.output Then
        ' The Synchronize item is offered only on outputs holding a stored value, and its check
        ' mark mirrors it.
        If ExpireOnChange.HasValue Then
          Dim item = Menu_AppendItem(menu, "Synchronize", AddressOf Menu_SynchronizeClicked, My.Resources.Res_ContextMenu.Modifier_Synchronize_16x16, True, ExpireOnChange.Value)
          item.ToolTipText = "When checked, this parameter triggers an update when referenced content change."

          'Move to one location before the bottom
          Menu_MoveItem(item, "Simplify", "Graft")
        End If
      End If
    End Sub

    ''' <summary>
    ''' Toggles output synchronization, recording undo before the flip so undo restores the old
    ''' state. When switched on, it re-solves only if the data holds at least one referenced item:
    ''' with a computed owner only the recipients expire and a new solution starts, otherwise this
    ''' parameter expires.
    ''' </summary>
    Private Sub Menu_SynchronizeClicked(sender As Object, e As EventArgs)
      Dim doc = OnPingDocument()
      If doc Is Nothing Then Return

      RecordUndoEvent("Synchronize Changes")
      ExpireOnChange = Not ExpireOnChange

      'EVIL HACK - ClearReferenceTable is necessary to ensure
      'GH_Document.RegisterReferencedObjectsHandler is called to register remote ids
      'in the correct order.
      doc.ClearReferenceTable()

      If Attributes IsNot Nothing Then
        Attributes.GetTopLevel.ExpireLayout()
        OnDisplayExpired(False)
      End If
      OnObjectChanged(GH_ObjectEventType.Options)

      If ExpireOnChange.GetValueOrDefault AndAlso doc.RhinoDocument IsNot Nothing Then
        'If we turned on synchronization, try to see if we need to expire the solution.
        Dim doExpire = False
        Dim owner = If(TryCast(Attributes?.GetTopLevel?.DocObject, IGH_ActiveObject), Me)

        'Only do this for local referenced data...
        For Each list In m_data.Branches
          For i = 0 To list.Count - 1
            Dim item = TryCast(list(i), IGH_ModelContentData)
            If item Is Nothing Then Continue For
            If Not item.IsReferencedData Then Continue For
            doExpire = True
          Next
        Next

        If doExpire Then
          If owner.Phase = GH_SolutionPhase.Computed Then
            owner.ExpirePreview(False)
            ClearRuntimeMessages()
            For Each recipient In Recipients
              recipient.ExpireSolution(False)
            Next
            doc.NewSolution(False)
          Else
            ExpireSolution(False)
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Prompt entries are hidden without an active Rhino document.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptMore(menu)
    End Sub

    ''' <summary>
    ''' Empty override removes the Internalise Data entry.
    ''' </summary>
    Protected Overrides Sub Menu_AppendInternaliseData(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Adds a Value Picker entry whose icon is emitted for that object id, with the id stored in
    ''' the item's Tag.
    ''' </summary>
    Protected Friend Overrides Sub Menu_AppendConnectRecipients(menu As ToolStripDropDown)
      MyBase.Menu_AppendConnectRecipients(menu)

      Dim id = New Guid("{AFB12752-3ACB-4ACF-8102-16982A69CDAE}")
      Dim item = GH_DocumentObject.Menu_AppendItem(menu, "Value Picker", AddressOf Menu_ConnectOutputClicked, Instances.ComponentServer.EmitObjectIcon(id))
      item.Tag = id
    End Sub
    #End Region

    #Region "IO"
    ''' <summary>
    ''' The ExpireOnChange key is written only for output or unknown kinds, and only when a value is
    ''' stored.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If Kind = GH_ParamKind.unknown OrElse Kind = GH_ParamKind.output Then
        If ExpireOnChange.HasValue Then writer.SetBoolean("ExpireOnChange", ExpireOnChange.Value)
      End If

      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Mirrors Write: a missing key sets ExpireOnChange to Nothing instead of keeping False, so a
    ''' file that never stored it keeps no setting and later writes omit it too.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Related to TFS Bug 3096
      If Kind = GH_ParamKind.unknown OrElse Kind = GH_ParamKind.output Then
        Dim val = False
        If reader.TryGetBoolean("ExpireOnChange", val) Then
          ExpireOnChange = val
        Else
          ExpireOnChange = Nothing
        End If
      End If

      Return MyBase.Read(reader)
    End Function
    #End Region

    ''' <summary>
    ''' Lazily yields, in input order, the items whose ReferenceID matches a ModelContent in
    ''' persistent data; ToArray snapshots the input first and the id set keeps each lookup cheap.
    ''' </summary>
    Protected Iterator Function SelectedContent(items As IEnumerable(Of T)) As IEnumerable(Of T)
      Dim referenceIds = New HashSet(Of Guid)(PersistentData.OfType(Of ModelContent)().Select(Function(x) x.ReferenceID))

      For Each item In items.ToArray()
        If Not referenceIds.Contains(TryCast(item, ModelContent).ReferenceID) Then Continue For
        Yield item
      Next
    End Function
  End Class

  ''' <summary>
  ''' General model content parameter, hidden in exposure, that gets data only by casting wired
  ''' input; its prompts and the prompt and management menu entries are all disabled.
  ''' </summary>
  Public NotInheritable Class Param_ModelContent
    Inherits ModelContentParam(Of IGH_ModelContentData)

    #Region "constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Content", "Content", "Contains a collection of model content elements", "Params", "Rhino"))
    End Sub
    #End Region

    #Region "properties"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{39304976-7D5B-4DBC-B913-147BC3340E32}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelContent_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Model Content"
      End Get
    End Property
    #End Region

    #Region "methods"
    ''' <summary>
    ''' Null gives Nothing, and anything ModelContent.Cast accepts is returned from that cast.
    ''' Geometric data is narrowed where possible: a sun light to a render sun, an ambient light to
    ''' a skylight, a view to a named view, a construction plane to a named construction plane.
    ''' Other geometric data, including other lights, falls back to a generic model object, and
    ''' non-geometric data gives Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As IGH_ModelContentData
      If data Is Nothing Then Return Nothing

      'If we recognize the native type, return that.
      Dim model_content = ModelContent.Cast(data)
      If model_content IsNot Nothing Then Return model_content

      'Try to cast to specific types.
      If GetType(IGH_GeometricGoo).IsAssignableFrom(data.GetType()) Then
        'Try to make it into a light.
        If TypeOf data Is GH_Light Then
          Dim light = DirectCast(data, GH_Light).Value
          If light IsNot Nothing Then
            If light.IsSunLight Then Return Rhinoceros.Render.ModelRenderSun.Cast(data)
            If light.LightStyle = Rhino.Geometry.LightStyle.Ambient Then Return Rhinoceros.Render.ModelRenderSkylight.Cast(data)
          End If
        ElseIf TypeOf data Is Rhinoceros.Display.ModelView Then
          Return Rhinoceros.Display.ModelNamedView.Cast(data)
        ElseIf TypeOf data Is Rhinoceros.Display.ModelConstructionPlane Then
          Return Rhinoceros.Display.ModelNamedConstructionPlane.Cast(data)
        End If

        'If we couldn't determine the more specific type, just cast to generic.
        Return Rhinoceros.Model.ModelObject.Cast(data)
      Else
        'Unknown type - return nothing
        Return Nothing
      End If
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As IGH_ModelContentData) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of IGH_ModelContentData)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
    #End Region
  End Class
End Namespace
