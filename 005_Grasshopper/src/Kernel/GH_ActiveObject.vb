Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports RMA.Numerics

Namespace Grasshopper.Kernel
#Region "Base for all ""components"" that self update based on their inputs."
    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>This represents the abstract base class for all of Hopper's ""components"" that self
    ''' update based on their inputs and derive from GH_DocumentObject.</summary>
    ''' --------------------------------------------------------------------------------------------------------------
    Public MustInherit Class GH_ActiveObject
        Inherits GH_DocumentObject : Implements IGH_ActiveObject
#Region "Members"
        ''' <summary>Provides the current solution phase of this ""active object""</summary>
        Protected m_phase_state As GH_SolutionPhase = GH_SolutionPhase.Blank
        ''' <summary>List of ""Warning"" RuntimeMessages after last solution</summary>
        Protected m_RuntimeWarnings As New List(Of String)
        ''' <summary>List of ""Error"" RuntimeMessages after last solution</summary>
        Protected m_RuntimeErrors As New List(Of String)
        ''' <summary>List of ""Remark"" RuntimeMessages after last solution</summary>
        Protected m_RuntimeRemarks As New List(Of String)
        ''' <summary>List of ""Blank"" RuntimeMessages after last solution</summary>
        Protected m_RuntimeBlanks As New List(Of String)
        ''' <summary>Turn this on if you intend to have a mutable ""nickname"".</summary>
        Private m_mutable_nickname As Boolean = True
        ''' <summary>Represents the underlying "preview" flag.</summary>
        Protected m_Preview As Boolean = True
        ''' <summary>Locked objects take no part in solutions.</summary>
        Private m_locked As Boolean = False
        ''' <summary>Set while this object expires itself and the objects downstream of it.</summary>
        Private m_expiring As Boolean = False
#End Region 'Members
#Region "Dependencies"
        ''' <summary>Returns true if this object depends on the given potential source.</summary>
        ''' <param name="PotentialSource"></param>
        Public MustOverride Function DependsOn(ByVal PotentialSource As IGH_ActiveObject) As Boolean Implements IGH_ActiveObject.DependsOn
#End Region 'Dependencies
#Region "Constructors"
        ''' <summary>Invokes the GH_DocumentObject constructor.</summary>
        ''' <param name="Tag">Input pass through</param>
        Protected Sub New(ByVal Tag As IGH_InstanceDescription)
            MyBase.New(Tag)
        End Sub
        ''' <summary>Invokes the GH_DocumentObject constructor, using only strings to generate
        ''' an instance descriptor (<see cref="GH_InstanceDescription" />).</summary>
        ''' <param name="sName">Name of the new component instance.</param>
        ''' <param name="sAbbreviation">Nickname of the new component instance.</param>
        ''' <param name="sDescription">Description of the new component instance.</param>
        ''' <param name="sCategory">Category of the new component instance.</param>
        ''' <param name="sSubCategory">SubCategory of the new component instance.</param>
        Protected Sub New(ByVal sName As String, ByVal sAbbreviation As String, ByVal sDescription As String, ByVal sCategory As String, ByVal sSubCategory As String)
            ' The string form builds an GH_InstanceDescription and passes it to the descriptor
            ' constructor.
            Me.New(New GH_InstanceDescription(sName, sAbbreviation, sDescription, sCategory, sSubCategory))
        End Sub
#End Region 'Constructors
#Region "Document Management Overrides"
        ''' <summary>This code should not be changed.  Clears all data, down stream objects, and
        ''' then calls the base ExpireSolution method.</summary>
        ''' <param name="bRecompute"></param>
        Public Overrides Sub ExpireSolution(ByVal bRecompute As Boolean)
            ' A wire that closes a loop leads the expiry back here: an object already being
            ' expired is not expired again.
            If m_expiring Then Exit Sub
            m_expiring = True
            ' ClearData runs first so messages and phase are reset to Blank before downstream
            ' objects and the base class see the expiry.
            Try
                Me.ClearData()
                Me.ExpireDownStreamObjects()
            Finally
                m_expiring = False
            End Try

            ' The base call comes last, after this object and its dependents are already cleared.
            MyBase.ExpireSolution(bRecompute)
        End Sub
        ''' <summary>Invoke this method to merely expire down stream objects.</summary>
        Protected Overridable Sub ExpireDownStreamObjects()
        End Sub
#End Region 'Document Management Overrides
#Region "Solution Management"
        ''' <summary>Gets or sets the object's current solution phase.
        ''' This should only be touched by the base class</summary>
        Public Overridable Property Phase() As GH_SolutionPhase Implements IGH_ActiveObject.Phase
            Get
                Return Me.m_phase_state
            End Get
            Set(ByVal Value As GH_SolutionPhase)
                Me.m_phase_state = Value
            End Set
        End Property
        ''' <summary>Clear any data and set the solution phase to be SolutionPhase.Blank.</summary>
        Public Overridable Sub ClearData() Implements IGH_ActiveObject.ClearData
            Me.ClearRuntimeMessages()
            ' Messages are cleared before the phase is reset, leaving both in their empty state
            ' together.
            Me.Phase = GH_SolutionPhase.Blank
        End Sub
        ''' <summary>Invoke this method to collect the data at the inputs.  This method should 
        ''' also set the solution phase of this object to GH_SolutionPhase.Collected</summary>
        Public Overridable Sub CollectData() Implements IGH_ActiveObject.CollectData
            ' Overrides that collect inputs should still leave the phase at Collected.
            Me.Phase = GH_SolutionPhase.Collected
        End Sub
        ''' <summary>Invoke this method to actually solve this 
        ''' code and compute output based on input data.  This method should also set
        ''' the solution phase of this object to GH_SolutionPhase.Computed</summary>
        Public Overridable Sub ComputeData() Implements IGH_ActiveObject.ComputeData
            ' Overrides that compute outputs should still leave the phase at Computed.
            Me.Phase = GH_SolutionPhase.Computed
        End Sub
        ''' <summary>This method is invoked when data is pasted into a document.
        ''' The data is stored in a GH_GuidTable object as pairs of UUIDs.  These
        ''' pairs represent old and new UUIDs.  Your task is to go through your
        ''' "past tense" data and convert old UUIDs to new ones based on this table.
        ''' This method is invoked just before CollectData() and ComputeData().</summary>
        ''' <param name="iList"></param>
        Public Overridable Sub RegisterRemoteIDs(ByVal id_list As GH_GuidTable) Implements IGH_ActiveObject.RegisterRemoteIDs
            ' do nothing in base implementation.
        End Sub
#End Region 'Solution Management
#Region "Runtime Message Implementation"
        Private m_expirationTriggers As HashSet(Of Guid)
        ''' <summary>
        ''' Records that an object expired this one while a solution ran. Returns True the first
        ''' time an object is recorded, until the runtime messages are cleared.
        ''' </summary>
        Friend Function AddRuntimeExpirationTrigger(ByVal trigger As IGH_DocumentObject) As Boolean
            If trigger Is Nothing Then Return False
            If m_expirationTriggers Is Nothing Then m_expirationTriggers = New HashSet(Of Guid)
            Return m_expirationTriggers.Add(trigger.InstanceGuid)
        End Function
        ''' <summary>Clears all references to runtime messages.</summary>
        Public Overridable Sub ClearRuntimeMessages() Implements IGH_ActiveObject.ClearRuntimeMessages
            m_RuntimeWarnings.Clear()
            m_RuntimeErrors.Clear()
            m_RuntimeRemarks.Clear()
            m_RuntimeBlanks.Clear()
            m_expirationTriggers = Nothing
        End Sub
        ''' <summary>Adds a new runtime message of a specified type.</summary>
        ''' <param name="Type"></param>
        ''' <param name="Message"></param>
        Public Overridable Sub AddRuntimeMessage(ByVal Type As GH_RuntimeMessageLevel, ByVal Message As String) Implements IGH_ActiveObject.AddRuntimeMessage
            ' Null or empty messages are dropped before classification, so they never change
            ' RuntimeMessageLevel or reach the log.
            If Message Is Nothing Then Exit Sub
            If Message.Length = 0 Then Exit Sub

            Select Case Type
                Case GH_RuntimeMessageLevel.Blank
                    Me.m_RuntimeBlanks.Add(Message)
                Case GH_RuntimeMessageLevel.Remark
                    Me.m_RuntimeRemarks.Add(Message)
                Case GH_RuntimeMessageLevel.Warning
                    Me.m_RuntimeWarnings.Add(Message)
                Case GH_RuntimeMessageLevel.Error
                    Me.m_RuntimeErrors.Add(Message)

                    'Note!  It seems weird to do this here but it makes sense in the general case.  Users
                    'generally think of components when they get errors and of the NoteBook when they get
                    'only warnings.
                    GH_LogServer.AddMessage(Message, GH_RuntimeMessageType.Error, Nothing)
            End Select
        End Sub
        ''' <summary>Provides read only access to the complete set of runtime messages.</summary>
        ''' <summary>The messages of the given level raised during the last solution.</summary>
        Public Function RuntimeMessages(ByVal level As GH_RuntimeMessageLevel) As IList(Of String) Implements IGH_ActiveObject.RuntimeMessages
            Select Case level
                Case GH_RuntimeMessageLevel.Error
                    Return m_RuntimeErrors.AsReadOnly()
                Case GH_RuntimeMessageLevel.Warning
                    Return m_RuntimeWarnings.AsReadOnly()
                Case GH_RuntimeMessageLevel.Remark
                    Return m_RuntimeRemarks.AsReadOnly()
                Case GH_RuntimeMessageLevel.Blank
                    Return m_RuntimeBlanks.AsReadOnly()
                Case Else
                    Return New List(Of String)().AsReadOnly()
            End Select
        End Function
        ''' <summary>Whether this object works with the given version of the program; the base says it does.</summary>
        Public Overridable Function SDKCompliancy(ByVal exeVersion As Integer, ByVal exeServiceRelease As Integer) As Boolean Implements IGH_ActiveObject.SDKCompliancy
            Return True
        End Function
        Public Overridable ReadOnly Property RuntimeErrors() As System.Collections.Generic.List(Of String)
            Get
                ' Returns the stored list itself, so callers see later additions and clears.
                Return Me.m_RuntimeErrors
            End Get
        End Property
        ''' <summary>Provides read only access to the complete set of runtime messages.</summary>
        Public Overridable ReadOnly Property RuntimeWarnings() As System.Collections.Generic.List(Of String)
            Get
                ' Returns the stored list itself, so callers see later additions and clears.
                Return Me.m_RuntimeWarnings
            End Get
        End Property

        ''' <summary>Gets the current runtime message level of this object.</summary>
        Public Overridable ReadOnly Property RuntimeMessageLevel() As GH_RuntimeMessageLevel Implements IGH_ActiveObject.RuntimeMessageLevel
            Get
                ' Errors outrank warnings: one error reports Error however many warnings exist,
                ' and both lists empty reports Blank.
                If Me.m_RuntimeErrors.Count > 0 Then Return GH_RuntimeMessageLevel.Error
                If Me.m_RuntimeWarnings.Count > 0 Then Return GH_RuntimeMessageLevel.Warning
                Return GH_RuntimeMessageLevel.Blank
            End Get
        End Property

        Public Property MutableNickName() As Boolean Implements IGH_ActiveObject.MutableNickName
            Get
                Return m_mutable_nickname
            End Get
            Set(ByVal value As Boolean)
                m_mutable_nickname = value
            End Set
        End Property

        Public Overridable ReadOnly Property IconCapableUI() As Boolean
            Get
                Return True
            End Get
        End Property

#End Region 'Runtime Message Implementation
#Region "Instance Menu Creation"

        Public Overridable ReadOnly Property IsBakeCapable() As Boolean
            Get
                ' False by default; the menu asks objects that bake through IGH_BakeAwareObject there.
                Return False
            End Get
        End Property

        ''' <summary>Creates a new menu for this "active" object.</summary>
        ''' <param name="iMenu"></param>
        Public Overrides Function AppendMenuItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown) As Boolean
            Dim bUseIcon As Boolean = Me.IconCapableUI
            ' Objects that are not top-level never get the icon header, even when IconCapableUI is
            ' True.
            If Me.Attributes.IsTopLevel = False Then bUseIcon = False

            If bUseIcon = True Then
                Me.Menu_AppendObjectNameEx(iMenu)
            Else
                Me.Menu_AppendObjectName(iMenu)
            End If

            ' The preview toggle is offered only to top-level objects that report preview
            ' capability. Objects that preview or bake through IGH_PreviewObject or
            ' IGH_BakeAwareObject answer there.
            If PreviewCapable(Me) AndAlso Me.Attributes.IsTopLevel = True Then Me.Menu_AppendPreviewItem(iMenu)
            If BakeCapable(Me) Then Me.Menu_AppendBakeItem(iMenu)

            ' Separators divide the menu into name and actions, messages, derived items, and help.
            GH_DocumentObject.Menu_AppendSeparator(iMenu)
            Me.Menu_AppendWarningsAndErrors(iMenu)
            GH_DocumentObject.Menu_AppendSeparator(iMenu)
            Me.Menu_AppendDerivedItems(iMenu)
            Me.AppendAdditionalMenuItems(iMenu)
            GH_DocumentObject.Menu_AppendSeparator(iMenu)
            Me.Menu_AppendObjectHelp(iMenu)
        End Function
        ''' <summary>Invoke this method to insert custom items into the instance creation 
        ''' menu of this "active" object.</summary>
        ''' <param name="iMenu"></param>
        Public Overridable Sub Menu_AppendDerivedItems(ByVal iMenu As ToolStripDropDown)
        End Sub
        ''' <summary>Invoke this method to insert the Warnings and Errors items 
        ''' into the instance creation menu of this "active" object.</summary>
        ''' <param name="iMenu"></param>
        Protected Sub Menu_AppendWarningsAndErrors(ByVal iMenu As ToolStripDropDown)
            ' Blank here means both lists are empty, so a single placeholder item stands in for
            ' the submenus.
            If RuntimeMessageLevel = GH_RuntimeMessageLevel.Blank Then
                GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "No Runtime messages", Nothing, My.Resources.NoRuntimeMessage, Nothing, True, False)
            Else
                If (Me.m_RuntimeWarnings.Count > 0) Then
                    Dim ia As ToolStripMenuItem = GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Runtime warnings", Nothing, My.Resources.Warning_16x16, Nothing, True, False)
                    ' Shows at most the first 40 messages (indices 0 to 39), numbered from 1; with
                    ' 55 warnings the submenu lists "1." to "40.".
                    For i As Integer = 0 To System.Math.Min(Me.m_RuntimeWarnings.Count - 1, 39)
                        GH_DocumentObject.Menu_AppendGenericMenuItem(ia.DropDown, String.Format("{0}. {1}", i + 1, Me.m_RuntimeWarnings(i)), Nothing, My.Resources.Warning_16x16, Nothing, True, False)
                    Next
                    ' A trailing ellipsis item is added whenever the count is 40 or more, so the
                    ' list reads as truncated.
                    If (Me.m_RuntimeWarnings.Count >= 40) Then
                        GH_DocumentObject.Menu_AppendGenericMenuItem(ia.DropDown, "……", Nothing, My.Resources.Warning_16x16, Nothing, True, False)
                    End If
                End If

                If (Me.m_RuntimeErrors.Count > 0) Then
                    Dim ic As ToolStripMenuItem = GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Runtime errors", Nothing, My.Resources.Error_16x16, Nothing, True, False)
                    ' Same 40-item cap as the warnings list; with 3 errors the loop runs for
                    ' indices 0 to 2.
                    For i As Integer = 0 To System.Math.Min(Me.m_RuntimeErrors.Count - 1, 39)
                        GH_DocumentObject.Menu_AppendGenericMenuItem(ic.DropDown, String.Format("{0}. {1}", i + 1, Me.m_RuntimeErrors(i)), Nothing, My.Resources.Error_16x16, Nothing, True, False)
                    Next
                    ' The ellipsis rule matches the warnings list: it is added at 40 or more
                    ' errors.
                    If (Me.m_RuntimeErrors.Count >= 40) Then
                        GH_DocumentObject.Menu_AppendGenericMenuItem(ic.DropDown, "……", Nothing, My.Resources.Error_16x16, Nothing, True, False)
                    End If
                End If
            End If
        End Sub
        ''' <summary>Inserts the runtime warnings and errors items.</summary>
        Protected Sub Menu_AppendRuntimeMessages(ByVal iMenu As ToolStripDropDown)
            Menu_AppendWarningsAndErrors(iMenu)
        End Sub
        ''' <summary>Inserts the "Enabled" item, which toggles the Locked state.</summary>
        Protected Sub Menu_AppendEnableItem(ByVal iMenu As ToolStripDropDown)
            GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Enabled", AddressOf Menu_EnableItemClicked, Nothing, Nothing, True, Not Me.Locked)
        End Sub
        Private Sub Menu_EnableItemClicked(ByVal sender As Object, ByVal e As EventArgs)
            Me.RecordUndoEvent(If(Me.Locked, "Enable", "Disable"), New Undo.Actions.GH_LockedAction(Me))
            Me.Locked = Not Me.Locked
            Me.ExpireSolution(True)
        End Sub
        ''' <summary>Invoke this method to insert the "PreviewGeometry" item 
        ''' into the instance creation menu of this "active" object.</summary>
        ''' <param name="iMenu"></param>
        Protected Sub Menu_AppendPreviewItem(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Preview", AddressOf Menu_PreviewItemCheckChanged, Nothing, Nothing, True, PreviewShown(Me))
        End Sub
        Private Sub Menu_PreviewItemCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' Flips the stored flag (Hidden for preview objects); the menu item's checked state was
            ' taken from it when the menu was built.
            Dim preview As IGH_PreviewObject = TryCast(Me, IGH_PreviewObject)
            If preview Is Nothing Then
                Me.PreviewGeometry = (Not Me.PreviewGeometry)
            Else
                preview.Hidden = Not preview.Hidden
            End If
            ' Only the preview is expired (False), so toggling preview does not request a
            ' recompute.
            Me.ExpirePreview(False)

            ' Viewports are regenerated so the changed preview flag shows at once.
            Grasshopper.Instances.RegenAll()
        End Sub
        ''' <summary>Invoke this method to insert the "BakeGeometry" item 
        ''' into the instance creation menu of this "active" object.</summary>
        ''' <param name="iMenu"></param>
        Protected Sub Menu_AppendBakeItem(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Bake…", AddressOf Menu_BakeItemClick, My.Resources.Solution_Bake, Nothing, True, False)
        End Sub
        Private Sub Menu_BakeItemClick(ByVal sender As Object, ByVal e As EventArgs)
            Dim attribEditor As New Grasshopper.GUI.GH_RhAttributesEditor()
            ' Defaults are loaded before the dialog opens so the user edits from them rather than
            ' from empty attributes.
            attribEditor.SetDefaultAttributes()

            Grasshopper.GUI.GH_WindowsFormUtil.CenterFormOnCursor(attribEditor, True)
            Dim rc As System.Windows.Forms.DialogResult = attribEditor.ShowDialog
            ' Baking happens only when the dialog returns OK; any other result leaves the document
            ' untouched.
            If (rc = System.Windows.Forms.DialogResult.OK) Then
                ' The target is whichever document is active when the dialog closes.
                Dim doc As Rhino.RhinoDoc = Rhino.RhinoDoc.ActiveDoc
                Dim bake As IGH_BakeAwareObject = TryCast(Me, IGH_BakeAwareObject)
                If bake Is Nothing Then
                    Me.BakeGeometry(doc, attribEditor.GetAttributes, New List(Of Guid))
                Else
                    bake.BakeGeometry(doc, attribEditor.GetAttributes, New List(Of Guid))
                End If
                ' Regenerates the document so the baked objects appear.
                doc.Views.Redraw()
            End If
            attribEditor.Dispose()
        End Sub
        ''' <summary>Whether obj previews, answered through IGH_PreviewObject where obj previews there.</summary>
        Friend Shared Function PreviewCapable(ByVal obj As IGH_ActiveObject) As Boolean
            Dim preview As IGH_PreviewObject = TryCast(obj, IGH_PreviewObject)
            Return If(preview Is Nothing, obj.IsPreviewCapable, preview.IsPreviewCapable)
        End Function
        ''' <summary>Whether obj's preview is on: not Hidden where obj previews through IGH_PreviewObject.</summary>
        Friend Shared Function PreviewShown(ByVal obj As IGH_ActiveObject) As Boolean
            Dim preview As IGH_PreviewObject = TryCast(obj, IGH_PreviewObject)
            Return If(preview Is Nothing, obj.PreviewGeometry, Not preview.Hidden)
        End Function
        ''' <summary>Whether obj bakes, answered through IGH_BakeAwareObject where obj bakes there.</summary>
        Friend Shared Function BakeCapable(ByVal obj As GH_ActiveObject) As Boolean
            Dim bake As IGH_BakeAwareObject = TryCast(obj, IGH_BakeAwareObject)
            Return If(bake Is Nothing, obj.IsBakeCapable, bake.IsBakeCapable)
        End Function
#End Region 'Instance menu creation
#Region "Preview Item Implementation"
        ''' <summary>Returns true if this object is capable of generating geometry 
        ''' for preview inside the viewport</summary>
        Public Overridable ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_ActiveObject.IsPreviewCapable
            Get
                ' False by default; the menu asks objects that preview through IGH_PreviewObject
                ' there.
                Return False
            End Get
        End Property
        ''' <summary>Gets or sets whether or not this object wants to draw geometry</summary>
        Public Overridable Property PreviewGeometry() As Boolean Implements IGH_ActiveObject.PreviewGeometry
            Get
                Return Me.m_Preview
            End Get
            Set(ByVal Value As Boolean)
                Me.m_Preview = Value
            End Set
        End Property
#End Region 'Preview Item Implementation
#Region "Geometry baking"
        ''' <summary>Invoke this function to bake geometry to a certain document 
        ''' with specific attributes.  Note: This function should accept null values 
        ''' for attributes since they are optional.</summary>
        ''' <param name="iDoc"></param>
        ''' <param name="obj_att"></param>
        Public Overridable Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid))
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        ''' <summary>Bakes with the given attributes, or with the document defaults when att is Nothing.
        ''' Ids of baked objects are added to obj_ids. The base implementation bakes nothing.</summary>
        Public Overridable Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid))
            ' do nothing in base implementation.
        End Sub
        ''' <summary>This is really a convenience function.  It essentially sets up a new instance 
        ''' of default values for rhino objects for facilitating baking of objects.</summary>
        Public Shared Function BakeGeometryDefaultAttributes() As Rhino.DocObjects.ObjectAttributes
            ' Requires an active document; new objects go on its current layer.
            Return Instances.ActiveRhinoDoc.CreateDefaultAttributes()
        End Function
#End Region 'Geometry Baking
#Region "Locking"
        ''' <summary>Gets or sets whether this object is locked (disabled). Locked objects are skipped by solutions.</summary>
        Public Overridable Property Locked() As Boolean Implements IGH_ActiveObject.Locked
            Get
                Return m_locked
            End Get
            Set(ByVal value As Boolean)
                m_locked = value
            End Set
        End Property
#End Region 'Locking
#Region "IO implementation"
        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' The base result is what is returned; the two flag writes below do not change it.
            Dim rc As Boolean = MyBase.Write(writer)
            ' The keys "Preview" and "Mutable" must match those checked in Read.
            writer.SetBoolean("Preview", Me.PreviewGeometry)
            writer.SetBoolean("Mutable", Me.MutableNickName)
            If Me.Locked Then writer.SetBoolean("Enabled", False)

            Return rc
        End Function
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Base data is read first, then the flags; the base result is returned unchanged.
            Dim rc As Boolean = MyBase.Read(reader)
            ' A missing "Preview" entry falls back to True, the same as the field's initial value.
            If (reader.ItemExists("Preview")) Then
                Me.PreviewGeometry = reader.GetBoolean("Preview")
            Else
                Me.PreviewGeometry = True
            End If
            ' A missing "Mutable" entry falls back to True, the same as the field's initial value.
            If (reader.ItemExists("Mutable")) Then
                Me.MutableNickName = reader.GetBoolean("Mutable")
            Else
                Me.MutableNickName = True
            End If
            Me.Locked = reader.ItemExists("Enabled") AndAlso Not reader.GetBoolean("Enabled")
            Return rc
        End Function

#End Region 'I/O implementation
    End Class
#End Region ' Base for all ""Active Object"s that self update based on their inputs. ""
End Namespace
