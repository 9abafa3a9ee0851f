' Declares the contract every parameter fulfils on top of IGH_ActiveObject. A parameter raises
' parameter events and keeps the list of source parameters that feed it and the recipients it
' feeds. It can clear, create or relink proxy sources against a document, and it collects volatile
' data as single items, as lists or as a whole tree. It also exposes how collected data is mapped,
' reversed or simplified, and how incoming wires are drawn. IGH_ProxyParameter extends the
' contract with a single Guid.
Imports GH_IO
Imports GH_IO.Serialization

Imports Grasshopper.Display
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Undo
Imports Grasshopper.Kernel.Types

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace Grasshopper.Kernel

  ''' <summary>
  ''' Defines the basic API set used for all parameters.
  ''' </summary>
  Public Interface IGH_Param

    Inherits IGH_ActiveObject

    Event ParamEvent(ByVal sender As IGH_Param, ByVal e As GH_ParamEventArgs)

    ''' <summary>
    ''' The overloads take no argument, a ready GH_ParamEventArgs, or a code string with an optional
    ''' tag object.
    ''' </summary>
    Sub OnParamEvent()
    Sub OnParamEvent(ByVal e As GH_ParamEventArgs)
    Sub OnParamEvent(ByVal sCode As String)
    Sub OnParamEvent(ByVal sCode As String, ByVal sTag As Object)

    Sub AddSource(ByVal nSource As IGH_Param)
    ''' <summary>
    ''' The second overload places the new source at AtIndex in the source list instead of appending
    ''' it.
    ''' </summary>
    Sub AddSource(ByVal nSource As IGH_Param, ByVal AtIndex As Integer)

    Sub RemoveSource(ByVal nSource As IGH_Param)
    Sub RemoveAllSources()

    Function RelinkProxySources(ByVal Definition As GH_Document) As Boolean
    Sub ClearProxySources()
    Sub CreateProxySources()

    Sub SeverAllConnections()

    ''' <summary>
    ''' Adds one item at the given path and item index, while the list and tree variants add many
    ''' items at once.
    ''' </summary>
    Function AddVolatileData(ByVal path As GH_Path, ByVal index As Integer, ByVal iData As Object) As Boolean
    Function AddVolatileDataList(ByVal path As GH_Path, ByVal iData As System.Collections.IEnumerable) As Boolean

    ReadOnly Property SourceCount() As Integer

    ReadOnly Property Sources() As List(Of IGH_Param)

    ReadOnly Property Recipients() As List(Of IGH_Param)

    ReadOnly Property HasProxySources() As Boolean

    ReadOnly Property ProxySourceCount() As Integer

    ReadOnly Property Type() As System.Type

    ReadOnly Property Kind() As GH_ParamKind

    Property [Optional]() As Boolean

    ReadOnly Property TypeName() As String

    ReadOnly Property StateTags() As GH_StateTagList

    Property Access() As GH_ParamAccess

    ReadOnly Property VolatileDataCount() As Integer

    ReadOnly Property VolatileData() As Kernel.Data.IGH_Structure
    ''' <summary>Gets or sets how collected data is restructured.</summary>
    Property DataMapping() As GH_DataMapping
    ''' <summary>Gets or sets whether collected lists are reversed.</summary>
    Property Reverse() As Boolean
    ''' <summary>Gets or sets whether collected paths are simplified.</summary>
    Property Simplify() As Boolean
    ''' <summary>Gets or sets how incoming wires are drawn.</summary>
    Property WireDisplay() As GH_ParamWireDisplay
    Sub ReplaceSource(ByVal oldSource As IGH_Param, ByVal newSource As IGH_Param)
    ''' <summary>
    ''' The second overload finds the old source by its Guid rather than by reference.
    ''' </summary>
    Sub ReplaceSource(ByVal oldSourceId As Guid, ByVal newSource As IGH_Param)
    Function AddVolatileDataTree(ByVal tree As Kernel.Data.IGH_Structure) As Boolean
    Sub UpdateAttributes(ByVal attributes As IGH_Attributes)
    Sub AppendToInstanceMenu(ByVal menu As System.Windows.Forms.ToolStripDropDown)

  End Interface

  Public Interface IGH_ProxyParameter

    Inherits IGH_Param
    ReadOnly Property ProxyGuid() As System.Guid

  End Interface

End Namespace
