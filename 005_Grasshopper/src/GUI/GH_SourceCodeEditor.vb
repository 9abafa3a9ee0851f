' Keeps a shared registry of source code editors keyed by Guid, alongside instance members for
' filling an editor with lines and registering assemblies. The shared functions create, look up
' and destroy registered editors. An editor built with New directly is never put into the
' registry. Text added as a block is split into lines, and each line is passed to the single-line
' AppendLine overload.
Namespace Grasshopper.GUI

    Public Class GH_SourceCodeEditor

#Region "Private Members"

        Private m_id As Guid = Guid.Empty
        ''' <summary>
        ''' Shared by every instance and caller, so each id maps to at most one editor; an entry is
        ''' removed only through DestroyManagedEditor.
        ''' </summary>
        Private Shared m_editors As New SortedList(Of Guid, GH_SourceCodeEditor)()

#End Region


        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub

#Region "Static Implementation"

        Public Shared Function CreateManagedEditor(ByVal id As Guid) As GH_SourceCodeEditor
            ' A duplicate id yields Nothing rather than an exception from SortedList.Add, so
            ' callers must check the result and use GetManagedEditor to reach the existing editor.
            If (IsManagedEditor(id)) Then Return Nothing

            Dim editor As New GH_SourceCodeEditor()
            ' Set before registering so that ManagedID matches the key the editor is stored under.
            editor.m_id = id

            m_editors.Add(id, editor)

            Return editor
        End Function
        Public Shared Function DestroyManagedEditor(ByVal id As Guid) As Boolean
            If (Not IsManagedEditor(id)) Then Return False

            ' The editor is closed and disposed before its entry is removed, after which a new
            ' editor may be created under the same id; an unknown id returns False.
            Dim editor As GH_SourceCodeEditor = m_editors.Item(id)
            editor.Close()
            editor.Dispose()
            m_editors.Remove(id)

            Return True
        End Function
        Public Shared Function GetManagedEditor(ByVal id As Guid) As GH_SourceCodeEditor
            ' Checking first means an unknown id returns Nothing instead of throwing
            ' KeyNotFoundException from Item.
            If (Not IsManagedEditor(id)) Then Return Nothing
            Return m_editors.Item(id)
        End Function
        Public Shared Function IsManagedEditor(ByVal id As Guid) As Boolean
            Return m_editors.ContainsKey(id)
        End Function

#End Region

        Public ReadOnly Property ManagedID As Guid
            Get
                Return Me.m_id
            End Get
        End Property


        ''' <summary>
        ''' Runs the system, Grasshopper and RhinoCommon groups in that order; each call resolves
        ''' the assembly that defines a given type and passes it to RegisterAssembly.
        ''' </summary>
        Public Sub RegisterDefaultAssemblies()
            RegisterDefaultSystemNameSpaces()
            RegisterDefaultGrasshopperNameSpaces()
            RegisterDefaultRhinoCommonNameSpaces()
        End Sub
        Public Sub RegisterDefaultSystemNameSpaces()

            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Array)))
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.IO.SearchOption)))
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.Text.Encoding)))

            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.Reflection.Assembly)))
            'System.Reflection
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.Windows.Forms.PowerLineStatus)))
            'Windows.Forms
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.Xml.Formatting)))
            'System.Xml
        End Sub
        Public Sub RegisterDefaultGrasshopperNameSpaces()
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Utility)))
            'GH_Util
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Grasshopper.Kernel.GH_Arrange)))
            'Grasshopper
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Grasshopper.Kernel.Data.IGH_DataTree)))
            'Grasshopper.Data
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Grasshopper.Kernel.Types.GH_PointRefType)))
            'Grasshopper.Types
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Grasshopper.Plugin.GH_ResourceGate)))
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(GH_IO.GH_ISerializable)))
            'GH_IO
        End Sub
        Public Sub RegisterDefaultRhinoCommonNameSpaces()
            RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Rhino.RhinoApp)))
            'RhinoCommon
        End Sub
        Private Sub RegisterAssembly(ByVal assembly As System.Reflection.Assembly)

        End Sub

        Public Sub CollapseAll(ByVal line_index As Integer)

        End Sub
        Public Sub Clear()

        End Sub
        Public Sub AppendLine(ByVal line As GH_SourceCodeLine)

        End Sub
        Public Sub AppendLine(ByVal line As String, ByVal [readonly] As Boolean)

        End Sub
        Public Sub AppendLines(ByVal lines As IEnumerable(Of GH_SourceCodeLine))
            For Each l In lines
                AppendLine(l)
            Next
        End Sub
        Public Sub AppendLines(ByVal block As String, ByVal [readonly] As Boolean)
            ' The block is split on Environment.NewLine, and every resulting line gets the same
            ' read-only flag.
            Dim lines As List(Of String) = GH_SourceCodeLines.StringSplit(Environment.NewLine, block)
            For Each l In lines
                AppendLine(l, [readonly])
            Next
        End Sub

        Public ReadOnly Property CustomPanel As Panel
            Get
                Return Me.pnlCustomContent
            End Get
        End Property
        Public ReadOnly Property SC_Lines As GH_SourceCodeLines
            Get
                ' Each read builds a new, separate GH_SourceCodeLines, so changes made to a
                ' returned object are not seen by later reads.
                Return New GH_SourceCodeLines()
            End Get
        End Property

    End Class

End Namespace
