Imports System
Imports System.Collections.Generic
Imports GH_IO
Imports GH_IO.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Count comes last, so its value (18) equals the number of content kinds before it.
  ''' </summary>
  Friend Enum ContentType
    ''' <summary>
    ''' None is 0, the default value, so an unset ContentType reads as None.
    ''' </summary>
    None
    ComponentContent
    Objects
    Lights
    InstanceDefinitions
    Layers
    Linetypes
    AnnotationStyles
    SectionStyles
    HatchPatterns
    Materials
    RenderContent
    RenderMaterials
    RenderTextures
    RenderEnvironments
    DisplayContent
    Viewports
    Layouts
    Count
  End Enum

  <TypeName("Content")>
  <TypeDescription("Model content")>
  Friend Interface IGH_ModelContent
    ReadOnly Property ContentId As String
    ReadOnly Property Path As ModelContentName
    ReadOnly Property Notes As String
    ReadOnly Property Tags As ModelTags
    Function ToAttributes() As ModelContent.Attributes

    ReadOnly Property ContentEnabler As ModelContentEnabler
    Sub GetReferences(references As ISet(Of ModelContentId))
    ''' <summary>
    ''' Success comes back as the Boolean result and the id through contentId, which the Out
    ''' attribute marks as output-only for other .NET languages.
    ''' </summary>
    Function PushContent(context As PushContentContext, <System.Runtime.InteropServices.Out> ByRef contentId As String) As Boolean

  End Interface

  Friend Interface IGH_PushAwareContentGeometry
    ''' <summary>
    ''' Here geometry is ByRef without Out, so an implementation may read the incoming geometry and
    ''' replace it.
    ''' </summary>
    Function PushGeometry(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean
  End Interface

  Friend Interface IGH_UserTextHolder
    Inherits IGH_Goo

    ReadOnly Property UserText As ModelUserText
    ''' <summary>
    ''' Being a function that returns a holder, an implementation may hand back a new holder with
    ''' the text instead of changing this one.
    ''' </summary>
    Function SetUserText(userText As ModelUserText) As IGH_UserTextHolder
  End Interface

  Friend Enum PushContentMessageSeverity
    Message = 0
    Warning = 1
    [Error] = 2
  End Enum

  ''' <summary>
  ''' Composite flags: Pull = Find Or Locate (1+2=3), Bake = Find Or Add (1+4=5), Push = all four
  ''' (1+2+4+8=15).
  ''' </summary>
  <Flags>
  Friend Enum PushContentPermissions
    None = 0
    Find = 1
    Locate = 2
    Add = 4
    Modify = 8
    ''' <summary>
    ''' Test composites with And: Bake (5) And Locate (2) is 0, so Bake grants Find and Add but not
    ''' Locate.
    ''' </summary>
    Pull = 3
    Bake = 5
    Push = 15
  End Enum
End Namespace
