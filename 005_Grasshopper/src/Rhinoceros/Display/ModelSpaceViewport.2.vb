' Abstract base for viewports that live in model space. It fixes Space to model space, exposes
' attributes through a typed view of the shared _attribs field, and routes casts through
' ModelData.Cast. Its nested abstract Attributes adds no fields; concrete attribute types, such as
' the standard viewport's, derive from it.
Imports Rhino.Display
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display
  ''' <summary>
  ''' Represents a modeling viewport.
  ''' </summary>
  <TypeName("Viewport")>
  <TypeDescription("Model space viewport")>
  Public MustInherit Class ModelSpaceViewport
    Inherits ModelViewport

    Public Overloads Function ToAttributes() As Attributes
      ' Returns the stored attributes object itself, with no copy.
      Return Attribs
    End Function
    ''' <summary>
    ''' DirectCast fails if _attribs holds attributes that do not derive from this nested type.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast(_attribs, Attributes)
      End Get
      Set(value As Attributes)
        _attribs = value
      End Set
    End Property

    Public Overrides ReadOnly Property Space As ActiveSpace
      Get
        Return ActiveSpace.ModelSpace
      End Get
    End Property

    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Protected Friend Sub New(attributes As Attributes, id As Guid)
      MyBase.New(attributes, id)
    End Sub

    Public Shared Shadows Function Cast(data As Object) As ModelSpaceViewport
      ' Casting fails for data that does not resolve to a model-space viewport, whatever
      ' ModelData.Cast does with it.
      Return ModelData.Cast(Of ModelSpaceViewport)(data)
    End Function
    Public Shared Shadows Widening Operator CType(viewport As RhinoViewport) As ModelSpaceViewport
      Return Cast(viewport)
    End Operator
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

    Public MustInherit Shadows Class Attributes
      Inherits ModelViewport.Attributes
      Protected Friend Sub New()
        MyBase.New()
      End Sub
    End Class
  End Class

End Namespace
