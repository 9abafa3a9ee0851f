Imports System.ComponentModel
Imports System.Drawing

Namespace Grasshopper.Kernel

    Partial Public Class EH_DefinitionProperties
        Implements GH_IO.GH_ISerializable

#Region "Members"

        Protected m_ProjectName As String
        Protected m_Description As String
        Protected m_CopyRight As String
        Protected m_Date As Date
        Protected m_Revisions As List(Of EH_DefinitionRevision)
        Protected m_ViewTarget As Point
        Protected m_ViewZoom As Single
        Protected m_ViewList As List(Of Grasshopper.GUI.Canvas.EH_NamedView)

#End Region

#Region "Methods"

        ''' <summary>
        ''' The editor is shown modally against this instance, and the call only returns after the
        ''' dialog is closed.
        ''' </summary>
        Public Sub DisplayProperties()

            Using DocumentProperties As New GUI.EH_DefinitionPropertiesEditor
                DocumentProperties.SetDefinitionProperties(Me)
                GUI.EH_WindowsFormUtil.CenterFormOnCursor(DocumentProperties, True)
                DocumentProperties.ShowDialog()
            End Using
        End Sub

#End Region

#Region "Properties"
        ''' <summary>
        ''' The attributes place this property in the grid's "Properties" category and edit it with
        ''' the multiline text editor.
        ''' </summary>
        <Category("Properties"), Description("Description of the project"), Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(Drawing.Design.UITypeEditor))> _
        Public Property Description() As String
            Get
                Return m_Description
            End Get
            Set(ByVal value As String)
                m_Description = value
            End Set
        End Property
        '''<summary>
        ''' Gets or sets CopyRight
        '''</summary>
        <Category("Properties"), Description("Copyright notice"), Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(Drawing.Design.UITypeEditor))> _
        Public Property CopyRight() As String
            Get
                Return m_CopyRight
            End Get
            Set(ByVal value As String)
                m_CopyRight = value
            End Set
        End Property
        ''' <summary>
        ''' Gets the revision list
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Category("Revisions"), Description("Revision messages")> _
        Public ReadOnly Property Revisions() As List(Of EH_DefinitionRevision)
            Get
                Return m_Revisions
            End Get
            'Protect the set section, we don't want to be able
            'to modifiy the list of revisions from outside the object
        End Property
        ''' <summary>
        ''' Gets or sets the document name
        ''' </summary>
        ''' <remarks>This is a lean down version of the Project Name</remarks>
        <Browsable(False)> _
        Public Property ProjectFileName() As String
            Get
                Return m_ProjectName
            End Get
            Set(ByVal value As String)
                ' Setting Nothing or an empty string stores "unnamed", so the name is never empty
                ' after a set. Before any set it may still be Nothing.
                m_ProjectName = value
                If String.IsNullOrEmpty(m_ProjectName) Then
                    m_ProjectName = "unnamed"
                End If
            End Set
        End Property
        '''<summary>
        ''' Gets the Date
        '''</summary>
        <Category("Properties"), Description("Last saved modification")> _
        Public ReadOnly Property [Date]() As Date
            Get
                Return m_Date
            End Get
            'Protect the set section, we don't want to be able
            'to modifiy the date from outside the object
        End Property
        ''' <summary>
        ''' Temporary tag to hold Date
        ''' </summary>
        <Browsable(False)> _
        Public Property DateTag() As Date
            Get
                Return m_Date
            End Get
            Set(ByVal value As Date)
                'Set the date
                m_Date = value
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets view target
        ''' </summary>
        <Browsable(False)> _
        Public Property Target() As Point
            Get
                Return m_ViewTarget
            End Get
            Set(ByVal value As Point)
                m_ViewTarget = value
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets zoom factor
        ''' </summary>
        <Browsable(False)> _
        Public Property ZoomFactor() As Single
            Get
                Return m_ViewZoom
            End Get
            Set(ByVal value As Single)
                m_ViewZoom = value
            End Set
        End Property
        ''' <summary>
        ''' Gets the list of all views related to this definition
        ''' </summary>
        ''' <remarks></remarks>
        <Browsable(False)> _
        Public ReadOnly Property ViewList() As List(Of Grasshopper.GUI.Canvas.EH_NamedView)
            Get
                Return m_ViewList
            End Get
            'Protect the set section, we don't want to be able
            'to modifiy the views collection from outside the object
        End Property

#End Region

#Region "Serialization"
        Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write

            Dim DefinitionChunk As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("DefinitionProperties")
            DefinitionChunk.SetString("Name", ProjectFileName)
            DefinitionChunk.SetString("Description", Description)
            DefinitionChunk.SetString("Copyright", CopyRight)
            DefinitionChunk.SetDate("Date", [Date])

            Dim RevisionsChunk As GH_IO.Serialization.GH_IWriter = DefinitionChunk.CreateChunk("Revisions")
            ' Each count is written before its indexed chunks so that a reader knows how many to
            ' expect. For example, 3 revisions give RevisionCount 3 and chunks Revision 0, 1 and
            ' 2.
            RevisionsChunk.SetInt32("RevisionCount", Revisions.Count)
            ' With no revisions the loop is skipped and only a count of 0 is stored.
            For i As Int32 = 0 To Revisions.Count - 1
                Dim RevisionChunk As GH_IO.Serialization.GH_IWriter = RevisionsChunk.CreateChunk("Revision", i)
                Revisions.Item(i).Write(RevisionChunk)
            Next

            Dim ProjectionChunk As GH_IO.Serialization.GH_IWriter = DefinitionChunk.CreateChunk("Projection")
            ' The projection stores the view target and zoom of the canvas so the definition can
            ' reopen at the same view.
            ProjectionChunk.SetDrawingPoint("Target", Target)
            ProjectionChunk.SetSingle("Zoom", ZoomFactor)

            Dim ViewsChunk As GH_IO.Serialization.GH_IWriter = DefinitionChunk.CreateChunk("Views")
            ViewsChunk.SetInt32("ViewCount", ViewList.Count)
            ' Views follow the same rule: ViewCount, then one View chunk per index, starting at 0.
            For i As Int32 = 0 To ViewList.Count - 1
                Dim ViewChunk As GH_IO.Serialization.GH_IWriter = ViewsChunk.CreateChunk("View", i)
                ViewList.Item(i).Write(ViewChunk)
            Next

            Return True
        End Function
#End Region

    End Class

End Namespace
