' Defines the Grasshopper parameter for 3D vectors, built on the expression parameter base so that
' stored values can be passed through a user expression. Values come in as Rhino Vector3d
' structures or from interactive picking. On the way into and out of an expression, ConvertT2Var
' and ConvertVar2T translate between GH_Vector and the expression engine's GH_Variant.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Expressions
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Vector
    Inherits GH_ExpressionParam(Of GH_Vector)

#Region "Constructors"
    ''' <summary>
    ''' Passes the name, nickname, description, category and subcategory straight to the expression
    ''' parameter base.
    ''' </summary>
    Public Sub New()
      MyBase.New("Vector", "Vec", "Represents a collection of 3D Vectors", "Params", "Geometry")
    End Sub
#End Region

#Region "Implementation"
    Protected Overrides Function InstantiateT() As GH_Vector
      Return New GH_Vector
    End Function
    ''' <summary>
    ''' Only a Rhino Vector3d is wrapped directly; any other object yields Nothing here.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Vector
      If (TypeOf data Is Rhino.Geometry.Vector3d) Then Return New GH_Vector(DirectCast(data, Rhino.Geometry.Vector3d))
      Return Nothing
    End Function
    ''' <summary>
    ''' A Nothing from the vector getter means the user aborted, and it is reported as cancel.
    ''' </summary>
    Protected Overloads Overrides Function Prompt_Singular(ByRef value As Types.GH_Vector) As GH_GetterResult
      value = Getters.GH_VectorGetter.GetVector()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' Both Nothing and an empty list count as cancel, so success always carries at least one
    ''' vector.
    ''' </summary>
    Protected Overloads Overrides Function Prompt_Plural(ByRef value As List(Of GH_Vector)) As GH_GetterResult
      value = Getters.GH_VectorGetter.GetVectors()
      If (value Is Nothing OrElse value.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' A null vector becomes an empty GH_Variant rather than Nothing, so the expression side always
    ''' receives a variant object.
    ''' </summary>
    Protected Overrides Function ConvertT2Var(ByVal T As GH_Vector) As Expressions.GH_Variant
      If (T Is Nothing) Then Return New GH_Variant()
      Return New GH_Variant(T.Value)
    End Function
    ''' <summary>
    ''' Only a variant whose Type is point produces a vector, read through its _Vector member. A
    ''' numeric result, a variant of any other type and a Nothing variant all give Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T([var] As Expressions.GH_Variant) As GH_Vector
      If [var] Is Nothing Then Return Nothing
      If [var].Type = GH_VariantType.point Then Return New GH_Vector([var]._Vector)
      Return Nothing
    End Function
#End Region

#Region "Properties"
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

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Vector_24x24
      End Get
    End Property
#End Region

#Region "Help"
    ''' <summary>
    ''' Assembles the help page from a title, a description and four remarks on expressions, preview
    ''' and casting, then returns the formatted HTML.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim S As New GUI.HTML.GH_HtmlFormatter(Me)
      S.Title = "Vector parameter"
      S.Description = "Represents a collection of 3D Vectors. Vectors are interchangeable with Points, but for purposes of clarity they have their own parameter type. <BR> <BR> " & lf & _
                      "Vector parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      S.ContactURI = "support@plugin-vendor.example"

      S.AddRemark("Vector values that pass through this parameter can be post-processed by an expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid vectors (an expression can return numeric data for example). <BR> " & lf & _
                  "If the result of an expression is not a valid vector, the corresponding data entry will be set to Null, but it will not be removed from the data set in order to avoid list mismaching down the line.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      S.AddRemark("Since vectors represent relative coordinates (unlike Points, which are absolute), they cannot be previewed in the viewports.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      S.AddRemark("Vectors can instantiate themselves from a number of different data types. Points, Vectors, Colours and Planes are all interchangeable.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      S.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return S.HtmlFormat()
    End Function
#End Region

#Region "RDK"
    ''' <summary>
    ''' Builds the same fixed Guid on every call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{16EF3E75-E315-4899-B531-D3166B42DAC9}")
      End Get
    End Property
#End Region
  End Class
End Namespace
