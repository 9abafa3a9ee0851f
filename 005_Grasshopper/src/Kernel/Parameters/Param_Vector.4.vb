' Holds 3D vectors with expression support: inputs are cast from Vector3d, prompted through vector
' getters, and converted to and from GH_Variant around expression evaluation. An optional unitize
' flag, set from the context menu and shown as a state tag, makes each data collection replace
' every non-null vector with its unit-length version. The flag is saved only when it is on, and
' reading resets it first.
Imports System
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Getters
Imports Grasshopper.GUI.HTML
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
''' <summary>
''' Represents a Grasshopper vector parameter and uses <see cref="GH_Vector"/> as a data type.
''' </summary>
Public Class Param_Vector
  Inherits GH_ExpressionParam(Of GH_Vector)

#Region "Constructors"
  Public Sub New()
    MyBase.New("Vector", "Vec", "Contains a collection of three-dimensional vectors", "Params", "Geometry")
  End Sub

#End Region

#Region "Overloads"
  Protected Overrides Function InstantiateT() As GH_Vector
    Return New GH_Vector()
  End Function

  ''' <summary>
  ''' Only a Vector3d is wrapped directly; any other input gives Nothing from this override.
  ''' </summary>
  Protected Overrides Function PreferredCast(data As Object) As GH_Vector
    If TypeOf data Is Vector3d Then
      Return New GH_Vector(DirectCast(data, Vector3d))
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' A Nothing result from the getter counts as a cancelled prompt.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_Vector) As GH_GetterResult
    value = GH_VectorGetter.GetVector()
    If value Is Nothing Then
      Return GH_GetterResult.cancel
    Else
      Return GH_GetterResult.success
    End If
  End Function

  ''' <summary>
  ''' Both a Nothing list and an empty list count as cancelled.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Vector)) As GH_GetterResult
    value = GH_VectorGetter.GetVectors()
    If value Is Nothing OrElse value.Count = 0 Then
      Return GH_GetterResult.cancel
    Else
      Return GH_GetterResult.success
    End If
  End Function

  ''' <summary>
  ''' A null item still produces an empty variant, so the expression keeps one entry per item.
  ''' </summary>
  Protected Overrides Function ConvertT2Var(T As GH_Vector) As GH_Variant
    If T Is Nothing Then Return New GH_Variant()
    Return New GH_Variant(T.Value)
  End Function

  ''' <summary>
  ''' Only variants of the point type convert, using their _Vector value; every other variant type
  ''' gives Nothing.
  ''' </summary>
  Protected Overrides Function ConvertVar2T(ByVal var As GH_Variant) As GH_Vector
    If var Is Nothing Then Return Nothing
    Select Case var.Type
    Case GH_VariantType.point
      Return New GH_Vector(var._Vector)
    Case Else
      Return Nothing
    End Select
  End Function

  ' If this variable is set to True, 
  ' the  OnVolatileDataCollected() method will run through a series of unitization steps.
  Dim m_unitize As Boolean = False

  ''' <summary>
  ''' Gets or sets the unitize state.
  ''' </summary>
  Public Overloads Property Unitize As Boolean
    Get
      Return m_unitize
    End Get
    Set(ByVal value As Boolean)
      m_unitize = value
    End Set
  End Property

  ''' <summary>
  ''' Collects the data and unitizes all vectors if the unitize state is set.
  ''' </summary>
  Protected Overrides Sub OnVolatileDataCollected()
    ' Unitizing runs after the base collection, on the collected data. Value is a structure, so vp
    ' is a copy: it is unitized and written back as a new GH_Vector. For example, (3,4,0) becomes
    ' (0.6,0.8,0). Null entries are left in place, and the result of Unitize is not checked.
    MyBase.OnVolatileDataCollected()
    If Me.m_unitize Then
      For Each branch In m_data.Branches
        For i As Integer = 0 To branch.Count - 1
          If Not branch(i) Is Nothing Then
            Dim vp = branch(i).Value
            vp.Unitize()
            branch(i) = New GH_Vector(vp)
          End If
        Next i
      Next branch
    End If
  End Sub

  ''' <summary>
  ''' The unitize tag appears only while Unitize is on.
  ''' </summary>
  Public Overrides ReadOnly Property StateTags As GH_StateTagList
    Get
      Dim list = MyBase.StateTags
      If Unitize Then list.Add(New GH_StateTag_Unitize)
      Return list
    End Get
  End Property

  ''' <summary>
  ''' Adds the unitize menu item to the context menu.
  ''' </summary>
  Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
    MyBase.AppendAdditionalMenuItems(menu)
    ' The check mark shows the current Unitize value.
    Dim item As ToolStripMenuItem = Menu_AppendItem(menu, "Unitize", New EventHandler(AddressOf Menu_UnitizeClicked),
                                                    My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, Me.Unitize)
    item.ToolTipText = "Unitize all vectors in this parameter"
    Menu_MoveItem(item, "Simplify", "Graft", "Flatten", "Reverse")
  End Sub
  ''' <summary>
  ''' For an output parameter the owner is expired too, so the owning component runs again and its
  ''' output passes through OnVolatileDataCollected with the new setting.
  ''' </summary>
  Private Sub Menu_UnitizeClicked(sender As Object, e As EventArgs)
    Me.RecordUndoEvent("Unitize")
    Me.Unitize = Not Unitize
    If Me.Kind = GH_ParamKind.output Then Me.ExpireOwner()
    Me.ExpireSolution(True)
  End Sub

  ''' <summary>
  ''' Resetting effects turns unitizing off as well as clearing whatever the base resets.
  ''' </summary>
  Public Overrides Sub RemoveEffects()
    MyBase.RemoveEffects()
    Me.m_unitize = False
  End Sub

  ''' <summary>Gets this parameter's exposure level will be exposed in.</summary>
  ''' <value>Primary can be used anywhere.</value>
  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      Return GH_Exposure.primary
    End Get
  End Property

  ''' <summary>
  ''' Gets the name of the type.
  ''' This name will be used by the Grasshopper UI. 
  ''' </summary>
  ''' <value>"Vector"</value>
  Public Overrides ReadOnly Property TypeName As String
    Get
      Return "Vector"
    End Get
  End Property

  ''' <summary>Gets the icon of this parameter.</summary>
  Protected Overrides ReadOnly Property Icon As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Vector_24x24
    End Get
  End Property
#End Region

#Region " Help "
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim Help As New GH_HtmlFormatter(Me) With {
      .Title = "Vector parameter",
      .Description = "Represents a collection of 3D Vectors. " &
        "Vectors are interchangeable with Points, but for purposes of clarity they have their own parameter type. <BR> <BR> " + Environment.NewLine +
        "Vector parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
      .ContactURI = "https://forum.example/"
    }

    Help.AddRemark("Vector values that pass through this parameter can be post-processed by an expression by setting a custom " +
                   "expression string in the parameter menu. Note that expressions can result in invalid vectors " +
                   "(an expression can return numeric data for example). <BR> " + Environment.NewLine +
                   "If the result of an expression is not a valid vector, the corresponding data entry will be set to Null, but it will " +
                   "not be removed from the data set in order to avoid list mismaching down the line.",
                   GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

    Help.AddRemark("Since vectors represent relative coordinates (unlike Points, which are absolute), they cannot be previewed in the viewports.",
                  GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

    Help.AddRemark("Vectors can instantiate themselves from a number of different data types. " +
                  "Points, Vectors, Colours and Planes are all interchangeable.",
                  GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

    Help.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                    GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

    Return Help.HtmlFormat()
  End Function
#End Region

#Region "Component Properties & Serialization"
  ''' <summary>
  ''' This fixed GUID identifies the parameter type in saved files.
  ''' </summary>
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{16EF3E75-E315-4899-B531-D3166B42DAC9}")
    End Get
  End Property

  ''' <summary>
  ''' The key is written only when true; a missing key reads back as off.
  ''' </summary>
  Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
    If Me.Unitize Then
      writer.SetBoolean("Unitize", True)
    End If
    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
    ' The reset matters because TryGetBoolean writes into m_unitize only when the key exists.
    Me.Unitize = False
    reader.TryGetBoolean("Unitize", m_unitize)
    Return MyBase.Read(reader)
  End Function
#End Region

End Class
End Namespace
