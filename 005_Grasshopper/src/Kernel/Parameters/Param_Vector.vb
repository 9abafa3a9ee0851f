' Defines an expression-capable parameter for 3D vectors with an optional Unitize modifier. Raw
' Vector3d values take the PreferredCast shortcut, and persistent values come from the vector
' getters. ConvertT2Var and ConvertVar2T move values to and from GH_Variant so the inherited
' expression handling can work on them. After the base collection step, OnVolatileDataCollected
' unitizes every non-null vector while m_unitize is set. That flag is toggled from the menu, shown
' as a state tag, cleared by RemoveEffects and persisted under the Unitize key.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports Rhino.Geometry
Imports GH_IO.Serialization
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports System.Drawing

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a vector parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{56B92EAB-D121-43f7-94D3-6CD8F0DDEAD8}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9103C240-A6A9-4223-9B42-DBD19BF38E2B}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{D3D195EA-2D59-4ffa-90B1-8B7FF3369F69}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{79F9FBB3-8F1D-4d9a-88A9-F7961B1012CD}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{318DACD7-9073-4ede-B043-A0C132EB77E0}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{A50FCD4A-CF42-4c3f-8616-022761E6CC93}")>
  Public Class Param_Vector
    Inherits GH_ExpressionParam(Of GH_Vector)

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the Vector parameter.
    ''' </summary>
    Public Sub New()
      MyBase.New("Vector", "Vec", "Contains a collection of three-dimensional vectors", "Params", "Geometry")
    End Sub
#End Region

#Region "Value Getters"
    Protected Overrides Function InstantiateT() As GH_Vector
      Return New GH_Vector()
    End Function
    ''' <summary>
    ''' Only a boxed Vector3d is wrapped directly; Nothing means the shortcut does not apply.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Vector
      If TypeOf data Is Vector3d Then Return New GH_Vector(CType(data, Vector3d))
      Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing result from the getter counts as cancel, so success always carries a vector.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Vector) As GH_GetterResult
      value = GH_VectorGetter.GetVector()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' Both Nothing and an empty list count as cancel, so success means at least one vector was
    ''' picked.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Vector)) As GH_GetterResult
      value = GH_VectorGetter.GetVectors()
      If value Is Nothing OrElse value.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Menu Creation"
    Protected Overrides Function ConvertT2Var(ByVal T As GH_Vector) As GH_Variant
      ' A null item becomes an empty variant rather than Nothing, so the expression side always
      ' receives a variant object.
      If (T Is Nothing) Then Return New GH_Variant
      Return New GH_Variant(T.Value)
    End Function
    Protected Overrides Function ConvertVar2T(ByVal [var] As GH_Variant) As GH_Vector
      If ([var] Is Nothing) Then Return Nothing
      ' Only point-typed variants convert back, using their vector component; any other type, such
      ' as a number produced by an expression, yields Nothing.
      If [var].Type = GH_VariantType.point Then
        Return New GH_Vector([var]._Vector)
      Else
        Return Nothing
      End If
    End Function

    Private m_unitize As Boolean = False
    Public Property Unitize As Boolean
      Get
        Return Me.m_unitize
      End Get
      Set(ByVal value As Boolean)
        Me.m_unitize = value
      End Set
    End Property
    Protected Overrides Sub OnVolatileDataCollected()
      ' The base collection step runs first, so unitizing applies to whatever values it leaves in
      ' m_data.
      MyBase.OnVolatileDataCollected()

      If (Me.m_unitize) Then
        For Each branch As List(Of GH_Vector) In Me.m_data.Branches
          For i As Integer = 0 To branch.Count - 1
            If (branch(i) IsNot Nothing) Then
              ' Vector3d is a structure, so Unitize changes only this local copy, which is then
              ' wrapped in a new GH_Vector and stored back at the same index. Example: (3,4,0)
              ' becomes (0.6,0.8,0). A zero-length vector cannot be unitized and is stored as it
              ' was.
              Dim v As Vector3d = branch(i).Value
              v.Unitize()
              branch(i) = New GH_Vector(v)
            End If
          Next
        Next
      End If
    End Sub

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim list As GH_StateTagList = MyBase.StateTags
        ' Adds a Unitize tag to the inherited tags only while the modifier is on.
        If (Me.Unitize = True) Then
          Dim tag As New GH_StateTag_Unitize()
          list.Add(tag)
        End If
        Return list
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The item is added for inputs and outputs alike, checked to match the current flag, and
      ' then repositioned relative to the Simplify, Graft, Flatten and Reverse items.
      Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Unitize", New EventHandler(AddressOf Menu_UnitizeClicked), My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, Me.Unitize)
      item.ToolTipText = "Unitize all vectors in this parameter"
      GH_DocumentObject.Menu_MoveItem(item, "Simplify", "Graft", "Flatten", "Reverse")
    End Sub
    Private Sub Menu_UnitizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Undo is recorded before the toggle. An output also expires its owner, so new vectors are
      ' produced and unitized when the solution recomputes.
      Me.RecordUndoEvent("Unitize")
      Me.Unitize = Not Me.Unitize
      If (MyBase.Kind = GH_ParamKind.output) Then MyBase.ExpireOwner()
      MyBase.ExpireSolution(True)
    End Sub

    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Clears the Unitize modifier along with the inherited effects.
      Me.m_unitize = False
    End Sub

#End Region

#Region "Icon and Exposure Overrides"
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        ' Overrides the reported type name with the fixed text "Vector".
        Return "Vector"
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Vector_24x24
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim str As New GH_HtmlFormatter(Me)
      str.Title = "Vector parameter"
      str.Description = "Represents a collection of 3D Vectors. Vectors are interchangeable with Points, but for purposes of clarity they have their own parameter type. <BR> <BR> " + System.Environment.NewLine +
        "Vector parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      str.ContactURI = "https://discourse.teltera.com/"

      str.AddRemark("Vector values that pass through this parameter can be post-processed by an expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid vectors (an expression can return numeric data for example). <BR> " + System.Environment.NewLine +
        "If the result of an expression is not a valid vector, the corresponding data entry will be set to Null, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      str.AddRemark("Since vectors represent relative coordinates (unlike Points, which are absolute), they cannot be previewed in the viewports.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      str.AddRemark("Vectors can instantiate themselves from a number of different data types. Points, Vectors, Colours and Planes are all interchangeable.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      str.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return str.HtmlFormat()
    End Function
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{16EF3E75-E315-4899-B531-D3166B42DAC9}")
      End Get
    End Property
#End Region

#Region "IO overrides"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The key is written only while unitizing is on, ahead of the inherited data.
      If Me.m_unitize = True Then
        writer.SetBoolean("Unitize", True)
      End If
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Reset before reading so a missing key means unitizing is off.
      Me.Unitize = False
      reader.TryGetBoolean("Unitize", Me.m_unitize)
      Return MyBase.Read(reader)
    End Function
#End Region

  End Class
End Namespace
