' Declares definition objects that raise expiry, change and ping events, each event with a
' matching On method, plus instance menu and attribute hooks. As instance descriptions they are
' also serializable and can take a new instance GUID, and they inherit the responsive object
' contract.
Imports GH_IO.Serialization

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Undo

Imports System.Windows.Forms


Namespace Grasshopper.Kernel

  Public Interface IEH_DefinitionObject

    Inherits IEH_InstanceDescription
    Inherits IEH_ResponsiveObject

    Event SolutionExpired(ByVal sender As IEH_DefinitionObject, ByVal e As EH_SolutionExpiredEventArgs)
    Event DisplayExpired(ByVal sender As IEH_DefinitionObject, ByVal e As EH_DisplayExpiredEventArgs)
    Event PreviewExpired(ByVal sender As IEH_DefinitionObject, ByVal e As EH_PreviewExpiredEventArgs)
    Event ObjectChanged(ByVal sender As IEH_DefinitionObject, ByVal e As EH_ObjectChangedEventArgs)
    Event AttributesChanged(ByVal sender As IEH_DefinitionObject, ByVal e As EH_AttributesChangedEventArgs)
    Event PingDefinition(ByVal sender As IEH_DefinitionObject, ByVal e As EH_PingDefinitionEventArgs)

    ''' <summary>
    ''' Solution and preview each have an Expire method beside their On method, while display has
    ''' only OnDisplayExpired; the Boolean picks recompute or redraw.
    ''' </summary>
    Sub OnSolutionExpired(ByVal bRecompute As Boolean)
    Sub ExpireSolution(ByVal bRecompute As Boolean)
    Sub OnDisplayExpired(ByVal bRedraw As Boolean)
    Sub OnPreviewExpired(ByVal bRedraw As Boolean)
    Sub ExpirePreview(ByVal bRedraw As Boolean)

    Sub OnObjectChanged()
    Sub OnAttributesChanged()
    ''' <summary>
    ''' OnPingDefinition returns an EH_Definition, unlike the other On methods, which return
    ''' nothing.
    ''' </summary>
    Function OnPingDefinition() As EH_Definition

    Function AppendToInstanceMenu(ByVal iMenu As ToolStripDropDown) As Boolean

    Sub UpdateAttributes(ByVal new_att As IEH_Attributes)
    Function CreateStandAloneAttributes() As Boolean

  End Interface

End Namespace
