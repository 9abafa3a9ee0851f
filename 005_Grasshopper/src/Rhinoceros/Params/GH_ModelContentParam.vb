' Base for parameters holding referenced model content that can be baked into a Rhino document.
' Baking walks every volatile item, bakes the valid bake-aware ones with one shared copy of the
' attributes, and collects the new object ids into the caller's list. A progress meter is shown
' only during a bake command aimed at this parameter. The prompt menu items appear only while a
' Rhino document is active, and the internalise item is left out.
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.UI

Namespace Grasshopper.Rhinoceros.Params
  Public MustInherit Class GH_ModelContentParam(Of T As {Class, IGH_ModelContentData})
    Inherits GH_PersistentReferenceParam(Of T)
    Implements IGH_BakeAwareObject

    Protected Sub New(ByVal nTag As GH_InstanceDescription)
      MyBase.New(nTag)
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True as soon as one stored item is bake-aware, even if that item would later fail to
        ' bake.
        Return VolatileData.AllData(True).Any(Function(x As IGH_Goo) TypeOf x Is IGH_BakeAwareData)
      End Get
    End Property

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal guids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passing Nothing makes the full overload use the document's default attributes.
      BakeGeometry(doc, Nothing, guids)
    End Sub

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal guids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If doc Is Nothing Then Throw New ArgumentNullException("doc")
      If guids Is Nothing Then Throw New ArgumentNullException("guids")

      ' The meter shows only when the bake command targets this parameter and the status bar
      ' accepts the meter with a return of 1. Its range runs from 0 to the item count.
      Dim showProgress As Boolean = Grasshopper.Plugin.Commands.BakeObject Is Me AndAlso
        1 = StatusBar.ShowProgressMeter(doc.RuntimeSerialNumber, 0, VolatileData.DataCount, "Baking…", True, True)
      ' Every item bakes with the same attributes object, a duplicate when the caller supplied
      ' one.
      att = If(att Is Nothing, doc.CreateDefaultAttributes(), att.Duplicate())

      For Each item As IGH_Goo In VolatileData.AllData(True)
        If showProgress Then
          ' Advanced before the validity check, so skipped items still move the meter: five items
          ' with two invalid still reach 5.
          StatusBar.UpdateProgressMeter(doc.RuntimeSerialNumber, 1, False)
        End If
        If item IsNot Nothing AndAlso item.IsValid Then
          Dim bakeAware As IGH_BakeAwareData = TryCast(item, IGH_BakeAwareData)
          Dim id As Guid
          ' Only successful bakes add an id. Null, invalid, non-bake-aware or failed items are
          ' skipped without error.
          If bakeAware IsNot Nothing AndAlso bakeAware.BakeGeometry(doc, att, id) Then
            guids.Add(id)
          End If
        End If
      Next

      If showProgress Then
        StatusBar.HideProgressMeter(doc.RuntimeSerialNumber)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      If Instances.ActiveRhinoDoc IsNot Nothing Then
        MyBase.Menu_AppendPromptOne(menu)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      If Instances.ActiveRhinoDoc IsNot Nothing Then
        MyBase.Menu_AppendPromptMore(menu)
      End If
    End Sub

    ''' <summary>
    ''' Appends nothing, so no internalise item is offered.
    ''' </summary>
    Protected Overrides Sub Menu_AppendInternaliseData(ByVal menu As ToolStripDropDown)
    End Sub
  End Class
End Namespace
