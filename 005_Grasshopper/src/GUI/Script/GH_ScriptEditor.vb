Namespace Grasshopper.GUI.Script
  ''' <summary>
  ''' Window that edits the source code of a script object.
  ''' </summary>
  Public Class GH_ScriptEditor
    Inherits Windows.Forms.Form

    Public Delegate Sub SourceCodeChangedEventHandler(ByVal sender As GH_ScriptEditor)
    ''' <summary>Raised when the user accepts the code in the editor (OK).</summary>
    Public Event SourceCodeChanged As SourceCodeChangedEventHandler

    Private ReadOnly m_language As GH_ScriptLanguage
    Private ReadOnly m_owner As Kernel.IGH_DocumentObject
    Private ReadOnly m_references As New List(Of GH_CustomReference)
    Private m_blocks As New GH_CodeBlocks()
    ''' <summary>One text box per mutable block, in block order; read-only blocks are shown as labels.</summary>
    Private ReadOnly m_boxes As New List(Of Windows.Forms.TextBox)
    Private ReadOnly m_layout As New Windows.Forms.FlowLayoutPanel()

    Public Sub New()
      Me.New(GH_ScriptLanguage.None, Nothing)
    End Sub
    Public Sub New(ByVal language As GH_ScriptLanguage, ByVal owner As Kernel.IGH_DocumentObject)
      m_language = language
      m_owner = owner
      Text = If(owner Is Nothing, "Script editor", owner.NickName)
      Size = New Size(600, 500)
      m_layout.Dock = Windows.Forms.DockStyle.Fill
      m_layout.FlowDirection = Windows.Forms.FlowDirection.TopDown
      m_layout.WrapContents = False
      m_layout.AutoScroll = True
      Dim ok As New Windows.Forms.Button() With {.Text = "OK", .Dock = Windows.Forms.DockStyle.Bottom}
      AddHandler ok.Click, Sub(sender As Object, e As EventArgs)
                             RaiseEvent SourceCodeChanged(Me)
                             Close()
                           End Sub
      Controls.Add(m_layout)
      Controls.Add(ok)
    End Sub

    Public ReadOnly Property Language As GH_ScriptLanguage
      Get
        Return m_language
      End Get
    End Property

    ''' <summary>Makes sure the default assembly references plus the custom ones are registered.</summary>
    Public Sub RegisterAssemblies(Optional ByVal customReferences As List(Of GH_CustomReference) = Nothing)
      m_references.Clear()
      For Each location As String In DefaultAssemblyLocations()
        m_references.Add(New GH_CustomReference(location, Nothing))
      Next
      If customReferences IsNot Nothing Then m_references.AddRange(customReferences)
    End Sub

    Public ReadOnly Property References As List(Of GH_CustomReference)
      Get
        Return m_references
      End Get
    End Property

    ''' <summary>Replaces the contents of the editor with the given code.</summary>
    Public Sub SetSourceCode(ByVal code As GH_CodeBlocks)
      m_blocks = If(code, New GH_CodeBlocks())
      m_boxes.Clear()
      m_layout.Controls.Clear()
      For Each block As GH_CodeBlock In m_blocks
        If block.ReadOnly Then
          m_layout.Controls.Add(New Windows.Forms.Label() With {.Text = block.ToString(), .AutoSize = True, .ForeColor = Color.Gray})
        Else
          Dim box As New Windows.Forms.TextBox() With {.Multiline = True, .AcceptsReturn = True, .AcceptsTab = True, .Width = 560, .Height = 200, .ScrollBars = Windows.Forms.ScrollBars.Both, .WordWrap = False}
          box.Text = block.ToString()
          m_boxes.Add(box)
          m_layout.Controls.Add(box)
        End If
      Next
    End Sub

    ''' <summary>Gets the code in the editor: the given blocks with the mutable ones as edited.</summary>
    Public Function GetSourceCodeAsync() As Task(Of GH_CodeBlocks)
      Dim code As New GH_CodeBlocks()
      Dim index As Integer = 0
      For Each block As GH_CodeBlock In m_blocks
        If block.ReadOnly Then
          code.Add(New GH_CodeBlock(block.Lines, True))
        Else
          code.Add(New GH_CodeBlock(m_boxes(index).Lines, False))
          index += 1
        End If
      Next
      Return Task.FromResult(code)
    End Function

    ''' <summary>Appends lines of code to the last editable block.</summary>
    Public Sub AppendSourceCode(ByVal code As IEnumerable(Of String))
      If m_boxes.Count = 0 OrElse code Is Nothing Then Return
      Dim box As Windows.Forms.TextBox = m_boxes(m_boxes.Count - 1)
      box.AppendText(String.Join(Environment.NewLine, code) & Environment.NewLine)
    End Sub

    ''' <summary>The font of the code boxes.</summary>
    Public Property EditorFont As Font
      Get
        Return If(m_boxes.Count = 0, Font, m_boxes(0).Font)
      End Get
      Set(ByVal value As Font)
        For Each box As Windows.Forms.TextBox In m_boxes
          box.Font = value
        Next
      End Set
    End Property

    ''' <summary>The window that shows the editor (this form).</summary>
    Public ReadOnly Property EditorImplementation As Object
      Get
        Return Me
      End Get
    End Property

    Public Sub CenterFormOnCursor(ByVal limitToScreen As Boolean)
      GH_WindowsFormUtil.CenterFormOnCursor(Me, limitToScreen)
    End Sub

    ''' <summary>Locations of the assemblies every script references.</summary>
    Public Shared Function DefaultAssemblyLocations() As List(Of String)
      Dim types As Type() = {GetType(Object), GetType(Enumerable), GetType(Microsoft.VisualBasic.Constants), GetType(Drawing.Color),
                             GetType(Windows.Forms.Form), GetType(Xml.XmlDocument), GetType(Rhino.RhinoApp), GetType(GH_ScriptEditor)}
      Dim locations As New List(Of String)
      For Each t As Type In types
        Dim location As String = t.Assembly.Location
        If Not String.IsNullOrEmpty(location) AndAlso Not locations.Contains(location) Then locations.Add(location)
      Next
      Return locations
    End Function
  End Class
End Namespace
