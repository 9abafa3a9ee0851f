' A GH_String subtype that names a Rhino model attribute and keeps string equality and hashing,
' while its Source enum tells Param_ModelAttributeKey which Rhino type's properties to list.
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Model
  ''' <summary>
  ''' Represents a Rhino model content attribute key.
  ''' </summary>
  <Kernel.Types.TypeName("Attribute")>
  <Kernel.Types.TypeDescription("Rhino model content attribute key")>
  Public NotInheritable Class GH_ModelAttributeKey
    Inherits Kernel.Types.GH_String

#Region " IEquatable(GH_ModelAttributeKey) "

    Public Overrides Function GetHashCode() As Integer
      Return MyBase.GetHashCode()
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      ' A plain GH_String argument becomes Nothing here and is passed to the base comparison as
      ' Nothing.
      Return Equals(TryCast(other, GH_ModelAttributeKey))
    End Function
    Public Overloads Function Equals(other As GH_ModelAttributeKey) As Boolean
      Return MyBase.Equals(other)
    End Function
#End Region

#Region " Constructors "

    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(value As String)
      MyBase.New(value)
    End Sub

#End Region

#Region " Methods "
    Public Overrides Function Duplicate() As Kernel.Types.IGH_Goo
      ' Duplicates as the same subtype, so the copy stays a key instead of a plain GH_String.
      Return New GH_ModelAttributeKey(Value)
    End Function
#End Region

#Region " Casting methods "

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Narrowing, so a string needs an explicit CType to become a key.
    ''' </summary>
    Public Shared Shadows Narrowing Operator CType(str As String) As GH_ModelAttributeKey
      Return New GH_ModelAttributeKey(str)
    End Operator
#End Region

#Region "Enums"

    Public Enum Source
      [Object]
      Document
      CurveGeometry
      PointGeometry
    End Enum

#End Region

  End Class
End Namespace
