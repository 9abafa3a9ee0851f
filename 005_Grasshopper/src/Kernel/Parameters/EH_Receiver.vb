' A floating parameter that receives data from its source parameters without needing a visible
' wire. During a solution it pulls data from each source that has collected or computed. Sources
' of the generic-object parameter type are merged by structure; other sources are copied branch by
' branch as goo. How the wire is shown is set by WireAppearance and DrawTag. Context-menu handlers
' change these and regenerate the canvas, and Write/Read persist them as "DrawTag" and
' "DrawWires". EH_ReceiverAttributes reads DrawWires and DrawTag each time it renders.
Imports Grasshopper.GUI
Imports Grasshopper.Plugin
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
    Public Class EH_Receiver
        Inherits EH_Param(Of IEH_Goo)

        ''' <summary>
        ''' Write stores these as the integers 0, 1 and 2.
        ''' </summary>
        Public Enum EH_WireAppearance
            never = 0
            selected = 1
            always = 2
        End Enum

        ''' <summary>
        ''' By default wires appear only while the receiver is selected.
        ''' </summary>
        Protected m_appearance As EH_WireAppearance = EH_WireAppearance.selected
        Protected m_drawtag As Boolean = True
        Public Sub New()
            MyBase.New(New EH_InstanceDescription _
                        ("Receiver", _
                         "Receiver", _
                         "A data receiver object.", _
                         "Params", _
                         "Special"), _
                         False)
        End Sub

#Region "Base Class Overrides"
        ''' <summary>
        ''' Asserts if attributes already exist, but still replaces them with new receiver
        ''' attributes and returns True.
        ''' </summary>
        Public Overrides Function CreateStandAloneAttributes() As Boolean
            If Attributes IsNot Nothing Then ASSERT_Util.ASSERT(New Guid("{a5892a35-f152-4d98-a9c9-539402fa6b10}"), "Attributes already exist")
            m_Attributes = New EH_ReceiverAttributes(Me)
            Return True
        End Function
        ''' <summary>
        ''' New items held by this parameter are EH_ObjectWrapper instances.
        ''' </summary>
        Protected Overrides Function InstantiateT() As IEH_Goo
            Return New EH_ObjectWrapper
        End Function
        Protected Overrides Sub CollectVolatileData_FromSources()

            ' Data is cleared first, so a receiver with no sources ends up empty rather than
            ' keeping stale data.
            VolatileData.Clear()

            If SourceCount = 0 Then Exit Sub
            Dim SO As IEH_Param

            For Each SO In Sources
                ' Each source is asked to collect before it is read. Sources that end in any phase
                ' other than Collected or Computed add nothing.
                SO.CollectData()
                If SO.Phase = EH_SolutionPhase.Collected OrElse _
                   SO.Phase = EH_SolutionPhase.Computed Then

                    If TypeOf SO Is Param_GenericObject = True Then
                        ' Generic-object sources are merged as a whole tree rather than copied
                        ' item by item.
                        m_VolatileData.MergeStructure(SO.VolatileData)
                        Continue For
                    End If

                    Dim i As Int32 = 0
                    Dim P As EH_Path
                    Dim L As System.Collections.IList
                    Dim V As List(Of IEH_Goo) = Nothing
                    For i = 0 To SO.VolatileData.PathCount - 1
                        P = SO.VolatileData.Path(i)
                        L = SO.VolatileData.Branch(i)
                        If L.Count = 0 Then
                            'NullPath or EmptyPath? Who cares… 
                            m_VolatileData.EnsurePath(P)
                            Continue For
                        End If

                        V = New List(Of IEH_Goo)(L.Count)
                        ' Each element is cast to IEH_Goo as it is read from the untyped branch
                        ' list.
                        For Each obj As IEH_Goo In L
                            V.Add(obj)
                        Next
                        ' When several sources share a path, their items pile up on that path in
                        ' source order.
                        m_VolatileData.AppendRange(V, P)
                    Next
                End If
            Next

            ' Trimmed only once, after every source has been merged.
            m_VolatileData.TrimExcess()

        End Sub

#End Region


        Public Property [WireAppearance]() As EH_WireAppearance
            Get
                Return Me.m_appearance
            End Get
            Set(ByVal Value As EH_WireAppearance)
                Me.m_appearance = Value
            End Set
        End Property
        ''' <summary>
        ''' Combines source count, display mode and selection. No sources always gives False.
        ''' "always" gives True. "selected" gives True only while the attributes are selected, and
        ''' "never" gives False.
        ''' </summary>
        Public ReadOnly Property [DrawWires]() As Boolean
            Get
                If Me.SourceCount = 0 Then Return False
                If Me.m_appearance = EH_WireAppearance.always Then Return True
                If Me.m_appearance = EH_WireAppearance.selected AndAlso _
                       Me.Attributes.Selected = True Then Return True
                Return False
            End Get
        End Property
        Public Property [DrawTag]() As Boolean
            Get
                Return m_drawtag
            End Get
            Set(ByVal Value As Boolean)
                m_drawtag = Value
            End Set
        End Property
        Public Overrides ReadOnly Property [Kind]( _
                   Optional ByVal bForceRecompute As Boolean = False) As EH_ParamKind
            Get
                ' Always reports floating; bForceRecompute is not consulted.
                Return EH_ParamKind.floating
            End Get
        End Property

        Public Overrides ReadOnly Property InstanceDescription() As String
            Get
                Dim count As Int32 = Me.VolatileDataCount
                Dim src_count As Int32 = Me.SourceCount
                ' Two sources and 12 values give "12 values received from 2 emitters…", followed
                ' by a line feed and the data description. With no sources the text is fixed.
                Select Case src_count
                    Case 0
                        Return String.Format("Empty Receiver", TypeName)
                    Case 1
                        Return String.Concat(String.Format("{0} values received from 1 emitter…", count), ASSERT_Util.lf, Me.VolatileDataDescription)
                    Case Else
                        Return String.Concat(String.Format("{0} values received from {1} emitters…", count, src_count), ASSERT_Util.lf, Me.VolatileDataDescription)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Builds the menu in this order: name, then a "Wire Display" submenu whose three items are
        ''' checked to match the current mode, then a "Draw Tag" toggle, source navigation,
        ''' disconnect entries and help, separated into groups.
        ''' </summary>
        Public Overrides Function AppendToInstanceMenu(ByVal iMenu As System.Windows.Forms.ToolStripDropDown) As Boolean
            Me.Menu_AppendObjectNameEx(iMenu)

            EH_DefinitionObject.Menu_AppendSeparator(iMenu)
            Dim wMenu As System.Windows.Forms.ToolStripMenuItem = EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Wire Display", Nothing, Nothing, Nothing, True, False)
            EH_DefinitionObject.Menu_AppendGenericMenuItem(wMenu.DropDown, "Selected", New EventHandler(AddressOf Me.Menu_DrawSelectedClicked), Nothing, Nothing, True, (Me.WireAppearance = EH_WireAppearance.selected))
            EH_DefinitionObject.Menu_AppendGenericMenuItem(wMenu.DropDown, "Always", New EventHandler(AddressOf Me.Menu_DrawAlwaysClicked), Nothing, Nothing, True, (Me.WireAppearance = EH_WireAppearance.always))
            EH_DefinitionObject.Menu_AppendGenericMenuItem(wMenu.DropDown, "Never", New EventHandler(AddressOf Me.Menu_DrawNeverClicked), Nothing, Nothing, True, (Me.WireAppearance = EH_WireAppearance.never))
            EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Draw Tag", New EventHandler(AddressOf Me.Menu_DrawTagClicked), Nothing, Nothing, True, Me.DrawTag)

            EH_DefinitionObject.Menu_AppendSeparator(iMenu)
            Me.Menu_AppendGotoSources(iMenu)


            EH_DefinitionObject.Menu_AppendSeparator(iMenu)
            Me.Menu_AppendDisconnectAll(iMenu)
            Me.Menu_AppendDisconnectIndividual(iMenu)

            EH_DefinitionObject.Menu_AppendSeparator(iMenu)
            Me.Menu_AppendObjectHelp(iMenu)

        End Function
        ''' <summary>
        ''' Each wire-display handler changes the mode and then regenerates the canvas, so the new
        ''' wire or tag state is drawn at once.
        ''' </summary>
        Private Sub Menu_DrawNeverClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            Me.WireAppearance = EH_WireAppearance.never
            EH_InstanceServer.RegenCanvas()
        End Sub
        Private Sub Menu_DrawSelectedClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            Me.WireAppearance = EH_WireAppearance.selected
            EH_InstanceServer.RegenCanvas()
        End Sub
        Private Sub Menu_DrawAlwaysClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            Me.WireAppearance = EH_WireAppearance.always
            EH_InstanceServer.RegenCanvas()
        End Sub
        Private Sub Menu_DrawTagClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            ' Flips the flag, so the same menu item both enables and disables the tag.
            Me.DrawTag = Not Me.DrawTag
            EH_InstanceServer.RegenCanvas()
        End Sub
        ''' <summary>
        ''' With no sources a disabled "Go to…" item is added. Otherwise each source gets a submenu
        ''' entry whose tag is the source object, which the click handler uses to find it again.
        ''' </summary>
        Protected Sub Menu_AppendGotoSources(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            If SourceCount = 0 Then
                EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Go to…", Nothing, Nothing, Nothing, False, False)
            Else
                Dim GT As System.Windows.Forms.ToolStripMenuItem = EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Go to…", Nothing, Nothing, Nothing, True, False)
                Dim SO As IEH_Param
                For Each SO In Sources
                    EH_DefinitionObject.Menu_AppendGenericMenuItem(GT.DropDown, SO.Attributes.PathName, New EventHandler(AddressOf Me.Menu_GoToSourceClicked), SO.Icon_24x24, SO, True, False)
                Next
            End If
        End Sub

        Private Sub Menu_GoToSourceClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            ' Does nothing unless a definition is active.
            If EH_InstanceServer.DefinitionServer.IsActiveDefinition = False Then Exit Sub
            Dim GT As System.Windows.Forms.ToolStripMenuItem = sender
            Dim SO As IEH_Param
            Dim SB As RectangleF
            Dim SC As PointF
            Dim VW As Canvas.EH_NamedView
            Dim VP As Canvas.EH_Viewport
            For Each SO In Sources
                ' Finds the clicked source by reference equality with the menu item's tag.
                If SO Is GT.Tag Then
                    VP = EH_InstanceServer.ActiveCanvas.Viewport
                    SB = SO.Attributes.BoundingBox
                    SC = New PointF(SB.Left, SB.Top)
                    ' Centres on the middle of the source's bounding box; left 100, top 50, width
                    ' 40, height 20 gives (120, 60).
                    SC.X += 0.5 * SB.Width
                    SC.Y += 0.5 * SB.Height
                    VW = New Canvas.EH_NamedView("", SC, 1.0, False)
                    ' Moves the active canvas to that point at zoom 1.0 with a smooth transition,
                    ' passing 500 as the duration.
                    VW.SetToViewportSmooth(EH_InstanceServer.ActiveCanvas, 500)
                    Exit Sub
                End If
            Next
        End Sub
        Protected Friend Overrides Function HtmlHelp_Source() As String

            Dim SC As New GUI.HTML.EH_HtmlFormatter(Me)

            SC.Title = "Data Receiver"
            SC.Description = "A Data receiver object allows you to transmit data across a Grasshopper network without a visible connection wire. This is useful in cases where the complexity of a network erodes the readability. <BR><BR> By default receiver wires are only drawn when the Object is selected, but you can disable them entirely via the menu."
            SC.ContactURI = "author@mail.example"

            SC.AddRemark("When the wire is not shown, the Receiver object will have a little floating number in front of it which represents the number of sources it is receiving data from.", GUI.HTML.EH_HtmlFormatterPalette.Black, GUI.HTML.EH_HtmlFormatterPalette.White)

            Return SC.HtmlFormat

        End Function


        ''' <summary>
        ''' Fixed identifier for this component type; it must not change, or saved references to it
        ''' will no longer match.
        ''' </summary>
        Public overrides Readonly Property ComponentGuid() as Guid
            Get
                Return New Guid("{F19B8C33-DFF2-4cc2-B95B-B4005FF3C10C}")
            End Get
        End property
        Public overrides Readonly property Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_ReceiverParam
            End Get
        End property

        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
            writer.SetBoolean("DrawTag", Me.DrawTag)
            ' Each mode is written explicitly as 0, 1 or 2, matching the values Read expects.
            Select Case Me.WireAppearance
                Case EH_WireAppearance.never
                    writer.SetInt32("DrawWires", 0)
                Case EH_WireAppearance.selected
                    writer.SetInt32("DrawWires", 1)
                Case EH_WireAppearance.always
                    writer.SetInt32("DrawWires", 2)
            End Select
            Return MyBase.Write(writer)
        End Function
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            Me.DrawTag = reader.GetBoolean("DrawTag")
            ' Reads 0 as never and 2 as always. Any other stored number, including 1, falls back
            ' to selected.
            Select Case reader.GetInt32("DrawWires")
                Case 0
                    Me.WireAppearance = EH_WireAppearance.never
                Case 2
                    Me.WireAppearance = EH_WireAppearance.always
                Case Else
                    Me.WireAppearance = EH_WireAppearance.selected
            End Select
            Return MyBase.Read(reader)
        End Function

    End Class
End Namespace
