' Holds generic objects for script components and lets the user choose a type hint and an access
' mode from the context menu. After volatile data is collected, the selected hint (m_hint) is
' applied to each item. Items that fail the cast are set to Nothing and an error message is added.
' The menu lists the entries of m_hints when ShowHints is on, and offers item/list/tree choices or
' a single list toggle depending on AllowTreeAccess. Each menu change raises an object-changed
' event and expires the solution. Write and Read store the hint id, both flags and the access mode
' so a reloaded parameter comes back in the same state.
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  '''   Generic implementation of Grasshopper.Kernel.IGH_ScriptVariable
  ''' </summary>
  Public Class Param_ScriptVariable
    Inherits Param_GenericObject

    ''' <summary>
    ''' Controls whether the type hint submenu is filled in; while False the menu shows only a
    ''' placeholder entry with no click handler.
    ''' </summary>
    Protected m_showHints As Boolean = False
    ''' <summary>
    ''' Active hint; Nothing means OnVolatileDataCollected converts nothing and InstanceDescription
    ''' shows only the base text.
    ''' </summary>
    Protected m_hint As IGH_TypeHint
    ''' <summary>
    ''' Candidates for the hint submenu, in list order; Nothing entries and entries with an empty
    ''' TypeName are skipped, and GH_HintSeparator entries become menu separators. This list is not
    ''' serialized by Write.
    ''' </summary>
    Protected m_hints As List(Of IGH_TypeHint)

    Public Sub New()
      MyBase.new()

      Name = "变量"
      NickName = "var"
      Description = "包含一组脚本友好数据"
      Category = "Maths"
      SubCategory = "Script"
    End Sub


    Public Property ShowHints() As Boolean
      Get
        Return m_showHints
      End Get
      Set(ByVal value As Boolean)
        m_showHints = value
      End Set
    End Property

    ''' <summary>
    ''' Setting this directly raises no event and does not expire anything; Menu_HintClicked does
    ''' both after assigning it.
    ''' </summary>
    Public Property TypeHint() As IGH_TypeHint
      Get
        Return m_hint
      End Get
      Set(ByVal value As IGH_TypeHint)
        m_hint = value
      End Set
    End Property

    Public Property Hints() As List(Of IGH_TypeHint)
      Get
        Return m_hints
      End Get
      Set(ByVal value As List(Of IGH_TypeHint))
        m_hints = value
      End Set
    End Property


    ''' <summary>
    ''' Runs only when a hint is set, walking every branch and slot of the collected tree; empty
    ''' branches and Nothing items are skipped.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      If (m_hint IsNot Nothing) Then
        For Each branch In m_data.Branches
          If (branch Is Nothing) Then Continue For
          For i As Integer = 0 To branch.Count - 1
            If (branch(i) Is Nothing) Then Continue For

            Dim obj As Object = Nothing
            ' A Guid hint casts the goo itself, and on success the cast output replaces the item
            ' as a GH_Guid, so downstream code receives Guid goo.
            If m_hint.TypeName.Equals("Guid", StringComparison.OrdinalIgnoreCase) Then
              If Not m_hint.Cast(branch(i), obj) Then
                ' On failure the slot is blanked rather than removed, so branch counts and item
                ' indices stay the same as before conversion.
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("从{0}到{1}类型转换失败", branch(i).TypeName, m_hint.TypeName))
                branch(i) = Nothing
              Else
                branch(i) = New GH_Guid(CType(obj, Guid))
              End If
            Else
              ' Other hints cast the item's ScriptVariable() form; here the converted obj is not
              ' stored, so a successful cast leaves the original goo in place and only failures
              ' change the tree.
              If Not m_hint.Cast(branch(i).ScriptVariable(), obj) Then
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("从{0}到{1}类型转换失败", branch(i).TypeName, m_hint.TypeName))
                branch(i) = Nothing
              End If
            End If

          Next
        Next
      End If
    End Sub

    '''<summary>
    ''' Init值
    ''' </summary>
    Protected m_allow_trees As Boolean = False

    ''' <summary>
    ''' 判断是否为是Tree
    ''' </summary>
    Public Property AllowTreeAccess() As Boolean
      Get
        Return m_allow_trees
      End Get
      Set(ByVal value As Boolean)
        m_allow_trees = value
      End Set
    End Property

    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        If (Me.TypeHint Is Nothing) Then Return MyBase.InstanceDescription
        ' Doubled braces are literal braces in String.Format, so a hint named "int" yields "{类型提示:
        ' int}" followed by a new line and the base description.
        Return String.Format("{{类型提示: {0}}}", Me.TypeHint.TypeName) & Environment.NewLine & MyBase.InstanceDescription
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me) With {
            .Title = "脚本(Script)参数",
            .Description = "表示一组脚本变量。脚本电池中使用此参数类型，以便转换和简化输入数据。Grasshopper中的全部数据都存储在特殊的类中，使得更难直接使用数据。该参数类型将一些Grasshopper类型转换为相应的基本类型:(整数，浮点数，字串，On3dPoints，OnCircles等)。<BR><BR>复杂类型不会转换，并且会在没有翻译的情况下公开。使用脚本语言的实用方法来获取有关输入数据的更多信息.",
            .ContactURI = "https://forum.example/"
        }
      help.AddRemark("默认情况下，通过脚本参数传递的全部数据都作为Variant(DotNet中的System.Object)存储，但是某些语言允许你指定将导致数据存储为非泛型类型的类型提示。只有当你确定提示有效时，才能覆盖类型提示。例如，当输入数据类型为Brep时，不允许添加[色彩]提示.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return help.HtmlFormat
    End Function

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Script_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{84FA917C-1ED8-4db3-8BE1-7BDC4A6495A2}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' Output parameters get only the base menu items; access and hint entries are added for
      ' inputs only.
      If (Kind = GH_ParamKind.output) Then Exit Sub

      ' With tree access allowed, three check items show the current Access; otherwise one item
      ' toggles between item and list.
      If m_allow_trees Then
        GH_DocumentObject.Menu_AppendItem(menu, "项访问", AddressOf Menu_ItemAccessClicked, My.Resources.Res_ContextMenu.Access_Item_16x16, True, (Me.Access = GH_ParamAccess.item))
        GH_DocumentObject.Menu_AppendItem(menu, "列访问", AddressOf Menu_ListAccessClicked, My.Resources.Res_ContextMenu.Access_List_16x16, True, (Me.Access = GH_ParamAccess.list))
        GH_DocumentObject.Menu_AppendItem(menu, "树访问", AddressOf Menu_TreeAccessClicked, My.Resources.Res_ContextMenu.Access_Tree_16x16, True, (Me.Access = GH_ParamAccess.tree))
      Else
        GH_DocumentObject.Menu_AppendItem(menu, "列表(&L)", AddressOf Menu_ListClicked, True, (Me.Access = GH_ParamAccess.list))
      End If

      Menu_AppendHintItems(menu)

    End Sub
    Private Sub Menu_AppendHintItems(ByVal menu As ToolStripDropDown)
      ' A missing or empty hint list falls back to the same disabled placeholder as ShowHints =
      ' False.
      If (Not m_showHints OrElse m_hints Is Nothing OrElse m_hints.Count = 0) Then
        GH_DocumentObject.Menu_AppendItem(menu, "类型提示(&T)", Nothing, False)
      Else
        Dim hintMenu As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "类型提示(&T)")
        For Each hint In m_hints
          If (hint Is Nothing) Then Continue For
          If (TypeOf (hint) Is GH_HintSeparator) Then
            GH_DocumentObject.Menu_AppendSeparator(hintMenu.DropDown)
            Continue For
          End If
          If (String.IsNullOrEmpty(hint.TypeName)) Then Continue For

          Dim itemChecked As Boolean = False
          ' Hints are matched by HintID rather than by reference, so a hint restored by Read
          ' through GH_TypeHintServer still checks the matching list entry.
          If ((m_hint IsNot Nothing)) Then itemChecked = (hint.HintID = m_hint.HintID)

          Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(hintMenu.DropDown, hint.TypeName, AddressOf Me.Menu_HintClicked, True, itemChecked)
          ' The hint travels on the item's Tag so Menu_HintClicked can retrieve it from the
          ' sender.
          item.Tag = hint
        Next
      End If
    End Sub
    Private Sub Menu_ListClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Flips item and list access. Any other value, tree included, is unexpected in this menu; it
      ' triggers an assertion and resets Access to item.
      Select Case Me.Access
        Case GH_ParamAccess.item
          Me.Access = GH_ParamAccess.list
        Case GH_ParamAccess.list
          Me.Access = GH_ParamAccess.item
        Case Else
          Tracing.Assert(New Guid("{CD55F9F7-73D8-4707-9286-9BD475931A00}"), String.Format("脚本变量参数具有无效的访问标志: {0}", Me.Access))
          Me.Access = GH_ParamAccess.item
      End Select

      ' Signalling a DataMapping change and then expiring makes the owner recompute with the new
      ' access mode.
      Me.OnObjectChanged(GH_ObjectEventType.DataMapping)
      Me.ExpireSolution(True)
    End Sub
    Private Sub Menu_ItemAccessClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Returns early when this mode is already active, so reselecting it causes no expiry.
      If (Access = GH_ParamAccess.item) Then Return
      Me.Access = GH_ParamAccess.item
      Me.OnObjectChanged(GH_ObjectEventType.DataMapping)
      Me.ExpireSolution(True)
    End Sub
    Private Sub Menu_ListAccessClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Access = GH_ParamAccess.list) Then Return
      Me.Access = GH_ParamAccess.list
      Me.OnObjectChanged(GH_ObjectEventType.DataMapping)
      Me.ExpireSolution(True)
    End Sub
    Private Sub Menu_TreeAccessClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Access = GH_ParamAccess.tree) Then Return
      Me.Access = GH_ParamAccess.tree
      Me.OnObjectChanged(GH_ObjectEventType.DataMapping)
      Me.ExpireSolution(True)
    End Sub
    Private Sub Menu_HintClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
      ' Reference check: clicking the already active hint does nothing. Otherwise the new hint is
      ' announced with the custom "hint_changed" event.
      If ((m_hint Is item.Tag)) Then Return

      Me.TypeHint = DirectCast(item.Tag, IGH_TypeHint)
      Me.OnObjectChanged("hint_changed", Me.TypeHint)
      Me.ExpireSolution(True)
    End Sub

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)
      ' The hint is saved by id only when one is set; a missing key reads back as no hint.
      If m_hint IsNot Nothing Then writer.SetGuid("TypeHintID", m_hint.HintID)
      writer.SetBoolean("ShowTypeHints", m_showHints)
      writer.SetBoolean("AllowTreeAccess", m_allow_trees)
      writer.SetInt32("ScriptParamAccess", CInt(Access))
      Return rc
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)

      ' Fields are reset before reading, so a key that is absent gives the default value rather
      ' than keeping prior state.
      m_hint = Nothing
      If (reader.ItemExists("TypeHint")) Then m_hint = GH_TypeHintServer.FindHintByName(reader.GetString("TypeHint"))
      ' Read after the name-based "TypeHint" key, so when both keys exist the id lookup decides
      ' the hint.
      If (reader.ItemExists("TypeHintID")) Then m_hint = GH_TypeHintServer.FindHintByID(reader.GetGuid("TypeHintID"))

      m_showHints = False
      reader.TryGetBoolean("ShowTypeHints", m_showHints)

      m_allow_trees = False
      reader.TryGetBoolean("AllowTreeAccess", m_allow_trees)

      If (reader.ItemExists("ScriptParamAccess")) Then
        Try
          ' The integer written by Write is cast back to GH_ParamAccess; any exception is
          ' swallowed, leaving Access as it was after the base Read.
          Me.Access = CType(reader.GetInt32("ScriptParamAccess"), GH_ParamAccess)
        Catch ex As Exception
          'Do nothing
        End Try
      End If

      Return rc
    End Function

  End Class
End Namespace
