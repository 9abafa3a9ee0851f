' Defines a script-component parameter that holds generic data and can check or convert its
' collected values against a type hint the user picks. After the base collects volatile data, each
' non-null item is passed through the active hint's Cast. A failed cast adds an error message and
' blanks the item, and a Guid hint also swaps the item for a GH_Guid. The context menu is built
' only for inputs. It lets the user change the access mode and choose a hint from the Hints list,
' and every change expires the solution. Write and Read persist the hint by its ID together with
' the display flags and access mode, and Read resolves the ID through GH_TypeHintServer.
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports GHC = Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_ScriptVariable
    Inherits Param_GenericObject

    Public Sub New()
      MyBase.New()
      Name = "Variable"
      NickName = "var"
      Description = "包含一组便于脚本处理的数据"
      Category = "数学"
      SubCategory = "脚本"
    End Sub

    ''' <summary>
    ''' Friend, so other code in the assembly can set it directly. When it is False, the hint
    ''' submenu appears only as a disabled entry, whatever Hints holds.
    ''' </summary>
    Friend m_showHints As Boolean = False
    Public Property ShowHints() As Boolean
      Get
        Return m_showHints
      End Get
      Set(value As Boolean)
        m_showHints = value
      End Set
    End Property

    ''' <summary>
    ''' Source list for the hint submenu. It may contain Nothing entries, which are skipped, and
    ''' GH_HintSeparator entries, which become menu separators.
    ''' </summary>
    Private m_hints As List(Of IGH_TypeHint)
    ''' <summary>
    ''' The active hint. When it is Nothing, OnVolatileDataCollected leaves the collected data
    ''' untouched.
    ''' </summary>
    Private m_hint As IGH_TypeHint
    Public Property TypeHint() As IGH_TypeHint
      Get
        Return m_hint
      End Get
      Set(value As IGH_TypeHint)
        m_hint = value
      End Set
    End Property

    Public Property Hints() As List(Of IGH_TypeHint)
      Get
        Return m_hints
      End Get
      Set(value As List(Of IGH_TypeHint))
        m_hints = value
      End Set
    End Property
    ''' <summary>
    ''' Rewrites m_data in place after collection. Items that fail to cast are set to Nothing rather
    ''' than removed, so branch lengths and item indices stay the same.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      If m_hint Is Nothing Then Return

      For Each branch As List(Of IGH_Goo) In m_data.Branches
        If branch Is Nothing Then Continue For
        For i As Integer = 0 To branch.Count - 1
          If branch(i) Is Nothing Then Continue For

          Dim ptr As Object = Nothing
          ' A Guid hint casts the goo itself and stores the result back as a new GH_Guid, so the
          ' stored item's type changes.
          If m_hint.TypeName.Equals("Guid", StringComparison.OrdinalIgnoreCase) Then
            If Not m_hint.Cast(branch(i), ptr) Then
              AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("类型从 {0} 转换到 {1} 失败", branch(i).TypeName, m_hint.TypeName))
              branch(i) = Nothing
            Else
              branch(i) = New GH_Guid(DirectCast(ptr, Guid))
            End If
          Else
            ' Every other hint casts the item's ScriptVariable() value. Only the success flag is
            ' used, and a successful item stays in the branch as it was.
            If Not m_hint.Cast(branch(i).ScriptVariable(), ptr) Then
              AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("类型从 {0} 转换到 {1} 失败", branch(i).TypeName, m_hint.TypeName))
              branch(i) = Nothing
            End If
          End If
        Next
      Next
    End Sub

    ''' <summary>
    ''' Chooses between the three-way item/list/tree menu and the single List toggle.
    ''' </summary>
    Private m_allow_trees As Boolean = False
    Public Property AllowTreeAccess() As Boolean
      Get
        Return m_allow_trees
      End Get
      Set(value As Boolean)
        m_allow_trees = value
      End Set
    End Property

    ''' <summary>
    ''' With a hint set, the result reads like "{类型提示: Guid}", then a newline, then the base text.
    ''' The doubled braces escape literal braces in String.Format.
    ''' </summary>
    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        If TypeHint Is Nothing Then Return MyBase.InstanceDescription
        Return String.Format("{{类型提示: {0}}}", TypeHint.TypeName) & Environment.NewLine & MyBase.InstanceDescription
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GHC.GH_HtmlFormatter(Me) With {
        .Title = "脚本 参数",
        .Description = "代表一组脚本变量。此参数类型用于脚本组件中，以便转换和简化输入数据。Grasshopper 中的所有数据都存储在特殊类中，这使得直接使用数据更加困难。此参数类型将多种 Grasshopper 类型转换为对应的基元类型：整数、浮点数、字符串、On3dPoints、OnCircles 等。 <BR><BR> 特殊类型不会被转换，将原样暴露而不进行翻译。使用脚本语言的实用方法可获取有关输入数据的更多信息。",
        .ContactURI = "https://discourse.example/"
      }
      html.AddRemark("默认情况下，流经脚本参数的所有数据都存储为变体（.NET 中的 System.Object），但某些语言允许你指定类型提示，这将导致数据以非泛型类型存储。仅当你确定提示有效时才覆盖类型提示。例如，当输入数据类型为 Brep 时，不允许添加 [Color] 提示。", GHC.GH_HtmlFormatterPalette.Black, GHC.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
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

    ''' <summary>
    ''' Output parameters get only the base items. Access and hint entries are added for inputs
    ''' alone.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      If Kind = GH_ParamKind.output Then Return

      If m_allow_trees Then
        ' The item whose mode equals the current Access is shown checked.
        Menu_AppendItem(menu, "项访问", AddressOf Menu_ItemAccessClicked, My.Resources.Res_ContextMenu.Access_Item_16x16, True, Access = GH_ParamAccess.item)
        Menu_AppendItem(menu, "列表访问", AddressOf Menu_ListAccessClicked, My.Resources.Res_ContextMenu.Access_List_16x16, True, Access = GH_ParamAccess.list)
        Menu_AppendItem(menu, "树访问", AddressOf Menu_TreeAccessClicked, My.Resources.Res_ContextMenu.Access_Tree_16x16, True, Access = GH_ParamAccess.tree)
      Else
        ' Without tree access, this single item toggles between item and list through
        ' Menu_ListClicked. It is checked only while Access is list.
        Menu_AppendItem(menu, "List", AddressOf Menu_ListClicked, True, Access = GH_ParamAccess.list)
      End If

      Menu_AppendHintItems(menu)
    End Sub

    ''' <summary>
    ''' Always appends a "类型提示" entry. It is a disabled leaf when hints are hidden or the list is
    ''' null or empty, and a submenu otherwise.
    ''' </summary>
    Private Sub Menu_AppendHintItems(ByVal menu As ToolStripDropDown)
      ' No point in adding hints if there are none
      If Not m_showHints OrElse m_hints Is Nothing OrElse m_hints.Count = 0 Then
        Menu_AppendItem(menu, "类型提示", Nothing, False)
        Return
      End If

      Dim t_menu As ToolStripMenuItem = Menu_AppendItem(menu, "类型提示")

      For Each item As IGH_TypeHint In m_hints
        If item Is Nothing Then Continue For
        If TypeOf item Is GH_HintSeparator Then
          Menu_AppendSeparator(t_menu.DropDown)
        ElseIf String.IsNullOrEmpty(item.TypeName) = False Then
          Dim ck As Boolean = False
          ' Matching uses HintID rather than references, so a hint restored by Read is ticked
          ' whenever an entry shares its ID.
          If m_hint IsNot Nothing Then ck = (item.HintID = m_hint.HintID)
          ' The Tag carries the hint object that Menu_HintClicked assigns.
          Menu_AppendItem(t_menu.DropDown, item.TypeName, AddressOf Menu_HintClicked, True, ck).Tag = item
        End If
      Next
    End Sub

    ''' <summary>
    ''' Swaps item and list. Any other value, such as tree access read from a file, is reported
    ''' through Tracing.Assert and reset to item.
    ''' </summary>
    Private Sub Menu_ListClicked(sender As Object, e As EventArgs)
      Select Case Access
        Case GH_ParamAccess.item : Access = GH_ParamAccess.list
        Case GH_ParamAccess.list : Access = GH_ParamAccess.item
        Case Else
          Tracing.Assert(New Guid("{CD55F9F7-73D8-4707-9286-9BD475931A00}"), String.Format("脚本变量参数的访问标志无效: {0}", Access))
          Access = GH_ParamAccess.item
      End Select

      ' A DataMapping change is raised, then the solution is expired so the owner recomputes with
      ' the new access.
      OnObjectChanged(GH_ObjectEventType.DataMapping)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' The three access handlers do nothing when the mode is already selected, which avoids a
    ''' needless recompute.
    ''' </summary>
    Private Sub Menu_ItemAccessClicked(sender As Object, e As EventArgs)
      If Not Access = GH_ParamAccess.item Then
        Access = GH_ParamAccess.item
        OnObjectChanged(GH_ObjectEventType.DataMapping)
        Me.ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_ListAccessClicked(sender As Object, e As EventArgs)
      If Not Access = GH_ParamAccess.list Then
        Access = GH_ParamAccess.list
        OnObjectChanged(GH_ObjectEventType.DataMapping)
        Me.ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_TreeAccessClicked(sender As Object, e As EventArgs)
      If Not Access = GH_ParamAccess.tree Then
        Access = GH_ParamAccess.tree
        OnObjectChanged(GH_ObjectEventType.DataMapping)
        Me.ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' The Tag is compared to the current hint by reference, so picking the already active object
    ''' does nothing. A new choice raises "hint_changed" carrying that hint before the solution
    ''' expires.
    ''' </summary>
    Private Sub Menu_HintClicked(sender As Object, e As EventArgs)
      Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
      If item.Tag IsNot m_hint Then
        TypeHint = DirectCast(item.Tag, IGH_TypeHint)
        OnObjectChanged("hint_changed", TypeHint)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' TypeHintID is written only when a hint is set. Access is stored as its Int32 value.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)
      If m_hint IsNot Nothing Then
        writer.SetGuid("TypeHintID", m_hint.HintID)
      End If
      writer.SetBoolean("ShowTypeHints", m_showHints)
      writer.SetBoolean("AllowTreeAccess", m_allow_trees)
      writer.SetInt32("ScriptParamAccess", Access)
      Return rc
    End Function

    ''' <summary>
    ''' The hint is reset first. The name-based "TypeHint" key is looked up, and "TypeHintID", when
    ''' present, then overrides it.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      m_hint = Nothing
      If reader.ItemExists("TypeHint") Then
        m_hint = GH_TypeHintServer.FindHintByName(reader.GetString("TypeHint"))
      End If
      If reader.ItemExists("TypeHintID") Then
        m_hint = GH_TypeHintServer.FindHintByID(reader.GetGuid("TypeHintID"))
      End If
      ' Each flag defaults to False when its key is absent.
      m_showHints = False
      reader.TryGetBoolean("ShowTypeHints", m_showHints)

      m_allow_trees = False
      reader.TryGetBoolean("AllowTreeAccess", m_allow_trees)

      ' Just in case I screwed something up
      If reader.ItemExists("ScriptParamAccess") Then
        ' Any error from reading or converting the access value is swallowed, which leaves Access
        ' as the base Read set it.
        Try
          Access = CType(reader.GetInt32("ScriptParamAccess"), GH_ParamAccess)
        Catch ex As Exception
        End Try
      End If

      Return rc
    End Function
  End Class
End Namespace
