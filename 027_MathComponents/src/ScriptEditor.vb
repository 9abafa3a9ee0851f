' A Windows Forms window that hosts a QWhale syntax editor for C# or VB.NET script code, in which
' some lines are locked read-only and the editable lines form a script body and an optional
' trailing block. Callers load lines with SetSourceCode, pick a language through Lexer, may fill
' code completion with RegisterMembers, and read the text back with GetSourceCode, GetScriptCode
' or GetAdditionalCode once the OK button raises SourceCodeChanged. Window size and the
' shrink-on-deactivate choice are stored in Grasshopper settings. On losing focus the window can
' collapse into a quarter-scale snapshot of itself, keeping its real bounds in Tag, and it expands
' again when activated.
Imports QWhale.Syntax.Parsers
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports System.Windows.Forms
Imports System.Text

Public Class ScriptEditor
  Inherits Form

  ' External Script Editor
  ' Quadwhale C# & VB.NET script editor 
#Region "CodeLine"
  ''' <summary>
  ''' A wrapper for source code lines, which allows the specification
  ''' of individual lines to be non-editable.
  ''' </summary>
  Public Class EditorCodeLine
    Public m_line As String
    Public m_readonly As Boolean
    Sub New()
    End Sub
    ''' <summary>
    ''' A line built from text alone is editable; only the three-argument constructor can lock it.
    ''' </summary>
    Sub New(ByVal line As String)
      m_line = line
      m_readonly = False
    End Sub
    Sub New(ByVal line As String, ByVal [readonly] As Boolean)
      m_line = line
      m_readonly = [readonly]
    End Sub
  End Class
  Public Class EditorCodeLines
    Inherits List(Of EditorCodeLine)
    ''' <summary>
    ''' Text containing CRLF becomes one entry per piece, all with the same read-only flag. If
    ''' splitting yields fewer than two pieces, the text is stored whole as one entry. For example,
    ''' "a" &amp; vbCrLf splits to just {"a"}, so that entry keeps its trailing CRLF.
    ''' </summary>
    Public Overloads Sub Add(ByVal line As String, ByVal [readonly] As Boolean)
      Dim sl As List(Of String) = StringSplit(vbCrLf, line)
      If (sl Is Nothing OrElse sl.Count < 2) Then
        MyBase.Add(New EditorCodeLine(line, [readonly]))
      Else
        For Each l As String In sl
          MyBase.Add(New EditorCodeLine(l, [readonly]))
        Next
      End If
    End Sub
    ''' <summary>
    ''' Walks the stream from one delimiter to the next and collects the text between them. Example
    ''' with vbCrLf: "a" &amp; vbCrLf &amp; "b" gives {"a", "b"}. An empty stream gives {""},
    ''' because the first search finds nothing and the empty remainder is added.
    ''' </summary>
    Public Shared Function StringSplit(ByVal delim As String, ByVal stream As String) As List(Of String)
      Dim pos_last_delim As Integer = 0
      Dim pos_next_delim As Integer = -1
      Dim f_list As New List(Of String)
      Do
        pos_next_delim = stream.IndexOf(delim, pos_last_delim)
        If pos_next_delim < 0 Then
          f_list.Add(stream.Substring(pos_last_delim))
          Exit Do
        End If

        f_list.Add(stream.Substring(pos_last_delim, pos_next_delim - pos_last_delim))
        pos_last_delim = (pos_next_delim + delim.Length)
        ' A delimiter that ends the stream adds no empty last piece, so "a" & vbCrLf & "b" &
        ' vbCrLf still gives {"a", "b"}.
        If pos_last_delim >= stream.Length Then
          Exit Do
        End If
      Loop

      Return f_list
    End Function
    ''' <summary>
    ''' Returns the position of the first editable line, or -1 when the list is empty or every line
    ''' is read-only.
    ''' </summary>
    Public ReadOnly Property FirstNonReadOnlyIndex() As Int32
      Get
        For i As Int32 = 0 To Me.Count - 1
          If (Me(i).m_readonly = False) Then
            Return i
          End If
        Next

        Return -1
      End Get
    End Property
  End Class
#End Region

#Region "Construction"
  ''' <summary>
  ''' The saved size is restored here; it falls back to 700 x 400 when nothing is stored. Both the
  ''' OK and Cancel handlers write the current size back.
  ''' </summary>
  Public Sub New()
    InitializeComponent()

    Me.Width = Grasshopper.Global_Proc.Settings.GetValue("ScriptEditor:Width", 700)
    Me.Height = Grasshopper.Global_Proc.Settings.GetValue("ScriptEditor:Height", 400)
  End Sub
#End Region

#Region "Properties"
  ''' <summary>
  ''' Read from settings on every access, so a change made through chkShrink applies to the next
  ''' deactivation without a restart.
  ''' </summary>
  Protected ReadOnly Property Shrink() As Boolean
    Get
      Return Grasshopper.Global_Proc.Settings.GetValue("ScriptEditor:ShrinkOnDeactivate", True)
    End Get
  End Property

  ''' <summary>
  ''' Select whether or not to visualise the window as shrunk to the
  ''' sides of the screen. This process is reversed when the control
  ''' gains focus again.
  ''' </summary>
  Private b_shrunk As Boolean = False

  ''' <summary>
  ''' Bring the editor into focus.
  ''' </summary>
  Private Sub ScriptEditor_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
    If (b_shrunk = True) Then
      ' Tag holds the full-size bounds saved by ScriptEditor_Deactivate. Without them there is
      ' nothing to restore to, so the window stays shrunk.
      If (Not Me.Tag Is Nothing) Then
        Dim old_bm As Image = Me.BackgroundImage
        Me.BackgroundImage = Nothing
        ' The snapshot bitmap was made in ScriptEditor_Deactivate and belongs to this form, so it
        ' is disposed once it is detached.
        If (old_bm IsNot Nothing) Then old_bm.Dispose()
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Dim r As Rectangle = CType(Me.Tag, Rectangle)
        Me.SetBounds(r.X, r.Y, r.Width, r.Height)
        For Each C As Control In Me.Controls
          C.Visible = True
        Next

        Me.b_shrunk = False
        ' This is set after the bounds are restored, because the shrunk size is smaller than this
        ' minimum.
        Me.MinimumSize = New Size(320, 200)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Send the editor to the background.
  ''' </summary>
  Private Sub ScriptEditor_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
    ' The window does not shrink when the setting is off or the cursor is still over it.
    If (Not Shrink) Then Exit Sub
    If (Me.Bounds.Contains(Cursor.Position)) Then Exit Sub
    ' The full-size bounds are kept so ScriptEditor_Activated can put the window back.
    Me.Tag = Me.Bounds

    Dim tmp_bm As New Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format32bppRgb)
    Me.DrawToBitmap(tmp_bm, New Rectangle(0, 0, Me.Width, Me.Height))

    ' The thumbnail is a quarter of each dimension, for example 700 x 400 becomes 175 x 100.
    Dim final_bm As New Bitmap(CInt(Me.Width * 0.25), CInt(Me.Height * 0.25), Imaging.PixelFormat.Format32bppRgb)
    Dim g As Graphics = Graphics.FromImage(final_bm)

    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
    g.DrawImage(tmp_bm, 0, 0, final_bm.Width, final_bm.Height)
    g.DrawRectangle(Pens.Black, 0, 0, final_bm.Width - 1, final_bm.Height - 1)
    g.Dispose()
    tmp_bm.Dispose()

    ' Clearing the minimum size and the border lets the form become exactly the thumbnail's size.
    ' The child controls are hidden so only the background image shows.
    Me.MinimumSize = New Size(0, 0)
    Me.FormBorderStyle = FormBorderStyle.None
    For Each C As Control In Me.Controls
      C.Visible = False
    Next

    ' The thumbnail stays centred on the old window. With Left 100 and Right 800 the centre is
    ' 450, so a 175-pixel-wide thumbnail starts at about 362.
    Dim pCentre As New PointF()
    pCentre.X = 0.5F * (Me.Left + Me.Right)
    pCentre.Y = 0.5F * (Me.Top + Me.Bottom)
    Me.SetBounds(CInt(pCentre.X - 0.5 * final_bm.Width), CInt(pCentre.Y - 0.5 * final_bm.Height), final_bm.Width, final_bm.Height)

    Me.BackgroundImage = final_bm
    Me.BackgroundImageLayout = ImageLayout.Center

    Me.b_shrunk = True
  End Sub
#End Region

#Region "Inherits (form)"
  Private Sub ScriptEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    ' Setting the box from the stored value raises CheckedChanged. That handler writes nothing
    ' because the value already matches.
    chkShrink.Checked = Shrink
    srcScript.SyntaxPaint.ReadonlyBackColor = Grasshopper.GUI.GH_GraphicsUtil.ScaleColour(srcScript.BackColor, 0.9)
    ' Completion delay is forced to zero here and again in the Lexer setter.
    QWhale.Syntax.SyntaxConsts.DefaultCompletionDelay = 0
  End Sub
  Private Sub srcScript_NeedCodeCompletion(ByVal sender As System.Object, ByVal e As QWhale.Syntax.CodeCompletionArgs) Handles srcScript.NeedCodeCompletion
    srcScript.CodeCompletionBox.ShowTabs = False
  End Sub

  Private Sub ScriptEditor_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
    Dim editAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(GetType(QWhale.Editor.DisplayStrings))
    MessageBox.Show(editAssembly.FullName, "QWhale", MessageBoxButtons.OK, MessageBoxIcon.Information)
  End Sub
#End Region

#Region "Properties (script)"
  Public Enum ScriptLanguage
    None
    VB
    CS
  End Enum

  Protected m_lexer As ScriptLanguage = ScriptLanguage.None

  ''' <summary>
  ''' Changing the language swaps the parser, icon and help-link text together. The completion delay
  ''' is reset even when the value is unchanged, but the rest runs only on a real change.
  ''' </summary>
  Public Property Lexer() As ScriptLanguage
    Get
      Return m_lexer
    End Get
    Set(ByVal value As ScriptLanguage)
      QWhale.Syntax.SyntaxConsts.DefaultCompletionDelay = 0
      If (m_lexer = value) Then Exit Property
      m_lexer = value

      Select Case value
        Case ScriptLanguage.None
          srcScript.Lexer = Nothing
          lblIcon.Image = Nothing
          lnkSupport.Text = String.Empty
        Case ScriptLanguage.VB
          srcScript.Lexer = VbParser
          lblIcon.Image = imgDNIcons.Images(1)
          lnkSupport.Text = "VB.NET on MSDN"
        Case ScriptLanguage.CS
          srcScript.Lexer = CsParser
          lblIcon.Image = imgDNIcons.Images(0)
          lnkSupport.Text = "C#.NET on MSDN"
      End Select

      ' Indentation is set to spaces only after a language change. Assigning the current value
      ' again exits before this point.
      srcScript.Lines.UseSpaces = True
    End Set
  End Property
#End Region

#Region "Methods (source code I/O)"
  Private Enum SourceCodeBlocks
    pre_script
    in_script
    post_script
    in_additional
    post_additional
  End Enum

  ''' <summary>
  ''' Replaces the editor contents. Each added line takes the read-only flag from the same index in
  ''' the list.
  ''' </summary>
  Public Sub SetSourceCode(ByVal lines As EditorCodeLines)
    srcScript.Text = String.Empty
    For i As Int32 = 0 To lines.Count - 1
      srcScript.Lines.Add(lines(i).m_line)
      srcScript.SetLineReadonly(i, lines(i).m_readonly)
    Next

    srcScript.Source.Lines.TabStops = New Int32() {2}
    srcScript.Selection.SmartFormatDocument()
    ' Resetting Modified after loading and formatting means the Cancel prompt appears only for
    ' edits the user made afterwards.
    srcScript.Modified = False
  End Sub
  ''' <summary>
  ''' Each editor line goes through EditorCodeLines.Add, so a line holding CRLF comes back as
  ''' several entries with the same read-only flag.
  ''' </summary>
  Public Function GetSourceCode() As EditorCodeLines
    Dim elines As New EditorCodeLines

    For i As Int32 = 0 To srcScript.Lines.Count - 1
      elines.Add(srcScript.Lines(i), srcScript.LineIsReadonly(i))
    Next
    Return elines
  End Function

  ''' <summary>
  ''' Retrieve only the code belonging ot the function body
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetScriptCode() As String
    Dim source As New System.Text.StringBuilder
    Dim source_block As SourceCodeBlocks = SourceCodeBlocks.pre_script

    ' The body is the first run of editable lines. Collection starts at the first editable line
    ' and stops at the next read-only one. For read-only and editable lines R R E E R E, only the
    ' two E lines in positions 2 and 3 are returned.
    For i As Int32 = 0 To srcScript.Lines.Count - 1
      ' This check comes before the state update so a read-only line ends the body without being
      ' appended.
      If (source_block = SourceCodeBlocks.in_script AndAlso srcScript.LineIsReadonly(i)) Then Exit For
      If (Not srcScript.LineIsReadonly(i)) Then source_block = SourceCodeBlocks.in_script

      If (source_block = SourceCodeBlocks.in_script) Then
        source.AppendLine(srcScript.Lines(i))
      End If
    Next

    Return source.ToString
  End Function

  ''' <summary>
  ''' Retrieve the code at the end of the script which exists outside the function
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetAdditionalCode() As String
    Dim source As New System.Text.StringBuilder
    Dim source_block As SourceCodeBlocks = SourceCodeBlocks.pre_script

    ' A state machine finds the second run of editable lines, the one after the read-only lines
    ' that close the body. For R R E E R E R, only the line at position 5 is returned. An empty
    ' string is returned when no such run exists.
    For i As Int32 = 0 To srcScript.Lines.Count - 1
      If (srcScript.LineIsReadonly(i)) Then
        Select Case source_block
          Case SourceCodeBlocks.in_script
            source_block = SourceCodeBlocks.post_script
          Case SourceCodeBlocks.in_additional
            source_block = SourceCodeBlocks.post_additional
        End Select
      Else
        Select Case source_block
          Case SourceCodeBlocks.pre_script
            source_block = SourceCodeBlocks.in_script
          Case SourceCodeBlocks.post_script
            source_block = SourceCodeBlocks.in_additional
        End Select
      End If

      If (source_block = SourceCodeBlocks.post_additional) Then
        Exit For
      ElseIf (source_block = SourceCodeBlocks.in_additional) Then
        source.AppendLine(srcScript.Lines(i))
      End If
    Next

    Return source.ToString
  End Function

#End Region

#Region "Methods (Code Completion)"
  ''' <summary>
  ''' Each parser gets its own reflection repository built on its own syntax tree, filled with the
  ''' same default assemblies, named members and custom assemblies. Passing no list registers only
  ''' the defaults.
  ''' </summary>
  Public Sub RegisterMembers(Optional ByVal custom_assemblies As List(Of CustomAssemblyReference) = Nothing)
    Dim RefRep As New QWhale.Syntax.CodeCompletion.ReflectionRepository(False, VbParser.SyntaxTree)
    Register_Default_Assemblies(RefRep)
    Register_Default_Members(RefRep)
    Register_Custom_Assemblies(RefRep, custom_assemblies)
    VbParser.CompletionRepository = RefRep

    RefRep = New QWhale.Syntax.CodeCompletion.ReflectionRepository(False, CsParser.SyntaxTree)
    Register_Default_Assemblies(RefRep)
    Register_Default_Members(RefRep)
    Register_Custom_Assemblies(RefRep, custom_assemblies)
    CsParser.CompletionRepository = RefRep
  End Sub
  Protected Sub Register_Default_Assemblies(ByVal refrep As QWhale.Syntax.CodeCompletion.ReflectionRepository)
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(RMA.OpenNURBS.IOn)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(RMA.Rhino.IRhinoApp)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Grasshopper.Kernel.GH_Document)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.AppDomain)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.Uri)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.Xml.ConformanceLevel)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.Data.CommandBehavior)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.Drawing.Color)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.Drawing.Color)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(System.Windows.Forms.AccessibleEvents)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Microsoft.VisualBasic.AppWinStyle)))
    refrep.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Microsoft.SqlServer.Server.DataAccessKind)))
  End Sub
#Region "Custom References"
  Public Class CustomAssemblyReference
    Public path As String
    Public assembly As System.Reflection.Assembly
  End Class
  Protected Sub Register_Custom_Assemblies(ByVal refrep As QWhale.Syntax.CodeCompletion.ReflectionRepository, ByVal assemblies As List(Of CustomAssemblyReference))
    ' A missing or empty list means no custom references. Null entries are skipped one by one.
    If (assemblies Is Nothing) Then Exit Sub
    If (assemblies.Count = 0) Then Exit Sub

    For Each ass As CustomAssemblyReference In assemblies
      If (ass Is Nothing) Then Continue For

      refrep.RegisterAssembly(ass.assembly)
    Next
  End Sub
#End Region
  ''' <summary>
  ''' These names are mapped to types so that completion can resolve members typed after app, doc
  ''' and owner in scripts.
  ''' </summary>
  Protected Sub Register_Default_Members(ByVal refrep As QWhale.Syntax.CodeCompletion.ReflectionRepository)
    refrep.RegisterType("app", GetType(RMA.Rhino.MRhinoApp))
    refrep.RegisterType("doc", GetType(RMA.Rhino.MRhinoDoc))
    refrep.RegisterType("owner", GetType(IGH_DocumentObject))
  End Sub
#End Region

#Region "Inherits (parser form); New Context Menu "
  Public Event SourceCodeChanged(ByVal sender As ScriptEditor)
#Region "MenuHandlers"
  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
    ' The size is saved before the event is raised, so it persists however the listeners react.
    Grasshopper.Global_Proc.Settings.SetValue("ScriptEditor:Width", Me.Width)
    Grasshopper.Global_Proc.Settings.SetValue("ScriptEditor:Height", Me.Height)
    RaiseEvent SourceCodeChanged(Me)
  End Sub
  Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Grasshopper.Global_Proc.Settings.SetValue("ScriptEditor:Width", Me.Width)
    Grasshopper.Global_Proc.Settings.SetValue("ScriptEditor:Height", Me.Height)

    ' When there are unsaved edits, Yes saves through the OK handler, No closes without saving,
    ' and Cancel leaves the editor open.
    If (srcScript.Modified) Then
      Select Case MsgBox("Do you want to save the changes you've made to the code?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Discard changes?")
        Case MsgBoxResult.Yes
          btnOK.PerformClick()
        Case MsgBoxResult.No
          DialogResult = Windows.Forms.DialogResult.Cancel
          Me.Close()
      End Select
    Else
      DialogResult = Windows.Forms.DialogResult.Cancel
      Me.Close()
    End If
  End Sub
  ''' <summary>
  ''' Opens the online language reference for the current lexer. Any failure to start the browser is
  ''' ignored, and nothing happens when the lexer is None.
  ''' </summary>
  Private Sub lnkSupport_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkSupport.LinkClicked
    Select Case m_lexer
      Case ScriptLanguage.CS
        Try
          System.Diagnostics.Process.Start("http://msdn.microsoft.com/en-us/library/kx37x362.aspx")
        Catch ex As Exception
        End Try
      Case ScriptLanguage.VB
        Try
          System.Diagnostics.Process.Start("http://msdn.microsoft.com/en-us/library/2x7h1hfk.aspx")
        Catch ex As Exception
        End Try
    End Select
  End Sub
  ''' <summary>
  ''' The setting is written only when the box state differs from the stored value, which avoids
  ''' redundant writes such as the one triggered at load.
  ''' </summary>
  Private Sub chkShrink_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShrink.CheckedChanged
    If (chkShrink.Checked) Then
      If (Shrink) Then
        Exit Sub
      Else
        Grasshopper.Global_Proc.Settings.SetValue("ScriptEditor:ShrinkOnDeactivate", True)
      End If
    Else
      If (Shrink = False) Then
        Exit Sub
      Else
        Grasshopper.Global_Proc.Settings.SetValue("ScriptEditor:ShrinkOnDeactivate", False)
      End If
    End If
  End Sub
#End Region
#End Region

End Class
