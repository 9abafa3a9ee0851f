' Surface parameter with a Reparameterize option. After data is collected, that option replaces
' each valid surface with a duplicate that has its reference cleared and is reparameterised by
' Sync.SyncReparameterizeSurface. The flag also selects which Rhino getter the prompts use, adds a
' state tag and a menu entry, and is persisted by Write and Read. RemoveEffects clears it. Preview
' and bake members call the base helpers or walk the volatile data item by item.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports Grasshopper.GUI
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a special parameter for manipulating surfaces.
  ''' </summary>
  Public Class Param_Surface
    Inherits GH_PersistentGeometryParam(Of GH_Surface)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

    Protected Overrides Function InstantiateT() As GH_Surface
      Return New GH_Surface()
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Surface) As GH_GetterResult
      Dim rc As GH_GetterResult
      ' With the option on the plain surface getter is used; otherwise the orientable surface
      ' getter is used.
      If Reparameterize Then
        rc = Rhino_Object_GetHelpers.GetSurface(value)
      Else
        rc = Rhino_Object_GetHelpers.GetOrientableSurface(value)
      End If
      'Do not project or transform values, they are returned to their native coordinate system.
      Return rc
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Surface)) As GH_GetterResult
      Dim rc As GH_GetterResult
      ' The same choice as the single prompt, applied to the list getters.
      If Reparameterize Then
        rc = Rhino_Object_GetHelpers.GetSurfaces(values)
      Else
        rc = Rhino_Object_GetHelpers.GetOrientableSurfaces(values)
      End If
      'Do not project or transform values, they are returned to their native coordinate system.
      Return rc
    End Function

    Public Overrides Sub RemoveEffects()
      ' Clears the base effects. While reparameterizing it also clears the flag and refreshes. Unlike
      ' Param_Predicate, data already collected is not reverted here.
      MyBase.RemoveEffects()
      ' Only a set flag triggers the extra work: the flag is cleared, the preview expired,
      ' parameters notified and all canvases redrawn.
      If Reparameterize Then
        Reparameterize = False
        ExpirePreview(True)
        Params.OnParametersChanged()
        Instances.RedrawAll()
      End If
    End Sub

    ''' <summary>
    ''' Auto-implemented and False by default. Setting it does not expire or recollect anything by
    ''' itself.
    ''' </summary>
    Public Property Reparameterize As Boolean

#Region "State Tags"
    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        ' When the option is on, the reparameterised tag is added to the base tags; otherwise the
        ' base tags are returned unchanged.
        If Reparameterize Then
          Return GH_Attributes.CombineTags(MyBase.StateTags, New GH_StateTagList(GH_StateTag.Msg("Surface" & Environment.NewLine &
                                                      "(reparameterised)"), "Geometry is rebuilt on the domain [0.0..1.0] in U and V."))
        End If
        Return MyBase.StateTags
      End Get
    End Property
#End Region

#Region "UI Methods"
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The reparameterise entry follows the base class's extra items.
      Menu_AppendReparameterise(menu)
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Placed in the primary group and also flagged obscure.
        Return GH_Exposure.primary Or GH_Exposure.obscure
      End Get
    End Property
#End Region

#Region "Preview"
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Icon_Surface
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        ' A fixed name, independent of the stored data.
        Return "Surface"
      End Get
    End Property

#End Region

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim help = Grasshopper.CentralSettings.HelpServer
      ' Without a help server, or with a browser other than "Grasshopper", the fixed fallback
      ' address is returned. Otherwise the bundled surface page is used.
      If help Is Nothing OrElse Not Grasshopper.CentralSettings.HelpBrowser = "Grasshopper" Then
        Return "http://help.example/labs/explode"
      End If

      Dim page = My.Resources.HelpResources.param_surface
      If (help IsNot Nothing) Then
        Return help.ReplacePageContent(page)
      End If

      Return "http://help.example/labs/explode"

    End Function

#Region "IGH_PreviewObject Members"

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Recomputed from current preview data on each access.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    <Obsolete, EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(ByVal args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True for any volatile data at all, bakeable or not.
        Return Not VolatileData.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing so the other overload falls back to document defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Default attributes are built once and reused for every item.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      For Each goo As IGH_Goo In VolatileData.AllData(True)
        Dim bake_data As IGH_BakeAwareData = TryCast(goo, IGH_BakeAwareData)
        If bake_data Is Nothing Then Continue For
        Dim id As Guid
        ' Ids are collected only for successful bakes and appended to the caller's list.
        If bake_data.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("3E9B5591-7300-4938-B6B2-99F7E08C25A4")
      End Get

    End Property

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      'Write the preview stuff.
      MyBase.Write(writer)

      ' Written after the base data; the base result is ignored and True is always returned.
      writer.SetBoolean("Reparameterize", Reparameterize)
      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      'Read the preview stuff
      MyBase.Read(reader)

      ' A missing entry defaults to off.
      Reparameterize = False
      ' The key is read only if present, so the False assigned just above remains when it is
      ' missing.
      If reader.ItemExists("Reparameterize") Then Reparameterize = reader.GetBoolean("Reparameterize")
      Return True
    End Function

#End Region

#Region "Volatile work"

    Protected Overrides Sub OnVolatileDataCollected()

      'Call the normal function.
      MyBase.OnVolatileDataCollected()

      'Return if we have nothing to do.
      If Not Reparameterize Then Return

      ' Branches are walked by index, and items are replaced in place inside each branch list.
      For p As Integer = 0 To PathCount - 1

        Dim branch As List(Of GH_Surface) = VolatileData.Branch(p)
        For i As Integer = 0 To branch.Count - 1

          'Loop through each item.
          Dim Item As GH_Surface = branch(i)
          ' Null entries stay null and are skipped.
          If Item Is Nothing Then Continue For

          ' Invalid surfaces are left in the branch unchanged.
          If Item.IsValid Then
            ' Duplicating first means the surface received from a source or from persistent data
            ' is not altered; the copy takes its place in the branch.
            Item = DirectCast(Item.Duplicate(), GH_Surface)
            branch(i) = Item
            ' The copy's reference id is cleared before the reparameterise step.
            Item.ReferenceID = Guid.Empty
            ' Acts on the copy already stored in the branch, so the result is what VolatileData
            ' exposes afterwards.
            Sync.SyncReparameterizeSurface(Item)
          End If

        Next i

      Next

    End Sub

#End Region

  End Class
End Namespace
