' Exports the HTML help of every non-hidden component into a chosen folder, writes one summary
' page that links to it all, then opens that page. RunCommand creates an instance of each
' component from the proxy cache and hands it to GH_HelpTopic. GH_HelpTopic writes the help HTML
' and 24x24 icon to disk and keeps only relative file names. Topics that produced a file go to
' GH_HelpTopicSummary, which groups them by category and subcategory, saves navigation images
' through GH_HelpImage, and builds a table of contents plus per-subcategory link tables into the
' summary file. The chosen folder is stored in the settings for the next run.
#Region "Namespaces"

Imports System.Collections.Generic
Imports System.Text
Imports RMA.Rhino
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports System.IO

#End Region

Namespace Grasshopper.Plugin
Public Class GH_GrasshopperExportHelpCommand
    Inherits MRhinoCommand

    ''' <summary>
    ''' Holds one component's help entry; its properties are meaningful only after CreateTopic
    ''' returns True, and instances sort by Name.
    ''' </summary>
    Private Class GH_HelpTopic
        Implements IComparable(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic)

        ''' <summary>
        ''' Both paths hold full paths while the files are written and are then reset to bare file
        ''' names, which the summary uses as links within the same folder.
        ''' </summary>
        Protected m_icon_path As String
        Protected m_html_path As String

        Protected m_name As String
        Protected m_uuid As String

        ''' <summary>
        ''' Never empty after a successful CreateTopic, because blank values become "unspecified".
        ''' </summary>
        Protected m_category As String
        Protected m_subcategory As String

#Region "Constructors"

#End Region

#Region "Methods"

        ''' <summary>
        ''' Returns False, writing nothing, when the object has no help source. Any exception also
        ''' yields False, including a failed cast to GH_DocumentObject or a file error, so the
        ''' caller skips the topic.
        ''' </summary>
        Public Function CreateTopic(ByVal obj As Kernel.IGH_DocumentObject, ByVal root_folder As String) As Boolean
            Try

                Dim source As String = CType(obj, Kernel.GH_DocumentObject).HtmlHelp_Source
                If String.IsNullOrEmpty(source) Then Return False

                m_name = obj.Name
                m_uuid = obj.ComponentGuid.ToString
                m_category = obj.Category
                m_subcategory = obj.SubCategory

                If String.IsNullOrEmpty(m_name) Then m_name = "unspecified"
                If String.IsNullOrEmpty(m_category) Then m_category = "unspecified"
                If String.IsNullOrEmpty(m_subcategory) Then m_subcategory = "unspecified"

                ' File names combine category, subcategory and the component Guid, e.g. root
                ' C:\Help with Params and Geometry gives C:\Help\Params.Geometry. followed by the
                ' Guid text and .htm; the Guid keeps names apart even when two components share a
                ' name.
                m_html_path = String.Format("{0}\{1}.{2}.{3}.htm", root_folder, m_category, m_subcategory, m_uuid)
                m_html_path = StripInvalidPathChars(m_html_path)
                ' A file left by an earlier export is removed before writing, so each run leaves
                ' current content.
                If System.IO.File.Exists(m_html_path) Then System.IO.File.Delete(m_html_path)
                System.IO.File.WriteAllText(m_html_path, source)

                ' Components without a 24x24 icon leave ICON_Path as Nothing, and the summary then
                ' leaves their icon cell empty.
                If obj.Icon_24x24 IsNot Nothing Then

                    m_icon_path = String.Format("{0}\{1}.{2}.{3}.png", root_folder, m_category, m_subcategory, m_uuid)
                    m_icon_path = StripInvalidPathChars(m_icon_path)
                    If System.IO.File.Exists(m_icon_path) Then System.IO.File.Delete(m_icon_path)
                    obj.Icon_24x24.Save(m_icon_path)
                    ' The icon path is made relative for html links.
                    m_icon_path = String.Format("{0}.{1}.{2}.png", m_category, m_subcategory, m_uuid)
                    m_icon_path = StripInvalidPathChars(m_icon_path)

                End If

                ' Reset after writing: the summary page is saved in the same folder, so a bare
                ' file name works as a link.
                m_html_path = String.Format("{0}.{1}.{2}.htm", m_category, m_subcategory, m_uuid)
                m_html_path = StripInvalidPathChars(m_html_path)
                Return True

            Catch ex As Exception

                Return False

            End Try
        End Function

        ''' <summary>
        ''' Keeps letters, digits and the characters in the literal below, and drops everything
        ''' else, so the backslash and colon of the root path survive; e.g. a subcategory
        ''' "Curve/Primitive" becomes "CurvePrimitive".
        ''' </summary>
        Private Function StripInvalidPathChars(ByVal path As String) As String

            Dim cleanchars As New List(Of Char)
            For Each c As Char In path
                If Char.IsLetterOrDigit(c) Then
                    cleanchars.Add(c)

                ElseIf "\.: (){}[]_+-#&".Contains(c) Then
                    cleanchars.Add(c)
                End If
            Next

            Return New String(cleanchars.ToArray)
        End Function

#End Region

#Region "Properties"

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

#End Region

#Region "IComparable"

        ''' <summary>
        ''' Compares by Name with String.CompareTo, which is culture-sensitive; List.Sort in the
        ''' extraction helpers relies on this to order each table by component name.
        ''' </summary>
        Public Function CompareTo(ByVal other As GH_GrasshopperExportHelpCommand.GH_HelpTopic) As Integer Implements System.IComparable(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic).CompareTo
            Return Name.CompareTo(other.Name)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Saves a built-in resource image as gh_help_ plus the given name plus .png, and exposes the
    ''' relative file name for img tags.
    ''' </summary>
    Private Class GH_HelpImage

        Protected m_icon_path As String

#Region "Constructors"

        Public Sub New(ByVal img As System.Drawing.Image, ByVal root_folder As String, ByVal name As String)
            ' Errors are swallowed; if deleting or saving fails, IconPath keeps the full path
            ' instead of the relative name.
            Try

                m_icon_path = String.Format("{0}\gh_help_{1}.png", root_folder, name)
                If System.IO.File.Exists(m_icon_path) Then System.IO.File.Delete(m_icon_path)
                img.Save(m_icon_path)
                m_icon_path = String.Format("gh_help_{0}.png", name)
            Catch ex As Exception

            End Try

        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property IconPath() As String
            Get
                Return m_icon_path
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Turns the collected topics into the summary page. It keeps the caller's list, and the
    ''' extraction helpers remove topics from it while the page is built, so WriteTopicSummary
    ''' leaves it empty and a second call would find no topics.
    ''' </summary>
    Private Class GH_HelpTopicSummary

        Protected m_topics As List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic)
        Protected m_path As String

#Region "Constructors"

        Public Sub New(ByVal topics As List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic))
            If topics Is Nothing Then Throw New ArgumentNullException
            m_topics = topics
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Builds two HTML fragments side by side: toc holds the indented list of links, and con
        ''' holds the sections those links point to. The navigation images are saved first so their
        ''' relative names are ready for the back links. Any exception returns False, which makes
        ''' RunCommand report failure.
        ''' </summary>
        Public Function WriteTopicSummary(ByVal root_folder As String) As Boolean
            Try

                Dim toc As New Text.StringBuilder
                Dim con As New Text.StringBuilder

                Dim img_top As GH_GrasshopperExportHelpCommand.GH_HelpImage = New GH_GrasshopperExportHelpCommand.GH_HelpImage(My.Resources.Resources.Arrange_BringToFront, root_folder, "top")
                Dim img_cat As GH_GrasshopperExportHelpCommand.GH_HelpImage = New GH_GrasshopperExportHelpCommand.GH_HelpImage(My.Resources.Resources.Arrange_MoveForwards, root_folder, "cat")

                Dim categories As List(Of String) = FindAllCategories(m_topics)
                For Each category As String In categories

                    ' Category anchors use the category name itself. The bullet line is written
                    ' with tilde codes that ReplaceBoxDrawingCodes converts later, and only toc
                    ' goes through that conversion.
                    toc.AppendFormat("~~●~~<a href=""#{0}"">{0}</a><BR>", category)
                    con.AppendFormat("<h3><a name=""{0}"">{0}</a></h3>", category)

                    Dim cat_topics As List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic) = ExtractCategory(m_topics, category)

                    Dim subcategories As List(Of String) = FindAllSubCategories(cat_topics)
                    For Each subcategory As String In subcategories

                        Dim subcat_topics As List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic) = ExtractSubCategory(cat_topics, subcategory)

                        ' Subcategory anchors join category and subcategory without a separator,
                        ' e.g. Params and Geometry give #ParamsGeometry, so the same subcategory
                        ' under two categories gets two distinct anchors.
                        toc.AppendFormat("~~~~~~●~~<a href=""#{0}{1}"">{1}</a><BR>", category, subcategory)
                        con.AppendFormat("<h4><a name=""{0}{1}"">{0}.{1}</a></h4>", category, subcategory)

                        ' One row per topic and two columns: a narrow icon column and a link
                        ' column showing the component name.
                        Dim table As New GH_HtmlTable(subcat_topics.Count, 2, False)
                        table.Border = 0
                        table.ColumnWidth(0) = 1

                        For i As Integer = 0 To subcat_topics.Count - 1

                            ' Topics without an icon get no image tag, so the cell stays empty.
                            If Not String.IsNullOrEmpty(subcat_topics(i).ICON_Path) Then
                                table.Content(i, 0) = String.Format("<img src=""{0}"">", subcat_topics(i).ICON_Path)
                            End If
                            table.Content(i, 1) = String.Format("<a href=""{0}"">{1}</a>", subcat_topics(i).HTML_Path, subcat_topics(i).Name)

                        Next

                        con.Append(table.FormatHtml & "<BR>")


                        con.Append("<p style=""text-align:center"">" & lf)
                        ' Each subcategory ends with two image links: one back to its category
                        ' heading, one back to the help_summary_top anchor in the page title.
                        con.AppendFormat("<a href=""#{0}""><sub><img src=""{1}"" title=""Back to {0}"" alt=""Back to {0}""></sub></a> ", category, img_cat.IconPath)
                        con.AppendFormat("<a href=""#help_summary_top""><sub><img src=""{0}"" title=""Back to top"" alt=""Back to top""></sub></a>", img_top.IconPath)

                        con.Append("</p>")
                        con.Append("<HR><BR>")

                    Next

                Next

                Dim img_gh As GH_GrasshopperExportHelpCommand.GH_HelpImage = New GH_GrasshopperExportHelpCommand.GH_HelpImage(My.Resources.Resources.ExpHisEventHandler, root_folder, "gh_logo")
                Dim img_rh As GH_GrasshopperExportHelpCommand.GH_HelpImage = New GH_GrasshopperExportHelpCommand.GH_HelpImage(My.Resources.Resources.RhinoEventHandler, root_folder, "rh_logo")
                Dim img_help As GH_GrasshopperExportHelpCommand.GH_HelpImage = New GH_GrasshopperExportHelpCommand.GH_HelpImage(My.Resources.Resources.Help_Help, root_folder, "help")

                Dim formatter As New GH_HtmlFormatter
                ' The title carries the help_summary_top anchor, so the name must match the back
                ' links written in the loop.
                formatter.Title = "<a name=""help_summary_top"">" & String.Format("<img src=""{0}"">", img_help.IconPath) & " Grasshopper Help Topics</a>"
                formatter.Description = "Welcome to the collected help topics for Grasshopper (" & GH_GrasshopperPlugin.CurrentVersion.ToString & "). Grasshopper is a plug-in for Rhinoceros 4+ which exposes parametric and algorithmic modeling functionality. " & lf & _
                                        "We prefer to think of Grasshopper as a Logical Modeler because adjectives such as Parameteric, Generative, Algorithmic and Programmatic carry widespread connotations which have a tendency to confuse. " & lf & _
                                        "To learn more about Grasshopper, visit the User Group or the Rhino support pages: <BR><BR>" & lf & _
                                        String.Format("<img src=""{0}""> <a href=""http://www.product-home.example/"">Grasshopper Home page</a><BR>", img_gh.IconPath) & lf & _
                                        String.Format("<img src=""{0}""> <a href=""http://www.user-group.example/topics"">Grasshopper User Group</a><BR>", img_gh.IconPath) & lf & _
                                        String.Format("<img src=""{0}""> <a href=""http://www.modeler-home.example/""> Rhinoceros Home Page</a><BR>", img_rh.IconPath) & lf & _
                                        String.Format("<img src=""{0}""> <a href=""http://support.example/scripts/dnewsweb.exe?cmd=xover&group=rhino"">Rhinoceros Support page</a><BR><BR><BR>", img_rh.IconPath) & lf
                formatter.Description &= "Because Grasshopper is a highly modular program, we decided against a centralised help system since that would impose limitations on newly developed components. Instead, " & _
                                        "each component part of Grasshopper carries around its own help topic. These topics are accessible via the individual context menus and by double clicking component icons on the toolbars. <BR>" & lf & _
                                        "The upshot of such a decentralized system is that it is no longer possible to navigate or search the entire Help database. <BR><BR> " & lf & _
                                        "To overcome this limitation, Grasshopper has the ability to collect all Help topics and store them in a centralised fashion. This page is the root of that collection. It represents an evanescent " & _
                                        "instance of correctness in the turmoil that is Grasshopper development. You can generate a help collection yourself by running the _GrasshopperExportHelp command. <BR><BR> " & lf
                formatter.Description &= "Below you will find all the components and parameters available in Grasshopper (" & GH_GrasshopperPlugin.CurrentVersion.ToString & "). They are assembled in categories " & _
                                         "and groups similar to the Tab and Panel layout in the Grasshopper interface (though not in the same order). <BR><BR><HR>"
                ' The table of contents comes after the fixed introduction and before all category
                ' sections.
                formatter.Description &= "<h3>Table Of Contents</h3>" & lf & _
                                         GH_HtmlFormatter.ReplaceBoxDrawingCodes(toc.ToString) & "<BR><BR><HR>" & lf & _
                                         con.ToString

                ' The summary file name includes the plugin version, so exports of different
                ' versions can share a folder, while a repeat export of the same version replaces
                ' the old summary.
                m_path = String.Format("{0}\Grasshopper({1}) Help Summary.htm", root_folder, GH_GrasshopperPlugin.CurrentVersion.ToString)
                If System.IO.File.Exists(m_path) Then System.IO.File.Delete(m_path)
                System.IO.File.WriteAllText(m_path, formatter.HtmlFormat)

                Return True

            Catch ex As Exception

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Collects each distinct category once, then sorts the list so sections appear
        ''' alphabetically whatever the proxy order.
        ''' </summary>
        Private Function FindAllCategories(ByVal topics As List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic)) As List(Of String)

            Dim categories As New List(Of String)
            For Each topic As GH_GrasshopperExportHelpCommand.GH_HelpTopic In topics
                If categories.Contains(topic.Category) Then Continue For
                categories.Add(topic.Category)
            Next

            categories.Sort()
            Return categories

        End Function

        ''' <summary>
        ''' Works like FindAllCategories, but over the subcategories of one category's topics.
        ''' </summary>
        Private Function FindAllSubCategories(ByVal topics As List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic)) As List(Of String)

            Dim subcategories As New List(Of String)
            For Each topic As GH_GrasshopperExportHelpCommand.GH_HelpTopic In topics
                If subcategories.Contains(topic.SubCategory) Then Continue For
                subcategories.Add(topic.SubCategory)
            Next

            subcategories.Sort()
            Return subcategories

        End Function

        ''' <summary>
        ''' Moves matching topics out of the given list. Walking backwards keeps RemoveAt from
        ''' shifting indices not yet visited. Matches are collected in reverse, and the Sort by name
        ''' restores order. The ordinal comparison matches the equality List.Contains used when the
        ''' categories were collected, so every listed category finds its topics.
        ''' </summary>
        Private Function ExtractCategory(ByVal topics As List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic), ByVal category As String) As List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic)
            Dim cat_topics As New List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic)

            For i As Integer = topics.Count - 1 To 0 Step -1
                If topics(i).Category.Equals(category, StringComparison.Ordinal) Then
                    cat_topics.Add(topics(i))
                    topics.RemoveAt(i)
                End If
            Next

            cat_topics.Sort()
            Return cat_topics

        End Function

        ''' <summary>
        ''' Applies the same removal as ExtractCategory to subcategories within one category's list,
        ''' which it empties as the subcategories are processed.
        ''' </summary>
        Private Function ExtractSubCategory(ByVal topics As List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic), ByVal subcategory As String) As List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic)
            Dim cat_topics As New List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic)

            For i As Integer = topics.Count - 1 To 0 Step -1
                If topics(i).SubCategory.Equals(subcategory, StringComparison.Ordinal) Then
                    cat_topics.Add(topics(i))
                    topics.RemoveAt(i)
                End If
            Next

            cat_topics.Sort()
            Return cat_topics

        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Full path of the written summary; Nothing until WriteTopicSummary has reached the point
        ''' of writing the file.
        ''' </summary>
        Public ReadOnly Property SummaryPath() As String
            Get
                Return m_path
            End Get
        End Property

#End Region

    End Class

#Region "Overrides"
    Public Overrides Function CommandUUID() As Guid
        Return New Guid("{93F629A4-1459-4367-ADB0-80D7864136AB}")
    End Function
    Public Overrides Function EnglishCommandName() As String
        Return "GrasshopperExportHelp"
    End Function
    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result

        ' The last folder used, or empty on the first run, which gives the dialog no preset
        ' folder.
        Dim folder_path As String = Global_Proc.Settings.GetValue("Help:ExportFolder", String.Empty)

        Dim dialog As New FolderBrowserDialog
        dialog.ShowNewFolderButton = True
        dialog.SelectedPath = folder_path
        dialog.Description = "Folder for Grasshopper helpfile dump"
        If dialog.ShowDialog() <> DialogResult.OK Then Return IRhinoCommand.result.cancel
        folder_path = dialog.SelectedPath

        ' Only an existing folder is stored, so a bad choice doesn't replace the saved default.
        If Not Directory.Exists(folder_path) Then Return IRhinoCommand.result.failure
        Global_Proc.Settings.SetValue("Help:ExportFolder", folder_path)

        Dim topics As New List(Of GH_GrasshopperExportHelpCommand.GH_HelpTopic)
        ' Each non-hidden proxy is instantiated to read its help; proxies that return no instance
        ' are skipped, as are topics that CreateTopic rejects.
        For Each proxy As Kernel.GH_ObjectProxy In GH_InstanceServer.ComponentServer.ObjectProxyCache
            If proxy.Exposure = Kernel.GH_Exposure.hidden Then Continue For

            Dim obj As Kernel.IGH_DocumentObject = proxy.CreateNewInstance
            If obj Is Nothing Then Continue For

            Dim topic As New GH_HelpTopic
            If topic.CreateTopic(obj, folder_path) Then
                topics.Add(topic)
            End If

        Next

        Dim summary As GH_HelpTopicSummary = New GH_HelpTopicSummary(topics)
        ' A failed summary makes the command fail. A failure to open it with the default
        ' program is swallowed, and the command still reports success.
        If Not summary.WriteTopicSummary(folder_path) Then Return IRhinoCommand.result.failure

        Try
            ' Opens the summary with whatever program the system associates with .htm files.
            Diagnostics.Process.Start(summary.SummaryPath)
        Catch ex As Exception

        End Try

        Return IRhinoCommand.result.success
    End Function

#End Region
End Class
End Namespace
