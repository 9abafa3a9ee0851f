' Provides two Rhino commands: one exports the HTML help and icons of every UI-exposed component
' into a chosen folder and writes an index page linking them, and the other opens the shared
' definition editor window. The export command gathers EH_HelpTopic objects. Each topic writes its
' own .htm and .png files and keeps names relative to the folder. It then hands the list to
' EH_HelpTopicSummary, which groups topics by category and subcategory into a table of contents
' and one table per subcategory. EH_HelpImage writes the navigation and logo images the summary
' references. The editor command keeps a single editor instance in EH_InstanceServer and clears it
' when the form closes, so the next run builds a new one.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Imports RMA.Rhino

Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.Plugin
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Plugin
  ''' <summary>
  ''' Export command; the chosen folder is remembered under the "HelpDumpFolder" setting, so the
  ''' dialog opens there on the next run.
  ''' </summary>
  Public Class EH_GrasshopperExportHelpCommand
    Inherits MRhinoCommand

    ''' <summary>
    ''' Fixed identity Rhino uses for this command, kept separate from the Grasshopper command's id
    ''' below.
    ''' </summary>
    Public Overrides Function CommandUUID() As Guid
      Return New Guid("{93F629A4-1459-4367-ADB0-80D7864136AB}")
    End Function
    Public Overrides Function EnglishCommandName() As String
      Return "GrasshopperExportHelp"
    End Function
    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
      Dim root_folder As String = EH_InstanceServer.SettingsServer.GetValue("HelpDumpFolder", String.Empty)

      ' Ask user for filepath
      Dim dialog As New FolderBrowserDialog()
      dialog.ShowNewFolderButton = True
      dialog.SelectedPath = root_folder
      dialog.Description = "Folder for Grasshopper helpfile dump"
      ' Dismissing the dialog ends the command as cancelled before any setting or file is touched.
      If dialog.ShowDialog() <> DialogResult.OK Then Return IRhinoCommand.result.cancel
      root_folder = dialog.SelectedPath

      ' Make sure directory exists
      If Not Directory.Exists(root_folder) Then Return IRhinoCommand.result.failure

      ' Saved only after the folder is confirmed to exist, so a bad path never replaces the
      ' remembered one.
      EH_InstanceServer.SettingsServer.SetValue("HelpDumpFolder", root_folder)

      ' Iterate over all topics
      Dim topics As New List(Of EH_HelpTopic)()
      ' Proxies hidden from the UI are skipped, as are proxies whose CreateNewInstance returns
      ' Nothing.
      For Each proxy As EH_ObjectProxy In EH_InstanceServer.ComponentServer.ObjectProxyCache
        If Not proxy.ExposeInUI Then Continue For

        Dim obj As IEH_DefinitionObject = proxy.CreateNewInstance()
        If obj Is Nothing Then Continue For

        Dim topic As New EH_HelpTopic()
        ' Topics with no HTML help, or whose files fail to write, return False and are left out of
        ' the summary.
        If topic.CreateTopic(obj, root_folder) Then topics.Add(topic)
      Next

      ' Create summary page
      Dim summary As New EH_HelpTopicSummary(topics)
      ' A failed index write fails the command even though topic files may already be on disk.
      If Not summary.WriteTopicSummary(root_folder) Then Return IRhinoCommand.result.failure

      ' Display summary page
      Try
        ' Opens the index with the system's default handler; a failure to launch is swallowed
        ' because the export has already succeeded.
        System.Diagnostics.Process.Start(summary.SummaryPath)
      Catch ex As Exception
      End Try

      Return IRhinoCommand.result.success
    End Function

    ''' <summary>
    ''' One component's help entry. After CreateTopic succeeds, its paths are bare file names
    ''' relative to the export folder, and the summary page links to them in that form.
    ''' </summary>
    Private Class EH_HelpTopic
      Implements IComparable(Of EH_HelpTopic)

      Protected m_icon_path As String
      Protected m_html_path As String
      Protected m_name As String
      Protected m_uuid As String
      Protected m_category As String
      Protected m_subcategory As String

      Public Function CreateTopic(ByVal obj As IEH_DefinitionObject, ByVal root_folder As String) As Boolean
        Try
          ' DirectCast throws for objects not derived from EH_DefinitionObject; the catch below
          ' turns that into a skipped topic.
          Dim htmlHelp As String = DirectCast(obj, EH_DefinitionObject).HtmlHelp_Source()
          If String.IsNullOrEmpty(htmlHelp) Then Return False

          m_name = obj.Name
          m_uuid = obj.ComponentGuid.ToString()
          m_category = obj.Category
          m_subcategory = obj.SubCategory

          ' These defaults keep file names and grouping keys non-empty, so a component with no
          ' category lands under "unspecified".
          If String.IsNullOrEmpty(m_name) Then m_name = "unspecified"
          If String.IsNullOrEmpty(m_category) Then m_category = "unspecified"
          If String.IsNullOrEmpty(m_subcategory) Then m_subcategory = "unspecified"

          ' Write HTML Help data
          m_html_path = String.Format("{0}.{1}.{2}.htm", m_category, m_subcategory, m_uuid)
          ' Category "Params", subcategory "Primitive" and a guid give
          ' "Params.Primitive.<guid>.htm"; the guid keeps names unique when components share a
          ' category and subcategory. Only the generated name is filtered, and root_folder is
          ' joined afterwards.
          m_html_path = root_folder & "\" & StripInvalidPathChars(m_html_path)
          ' A file left by an earlier export is deleted before being written again.
          If File.Exists(m_html_path) Then
            File.Delete(m_html_path)
          End If
          File.WriteAllText(m_html_path, htmlHelp)

          ' Write icon data
          If obj.Icon_24x24 IsNot Nothing Then
            m_icon_path = String.Format("{0}.{1}.{2}.png", m_category, m_subcategory, m_uuid)
            m_icon_path = root_folder & "\" & StripInvalidPathChars(m_icon_path)
            If File.Exists(m_icon_path) Then
              File.Delete(m_icon_path)
            End If
            ' Icons are optional; with no icon, m_icon_path stays Nothing and the summary leaves
            ' that table cell empty.
            obj.Icon_24x24.Save(m_icon_path)
          End If

          ' Done...
          m_html_path = String.Format("{0}.{1}.{2}.htm", m_category, m_subcategory, m_uuid)
          m_html_path = StripInvalidPathChars(m_html_path)
          If obj.Icon_24x24 IsNot Nothing Then
            m_icon_path = String.Format("{0}.{1}.{2}.png", m_category, m_subcategory, m_uuid)
            m_icon_path = StripInvalidPathChars(m_icon_path)
          End If

          Return True
        Catch ex As Exception
          ' Any I/O or cast failure rejects the topic, though a file may already have been written
          ' before the failure.
          Return False
        End Try
      End Function
      ''' <summary>
      ''' Keeps letters, digits and the listed punctuation and drops everything else, so "Math/Ops"
      ''' becomes "MathOps" and "a*b" becomes "ab".
      ''' </summary>
      Private Function StripInvalidPathChars(ByVal path As String) As String
        Dim rs As New List(Of Char)()
        For Each ch As Char In path
          If Char.IsLetterOrDigit(ch) Then
            rs.Add(ch)
          ElseIf "\.: (){}[]_+-#&".Contains(ch) Then
            rs.Add(ch)
          End If
        Next

        Return New String(rs.ToArray())
      End Function

      Public ReadOnly Property HTML_Path() As String
        Get
          Return m_html_path
        End Get
      End Property
      Public ReadOnly Property ICON_Path() As String
        Get
          Return m_icon_path
        End Get
      End Property

      Public ReadOnly Property Name() As String
        Get
          Return m_name
        End Get
      End Property
      Public ReadOnly Property UUID() As String
        Get
          Return m_uuid
        End Get
      End Property
      Public ReadOnly Property Category() As String
        Get
          Return m_category
        End Get
      End Property
      Public ReadOnly Property SubCategory() As String
        Get
          Return m_subcategory
        End Get
      End Property

      ''' <summary>
      ''' Orders topics by Name using the default culture-sensitive string comparison; the Sort
      ''' calls in the summary rely on this to list each table alphabetically.
      ''' </summary>
      Public Function CompareTo(ByVal other As EH_HelpTopic) As Integer Implements IComparable(Of EH_HelpTopic).CompareTo
        Return Name.CompareTo(other.Name)
      End Function
    End Class

    ''' <summary>
    ''' Writes a resource image as gh_help_&lt;name&gt;.png in the export folder and exposes the
    ''' file name for use in img tags.
    ''' </summary>
    Private Class EH_HelpImage
      Protected m_icon_path As String

      Public Sub New(ByVal img As System.Drawing.Image, ByVal root_folder As String, ByVal name As String)
        Try
          m_icon_path = String.Format("{0}\gh_help_{1}.png", root_folder, name)
          If File.Exists(m_icon_path) Then
            File.Delete(m_icon_path)
          End If
          img.Save(m_icon_path)
          ' Switched to the bare file name only after a successful save; if deleting or saving
          ' throws, the exception is swallowed and IconPath keeps the full path built above.
          m_icon_path = String.Format("gh_help_{0}.png", name)
        Catch ex As Exception
        End Try
      End Sub

      Public ReadOnly Property IconPath() As String
        Get
          Return m_icon_path
        End Get
      End Property
    End Class

    ''' <summary>
    ''' Builds the index page. Its topic list is emptied while writing, so a second
    ''' WriteTopicSummary call on the same instance would find no topics.
    ''' </summary>
    Private Class EH_HelpTopicSummary
      Protected m_topics As List(Of EH_HelpTopic)
      Protected m_path As String

      Public Sub New(ByVal topics As List(Of EH_HelpTopic))
        ' The list is stored, not copied, so the caller's list is what gets emptied.
        If topics Is Nothing Then Throw New ArgumentNullException()
        m_topics = topics
      End Sub
      Public Function WriteTopicSummary(ByVal root_folder As String) As Boolean
        Try
          ' Create TOC and Details
          Dim toc As New StringBuilder()
          Dim details As New StringBuilder()

          Dim img_toplink As New EH_HelpImage(My.Resources.Arrange_BringToFront, root_folder, "top")
          Dim img_catlink As New EH_HelpImage(My.Resources.Arrange_MoveForwards, root_folder, "cat")

          ' Categories are collected into a separate sorted list first, so ExtractCategory
          ' removing topics from m_topics does not disturb this loop.
          For Each category As String In FindAllCategories(m_topics)
            ' Add category to Table of content
            toc.AppendFormat("~~●~~<a href=""#{0}"">{0}</a><BR>", category)
            details.AppendFormat("<h3><a name=""{0}"">{0}</a></h3>", category)

            Dim topicsInCategory As List(Of EH_HelpTopic) = ExtractCategory(m_topics, category)

            For Each subcategory As String In FindAllSubCategories(topicsInCategory)
              Dim topicsInSubCategory As List(Of EH_HelpTopic) = ExtractSubCategory(topicsInCategory, subcategory)

              ' Add subcategory to Table of content
              toc.AppendFormat("~~~~~~●~~<a href=""#{0}{1}"">{1}</a><BR>", category, subcategory)
              details.AppendFormat("<h4><a name=""{0}{1}"">{0}.{1}</a></h4>", category, subcategory)

              ' One row per topic; column 0 holds the optional icon and column 1 the link to the
              ' topic's page.
              Dim table As New EH_HtmlTable(topicsInSubCategory.Count, 2, False)
              table.Border = 0
              table.ColumnWidth(0) = 1
              For i As Integer = 0 To topicsInSubCategory.Count - 1
                If Not String.IsNullOrEmpty(topicsInSubCategory(i).ICON_Path) Then
                  table.Content(i, 0) = String.Format("<img src=""{0}"">", topicsInSubCategory(i).ICON_Path)
                End If
                table.Content(i, 1) = String.Format("<a href=""{0}"">{1}</a>", topicsInSubCategory(i).HTML_Path, topicsInSubCategory(i).Name)
              Next
              details.Append(table.FormatHtml() & "<BR>")
              details.Append("<p style=""text-align:center""" & ">" & lf)
              ' Each subcategory block ends with links back to its category heading and to the top
              ' anchor set in page.Title.
              details.AppendFormat("<a href=""#{0}""><sub><img src=""{1}"" title=""Back to {0}"" alt=""Back to {0}""></sub></a> ", category, img_catlink.IconPath)
              details.AppendFormat("<a href=""#help_summary_top""><sub><img src=""{0}"" title=""Back to top"" alt=""Back to top""></sub></a>", img_toplink.IconPath)
              details.Append("</p>")
              details.Append("<HR><BR>")
            Next
          Next

          ' These images are written only after the loop, but the HTML only refers to them by
          ' name, so the order does not matter.
          Dim img_ghlogo As New EH_HelpImage(My.Resources.ExpHisEventHandler, root_folder, "gh_logo")
          Dim img_rhlogo As New EH_HelpImage(My.Resources.RhinoEventHandler, root_folder, "rh_logo")
          Dim img_help As New EH_HelpImage(My.Resources.Help_Help, root_folder, "help")

          ' Create summary page
          Dim page As New EH_HtmlFormatter()
          page.Title = "<a name=""help_summary_top"">" & String.Format("<img src=""{0}"">", img_help.IconPath) & " Grasshopper Help Topics</a>"
          page.Description = _
            "Welcome to the collected help topics for Grasshopper (" & EH_GrasshopperPlugin.CurrentVersion.ToString() & "). Grasshopper is a plug-in for Rhinoceros 4+ which exposes parametric and algorithmic modeling functionality. " & lf & _
            "We prefer to think of Grasshopper as a Logical Modeler because adjectives such as Parameteric, Generative, Algorithmic and Programmatic carry widespread connotations which have a tendency to confuse. " & lf & _
            "To learn more about Grasshopper, visit the User Group or the Rhino support pages: <BR><BR>" & lf & _
            String.Format("<img src=""{0}""> <a href=""http://grasshopper.rhino3d.com/"">Grasshopper Home page</a><BR>", img_ghlogo.IconPath) & lf & _
            String.Format("<img src=""{0}""> <a href=""http://groups.google.com/group/grasshopper3d/topics"">Grasshopper User Group</a><BR>", img_ghlogo.IconPath) & lf & _
            String.Format("<img src=""{0}""> <a href=""http://www.rhino3d.com/""> Rhinoceros Home Page</a><BR>", img_rhlogo.IconPath) & lf & _
            String.Format("<img src=""{0}""> <a href=""http://support.example/scripts/dnewsweb.exe?cmd=xover&group=rhino"">Rhinoceros Support page</a><BR><BR><BR>", img_rhlogo.IconPath) & lf

          page.Description &= _
            "Because Grasshopper is a highly modular program, we decided against a centralised help system since that would impose limitations on newly developed components. Instead, each component part of Grasshopper carries around its own help topic. These topics are accessible via the individual context menus and by double clicking component icons on the toolbars. <BR>" & lf & _
            "The upshot of such a decentralized system is that it is no longer possible to navigate or search the entire Help database. <BR><BR> " & lf & _
            "To overcome this limitation, Grasshopper has the ability to collect all Help topics and store them in a centralised fashion. This page is the root of that collection. It represents an evanescent instance of correctness in the turmoil that is Grasshopper development. You can generate a help collection yourself by running the _GrasshopperExportHelp command. <BR><BR> " & lf

          page.Description &= _
            "Below you will find all the components and parameters available in Grasshopper (" & EH_GrasshopperPlugin.CurrentVersion.ToString() & "). They are assembled in categories and groups similar to the Tab and Panel layout in the Grasshopper interface (though not in the same order). <BR><BR><HR>"

          page.Description &= _
            "<h3>Table Of Contents</h3>" & lf & _
            EH_HtmlFormatter.ReplaceBoxDrawingCodes(toc.ToString()) & "<BR><BR><HR>" & lf & _
            details.ToString()

          ' The version is part of the file name, so exports of different versions into one folder
          ' keep separate index pages.
          m_path = String.Format("{0}\Grasshopper({1}) Help Summary.htm", root_folder, EH_GrasshopperPlugin.CurrentVersion.ToString())
          If File.Exists(m_path) Then
            File.Delete(m_path)
          End If
          File.WriteAllText(m_path, page.HtmlFormat())

          Return True
        Catch ex As Exception
          Return False
        End Try
      End Function
      ''' <summary>
      ''' Finds distinct categories with a linear Contains check, then sorts them with the default
      ''' string ordering; ExtractCategory matches them with an ordinal comparison.
      ''' </summary>
      Private Function FindAllCategories(ByVal topics As List(Of EH_HelpTopic)) As List(Of String)
        Dim rs As New List(Of String)()
        For Each topic As EH_HelpTopic In topics
          If Not rs.Contains(topic.Category) Then
            rs.Add(topic.Category)
          End If
        Next

        rs.Sort()
        Return rs
      End Function
      Private Function FindAllSubCategories(ByVal topics As List(Of EH_HelpTopic)) As List(Of String)
        Dim rs As New List(Of String)()
        For Each topic As EH_HelpTopic In topics
          If Not rs.Contains(topic.SubCategory) Then
            rs.Add(topic.SubCategory)
          End If
        Next

        rs.Sort()
        Return rs
      End Function

      ''' <summary>
      ''' Moves matching topics out of the given list into a new one. Looping backwards keeps
      ''' RemoveAt from shifting indices not yet visited, and the result is sorted by name
      ''' afterwards.
      ''' </summary>
      Private Function ExtractCategory(ByVal topics As List(Of EH_HelpTopic), ByVal category As String) As List(Of EH_HelpTopic)
        Dim rs As New List(Of EH_HelpTopic)()
        For i As Integer = topics.Count - 1 To 0 Step -1
          If topics(i).Category.Equals(category, StringComparison.Ordinal) Then
            rs.Add(topics(i))
            topics.RemoveAt(i)
          End If
        Next

        rs.Sort()
        Return rs
      End Function
      ''' <summary>
      ''' Same move-and-remove pattern as ExtractCategory, applied to one category's topics.
      ''' </summary>
      Private Function ExtractSubCategory(ByVal topics As List(Of EH_HelpTopic), ByVal subcategory As String) As List(Of EH_HelpTopic)
        Dim rs As New List(Of EH_HelpTopic)()
        For i As Integer = topics.Count - 1 To 0 Step -1
          If topics(i).SubCategory.Equals(subcategory, StringComparison.Ordinal) Then
            rs.Add(topics(i))
            topics.RemoveAt(i)
          End If
        Next

        rs.Sort()
        Return rs
      End Function

      ''' <summary>
      ''' Stays Nothing until WriteTopicSummary reaches its file-writing step.
      ''' </summary>
      Public ReadOnly Property SummaryPath() As String
        Get
          Return m_path
        End Get
      End Property
    End Class
  End Class

  Public Class EH_GrasshopperCommand
    Inherits MRhinoCommand

    Public Overrides Function CommandUUID() As Guid
      Return New Guid("{CCE47239-FFD5-40ba-A086-6924FF58DBF5}")
    End Function
    Public Overrides Function EnglishCommandName() As String
      Return "Grasshopper"
    End Function
    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
      ' Every run is refused until the license setting has been stored as accepted.
      Dim license_accepted As Boolean = EH_InstanceServer.SettingsServer.GetValue("LicenseAgreementAccepted", False)
      If Not license_accepted Then
        RhUtil.RhinoApp().Print("You cannot run any Grasshopper commands unless you agree with the terms of the license..." & lf)
        Return IRhinoCommand.result.failure
      End If
      If EH_InstanceServer.ComponentServer Is Nothing Then
        MsgBox("Component server failed to load." & lf & "The Grasshopper command will not run.", MsgBoxStyle.Exclamation, "Grasshopper Error")
        Return IRhinoCommand.result.failure
      End If
      ' The editor is created on demand and shared through EH_InstanceServer. The close handler
      ' clears it because a form shown modelessly is disposed on close and cannot be shown again.
      If EH_InstanceServer.DefinitionEditor Is Nothing Then
        EH_InstanceServer.DefinitionEditor = New EH_DefinitionEditor()
        AddHandler EH_InstanceServer.DefinitionEditor.FormClosed, AddressOf EditorCloseHandler
      End If
      ' Running the command while the editor is open only prints a message and does not create a
      ' second window.
      If EH_InstanceServer.DefinitionEditor.Visible Then
        RhUtil.RhinoApp().Print("Editor is already visible" & lf)
      Else
        ' Runs before every Show, not only when the editor is first created.
        EH_InstanceServer.EnforceInvariantCulture()
        ' Shown modelessly and owned by Rhino's main window, so it stays above that window.
        EH_InstanceServer.DefinitionEditor.Show(RhUtil.RhinoApp().MainWnd())
      End If

      Return IRhinoCommand.result.success
    End Function

    Private Sub EditorCloseHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
      ' Unhooks first so the closed form no longer references this handler, then clears the shared
      ' slot so the next RunCommand builds a new editor.
      RemoveHandler EH_InstanceServer.DefinitionEditor.FormClosed, AddressOf EditorCloseHandler
      EH_InstanceServer.DefinitionEditor = Nothing
    End Sub
  End Class
End Namespace
