' Stores three-dimensional vectors in a parameter that supports expressions and an optional
' unitize mode. Values arrive by direct casting of Vector3d, through interactive getter prompts,
' or as expression results converted from GH_Variant back into GH_Vector. When the unitize flag is
' set, each vector is rescaled to unit length after volatile data is collected. The same flag is
' shown as a state tag, toggled from the context menu, cleared by RemoveEffects and persisted
' through Write and Read. Changing the flag expires the solution so the data is rebuilt with the
' new setting.
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Component Parameter for Rhino.Geometry.Vector3d instances.
  ''' </summary>
  Public Class Param_Vector
    Inherits GH_ExpressionParam(Of GH_Vector)

    Public Sub New()
      MyBase.New("Vector", "Vec", "Contains a collection of three-dimensional vectors", "Params", "Geometry")

      ' Unitizing is off for a new parameter; the field is also reset by RemoveEffects and by
      ' Read.
      m_unitize = False
    End Sub

    Protected Overrides Function InstantiateT() As GH_Vector
      Return New GH_Vector()
    End Function

    ''' <summary>
    ''' Only a boxed Vector3d is wrapped here; any other object returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Vector
      If (TypeOf data Is Vector3d) Then
        Return New GH_Vector(CType(data, Vector3d))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Vector) As GH_GetterResult
      value = Getters.GH_VectorGetter.GetVector()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Vector)) As GH_GetterResult
      value = Getters.GH_VectorGetter.GetVectors()
      ' A null or empty selection counts as cancel rather than success.
      If value Is Nothing OrElse value.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Hands vectors to the expression engine as variants; a null entry becomes an empty variant
    ''' rather than Nothing.
    ''' </summary>
    Protected Overrides Function ConvertT2Var(T As GH_Vector) As GH_Variant
      If T Is Nothing Then Return New GH_Variant
      Return New GH_Variant(T.Value)
    End Function

    ''' <summary>
    ''' Converts an expression result back into a vector. Only variants typed as point are read,
    ''' through their vector accessor; a null variant or any other type produces Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_Vector
      If var Is Nothing Then Return Nothing
      If var.Type = GH_VariantType.point Then Return New GH_Vector(var._Vector)
      Return Nothing
    End Function

#Region "unitise"

    Dim m_unitize As Boolean
    Public Property Unitize() As Boolean
      Get
        Return m_unitize
      End Get
      Set(ByVal v As Boolean)
        m_unitize = v
      End Set
    End Property

    ''' <summary>
    ''' Runs after the base class has gathered volatile data, so unitizing acts on the final
    ''' collected values.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()

      'Unitise vectors
      If m_unitize Then
        ' Entries are replaced in place within each branch, so tree structure and list lengths
        ' stay the same and null entries are left untouched. For example, (3, 4, 0) has length 5
        ' and becomes (0.6, 0.8, 0).
        For Each m_list As List(Of GH_Vector) In m_data.Branches
          For j As Integer = 0 To m_list.Count - 1
            If m_list(j) Is Nothing Then Continue For

            Dim vec As Vector3d = m_list(j).Value
            vec.Unitize()
            ' A new GH_Vector is stored because Vector3d is a structure, so vec is a copy and
            ' unitizing it does not change the stored value.
            m_list(j) = New GH_Vector(vec)
          Next
        Next
      End If
    End Sub

    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        ' Extends the base tag list with a unitize marker only while the flag is on.
        Dim list As GH_StateTagList = MyBase.StateTags
        If (Me.Unitize) Then
          list.Add(New GH_StateTag_Unitize())
        End If
        Return list
      End Get
    End Property

#End Region

#Region "preview"

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' The item's checked state mirrors the current flag, and Menu_MoveItem then repositions it
      ' relative to the named existing entries.
      Dim ctl As ToolStripItem = Menu_AppendItem(menu, "Unitize", AddressOf Menu_UnitizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, Me.Unitize)
      ctl.ToolTipText = "Unitize all vectors in this parameter"
      Menu_MoveItem(ctl, "Simplify", "Graft", "Flatten", "Reverse")

    End Sub

    Private Sub Menu_UnitizeClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      ' The undo record is taken before the toggle, so undoing restores the previous flag.
      RecordUndoEvent("Unitize")
      Me.Unitize = Not Me.Unitize
      ' For output parameters the owning component is expired too, so its outputs are regenerated
      ' and collected again under the new setting; ExpireSolution(True) then triggers a new
      ' solution.
      If (MyBase.Kind = GH_ParamKind.output) Then ExpireOwner()
      ExpireSolution(True)
    End Sub

#End Region

    ''' <summary>
    ''' Removing effects also switches unitizing off, after the base class clears its own effects.
    ''' </summary>
    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      m_unitize = False
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Vector"
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Vector_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Vector parameter"
      html.Description = "Represents a collection of 3D Vectors. Vectors are interchangeable with Points, but for purposes of clarity they have their own parameter type. <BR> <BR> " & Environment.NewLine & _
                         "Vector parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "contact@plugin.example"
      html.AddRemark("Vector values that pass through this parameter can be post-processed by an expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid vectors (an expression can return numeric data for example). <BR> " & Environment.NewLine &
                     "If the result of an expression is not a valid vector, the corresponding data entry will be set to Null, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Since vectors represent relative coordinates (unlike Points, which are absolute), they cannot be previewed in the viewports.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Vectors can instantiate themselves from a number of different data types. Points, Vectors, Colours and Planes are all interchangeable.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{16EF3E75-E315-4899-B531-D3166B42DAC9}")
      End Get
    End Property

#Region "IO"

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The key is written only when unitizing is on; its absence is read back as off.
      If (Me.Unitize) Then writer.SetBoolean("Unitize", True)

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' The flag is reset first so that a file without the key loads with unitizing off instead of
      ' keeping the previous value.
      Me.Unitize = False
      reader.TryGetBoolean("Unitize", m_unitize)

      Return MyBase.Read(reader)
    End Function

#End Region

  End Class
End Namespace
