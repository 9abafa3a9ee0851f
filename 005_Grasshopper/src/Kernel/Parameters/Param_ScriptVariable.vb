' Wraps generic script data so that a script input can choose item, list or tree access and an
' optional type hint from its context menu. Menu handlers change Access or TypeHint, raise an
' object-changed event and expire the solution, which leads to data being collected again. Once
' data is collected, OnVolatileDataCollected checks each item against the current hint; items that
' fail the conversion are set to Nothing and an error is added. Write and Read keep the hint ID,
' the hint-visibility flag, the tree-access flag and the access mode with the rest of the base
' parameter state.
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Linq
Imports Grasshopper.Kernel.Parameters.Hints

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Script variable parameters are similar to other generic data parameters in Grasshopper, but they have additional
  ''' capabilities. They try to convert data into something a scripting language can use more directly; for instance,
  ''' points will be casted to Point3d and so on.
  ''' </summary>
  Public Class Param_ScriptVariable
    Inherits Param_GenericObject

    ''' <summary>
    ''' Gets or sets whether the parameter has access to element indices.
    ''' </summary>
    Public Overloads Property AllowTreeAccess As Boolean
      Get
        ' Decides which access menu AppendAdditionalMenuItems builds: three radio-style entries
        ' when True, or a single List toggle when False.
        Return Me.m_allow_trees
      End Get
      Set
        Me.m_allow_trees = Value
      End Set
    End Property

    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        ' With a hint of TypeName "Point3d" the result is "{Type hint: Point3d}", then a line
        ' break, then the base description.
        If Me.TypeHint Is Nothing Then
          Return MyBase.InstanceDescription
        Else
          ' The doubled braces escape String.Format, so they appear as literal braces around the
          ' hint text.
          Dim rc As String = String.Format("{{Type hint: {0}}}", Me.TypeHint.TypeName)
          rc += Environment.NewLine
          rc += MyBase.InstanceDescription
          Return rc
        End If
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Script parameter",
        .Description = "Represents a collection of Script variables. This parameter type is used in Script components " _
          & "in order to convert and simplify input data. All data in Grasshopper is stored in special classes that " _
          & "make it harder to use the data directly. This parameter type converts a number of Grasshopper types into " _
          & "the corresponding primitive type: (integers, floating point numbers, strings, On3dPoints, OnCircles etc.). " _
          & "<BR><BR> Esoteric types are not converted and will be exposed without translation. Use the utility methods " _
          & "of the scripting language to gain more information regarding input data.",
        .ContactURI = "https://forum.example/"
      }
      html.AddRemark("By default, all data that flows through a Script parameter is stored as a Variant (System.Object " _
        & "in DotNET), however some languages allow you to specify a type hint which will cause data to be stored as a " _
        & "non-generic type. Only override the type hint when you are certain the hint is valid. For example, it is not " _
        & "allowed to add a [Color] hint when the input data is of type Brep.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Script_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{84FA917C-1ED8-4db3-8BE1-7BDC4A6495A2}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the toolbar panels, so it is only seen where
        ' code creates it.
        Return GH_Exposure.hidden
      End Get
    End Property
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' Output parameters get no access or hint entries, because their data is produced by the
      ' script rather than fed to it.
      If (Kind <> GH_ParamKind.output) Then
        If (Me.m_allow_trees) Then
          ' The last argument ticks whichever of the three entries matches the current Access.
          GH_DocumentObject.Menu_AppendItem(menu, "Item Access", New System.EventHandler(AddressOf Me.Menu_ItemAccessClicked), My.Resources.Res_ContextMenu.Access_Item_16x16, True, (Me.Access = GH_ParamAccess.item))
          GH_DocumentObject.Menu_AppendItem(menu, "List Access", New System.EventHandler(AddressOf Me.Menu_ListAccessClicked), My.Resources.Res_ContextMenu.Access_List_16x16, True, (Me.Access = GH_ParamAccess.list))
          GH_DocumentObject.Menu_AppendItem(menu, "Tree Access", New System.EventHandler(AddressOf Me.Menu_TreeAccessClicked), My.Resources.Res_ContextMenu.Access_Tree_16x16, True, (Me.Access = GH_ParamAccess.tree))
        Else
          ' Without tree access, one checkable "List" entry switches between item and list access
          ' through Menu_ListClicked.
          GH_DocumentObject.Menu_AppendItem(menu, "List", New System.EventHandler(AddressOf Me.Menu_ListClicked), True, (Me.Access = GH_ParamAccess.list))
        End If
        Me.Menu_AppendHintItems(menu)
      End If
    End Sub
    Private Sub Menu_AppendHintItems(menu As ToolStripDropDown)
      ' When hints are hidden, or the list is Nothing or empty, a disabled "Type hint" entry is
      ' still added so the menu layout stays the same.
      If (Not Me.m_showHints OrElse Me.m_hints Is Nothing OrElse Me.m_hints.Count = 0) Then
        GH_DocumentObject.Menu_AppendItem(menu, "Type hint", Nothing, False)
      Else
        Dim hm As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Type hint")
        For Each hnt As IGH_TypeHint In Me.m_hints
          ' Nothing entries are skipped, GH_HintSeparator entries become separators, and hints
          ' with an empty TypeName get no entry.
          If (hnt IsNot Nothing) Then
            If (TypeOf hnt Is GH_HintSeparator) Then
              GH_DocumentObject.Menu_AppendSeparator(hm.DropDown)
            ElseIf (Not String.IsNullOrEmpty(hnt.TypeName)) Then
              Dim chk As Boolean = False
              If (Me.m_hint IsNot Nothing) Then
                ' Hints are matched by HintID rather than by reference, so an equal hint from
                ' another instance is still shown as checked.
                chk = hnt.HintID = Me.m_hint.HintID
              End If
              Dim itm As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(hm.DropDown, hnt.TypeName, New System.EventHandler(AddressOf Me.Menu_HintClicked), True, chk)
              ' The hint is kept in Tag so that Menu_HintClicked can read back exactly which hint
              ' was picked.
              itm.Tag = hnt
            End If
          End If
        Next hnt
      End If
    End Sub
    Private Sub Menu_ListClicked(sender As Object, e As EventArgs)
      ' Works as a toggle: item becomes list and list becomes item. Any other access, such as
      ' tree, triggers an assert and is reset to item.
      Select Case MyBase.Access
        Case GH_ParamAccess.item
          Me.Access = GH_ParamAccess.list
        Case GH_ParamAccess.list
          Me.Access = GH_ParamAccess.item
        Case Else
          Tracing.Assert(New Guid("{CD55F9F7-73D8-4707-9286-9BD475931A00}"), String.Format("Script Variable Parameter has an invalid Access flag: {0}", MyBase.Access))
          MyBase.Access = GH_ParamAccess.item
      End Select
      ' Raising DataMapping and then expiring with recompute is the same sequence every access
      ' handler uses after changing Access.
      Me.OnObjectChanged(GH_ObjectEventType.DataMapping)
      Me.ExpireSolution(True)
    End Sub
    Private Sub Menu_ItemAccessClicked(sender As Object, e As EventArgs)
      ' Choosing the access already in use does nothing, so neither an event nor a recompute
      ' happens.
      If (Me.Access <> GH_ParamAccess.item) Then
        MyBase.Access = GH_ParamAccess.item
        Me.OnObjectChanged(GH_ObjectEventType.DataMapping)
        Me.ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_ListAccessClicked(sender As Object, e As EventArgs)
      If (Me.Access <> GH_ParamAccess.list) Then
        MyBase.Access = GH_ParamAccess.list
        Me.OnObjectChanged(GH_ObjectEventType.DataMapping)
        Me.ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_TreeAccessClicked(sender As Object, e As EventArgs)
      If (Me.Access <> GH_ParamAccess.tree) Then
        MyBase.Access = GH_ParamAccess.tree
        Me.OnObjectChanged(GH_ObjectEventType.DataMapping)
        Me.ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_HintClicked(sender As Object, e As EventArgs)
      Dim itm As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
      ' Compared by reference with Tag; picking the hint already set raises no event and does not
      ' expire the solution.
      If (Me.m_hint IsNot itm.Tag) Then
        Me.TypeHint = CType(itm.Tag, IGH_TypeHint)
        ' The custom "hint_changed" event carries the new hint as its payload.
        Me.OnObjectChanged("hint_changed", Me.TypeHint)
        Me.ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' False by default; Read also resets it to False before it reads the stored value.
    ''' </summary>
    Private m_showHints As Boolean = False

    Public Property ShowHints As Boolean
      Get
        Return Me.m_showHints
      End Get
      Set
        Me.m_showHints = Value
      End Set
    End Property
    Public Property TypeHint As IGH_TypeHint
      Get
        Return Me.m_hint
      End Get
      Set
        ' Setting this property raises no event and does not expire anything. Only
        ' Menu_HintClicked does both.
        Me.m_hint = Value
      End Set
    End Property
    Public Property Hints As List(Of IGH_TypeHint)
      Get
        Return Me.m_hints
      End Get
      Set
        Me.m_hints = Value
      End Set
    End Property


    Protected Overrides Sub OnVolatileDataCollected()
      ' With no hint set, collected data passes through unchanged.
      If (Me.m_hint IsNot Nothing) Then
        For Each branch As List(Of IGH_Goo) In Me.m_data.Branches
          If (branch IsNot Nothing) Then
            For i As Integer = 0 To (branch.Count - 1)
              If (branch(i) IsNot Nothing) Then
                Dim cast As Object = Nothing
                ' A "Guid" hint, matched without regard to case, is cast from the goo itself, and
                ' on success the item is replaced by a GH_Guid. Every other hint is tried on the
                ' item's ScriptVariable form.
                If (Me.m_hint.TypeName.Equals("Guid", StringComparison.OrdinalIgnoreCase)) Then
                  If (Not m_hint.Cast(branch(i), cast)) Then
                    Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Type conversion failed from {0} to {1}", branch(i).TypeName, Me.m_hint.TypeName))
                    ' A failed item becomes Nothing instead of being removed, so the branch keeps
                    ' its length and indices, and one error message is added for each failure.
                    branch(i) = Nothing
                  Else
                    branch(i) = New GH_Guid(DirectCast(cast, System.Guid))
                  End If
                ElseIf Not Me.m_hint.Cast(branch(i).ScriptVariable, cast) Then
                  Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Type conversion failed from {0} to {1}", branch(i).TypeName, Me.m_hint.TypeName))
                  branch(i) = Nothing
                End If
              End If
            Next i
          End If
        Next branch
      End If
    End Sub

    '''<summary>
    ''' TypeHint records IGH_TypeHint objects which are used to convert data into different formats for the scripting language.
    '''</summary>
    '''<seealso cref="GH_TypeHintServer"/>
    Private m_hint As IGH_TypeHint

    ''' <summary>
    ''' Stores the list of selectable hints.
    ''' </summary>
    Private m_hints As List(Of IGH_TypeHint)

    ''' <summary>
    ''' Whether we allow branch accessing.
    ''' </summary>
    ''' <remarks>False by default.</remarks>
    Private m_allow_trees As Boolean = False

    ''' <summary>
    ''' Serializes this instance to a writer.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The base state is written first, and its result is what gets returned. The fields below
      ' add keys on top of it.
      Dim rc As Boolean = MyBase.Write(writer)
      If (Me.m_hint IsNot Nothing) Then
        ' The hint is stored only as its ID, and only when one is set. Read clears m_hint first,
        ' so a missing key means no hint.
        writer.SetGuid("TypeHintID", Me.m_hint.HintID)
      End If
      writer.SetBoolean("ShowTypeHints", Me.m_showHints)
      writer.SetBoolean("AllowTreeAccess", Me.m_allow_trees)
      ' The access mode is saved as its integer value under its own key and is applied again at
      ' the end of Read.
      writer.SetInt32("ScriptParamAccess", CInt(MyBase.Access))
      Return rc
    End Function

    ''' <summary>
    ''' Deserializes this instance from a reader.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      ' Cleared first so that a file without hint keys does not keep an earlier hint.
      Me.m_hint = Nothing
      If (reader.ItemExists("TypeHint")) Then
        ' The older name-based key is looked up first. If a TypeHintID key is also present, the
        ' lookup by ID replaces the result.
        Me.m_hint = GH_TypeHintServer.FindHintByName(reader.GetString("TypeHint"))
      End If
      If (reader.ItemExists("TypeHintID")) Then
        Me.m_hint = GH_TypeHintServer.FindHintByID(reader.GetGuid("TypeHintID"))
      End If
      ' Each flag is reset to False before TryGetBoolean, so a missing key leaves it False instead
      ' of keeping its earlier value.
      Me.m_showHints = False
      reader.TryGetBoolean("ShowTypeHints", Me.m_showHints)
      Me.m_allow_trees = False
      reader.TryGetBoolean("AllowTreeAccess", Me.m_allow_trees)
      If (reader.ItemExists("ScriptParamAccess")) Then
        Try
          ' A conversion exception here is ignored, and the access set by MyBase.Read stays in
          ' place.
          MyBase.Access = CType(reader.GetInt32("ScriptParamAccess"), GH_ParamAccess)
        Catch ex As Exception
        End Try
      End If
      Return rc
    End Function

    Public Sub New()
      MyBase.New()
      MyBase.Name = "Variable"
      MyBase.NickName = "var"
      MyBase.Description = "Contains a collection of script-friendly data"
      MyBase.Category = "Maths"
      MyBase.SubCategory = "Script"
    End Sub
  End Class

End Namespace
