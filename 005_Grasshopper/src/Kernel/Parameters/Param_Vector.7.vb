' Defines the vector parameter, which holds vectors, supports expressions through variant
' conversion and offers an optional Unitize flag. Once volatile data has been collected, every
' non-null vector in every branch is replaced by its unit-length version whenever the flag is set.
' The context menu toggles the flag with undo and expiry, the state tag list shows it, and Write
' and Read store it in the file. RemoveEffects clears it together with the base effects.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Collections.Generic

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI.HTML
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Implements a Grasshopper Param&lt;GH_Vector>.
  ''' </summary>
  Public Class Param_Vector
    Inherits GH_ExpressionParam(Of GH_Vector)

    Public Sub New()
      MyBase.New("向量", "Vec", "包含一组空间向量", "Params", "Geometry")
    End Sub

    Protected Overrides Function InstantiateT() As GH_Vector
      Return New GH_Vector()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Vector
      ' Only a Rhino Vector3d struct is wrapped directly; other inputs return Nothing.
      If (TypeOf data Is Vector3d) Then
        Return New GH_Vector(DirectCast(data, Vector3d))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Vector) As GH_GetterResult
      value = Getters.GH_VectorGetter.GetVector()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As System.Collections.Generic.List(Of GH_Vector)) As GH_GetterResult
      value = Getters.GH_VectorGetter.GetVectors()
      If (value Is Nothing OrElse value.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function ConvertT2Var(ByVal T As GH_Vector) As GH_Variant
      ' A null item becomes an empty variant, so an expression still receives a value for every
      ' slot.
      If (T Is Nothing) Then Return New GH_Variant()
      Return New GH_Variant(T.Value)
    End Function

    Protected Overrides Function ConvertVar2T(ByVal var As GH_Variant) As GH_Vector
      If (var Is Nothing) Then Return Nothing
      ' A variant is turned back into a vector only when its type is point, reading its vector
      ' field; any other result becomes Nothing.
      If (var.Type = GH_VariantType.point) Then Return New GH_Vector(var._Vector)
      Return Nothing
    End Function

#Region "taggable"

    ''' <summary>
    ''' Backing field for Unitize; Read and RemoveEffects set it directly, not through the property.
    ''' </summary>
    Dim m_unitize As Boolean = False
    Property Unitize() As Boolean
      Get
        Return m_unitize
      End Get
      Set(ByVal value As Boolean)
        m_unitize = value
      End Set
    End Property

#End Region

#Region "collect data (unitize)"

    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()

      'single threaded code.
      If (m_unitize) Then
        For Each branch As List(Of GH_Vector) In m_data.Branches
          For i As Int32 = 0 To branch.Count - 1
            If (branch(i) Is Nothing) Then Continue For
            ' Value yields a copy of the Vector3d struct, so the copy is unitized and stored back
            ' as a new GH_Vector; for example, (3,4,0) becomes (0.6,0.8,0). Null items are skipped
            ' and stay null in their slots.
            Dim v = branch(i).Value
            v.Unitize()
            branch(i) = New GH_Vector(v)
          Next
        Next
      End If
    End Sub

#End Region

#Region "stateTags icon"

    Public Overrides ReadOnly Property StateTags() As Kernel.GH_StateTagList
      Get
        Dim state As GH_StateTagList = MyBase.StateTags

        ' Adds the unitize tag to the base tags only while the flag is on.
        If (Unitize) Then state.Add(New GH_StateTag_Unitize())

        Return state
      End Get
    End Property

#End Region

#Region "menu appending  (unitize)"

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' The menu item is shown checked when Unitize is currently set.
      Dim _tsmi As ToolStripItem = GH_DocumentObject.Menu_AppendItem(menu, "单元化(&U)", AddressOf Menu_UnitizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, Unitize)
      _tsmi.ToolTipText = "将此参数中的全部向量单元化"
      GH_DocumentObject.Menu_MoveItem(_tsmi, "简化(&Simplify)", "升枝(&Graft)", "摊平(&Flatten)", "倒转(&Reverse)")
    End Sub

    Private Sub Menu_UnitizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The undo event is recorded before the flag flips, so undo restores the previous state.
      RecordUndoEvent("单位化")
      Unitize = Not Unitize
      ' For an output parameter the owning component is expired as well, so it recomputes and the
      ' new flag is applied to fresh data.
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ExpireSolution(True)
    End Sub

#End Region

#Region "instance members"

    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Clears the flag together with the base effects so no unitizing remains.
      m_unitize = False
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "向量"
      End Get
    End Property

#End Region

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Vector_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim H As GH_HtmlFormatter = New GH_HtmlFormatter(Me) With {.Title = "向量参数（Vector）参数",
                                                                 .Description = "表示一组空间向量。向量可以与点互换，但为了清楚起见，它们有自己的参数类型。<BR> <BR>" _
    & System.Environment.NewLine _
    & "向量参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。",
                                                                 .ContactURI = "contact@vendor.example"}

      H.AddRemark("通过在参数菜单中设置自定义表达式字符串，可以使任何表达式对该参数传递的向量值进行后处理。请注意，表达式可能导致无效向量(例如表达式可能返回数字数据)。<BR> " _
               & System.Environment.NewLine _
                   & "若表达式的结果不是有效向量，则相应的数据项将被设置为Null，但不会从数据集中删除，以避免列表行不匹配。",
                  GH_HtmlFormatterPalette.Black,
                  GH_HtmlFormatterPalette.White)

      H.AddRemark("由于向量表示的是相对坐标（不同于点，它绝对值），因此它们不能在视窗中预览。",
                  GH_HtmlFormatterPalette.Black,
                  GH_HtmlFormatterPalette.White)

      H.AddRemark("向量可以从许多不同的数据类型实例化自身。点，向量，色彩和平面都可互换。",
                  GH_HtmlFormatterPalette.Black,
                  GH_HtmlFormatterPalette.White)

      H.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息",
                  GH_HtmlFormatterPalette.Black,
                  GH_HtmlFormatterPalette.White)

      Return H.HtmlFormat
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Dim id As New Guid("{16EF3E75-E315-4899-B531-D3166B42DAC9}")
        Return id
      End Get
    End Property

#Region "taggable read/write"

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The key is written only when the flag is on, so a missing key means off.
      If (Unitize) Then writer.SetBoolean("Unitize", True)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Reset first, because TryGetBoolean leaves m_unitize untouched when the key is absent,
      ' which would otherwise keep a stale value.
      Unitize = False
      reader.TryGetBoolean("Unitize", m_unitize)
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

End Namespace
