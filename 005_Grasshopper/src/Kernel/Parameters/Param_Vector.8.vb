' Defines the 3D vector parameter, with casting from Vector3d, interactive prompts, and conversion
' to and from expression variants. It adds an optional Unitize mode. After volatile data is
' collected, this mode replaces every non-null vector in every branch with its unit-length
' version. The m_unitize flag is the single piece of state that ties several parts together: the
' menu toggle, the state tag, RemoveEffects and the Write/Read pair all act on it. Toggling the
' flag records an undo step and then expires the solution, so the data is recomputed with the new
' setting.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Getters
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Vector
    Inherits GH_ExpressionParam(Of GH_Vector)

    Public Sub New()
      ' The base class receives the name, nickname, description, category and subcategory;
      ' unitizing starts switched off.
      MyBase.New("Vector", "Vec", "Contains a collection of three-dimensional vectors", "Params", "Geometry")
      m_unitize = False
    End Sub
    Protected Overrides Function InstantiateT() As GH_Vector
      Return New GH_Vector
    End Function

    ''' <summary>
    ''' Context: Defined in Grasshopper.Kernel.GH_Param`1.
    ''' If data is convertible into an instance of T, then do so and return that instance.
    ''' Otherwise, return Nothing. 
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Vector
      ' Only a Rhino Vector3d is wrapped here; all other inputs return Nothing, meaning there is
      ' no preferred cast.
      If (TypeOf data Is Rhino.Geometry.Vector3d) Then _
        Return New GH_Vector(DirectCast(data, Rhino.Geometry.Vector3d))
      Return Nothing
    End Function

#Region " Value Getters "
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Vector) As GH_GetterResult
      value = GH_VectorGetter.GetVector()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Vector)) As GH_GetterResult
      ' As with the single-value prompt, a Nothing or empty result is reported as cancel.
      value = GH_VectorGetter.GetVectors()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      If (value.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region " Data Conversion "
    Protected Overrides Function ConvertT2Var(ByVal T As GH_Vector) As Expressions.GH_Variant
      ' A null item becomes an empty variant, so the expression still receives one value for each
      ' entry.
      If T Is Nothing Then Return New Expressions.GH_Variant()
      Return New Expressions.GH_Variant(T.Value)
    End Function
    Protected Overrides Function ConvertVar2T(ByVal var As Expressions.GH_Variant) As GH_Vector
      If var Is Nothing Then Return Nothing
      ' Vectors travel through expressions as point-typed variants. Any other result type, such as
      ' a number, yields Nothing instead of a vector.
      If var.Type = Expressions.GH_VariantType.point Then
        Return New GH_Vector(var._Vector)
      Else
        Return Nothing
      End If
    End Function
#End Region

#Region " Simplification Tools "
    ''' <summary>
    ''' This flag drives the post-processing step, the state tag, the menu check mark and the
    ''' serialized "Unitize" key.
    ''' </summary>
    Dim m_unitize As Boolean
    Property Unitize() As Boolean
      Get
        Return Me.m_unitize
      End Get
      Set(ByVal value As Boolean)
        Me.m_unitize = value
      End Set
    End Property


    Protected Overrides Sub OnVolatileDataCollected()

      ' The base step runs first so that m_data is filled before any vector is rescaled.
      MyBase.OnVolatileDataCollected()
      If (Me.m_unitize) Then

        For Each branch As List(Of GH_Vector) In m_data.Branches
          For i As Int32 = 0 To branch.Count - 1
            If (branch(i) IsNot Nothing) Then
              ' Vector3d is a structure, so the value is copied, unitized and then written back as
              ' a new GH_Vector. For example, (3,4,0) becomes (0.6,0.8,0). The result returned by
              ' Unitize is not checked.
              Dim vec As Rhino.Geometry.Vector3d = branch(i).Value
              vec.Unitize()
              branch(i) = New GH_Vector(vec)
            End If
          Next
        Next
      End If
    End Sub

    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        Dim list As GH_StateTagList = MyBase.StateTags
        ' The tag is added only while unitizing is on, so the canvas shows this mode next to the
        ' base tags.
        If (Me.Unitize) Then
          list.Add(New GH_StateTag_Unitize())
        End If
        Return list
      End Get
    End Property
#End Region

#Region " UI "

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)

      MyBase.AppendAdditionalMenuItems(menu)

      Dim item As ToolStripItem
      ' The checked state of the menu item mirrors the current Unitize value.
      item = GH_DocumentObject.Menu_AppendItem(menu, "Unitize", AddressOf Menu_UnitizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, Me.Unitize)
      item.ToolTipText = "Unitize all vectors in this parameter"

      ' Places the new item among the existing Simplify, Graft, Flatten and Reverse entries.
      GH_DocumentObject.Menu_MoveItem(item, "Simplify", "Graft", "Flatten", "Reverse")

    End Sub

    Private Sub Menu_UnitizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The undo step is recorded before the flag flips, so undoing restores the previous setting.
      RecordUndoEvent("Unitize")
      Me.Unitize = Not Me.Unitize
      ' An output parameter's data comes from its owner, so the owner is expired as well to force
      ' recomputation.
      If (Me.Kind = GH_ParamKind.output) Then Me.ExpireOwner()
      Me.ExpireSolution(True)
    End Sub
#End Region

#Region " Boilerplate "
    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Clears unitizing together with the base effects.
      Me.m_unitize = False
    End Sub
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Vector"
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Vector_24x24
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Vector parameter"
      html.Description = "Represents a collection of 3D Vectors. Vectors are interchangeable with Points, but for purposes of clarity they have their own parameter type. <BR> <BR> " & Environment.NewLine & _
                         "Vector parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."

      html.ContactURI = "info@plugin-vendor.example"

      html.AddRemark("Vector values that pass through this parameter can be post-processed by an expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid vectors (an expression can return numeric data for example). <BR> " & Environment.NewLine & _
                     "If the result of an expression is not a valid vector, the corresponding data entry will be set to Null, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Since vectors represent relative coordinates (unlike Points, which are absolute), they cannot be previewed in the viewports.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Vectors can instantiate themselves from a number of different data types. Points, Vectors, Colours and Planes are all interchangeable.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{16EF3E75-E315-4899-B531-D3166B42DAC9}")
      End Get
    End Property
#End Region

#Region " I/O "
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The key is written only when the flag is true; files without the key load with unitizing
      ' off.
      If Me.Unitize Then writer.SetBoolean("Unitize", True)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' The flag is reset first, because TryGetBoolean writes into m_unitize only when the key
      ' exists.
      Me.Unitize = False
      reader.TryGetBoolean("Unitize", m_unitize)
      Return MyBase.Read(reader)
    End Function
#End Region

  End Class
End Namespace
