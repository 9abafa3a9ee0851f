' Base class for anything placed on a document canvas: it holds lazily made attributes, raises the
' events through which an object reaches its document, and supplies menu-building helpers, icons,
' undo and autosave hooks, and archive reading and writing. Each event raiser checks the object's
' attributes first; when they are nested inside another object's attributes, the call is passed to
' the object owning the top-level attributes, so only top-level objects raise events to the
' document. OnPingDocument is how an object finds its document, and TriggerAutoSave and
' RecordUndoEvent depend on its answer. Write and Read form a pair (icon mode plus an "Attributes"
' chunk), and Duplicate copies an object by running that pair through a binary archive.
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Plugin

Namespace Grasshopper.Kernel

    ''' <summary>
    ''' Derived types must supply CreateAttributes and ComponentGuid; every other member has a
    ''' working default that they may override.
    ''' </summary>
    Public MustInherit Class GH_DocumentObject
        Inherits GH_InstanceDescription
        Implements IGH_DocumentObject

#Region "members"
        ''' <summary>
        ''' Visual Basic names are case-insensitive, so m_Attributes below is this same field. It is
        ''' filled by the Attributes setter or by a CreateAttributes implementation.
        ''' </summary>
        Protected m_attributes As IGH_Attributes
        Public Overridable Property Attributes() As IGH_Attributes Implements IGH_DocumentObject.Attributes
            Get
                ' Attributes are created on first read. If CreateAttributes leaves the field
                ' empty, Nothing is returned, and the event raisers below treat that case like a
                ' top-level object.
                If m_Attributes Is Nothing Then CreateAttributes()
                Return m_Attributes
            End Get
            Set(ByVal value As IGH_Attributes)
                ' Setting Nothing here makes the next read call CreateAttributes again.
                m_Attributes = value
            End Set
        End Property

        ''' <summary>
        ''' Implementations are expected to assign m_attributes. Duplicate calls this on a fresh
        ''' instance before reading archived state into it.
        ''' </summary>
        Public MustOverride Sub CreateAttributes() Implements IGH_DocumentObject.CreateAttributes

#Region "events"
        ''' <summary>
        ''' Occurs when the type of this Object is changed
        ''' </summary>
        ''' <remarks></remarks> 
        Public Event ObjectChanged As IGH_DocumentObject.ObjectChangedEventHandler Implements IGH_DocumentObject.ObjectChanged
        ''' <summary>
        ''' The four convenience overloads wrap their arguments in a GH_ObjectChangedEventArgs for
        ''' this object and pass it to the overload that takes the args.
        ''' </summary>
        Public Sub OnObjectChanged(ByVal eventType As GH_ObjectEventType) Implements IGH_DocumentObject.OnObjectChanged
            OnObjectChanged(New GH_ObjectChangedEventArgs(Me, eventType))
        End Sub
        Public Sub OnObjectChanged(ByVal customEvent As String) Implements IGH_DocumentObject.OnObjectChanged
            OnObjectChanged(New GH_ObjectChangedEventArgs(Me, customEvent))
        End Sub
        Public Sub OnObjectChanged(ByVal eventType As GH_ObjectEventType, ByVal tag As Object) Implements IGH_DocumentObject.OnObjectChanged
            OnObjectChanged(New GH_ObjectChangedEventArgs(Me, eventType, tag))
        End Sub
        Public Sub OnObjectChanged(ByVal customEvent As String, ByVal tag As Object) Implements IGH_DocumentObject.OnObjectChanged
            OnObjectChanged(New GH_ObjectChangedEventArgs(Me, customEvent, tag))
        End Sub
        ''' <summary>
        ''' Unlike the other raisers, this one does not route to the top-level object; every object
        ''' raises ObjectChanged itself.
        ''' </summary>
        Public Sub OnObjectChanged(ByVal e As GH_ObjectChangedEventArgs) Implements IGH_DocumentObject.OnObjectChanged
            RaiseEvent ObjectChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Occurs when the Attributes of this Object are changed
        ''' </summary>
        ''' <remarks></remarks> 
        Public Event AttributesChanged As IGH_DocumentObject.AttributesChangedEventHandler Implements IGH_DocumentObject.AttributesChanged
        ''' <summary>
        ''' Reading Attributes here may create them. Example: for an object whose attributes sit
        ''' inside another object's attributes, IsTopLevel is False, so the top-level object's
        ''' OnAttributesChanged runs and raises the event with that object as sender, not this one.
        ''' </summary>
        Public Sub OnAttributesChanged() Implements IGH_DocumentObject.OnAttributesChanged
            Dim att As IGH_Attributes = Me.Attributes
            If att Is Nothing Then
                ' No attributes counts as top-level, so the event is raised here with empty args.
                RaiseEvent AttributesChanged(Me, New GH_AttributesChangedEventArgs())
            ElseIf att.IsTopLevel Then
                RaiseEvent AttributesChanged(Me, New GH_AttributesChangedEventArgs())
            Else
                att.GetTopLevel.DocObject.OnAttributesChanged()
            End If
        End Sub

        ''' <summary>
        ''' Occurs when this object marks the solution data as out of date
        ''' </summary>
        ''' <remarks></remarks> 
        Public Event SolutionExpired As IGH_DocumentObject.SolutionExpiredEventHandler Implements IGH_DocumentObject.SolutionExpired
        ''' <summary>
        ''' Same routing as OnAttributesChanged; bRecompute travels up the chain unchanged to the
        ''' object that finally raises SolutionExpired.
        ''' </summary>
        Public Sub OnSolutionExpired(ByVal bRecompute As Boolean) Implements IGH_DocumentObject.OnSolutionExpired
            Dim att As IGH_Attributes = Me.Attributes
            If att Is Nothing Then
                RaiseEvent SolutionExpired(Me, New GH_SolutionExpiredEventArgs(bRecompute))
            ElseIf att.IsTopLevel Then
                RaiseEvent SolutionExpired(Me, New GH_SolutionExpiredEventArgs(bRecompute))
            Else
                att.GetTopLevel.DocObject.OnSolutionExpired(bRecompute)
            End If
        End Sub

        ''' <summary>
        ''' The default only raises the event. Overrides that add their own expiry work can call
        ''' this base to still notify the document.
        ''' </summary>
        Public Overridable Sub ExpireSolution(ByVal bRecompute As Boolean) Implements IGH_DocumentObject.ExpireSolution
            Me.OnSolutionExpired(bRecompute)
        End Sub


        ''' <summary>
        ''' Occurs when this object marks the non-preview displays as out of date
        ''' </summary>
        ''' <remarks></remarks> 
        Public Event DisplayExpired As IGH_DocumentObject.DisplayExpiredEventHandler Implements IGH_DocumentObject.DisplayExpired
        ''' <summary>
        ''' Routed to the top-level object like the other raisers; bRedraw is passed through
        ''' unchanged.
        ''' </summary>
        Public Sub OnDisplayExpired(ByVal bRedraw As Boolean) Implements IGH_DocumentObject.OnDisplayExpired
            Dim att As IGH_Attributes = Me.Attributes
            If att Is Nothing Then
                RaiseEvent DisplayExpired(Me, New GH_DisplayExpiredEventArgs(bRedraw))
            ElseIf att.IsTopLevel Then
                RaiseEvent DisplayExpired(Me, New GH_DisplayExpiredEventArgs(bRedraw))
            Else
                att.GetTopLevel.DocObject.OnDisplayExpired(bRedraw)
            End If
        End Sub

        ''' <summary>
        ''' Occurs when this object's preview display Is out of date
        ''' </summary> 
        Public Event PreviewExpired As IGH_DocumentObject.PreviewExpiredEventHandler Implements IGH_DocumentObject.PreviewExpired
        ''' <summary>
        ''' Preview expiry follows the same route; only the top-level object raises PreviewExpired.
        ''' </summary>
        Public Sub OnPreviewExpired(ByVal bRedraw As Boolean) Implements IGH_DocumentObject.OnPreviewExpired
            Dim att As IGH_Attributes = Me.Attributes
            If att Is Nothing Then
                RaiseEvent PreviewExpired(Me, New GH_PreviewExpiredEventArgs(bRedraw))
            ElseIf att.IsTopLevel Then
                RaiseEvent PreviewExpired(Me, New GH_PreviewExpiredEventArgs(bRedraw))
            Else
                att.GetTopLevel.DocObject.OnPreviewExpired(bRedraw)
            End If
        End Sub
        ''' <summary>
        ''' Default preview expiry is the event alone; overrides can do more before or after calling
        ''' this base.
        ''' </summary>
        Public Overridable Sub ExpirePreview(ByVal bRedraw As Boolean) Implements IGH_DocumentObject.ExpirePreview
            Me.OnPreviewExpired(bRedraw)
        End Sub

        Public Event PingDocument As IGH_DocumentObject.PingDocumentEventHandler Implements IGH_DocumentObject.PingDocument
        ''' <summary>
        ''' Handlers answer by filling in the Document of the args they receive; whatever the args
        ''' hold after RaiseEvent is returned. With no handler attached, nothing fills it in, and
        ''' the callers below treat a Nothing result as no document.
        ''' </summary>
        Public Function OnPingDocument() As GH_Document Implements IGH_DocumentObject.OnPingDocument
            Dim att As IGH_Attributes = Me.Attributes
            Dim arg As GH_PingDocumentEventArgs
            If att Is Nothing Then
                arg = New GH_PingDocumentEventArgs()
                RaiseEvent PingDocument(Me, arg)
                Return arg.Document
            ElseIf att.IsTopLevel Then
                arg = New GH_PingDocumentEventArgs()
                RaiseEvent PingDocument(Me, arg)
                Return arg.Document
            Else
                ' A nested object has no document link of its own, so it asks the object owning
                ' its top-level attributes.
                Return att.GetTopLevel.DocObject.OnPingDocument()
            End If
        End Function
#End Region

        ''' <summary>
        ''' If overridden, you can ensure a particular object does not appear in the UI
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property ExposeInUI() As Boolean
            Get
                ' Visible by default; derived types return False to keep an object type out of the
                ' UI.
                Return True
            End Get
        End Property

#Region "GH_DesignObject Menu Interface"
        ''' <summary>
        ''' Every constructor ends here, handing the description to the base class.
        ''' </summary>
        Protected Sub New(ByVal Tag As IGH_InstanceDescription)
            MyBase.New(Tag)
        End Sub
        ''' <summary>
        ''' Builds an instance description without a subcategory and chains to the constructor that
        ''' takes a description.
        ''' </summary>
        Protected Sub New(ByVal sName As String, ByVal sAbbreviation As String, ByVal sDescription As String, ByVal sCategory As String)
            Me.New(New GH_InstanceDescription(sName, sAbbreviation, sDescription, sCategory))
        End Sub
        ''' <summary>
        ''' Same as the four-argument constructor, with a subcategory added to the description.
        ''' </summary>
        Protected Sub New(ByVal sName As String, ByVal sAbbreviation As String, ByVal sDescription As String, ByVal sCategory As String, ByVal sSubCategory As String)
            Me.New(New GH_InstanceDescription(sName, sAbbreviation, sDescription, sCategory, sSubCategory))
        End Sub

        ''' <summary>
        ''' The default adds nothing to the menu and returns False; derived types override it to
        ''' build their own object menu.
        ''' </summary>
        Public Overridable Function AppendMenuItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown) As Boolean _
            Implements IGH_DocumentObject.AppendMenuItems

            Return False
        End Function

        ''' <summary>
        ''' Derived types add their own items to the object menu here.
        ''' </summary>
        Public Overridable Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
        End Sub

        ''' <summary>
        ''' Refuses to add a separator to an empty menu or directly after another separator, so
        ''' callers can call it freely without producing a leading or doubled separator. Example: a
        ''' menu holding [Item, Separator] returns Nothing; a menu holding [Item] gets a new
        ''' separator, which is returned.
        ''' </summary>
        Public Shared Function Menu_AppendSeparator(ByVal iMenu As System.Windows.Forms.ToolStrip) As System.Windows.Forms.ToolStripSeparator

            'return null if we already have a separator at the bottom of the menu
            If iMenu.Items.Count = 0 Then Return Nothing
            Dim oItem As System.Windows.Forms.ToolStripItem = iMenu.Items.Item(iMenu.Items.Count - 1)
            If TypeOf (oItem) Is System.Windows.Forms.ToolStripSeparator Then Return Nothing

            'Otherwise, add the separator here...
            Dim oSeparatorItem As New System.Windows.Forms.ToolStripSeparator

            iMenu.Items.Add(oSeparatorItem)

            Return oSeparatorItem
        End Function
        ''' <summary>
        ''' Unlike Menu_AppendItem, this always adds to iMenu and also sets the Tag. When a click
        ''' handler is given, it goes through the ToolStripMenuItem constructor instead of
        ''' AddHandler.
        ''' </summary>
        Public Shared Function Menu_AppendGenericMenuItem(ByVal iMenu As System.Windows.Forms.ToolStrip, ByVal iText As String, Optional ByVal iOnClick As EventHandler = Nothing, Optional ByVal iImage As System.Drawing.Image = Nothing, Optional ByVal iTag As Object = Nothing, Optional ByVal iEnabled As Boolean = True, Optional ByVal iChecked As Boolean = False) As System.Windows.Forms.ToolStripMenuItem


            'Create a standard plain menu item
            Dim oAddAttributesMenuItem As System.Windows.Forms.ToolStripMenuItem

            'Add the menu item to the menu right click drop down
            If iOnClick Is Nothing Then
                oAddAttributesMenuItem = New System.Windows.Forms.ToolStripMenuItem(iText, iImage)
            Else
                oAddAttributesMenuItem = New System.Windows.Forms.ToolStripMenuItem(iText, iImage, iOnClick)
            End If

            oAddAttributesMenuItem.Tag = iTag
            oAddAttributesMenuItem.Enabled = iEnabled
            oAddAttributesMenuItem.Checked = iChecked
            ' ImageScaling None draws the image at its own pixel size rather than scaling it to
            ' the menu's image size.
            If Not iImage Is Nothing Then oAddAttributesMenuItem.ImageScaling = ToolStripItemImageScaling.None
            iMenu.Items.Add(oAddAttributesMenuItem)

            Return oAddAttributesMenuItem
        End Function
        ''' <summary>Appends a menu item with a text, an optional click handler and icon, enabled and checked states.</summary>
        Public Shared Function Menu_AppendItem(ByVal menu As System.Windows.Forms.ToolStrip, ByVal text As String) As System.Windows.Forms.ToolStripMenuItem
            ' All short overloads funnel into the six-argument overload, with no icon, enabled
            ' True and checked False unless given.
            Return Menu_AppendItem(menu, text, Nothing, Nothing, True, False)
        End Function
        Public Shared Function Menu_AppendItem(ByVal menu As System.Windows.Forms.ToolStrip, ByVal text As String, ByVal click As EventHandler) As System.Windows.Forms.ToolStripMenuItem
            Return Menu_AppendItem(menu, text, click, Nothing, True, False)
        End Function
        Public Shared Function Menu_AppendItem(ByVal menu As System.Windows.Forms.ToolStrip, ByVal text As String, ByVal click As EventHandler, ByVal enabled As Boolean) As System.Windows.Forms.ToolStripMenuItem
            Return Menu_AppendItem(menu, text, click, Nothing, enabled, False)
        End Function
        Public Shared Function Menu_AppendItem(ByVal menu As System.Windows.Forms.ToolStrip, ByVal text As String, ByVal click As EventHandler, ByVal enabled As Boolean, ByVal checked As Boolean) As System.Windows.Forms.ToolStripMenuItem
            Return Menu_AppendItem(menu, text, click, Nothing, enabled, checked)
        End Function
        Public Shared Function Menu_AppendItem(ByVal menu As System.Windows.Forms.ToolStrip, ByVal text As String, ByVal click As EventHandler, ByVal icon As Image) As System.Windows.Forms.ToolStripMenuItem
            Return Menu_AppendItem(menu, text, click, icon, True, False)
        End Function
        ''' <summary>
        ''' menu may be Nothing: the item is then built and returned but not added, so a caller can
        ''' place it elsewhere, such as in a submenu.
        ''' </summary>
        Public Shared Function Menu_AppendItem(ByVal menu As System.Windows.Forms.ToolStrip, ByVal text As String, ByVal click As EventHandler, ByVal icon As Image, ByVal enabled As Boolean, ByVal checked As Boolean) As System.Windows.Forms.ToolStripMenuItem
            Dim item As New System.Windows.Forms.ToolStripMenuItem(text, icon)
            ' The click handler is attached only when one is given; an item without one still
            ' shows but does nothing when clicked.
            If click IsNot Nothing Then AddHandler item.Click, click
            item.Enabled = enabled
            item.Checked = checked
            If menu IsNot Nothing Then menu.Items.Add(item)
            Return item
        End Function
        ''' <summary>
        ''' Items made here are always enabled and unchecked; the tag is set after the item has been
        ''' added.
        ''' </summary>
        Public Shared Function Menu_AppendItem(ByVal menu As System.Windows.Forms.ToolStrip, ByVal text As String, ByVal click As EventHandler, ByVal icon As Image, ByVal tag As Object) As System.Windows.Forms.ToolStripMenuItem
            Dim item As System.Windows.Forms.ToolStripMenuItem = Menu_AppendItem(menu, text, click, icon, True, False)
            item.Tag = tag
            Return item
        End Function

        ''' <summary>Appends a text box item to a menu.</summary>
        Public Shared Function Menu_AppendTextItem(ByVal menu As System.Windows.Forms.ToolStripDropDown, ByVal text As String, ByVal keydown As GH_MenuTextBoxCollection.KeyDownEventHandler, ByVal textchanged As GH_MenuTextBoxCollection.TextChangedEventHandler, ByVal lockOnFocus As Boolean, Optional ByVal width As Integer = -1, Optional ByVal enabled As Boolean = True) As System.Windows.Forms.ToolStripTextBox
            ' Only reorders arguments for the generic text item helper, which takes enabled before
            ' width and lockOnFocus last.
            Return Menu_AppendGenericTextItem(menu, text, keydown, textchanged, enabled, width, lockOnFocus)
        End Function

        ''' <summary>Appends any control to a menu.</summary>
        Public Shared Function Menu_AppendCustomItem(ByVal menu As System.Windows.Forms.ToolStripDropDown, ByVal control As System.Windows.Forms.Control, Optional ByVal keydown As GH_MenuCustomControlCollection.KeyDownEventHandler = Nothing, Optional ByVal enabled As Boolean = True, Optional ByVal width As Integer = -1, Optional ByVal lockOnFocus As Boolean = True) As Boolean
            ' With no keydown handler, the generic helper takes the overload that relabels the
            ' commit item "Close" and hides the cancel item.
            Return Menu_AppendGenericCustomItem(menu, control, keydown, enabled, width, lockOnFocus)
        End Function

        ''' <summary>Handles a colour change in a menu colour picker.</summary>
        Public Delegate Sub ColourEventHandler(ByVal sender As GH_ColourPicker, ByVal e As GUI.Base.GH_ColourPickerEventArgs)
        ''' <summary>
        ''' Appends a colour picker showing colour. Changes go to colourChanged, which the picker
        ''' also keeps in its Tag.
        ''' </summary>
        Public Shared Function Menu_AppendColourPicker(ByVal menu As System.Windows.Forms.ToolStripDropDown, ByVal colour As Color, ByVal colourChanged As ColourEventHandler) As GH_ColourPicker
            ' Returns the picker itself, so callers can read or change its colour after the menu
            ' is built.
            Dim picker As New GH_ColourPicker()
            picker.Colour = colour
            ' The handler is also kept in Tag, so code that has only the picker can still reach
            ' the callback.
            picker.Tag = colourChanged
            ' The lambda adapts the picker's ColourChanged event to the ColourEventHandler
            ' signature; nothing is attached when colourChanged is Nothing.
            If colourChanged IsNot Nothing Then AddHandler picker.ColourChanged, Sub(s, e) colourChanged(s, e)
            ' No keydown handler is passed, so the picker gets a "Close" commit item and no cancel
            ' item. Whether the append succeeded is not checked.
            Menu_AppendCustomItem(menu, picker)
            Return picker
        End Function

        ''' <summary>Moves an item to just after the first item whose text is one of the names.</summary>
        Public Shared Function Menu_MoveItem(ByVal item As System.Windows.Forms.ToolStripItem, ByVal ParamArray names() As String) As Boolean
            ' Moves the item after the match by default.
            Return Menu_MoveItem(item, True, names)
        End Function
        ''' <summary>Moves an item to just after (or before) the first item whose text is one of the names.</summary>
        Public Shared Function Menu_MoveItem(ByVal item As System.Windows.Forms.ToolStripItem, ByVal after As Boolean, ByVal ParamArray names() As String) As Boolean
            ' Names are tried in the order given, and the first name that matches any other item
            ' wins, even when a later name matches an item higher in the menu. The item must
            ' already belong to a ToolStrip, because Owner supplies the list to search.
            If item Is Nothing OrElse names Is Nothing Then Return False
            Dim owner As System.Windows.Forms.ToolStrip = item.Owner
            If owner Is Nothing Then Return False
            For Each name As String In names
                For i As Integer = 0 To owner.Items.Count - 1
                    Dim other As System.Windows.Forms.ToolStripItem = owner.Items(i)
                    ' The item never matches itself, and text is compared ordinally with case
                    ' ignored.
                    If other Is item OrElse Not String.Equals(other.Text, name, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' Removing before taking the index keeps the index right after the shift.
                    ' Example: [X, A, B] with X moved after "B": B is found at index 2; after
                    ' removal the list is [A, B] and B is at 1, so X is inserted at 2, giving [A,
                    ' B, X]. The index taken before removal would point past the end.
                    owner.Items.Remove(item)
                    Dim index As Integer = owner.Items.IndexOf(other)
                    owner.Items.Insert(If(after, index + 1, index), item)
                    Return True
                Next
            Next
            ' With no match the item stays where it was and False is returned.
            Return False
        End Function

        ''' <summary>
        ''' The menu is passed to the GH_MenuTextBoxCollection constructor; nothing here adds to
        ''' pMenu directly. The returned text box is the collection's TextBoxItem, so callers can
        ''' read its Text later.
        ''' </summary>
        Public Shared Function Menu_AppendGenericTextItem(ByVal pMenu As System.Windows.Forms.ToolStripDropDown, ByVal sText As String, ByVal dOnKeyDown As GH_MenuTextBoxCollection.KeyDownEventHandler, Optional ByVal dOnTextChanged As GH_MenuTextBoxCollection.TextChangedEventHandler = Nothing, Optional ByVal bEnabled As Boolean = True, Optional ByVal iWidth As Integer = -1, Optional ByVal bLockFocus As Boolean = True) As System.Windows.Forms.ToolStripTextBox

            Dim sNameItem As New GH_MenuTextBoxCollection(pMenu, sText, bLockFocus)
            sNameItem.Width = iWidth
            sNameItem.TextBoxItem.Enabled = bEnabled
            If Not dOnKeyDown Is Nothing Then AddHandler sNameItem.KeyDown, dOnKeyDown
            If Not dOnTextChanged Is Nothing Then AddHandler sNameItem.TextChanged, dOnTextChanged

            Return sNameItem.TextBoxItem
        End Function
        ''' <summary>
        ''' Returns False only for a missing control; otherwise True. Without a key handler the call
        ''' goes to the overload that turns the commit item into a plain "Close".
        ''' </summary>
        Public Shared Function Menu_AppendGenericCustomItem(ByVal pMenu As System.Windows.Forms.ToolStripDropDown, ByVal sItem As System.Windows.Forms.Control, ByVal dOnKeyDown As GH_MenuCustomControlCollection.KeyDownEventHandler, Optional ByVal bEnabled As Boolean = True, Optional ByVal iWidth As Integer = -1, Optional ByVal bLockFocus As Boolean = True) As Boolean
            If sItem Is Nothing Then Return False
            If dOnKeyDown Is Nothing Then Return Menu_AppendGenericCustomItem(pMenu, sItem, bEnabled, iWidth, bLockFocus)

            ' With a key handler, the collection's commit and cancel items keep whatever form the
            ' collection gives them, and the handler responds to keys in the hosted control.
            Dim sNameItem As New GH_MenuCustomControlCollection(pMenu, sItem, bLockFocus, iWidth)
            sNameItem.Control.Enabled = bEnabled
            AddHandler sNameItem.KeyDown, dOnKeyDown

            Return True
        End Function
        Public Shared Function Menu_AppendGenericCustomItem(ByVal pMenu As System.Windows.Forms.ToolStripDropDown, ByVal sItem As System.Windows.Forms.Control, Optional ByVal bEnabled As Boolean = True, Optional ByVal iWidth As Integer = -1, Optional ByVal bLockFocus As Boolean = True) As Boolean
            ' A missing control adds nothing and returns False.
            If sItem Is Nothing Then Return False

            Dim sNameItem As New GH_MenuCustomControlCollection(pMenu, sItem, bLockFocus, iWidth)
            sNameItem.Control.Enabled = bEnabled
            ' With no key handler to act on a commit or cancel, the commit item only closes the
            ' menu and the cancel item is hidden.
            sNameItem.CommitItem.Text = "Close"
            sNameItem.CancelItem.Visible = False

            Return True
        End Function

        'Add object name item to instance menu
        Protected Sub Menu_AppendObjectNameEx(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)

            ' The rich nickname editor remembers the nickname and icon mode from when the menu
            ' opened, so a cancel can restore both after live edits.
            Dim item As New GUI.GH_NickNameTextBox()
            item.OldNickName = Me.NickName
            ' The raw field is saved, not the resolved IconDisplayMode, so cancelling restores the
            ' "application" mode instead of fixing the icon mode to the current shared setting.
            item.OldIconMode = m_IconDisplayMode
            ' Objects that are not IGH_ActiveObject always get an enabled editor.
            If TypeOf Me Is IGH_ActiveObject Then
                item.Enabled = DirectCast(Me, IGH_ActiveObject).MutableNickName
            End If
            ' A minimum size of 200 by 22, combined with AutoSize False on the host, keeps the
            ' editor at a usable width inside the menu.
            item.MinimumSize = New System.Drawing.Size(200, 22)
            item.BackColor = Color.White
            item.Dock = DockStyle.Fill
            ' Name and icon mode changes are applied live while editing; accept and cancel only
            ' close the menu and restore state if needed.
            AddHandler item.NickNameChanged, AddressOf Menu_NickNameChanged
            AddHandler item.IconModeChanged, AddressOf Menu_IconModeChanged
            AddHandler item.NickNameChangeAccepted, AddressOf Menu_NickNameChangeAccepted
            AddHandler item.NickNameChangeCancelled, AddressOf Menu_NickNameChangeCancelled

            Dim host As New System.Windows.Forms.ToolStripControlHost(item)
            host.BackColor = System.Drawing.Color.White
            host.AutoSize = False
            iMenu.Items.Add(host)
        End Sub
        ''' <summary>
        ''' Renames on every change. The top-level attributes are expired because the name can
        ''' change the size of the whole enclosing object, and RegenCanvas then redraws.
        ''' </summary>
        Private Sub Menu_NickNameChanged(ByVal sender As Object, ByVal new_name As String)
            Me.NickName = new_name
            Me.Attributes.GetTopLevel.ExpireLayout()
            Instances.RegenCanvas()
        End Sub
        ''' <summary>
        ''' The per-object icon mode. The value application means the object follows the shared
        ''' DrawObjectIcons setting; see IconDisplayMode.
        ''' </summary>
        Private m_IconDisplayMode As GH_IconDisplayMode = GH_IconDisplayMode.application
        ''' <summary>
        ''' Applied live like a name change; the mode saved when the editor opened is kept for
        ''' cancel.
        ''' </summary>
        Private Sub Menu_IconModeChanged(ByVal sender As Object, ByVal new_mode As GH_IconDisplayMode)
            m_IconDisplayMode = new_mode
            Me.Attributes.GetTopLevel.ExpireLayout()
            Instances.RegenCanvas()
        End Sub
        ''' <summary>
        ''' Acts only when the editor sits directly in a ContextMenuStrip; otherwise it returns
        ''' without closing anything or expiring layout. Here the object's own attributes are
        ''' expired, not the top-level ones.
        ''' </summary>
        Private Sub Menu_NickNameChangeAccepted(ByVal sender As GH_NickNameTextBox)
            Dim parent As System.Windows.Forms.Control = sender.Parent
            If parent Is Nothing Then Return
            If Not (TypeOf parent Is System.Windows.Forms.ContextMenuStrip) Then Return
            Dim menu As System.Windows.Forms.ContextMenuStrip = CType(parent, System.Windows.Forms.ContextMenuStrip)
            menu.Hide()
            menu.Close()
            Me.Attributes.ExpireLayout()
            Instances.RegenCanvas()
        End Sub
        ''' <summary>
        ''' Under the same ContextMenuStrip condition, restores the nickname and icon mode saved
        ''' when the editor opened, undoing every live change made in it.
        ''' </summary>
        Private Sub Menu_NickNameChangeCancelled(ByVal sender As GH_NickNameTextBox)
            Dim parent As System.Windows.Forms.Control = sender.Parent
            If parent Is Nothing Then Return
            If Not (TypeOf parent Is System.Windows.Forms.ContextMenuStrip) Then Return
            Dim menu As System.Windows.Forms.ContextMenuStrip = CType(parent, System.Windows.Forms.ContextMenuStrip)
            menu.Hide()
            menu.Close()
            Me.NickName = sender.OldNickName
            m_IconDisplayMode = sender.OldIconMode
            Me.Attributes.ExpireLayout()
            Instances.RegenCanvas()
        End Sub

        'Add object name item to instance menu
        Protected Sub Menu_AppendObjectName(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)

            ' The simpler name editor is a plain ToolStripTextBox. Tag keeps the name from when
            ' the menu opened, so Escape can put it back.
            Dim sNameItem As New System.Windows.Forms.ToolStripTextBox(Me.NickName)

            sNameItem.Text = Me.NickName
            sNameItem.Tag = Me.NickName

            ' Objects that are not IGH_ActiveObject always get an editable box; active objects
            ' follow MutableNickName.
            If TypeOf Me Is IGH_ActiveObject Then sNameItem.Enabled = DirectCast(Me, IGH_ActiveObject).MutableNickName

            AddHandler sNameItem.TextChanged, AddressOf Menu_NameItemTextChanged
            AddHandler sNameItem.KeyDown, AddressOf Menu_NameItemKeyDown

            iMenu.Items.Add(sNameItem)
        End Sub

        'Handle name changed event
        Private Sub Menu_NameItemTextChanged(ByVal sender As Object, ByVal e As System.EventArgs)

            ' Each keystroke renames the object and re-lays out its top-level block. Any
            ' exception, such as a sender that is not a text box, is caught and ignored.
            Try
                Dim pParent As System.Windows.Forms.ToolStripTextBox = CType(sender, System.Windows.Forms.ToolStripTextBox)
                Me.NickName = pParent.Text
                Me.Attributes.GetTopLevel.ExpireLayout()
                Instances.RegenCanvas()
            Catch ex As Exception

            End Try
        End Sub
        Private Sub Menu_NameItemKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

            Try
                Dim nameItem As System.Windows.Forms.ToolStripTextBox = CType(sender, System.Windows.Forms.ToolStripTextBox)
                ' Escape restores the saved name and Enter keeps the typed one; both then fall
                ' through to hiding the menu. Every other key exits, so typing continues with the
                ' live rename.
                Select Case e.KeyCode
                    Case Windows.Forms.Keys.Escape
                        ' String.Format turns the stored Tag back into text.
                        Me.NickName = String.Format("{0}", nameItem.Tag)
                    Case Windows.Forms.Keys.Enter
                    Case Else
                        Exit Sub
                End Select

                'Hide the parent drop down
                nameItem.Owner.Hide()

                'Expire the parent attributes layout
                Me.Attributes.GetTopLevel.ExpireLayout()
                Instances.RegenCanvas()
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' The default help page holds the object's name and description plus a grey note telling
        ''' developers to override it. Overrides return their own HTML in its place.
        ''' </summary>
        Protected Friend Overridable Function HtmlHelp_Source() As String
            Dim fmt As New GH_HtmlFormatter(Me, Name, Description)
            fmt.AddRemark("This is the autogenerated help topic for this object. " & lf & _
                          "Developers: override the HtmlHelp_Source() function in the base class to provide custom help.", _
                          GH_HtmlFormatterPalette.Gray, GH_HtmlFormatterPalette.White)
            Return fmt.HtmlFormat
        End Function

        ''' <summary>
        ''' Adds a "Help…" item whose click opens the popup for this object.
        ''' </summary>
        Protected Sub Menu_AppendObjectHelp(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            Dim sHelpItem As New System.Windows.Forms.ToolStripMenuItem("Help…", My.Resources.Help_Help)
            AddHandler sHelpItem.Click, AddressOf Menu_ObjectHelpClick
            iMenu.Items.Add(sHelpItem)
        End Sub
        ''' <summary>
        ''' The popup is shown at the cursor, owned by the active window, and only when LoadObject
        ''' succeeds; otherwise the click does nothing.
        ''' </summary>
        Private Sub Menu_ObjectHelpClick(ByVal sender As Object, ByVal e As EventArgs)

            'Generate the object help
            Dim popup As New GH_HtmlHelpPopup()
            If Not popup.LoadObject(Me) Then Exit Sub

            'Show the popup box
            popup.SetLocation(System.Windows.Forms.Cursor.Position)
            popup.Show(Instances.ActiveWindow)
        End Sub
#End Region

#Region "IGH_DocumentObject"
        ''' <summary>Id of the object type. Objects of one kind share it.</summary>
        Public MustOverride ReadOnly Property ComponentGuid() As Guid Implements IGH_DocumentObject.ComponentGuid

        ''' <summary>Where and whether the object is shown in the toolbars.</summary>
        Public Overridable ReadOnly Property Exposure() As GH_Exposure Implements IGH_DocumentObject.Exposure
            Get
                ' Objects default to the primary toolbar exposure unless a derived type says
                ' otherwise.
                Return GH_Exposure.primary
            End Get
        End Property

        ''' <summary>Gets whether this object type is kept only for old files.</summary>
        Public Overridable ReadOnly Property Obsolete() As Boolean Implements IGH_DocumentObject.Obsolete
            Get
                ' Objects are current by default; derived types return True for types kept only to
                ' open old files.
                Return False
            End Get
        End Property

        ''' <summary>The icon of the object type; derived types supply their own.</summary>
        Protected Overridable ReadOnly Property Icon() As Bitmap
            Get
                ' No icon by default; derived types override this or Internal_Icon_24x24.
                Return Nothing
            End Get
        End Property

        ''' <summary>The 24x24 icon of the object type when derived types supply it under this name.</summary>
        Protected Overridable ReadOnly Property Internal_Icon_24x24() As Bitmap
            Get
                ' Falls back to Icon, so overriding either property is enough to give the type an
                ' icon.
                Return Icon
            End Get
        End Property

        ''' <summary>
        ''' An icon set for this one instance (user objects carry their own), shown instead of the
        ''' icon of the type.
        ''' </summary>
        Friend m_icon_override As Bitmap
        ''' <summary>
        ''' Passing Nothing clears the override, and the type icon is shown again. The locked icon
        ''' cache notices the change by itself, because it compares source bitmaps.
        ''' </summary>
        Public Sub SetIconOverride(ByVal icon As Bitmap)
            m_icon_override = icon
        End Sub

        Public Overridable ReadOnly Property Icon_24x24() As Bitmap Implements IGH_DocumentObject.Icon_24x24
            Get
                ' The per-instance override wins over the type icon.
                If m_icon_override IsNot Nothing Then Return m_icon_override
                Return Internal_Icon_24x24
            End Get
        End Property

        ''' <summary>
        ''' Cache for the greyed icon, together with the bitmap it was made from.
        ''' </summary>
        Private m_icon_locked As Bitmap
        Private m_icon_locked_source As Bitmap
        ''' <summary>The icon faded to grey, drawn while the object is locked.</summary>
        Public Overridable ReadOnly Property Icon_24x24_Locked() As Bitmap Implements IGH_DocumentObject.Icon_24x24_Locked
            Get
                ' The source is read on each call; the cache is rebuilt whenever the source is a
                ' different bitmap object (compared by reference, not by pixels), and no greyed
                ' icon exists when there is no source.
                Dim source As Bitmap = Icon_24x24
                If source Is Nothing Then Return Nothing
                If m_icon_locked Is Nothing OrElse m_icon_locked_source IsNot source Then
                    Dim grey As New Bitmap(source.Width, source.Height, Imaging.PixelFormat.Format32bppArgb)
                    ' Rows are input red, green, blue, alpha and the constant term; columns are
                    ' the outputs. Each colour channel becomes 0.3R + 0.59G + 0.11B, the usual
                    ' luminance weights, and alpha is halved. Example: opaque pure red (255, 0, 0,
                    ' 255) becomes grey of about 77 in each channel, at about half opacity
                    ' (roughly 128).
                    Dim matrix As New Imaging.ColorMatrix(New Single()() {
                        New Single() {0.3F, 0.3F, 0.3F, 0, 0},
                        New Single() {0.59F, 0.59F, 0.59F, 0, 0},
                        New Single() {0.11F, 0.11F, 0.11F, 0, 0},
                        New Single() {0, 0, 0, 0.5F, 0},
                        New Single() {0, 0, 0, 0, 1}})
                    ' Using disposes the Graphics and ImageAttributes; the grey bitmap itself is
                    ' kept in the cache.
                    Using g As Graphics = Graphics.FromImage(grey), attributes As New Imaging.ImageAttributes()
                        attributes.SetColorMatrix(matrix)
                        ' The whole source is drawn into a target of the same size, so only the
                        ' colours change, not the geometry.
                        g.DrawImage(source, New Rectangle(0, 0, grey.Width, grey.Height), 0, 0, source.Width, source.Height, GraphicsUnit.Pixel, attributes)
                    End Using
                    m_icon_locked = grey
                    m_icon_locked_source = source
                End If
                Return m_icon_locked
            End Get
        End Property
        ''' <summary>
        ''' Drops the icons made from the icon of the type, so they are made again from the icon
        ''' the object shows now.
        ''' </summary>
        Public Sub DestroyIconCache()
            ' Clearing both fields forces a rebuild on the next read, even when the source is
            ' still the same bitmap object. The icon override is left as it is.
            m_icon_locked = Nothing
            m_icon_locked_source = Nothing
        End Sub

        ''' <summary>
        ''' The getter never returns application: that value resolves to icon or name through the
        ''' shared DrawObjectIcons setting. The setter and Write keep the raw value, so an object
        ''' set to application keeps following the shared setting.
        ''' </summary>
        Public Property IconDisplayMode() As GH_IconDisplayMode Implements IGH_DocumentObject.IconDisplayMode
            Get
                If m_IconDisplayMode = GH_IconDisplayMode.application Then
                    If DrawObjectIcons Then
                        Return GH_IconDisplayMode.icon
                    Else
                        Return GH_IconDisplayMode.name
                    End If
                Else
                    Return m_IconDisplayMode
                End If
            End Get
            Set(ByVal value As GH_IconDisplayMode)
                m_IconDisplayMode = value
            End Set
        End Property

        ''' <summary>
        ''' The editor's Display > Draw Icons setting, shared by all objects.
        ''' </summary>
        Public Shared Property DrawObjectIcons() As Boolean
            Get
                ' Stored in CentralSettings, so changing it affects every object whose mode is
                ' application.
                Return CentralSettings.CanvasObjectIcons
            End Get
            Set(ByVal value As Boolean)
                CentralSettings.CanvasObjectIcons = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' All key and mouse handlers default to Ignore; derived types override only the input they
        ''' respond to.
        ''' </summary>
        Public Overridable Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function
        Public Overridable Function RespondToKeyUp(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function
        Public Overridable Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function
        Public Overridable Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function
        Public Overridable Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function
        Public Overridable Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As GH_ObjectResponse
            Return GH_ObjectResponse.Ignore
        End Function

#End Region

#Region "document"
        ''' <summary>
        ''' The document notifications are empty by default, for derived types to override.
        ''' </summary>
        Public Overridable Sub AddedToDocument(ByVal document As GH_Document) Implements IGH_DocumentObject.AddedToDocument
        End Sub
        Public Overridable Sub RemovedFromDocument(ByVal document As GH_Document) Implements IGH_DocumentObject.RemovedFromDocument
        End Sub
        Public Overridable Sub MovedBetweenDocuments(ByVal oldDocument As GH_Document, ByVal newDocument As GH_Document) Implements IGH_DocumentObject.MovedBetweenDocuments
        End Sub
        Public Overridable Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext) Implements IGH_DocumentObject.DocumentContextChanged
        End Sub

        ''' <summary>
        ''' Cuts this object loose from its document: the events it raises no longer reach anybody.
        ''' </summary>
        Public Overridable Sub IsolateObject() Implements IGH_DocumentObject.IsolateObject
            ' These are the hidden delegate fields Visual Basic makes for each event. Setting them
            ' to Nothing drops every handler at once, so afterwards no handler is left to answer
            ' OnPingDocument or to hear any expiry.
            ObjectChangedEvent = Nothing
            AttributesChangedEvent = Nothing
            SolutionExpiredEvent = Nothing
            DisplayExpiredEvent = Nothing
            PreviewExpiredEvent = Nothing
            PingDocumentEvent = Nothing
        End Sub

        ''' <summary>
        ''' The overloads fill in the generic object trigger and this object's own InstanceGuid when
        ''' they are not given.
        ''' </summary>
        Public Sub TriggerAutoSave() Implements IGH_DocumentObject.TriggerAutoSave
            TriggerAutoSave(GH_AutoSaveTrigger.object_generic, InstanceGuid)
        End Sub
        Public Sub TriggerAutoSave(ByVal trigger As GH_AutoSaveTrigger) Implements IGH_DocumentObject.TriggerAutoSave
            TriggerAutoSave(trigger, InstanceGuid)
        End Sub
        Public Sub TriggerAutoSave(ByVal id As Guid) Implements IGH_DocumentObject.TriggerAutoSave
            TriggerAutoSave(GH_AutoSaveTrigger.object_generic, id)
        End Sub
        Public Sub TriggerAutoSave(ByVal trigger As GH_AutoSaveTrigger, ByVal id As Guid) Implements IGH_DocumentObject.TriggerAutoSave
            ' Without a document, the request is dropped.
            Dim doc As GH_Document = OnPingDocument()
            If doc IsNot Nothing Then doc.AutoSave(trigger, id)
        End Sub

        ''' <summary>Records the object's state under undoName in the document's undo server.</summary>
        Public Function RecordUndoEvent(ByVal undoName As String) As Guid Implements IGH_DocumentObject.RecordUndoEvent
            ' The default action is a generic object action holding this object.
            Return RecordUndoEvent(undoName, New Undo.Actions.GH_GenericObjectAction(Me))
        End Function
        Public Function RecordUndoEvent(ByVal undoName As String, ByVal action As Undo.IGH_UndoAction) As Guid Implements IGH_DocumentObject.RecordUndoEvent
            Dim doc As GH_Document = OnPingDocument()
            ' Guid.Empty tells the caller nothing was recorded because no document answered the
            ' ping.
            If doc Is Nothing Then Return Guid.Empty
            Return doc.UndoUtil.RecordEvent(undoName, action)
        End Function
        ''' <summary>
        ''' Pushes a finished record straight onto the document's undo server instead of going
        ''' through UndoUtil, so no id is returned.
        ''' </summary>
        Public Sub RecordUndoEvent(ByVal record As Undo.GH_UndoRecord) Implements IGH_DocumentObject.RecordUndoEvent
            Dim doc As GH_Document = OnPingDocument()
            If doc IsNot Nothing Then doc.UndoServer.PushUndoRecord(record)
        End Sub
#End Region

#Region "Serialization"
        ''' <summary>
        ''' The base description is written first, then the icon mode: application writes nothing,
        ''' name writes 1, icon writes 2. Read maps a missing value back to application, so older
        ''' archives without the key load correctly.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
            MyBase.Write(writer)

            Select Case m_IconDisplayMode
                Case GH_IconDisplayMode.application
                Case GH_IconDisplayMode.name
                    writer.SetInt32("IconDisplay", 1)
                Case GH_IconDisplayMode.icon
                    writer.SetInt32("IconDisplay", 2)
            End Select

            Dim attwriter As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("Attributes")
            ' Attributes are created here when they do not exist yet, and their own write result
            ' becomes the method's result.
            Return Me.Attributes.Write(attwriter)
        End Function

        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            MyBase.Read(reader)

            ' Starting at 0 means a missing key, or any unknown number, falls to application.
            ' Example: an archive holding IconDisplay 2 loads as icon.
            Dim itemp As Integer = 0
            reader.TryGetInt32("IconDisplay", itemp)
            Select Case itemp
                Case 1
                    m_IconDisplayMode = GH_IconDisplayMode.name
                Case 2
                    m_IconDisplayMode = GH_IconDisplayMode.icon
                Case Else
                    m_IconDisplayMode = GH_IconDisplayMode.application
            End Select

            Dim attreader As GH_IO.Serialization.GH_IReader = reader.FindChunk("Attributes")
            ' A missing attribute chunk is reported to the reader as an error, but True is
            ' returned, so the object keeps whatever attributes it already has.
            If attreader Is Nothing Then
                reader.AddMessage("Attributes chunk is missing. Archive is corrupt.", GH_IO.Serialization.GH_Message_Type.error)
                Return True
            End If
            Return Me.Attributes.Read(attreader)
        End Function

        ''' <summary>
        ''' A copy of the object: a new instance of its type with its state written and read back,
        ''' a new instance id, and its pivot moved by the offset. Nothing when it cannot be copied.
        ''' </summary>
        Protected Shared Function Duplicate(ByVal obj As IGH_DocumentObject, ByVal offset As Size) As IGH_DocumentObject
            ' Activator.CreateInstance needs a public parameterless constructor on the runtime
            ' type and throws when there is none. TryCast yields Nothing for a type that is not an
            ' IGH_DocumentObject.
            If obj Is Nothing Then Return Nothing
            Dim copy As IGH_DocumentObject = TryCast(Activator.CreateInstance(obj.GetType()), IGH_DocumentObject)
            If copy Is Nothing Then Return Nothing
            ' The copy gets attributes before Read, so the archived attribute state has somewhere
            ' to go.
            copy.CreateAttributes()

            ' Writing and reading back through a binary archive gives the copy its own state,
            ' separate from the original. A failure at any step returns Nothing.
            Dim writer As New GH_IO.Serialization.GH_LooseChunk("Object")
            If Not obj.Write(writer) Then Return Nothing
            Dim reader As New GH_IO.Serialization.GH_LooseChunk("Object")
            If Not reader.Deserialize_Binary(writer.Serialize_Binary()) Then Return Nothing
            If Not copy.Read(reader) Then Return Nothing

            ' A new instance id keeps the copy apart from the original in a document. Example:
            ' pivot (100, 50) with offset (20, 30) becomes (120, 80).
            copy.NewInstanceGuid()
            copy.Attributes.Pivot = New PointF(copy.Attributes.Pivot.X + offset.Width, copy.Attributes.Pivot.Y + offset.Height)
            ' The layout is expired so the copy's bounds are worked out again around the moved
            ' pivot.
            copy.Attributes.ExpireLayout()
            Return copy
        End Function
#End Region

    End Class

End Namespace
