Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Vector parameter.
  ''' </summary>
  Public Class Param_Vector
    Inherits GH_ExpressionParam(Of GH_Vector)

    ''' <summary>
    ''' Initializes a new instance of the Param_Vector class.
    ''' </summary>
    Public Sub New()
      MyBase.New("向量", "Vec", "包含一组空间向量", "Params", "Geometry")
    End Sub

    ''' <summary>
    ''' Gets the ComponentGuid.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' This Guid identifies the parameter type in saved files and must not change.
        Return New Guid("{16ef3e75-e315-4899-b531-d3166b42dac9}")
      End Get
    End Property

    ''' <summary>
    ''' Instantiate a new GH_Vector.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Vector
      Return New GH_Vector
    End Function

    ''' <summary>
    ''' Tries to cast a Vector3d object into a GH_Vector object.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Vector
      If (TypeOf (data) Is Rhino.Geometry.Vector3d) Then
        Return New GH_Vector(CType(data, Rhino.Geometry.Vector3d))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Checks if this instance is unitized.
    ''' </summary>
    Public Property Unitize() As Boolean
      Get
        Return m_unitize
      End Get
      Set(value As Boolean)
        m_unitize = value
      End Set
    End Property

    Private m_unitize As Boolean = False

    ''' <summary>
    ''' Process newly collected volatile data.
    ''' If the Unitize boolean is set to true, this function will unitize all its Vector3d objects.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      ' The base collection runs first, so unitizing applies to the data actually collected.
      MyBase.OnVolatileDataCollected()

      If m_unitize Then
        For Each path As IList(Of GH_Vector) In m_data.Branches
          ' An index loop is used because items are replaced in place, which For Each over the
          ' list would not allow.
          For j As Integer = 0 To path.Count - 1
            ' Null items are skipped and left in place, so branch lengths stay as they were.
            If (path(j) IsNot Nothing) Then
              ' Vector3d is a structure, so Unitize changes only this local copy. A new GH_Vector
              ' has to be written back into the branch, or the change is lost.
              Dim tmp As Rhino.Geometry.Vector3d = CType(path(j).Value, Rhino.Geometry.Vector3d)
              tmp.Unitize()
              path(j) = New GH_Vector(tmp)
            End If
          Next
        Next
      End If
    End Sub

    ''' <summary>
    ''' Handles custom behaviour based on the particular unitize option
    ''' </summary>
    Public Overrides ReadOnly Property StateTags() As Kernel.GH_StateTagList
      Get
        Dim tags As GH_StateTagList = MyBase.StateTags
        ' The tag is added only while unitize is on.
        If (Unitize) Then
          Dim tag As IGH_StateTag = New GH_StateTag_Unitize
          tags.Add(tag)
        End If
        Return tags
      End Get
    End Property

    ''' <summary>
    ''' Adds an unitize option to the menu
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      Dim UnitizeMenuItem As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "单元化(&U)", AddressOf Menu_UnitizeClicked, (My.Resources.Res_ContextMenu.Modifier_Normalise_16x16), True, Unitize)
      UnitizeMenuItem.ToolTipText = "将此参数中的全部向量单元化"
      GH_DocumentObject.Menu_MoveItem(UnitizeMenuItem, "简化(&Simplify)", "Graft", "Flatten", "Reverse")
    End Sub

    ''' <summary>
    ''' Event handler for clicking the unitize option in the dropdown menu menu
    ''' </summary>
    Private Sub Menu_UnitizeClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      ' The undo event is recorded before toggling, so undo restores the previous setting.
      Me.RecordUndoEvent("单元化")
      Unitize = Not Unitize
      If Me.Kind = GH_ParamKind.output Then Me.ExpireOwner() 'Hack to make sure geometry with existing preview is updated correctly.
      ' A recompute is needed for the new setting to reach the data, since unitizing happens only
      ' during collection.
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Casts a GH_Vector to a GH_Variant
    ''' </summary>
    Protected Overrides Function ConvertT2Var(T As Types.GH_Vector) As Expressions.GH_Variant
      ' A null vector becomes an empty variant rather than Nothing.
      If T Is Nothing Then Return New Expressions.GH_Variant
      Return New Expressions.GH_Variant(T.Value)
    End Function

    ''' <summary>
    ''' Casts a GH_Variant to a GH_Vector
    ''' </summary>
    Protected Overrides Function ConvertVar2T(var As Expressions.GH_Variant) As Types.GH_Vector
      If var Is Nothing Then Return Nothing
      ' Only point-typed variants become vectors. Any other result gives Nothing, which leaves a
      ' null item in place instead of removing it.
      If var.Type = Expressions.GH_VariantType.point Then
        Return New GH_Vector(var._Vector)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Removes the unitize option on open document
    ''' </summary>
    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Clearing unitize here means removed effects leave vectors at their original length.
      m_unitize = False
    End Sub

    ''' <summary>
    ''' Prompts the user for a single vector in Rhino.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Vector) As GH_GetterResult
      value = Grasshopper.Getters.GH_VectorGetter.GetVector()
      ' Nothing from the getter means the user aborted the pick.
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Prompts the user for multiple vectors in Rhino.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Vector)) As GH_GetterResult
      value = Grasshopper.Getters.GH_VectorGetter.GetVectors()
      ' An empty selection is treated the same as a cancelled prompt.
      If value Is Nothing OrElse value.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Gets the exposure value for this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
#Region "IO"

    ''' <summary>
    ''' Gets the base type name for this Parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Vector"
      End Get
    End Property

#End Region

#Region "UI"

    ''' <summary>
    ''' Gets the icon for this Parameter type.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Vector_24x24
      End Get
    End Property

#End Region

#Region "INSTANCE DESCRIPTION"

    ''' <summary>
    ''' Gets instance description
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim f As New Grasshopper.GUI.HTML.GH_HtmlFormatter(CType(Me, IGH_InstanceDescription)) With {
        .Title = "向量参数(Vector)参数",
        .Description = "表示一组空间向量。向量可以与点互换，但为了清楚起见，它们有自己的参数类型。<BR> <BR> " +
                       Environment.NewLine + "向量参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录.",
        .ContactURI = "https://forum.example/"
      }
      f.AddRemark("通过在参数菜单中设置自订表达式字符串，可以使任何表达式对该参数传递的向量值进行后处理。请注意，表达式可能导致无效向量(例如表达式可能返回数字数据)。<BR>" +
                  Environment.NewLine + "若表达式的结果不是有效向量，则相应的数据项将被设置为Null，但不会从数据集中被移除，以免列表行不匹配。", Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.Black, Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.White)
      f.AddRemark("由于向量表示的是相对坐标(不同于点，它绝对值)，因此它们不能在视窗中预览.", Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.Black, Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.White)
      f.AddRemark("向量可以从许多不同的数据类型实例化自身。点，向量，色彩和平面都可互换.", Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.Black, Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.White)
      f.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.Black, Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.White)

      Return f.HtmlFormat()
    End Function

#End Region

#Region "(De)Serialisation"

    ''' <summary>
    ''' Writes the vector flags.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Only a True value is written. Read treats an absent key as False, so files saved with
      ' Unitize off carry no extra entry.
      If (Unitize) Then
        writer.SetBoolean("Unitize", True)
      End If
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Reads the vector flags.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Unitize = False
      ' Write stores the key only when Unitize is True, so a missing key has to mean False.
      ' Resetting first stops a reused instance from keeping an earlier True.
      reader.TryGetBoolean("Unitize", m_unitize)
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class
End Namespace
