' Defines a pass-through parameter that carries data trees. It labels itself from its nickname or,
' failing that, from the names of relays feeding it. Name changes spread recursively up through
' source relays and down through recipient relays, and a flag stops re-entry. Disconnecting
' splices the relay's sources into each recipient's source list at the relay's old slot and
' returns undo actions recorded before each change. Deletion reuses those actions before removing
' the object.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Undo
Imports Grasshopper.Kernel.Undo.Actions

Namespace Grasshopper.Kernel.Special

  Public NotInheritable Class GH_Relay
    Inherits GH_Param(Of IGH_Goo)

    ''' <summary>
    ''' A fixed id, returned by ComponentGuid.
    ''' </summary>
    Public Shared ReadOnly RelayId As Guid = New Guid("{B6236720-8D88-4289-93C3-AC4C99F9B97B}")
    Public Sub New()
      MyBase.New("Relay", String.Empty, "A wire relay object", "Params", "Util", GH_ParamAccess.tree)

      ' Name resolution listens to the object's own change events, so it runs on nickname,
      ' close-chain and source changes.
      AddHandler ObjectChanged, AddressOf ObjectChangedHandler
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_RelayAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As IGH_Goo
      ' New items are empty object wrappers.
      Return New Types.GH_ObjectWrapper(Nothing)
    End Function

    ''' <summary>
    ''' Automatically resolves the <see cref="DisplayName"/> for relevant change events.
    ''' </summary>
    Private Sub ObjectChangedHandler(ByVal sender As IGH_DocumentObject, ByVal e As GH_ObjectChangedEventArgs)
      Select Case e.Type
        Case GH_ObjectEventType.NickName, GH_ObjectEventType.CloseChain, GH_ObjectEventType.Sources
          ResolveDisplayName()
      End Select
    End Sub

    ''' <summary>
    ''' Flag used to prevent loops.
    ''' </summary>
    Private _resolving As Boolean = False

    ''' <summary>
    ''' Automatically resolves the "display name" when:
    ''' <list type="bullet">
    ''' <item>NickName changes</item>
    ''' <item>Connected sources change</item>
    ''' </list>
    ''' </summary>
    Public Sub ResolveDisplayName()

      ' A relay already resolving returns at once and keeps its current name. This ends cycles of
      ' relays and the up-then-down calls between neighbours.
      If _resolving Then Return Else _resolving = True

      Dim name As String
      If Not String.IsNullOrEmpty(NickName) Then
        name = NickName
      Else
        Dim names As New List(Of String)
        ' Upstream names are refreshed before they are read. Only relay sources contribute, so a
        ' relay fed only by other parameters gets an empty name.
        For Each p As IGH_Param In Sources
          Dim r As GH_Relay = TryCast(p, GH_Relay)
          If r IsNot Nothing Then

            ' We need to trigger the resolving action on the source relay, 
            ' otherwise we can and will get stale data.
            r.ResolveDisplayName()

            Dim dname As String = r.DisplayName
            If Not String.IsNullOrEmpty(dname) Then
              If dname.Contains("|") Then
                ' Composite names are split back into parts so they don't nest.
                Dim bits As String() = dname.Split("|".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                names.AddRange(bits)
              Else
                names.Add(dname)
              End If
            End If
          End If
        Next
        If names.Count = 0 Then
          name = String.Empty
        ElseIf names.Count = 1 Then
          name = names(0)
        Else
          ' Names are sorted, then adjacent duplicates are dropped. Upstream names "b|a" and "a"
          ' give [b, a, a], then [a, a, b], then "a|b".
          names.Sort()
          Dim i As Integer = names.Count - 1
          While i >= 1
            If String.Equals(names(i), names(i - 1), StringComparison.Ordinal) Then
              names.RemoveAt(i)
            End If
            i -= 1
          End While
          name = String.Join("|", names)
        End If
      End If

      ' An unchanged name stops here, which also stops propagation to recipients.
      If String.Equals(DisplayName, name, StringComparison.Ordinal) Then
        _resolving = False
        Return ' We are done.
      End If

      DisplayName = name
      ' Layout is expired because the capsule width depends on the name.
      If Attributes IsNot Nothing Then
        Attributes.ExpireLayout()
        Instances.InvalidateCanvas()
      End If

      ' Downstream relays re-derive their names from the new value.
      For Each p As IGH_Param In Recipients
        Dim r As GH_Relay = TryCast(p, GH_Relay)
        If r IsNot Nothing Then
          r.ResolveDisplayName()
        End If
      Next

      _resolving = False
    End Sub

    ''' <summary>
    ''' Deletes this Relay from the document.
    ''' </summary>
    ''' <returns>List of undo actions necessary to reverse the modifications to the document.</returns>
    Public Function SafeDelete() As List(Of IGH_UndoAction)
      ' The list holds the wiring undo actions first, then the removal.
      Dim actions As New List(Of IGH_UndoAction)

      actions.AddRange(SafeDisconnect())

      Dim doc As GH_Document = OnPingDocument()
      If doc IsNot Nothing Then
        actions.Add(New GH_RemoveObjectAction(Me))
        doc.RemoveObject(Me, False)
      End If

      Return actions
    End Function
    ''' <summary>
    ''' Removes the Relay from the wire network.
    ''' </summary>
    Public Function SafeDisconnect() As List(Of IGH_UndoAction)
      Dim actions As New List(Of IGH_UndoAction)

      For i As Integer = Recipients.Count - 1 To 0 Step -1

        Dim r As IGH_Param = Recipients(i)

        ' Each recipient's wiring is recorded before it is altered.
        actions.Add(New GH_WireAction(r))

        ' The relay's sources take its slot in the recipient's source list, in order, skipping any
        ' already present. Sources [X, Relay, Y] with relay sources [A, X] become [X, A, Y].
        Dim index As Integer = r.Sources.IndexOf(Me)
        If index >= 0 Then

          r.RemoveSource(Me)

          For Each rp As IGH_Param In Sources
            If Not r.Sources.Contains(rp) Then
              r.AddSource(rp, index)
              index += 1
            End If
          Next

          Dim dest As GH_Relay = TryCast(r, GH_Relay)
          If dest IsNot Nothing Then
            ' Data path has changed, resolve display name.
            dest.ResolveDisplayName()
          End If

          r.ExpireSolution(False)

        End If
      Next

      ' The relay's own inputs are recorded, then cleared last.
      actions.Add(New GH_WireAction(Me))
      Me.RemoveAllSources()

      Return actions
    End Function

#Region "UI methods"
    ''' <summary>
    ''' Plain storage: setting this doesn't expire layout; ResolveDisplayName does that.
    ''' </summary>
    Public Property DisplayName() As String
      Get
        Return _DisplayName
      End Get
      Set(value As String)
        _DisplayName = value
      End Set
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return RelayId
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Relay_24x24
      End Get
    End Property
#End Region

    Private _DisplayName As String

#Region "Data payload methods"
    ''' <summary>
    ''' After relinking on load, the name is derived from the restored sources.
    ''' </summary>
    Public Overrides Function RelinkProxySources(ByVal document As GH_Document) As Boolean
      Dim relinked As Boolean = MyBase.RelinkProxySources(document)

      ResolveDisplayName()

      Return relinked
    End Function
    Public Overrides Function AppendMenuItems(ByVal menu As ToolStripDropDown) As Boolean

      Menu_AppendObjectName(menu)
      Menu_AppendEnableItem(menu)

      Return True
    End Function
    ''' <summary>
    ''' An empty override, so the base post-processing step doesn't run for relays.
    ''' </summary>
    Public Overrides Sub PostProcessData()
    End Sub
#End Region

  End Class

End Namespace
