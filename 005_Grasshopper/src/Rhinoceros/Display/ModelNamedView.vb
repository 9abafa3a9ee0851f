
' Wraps a document named view as Grasshopper model data. Cast and the implicit operators turn
' view-like inputs into the nested Attributes, which holds path, runtime id and ModelView, and
' Attributes.ToModelData builds the wrapper. Baking and referencing hand the data to the shared
' enabler through PushContent or context.Reference, then look up the pushed view by the name it
' reports back. The nested ModelContentEnabler does the document work: it pulls by named view id,
' and it pushes by matching on id or name, or by adding a new entry, and on the primary pass it
' may rename the entry and add the stored projection again.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables


Namespace Grasshopper.Rhinoceros.Display
  ''' <summary>
  ''' Provides a model class for named views.
  ''' </summary>
  <TypeName("Named View")>
  <TypeDescription("Named View")>
  Public NotInheritable Class ModelNamedView
    Inherits ModelContent
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' Chunk name under which WriteData and ReadData store the View of the attributes.
    ''' </summary>
    Const VIEW_CHUNK As String = "View"

    ''' <summary>
    ''' Shared default attributes, handed to the parameterless constructor and returned by
    ''' DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()

    ''' <summary>
    ''' Convenience method to create a new instances of <see cref="Attributes"/>.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      ' Returns Attribs.Clone() cast back to this type's Attributes, so callers get the derived
      ' type with its View.
      Return CType(Attribs.Clone(), Attributes)
    End Function
    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Gets the actual model view transform.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property View As ModelView
      Get
        ' Comes from the attributes, so it is Nothing when no ModelView was assigned.
        Return Attribs.View
      End Get
    End Property

    #Region "constructors"
    Friend Sub New()
      MyBase.New(_DefaultAttribs)
      'Nothing here
    End Sub
    Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
      'Nothing here
    End Sub
    Friend Sub New(attributes As Attributes, id As Guid)
      MyBase.New(attributes, id)
      'Nothing here
    End Sub
    #End Region

    Public Shared Shadows Function Cast(data As Object) As ModelNamedView
      If TypeOf data Is ViewInfo Then
        ' Conversion goes through the ViewInfo widening operator, which builds attributes with
        ' Attributes.From and no document.
        Return CType(CType(data, ViewInfo), ModelNamedView)

      ElseIf (TypeOf data Is RhinoViewport) Then
        ' A bare viewport is first wrapped in a ViewInfo so it follows the same path as a named
        ' view.
        Return CType(New ViewInfo(CType(data, RhinoViewport)), ModelNamedView)
      ElseIf (TypeOf data Is RhinoView) Then
        Return CType(New ViewInfo(CType(data, RhinoView).MainViewport), ModelNamedView)

      ElseIf (TypeOf data Is ModelViewport) Then
        Dim casted = CType(data, ModelViewport)
        ' A ModelViewport keeps its path and view, but no runtime id is set, so GetReferences adds
        ' nothing for it.
        Return CType(New Attributes() With {.Path = casted.Path, .View = casted.View}, ModelNamedView)

      ElseIf (TypeOf data Is ModelView) Then
        Dim casted = CType(data, ModelView)
        ' The runtime id is kept only when the view type is not past Model and the goo is
        ' referenced geometry; otherwise it stays empty. The view title becomes the path.
        Return CType(New Attributes() With {.RuntimeId = If(casted.m_viewtype > ModelView.ViewType.Model OrElse Not DirectCast(casted, IGH_GeometricGoo).IsReferencedGeometry, New ModelContentId?, New ModelContentId?(New ModelContentId(DirectCast(casted, IGH_GeometricGoo).ReferenceID))), .Path = casted.Title, .View = casted}, ModelNamedView)

      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Implicit conversions
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelNamedView
      ' A null attributes object yields Nothing rather than throwing.
      Return If(attributes Is Nothing, Nothing, CType(attributes.ToModelData(), ModelNamedView))
    End Operator

    ''' <summary>
    ''' Implicit conversions
    ''' </summary>
    Public Shared Widening Operator CType(viewportInfo As ViewInfo) As ModelNamedView
      Return CType(Attributes.From(viewportInfo, Nothing), ModelNamedView)
    End Operator

    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid data is baked only if the user agrees to bake invalid objects of this type.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False

      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, Nothing)

      Dim name As String = Nothing
      ' PushContent reports the name given to the pushed view; on failure no lookup is done and
      ' False is returned.
      If Not Me.PushContent(context, name) Then
        Return False
      End If

      If Not String.IsNullOrEmpty(name) Then
        ' The view is found again by name because the enabler reports the name, not the id, as its
        ' external id.
        Dim index As Int32 = doc.NamedViews.FindByName(name)
        If index >= 0 Then
          Dim info As ViewInfo = doc.NamedViews(index)
          ContentEnabler.TrackContent(info, Nothing)
          obj_guid = info.NamedViewId
        End If
      End If

      ' Succeeds only when a matching named view supplied a non-empty id.
      Return (obj_guid <> Guid.Empty)
    End Function

    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      ' Content with no runtime id adds no reference to the set.
      If Attribs.RuntimeId IsNot Nothing Then
        references.Add(CType(Attribs.RuntimeId, ModelContentId))
      End If
    End Sub

    Friend Shared Function PushReference(context As PushContentContext, value As ModelNamedView) As ViewInfo
      Dim name As String = Nothing
      If value Is Nothing Then
        Return Nothing
      End If

      ' The name lookup runs only when the reference succeeded and gave a name; any other outcome
      ' falls through to the error below.
      If context.Reference(value, name) AndAlso Not String.IsNullOrEmpty(name) Then
        Dim index As Int32 = context.Target.NamedViews.FindByName(name)
        If index >= 0 Then
          Return context.Target.NamedViews(index)
        End If
      End If

      context.Error($"Failed to reference {value}")
      Return Nothing
    End Function

    #Region "properties"

    ''' <summary>
    ''' Gets an instance of a class capable of discovering, pulling, and pushing named view content.
    ''' </summary>
    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    ''' <summary>
    ''' One enabler instance serves every ModelNamedView.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler()

    #End Region

    #Region "inner classes"

    Public Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      ''' <summary>
      ''' Initializes a new instance of <see cref="Attributes"/>.
      ''' </summary>
      Public Sub New()

      End Sub

      Public Overrides Function ToDetails() As String
        'Can't use the current 'folded' logic because we're overriding but not exposing the inherited properties.

        Dim segments = New List(Of String)

        'Derived attributes.
        If Me.View IsNot Nothing Then segments.Add($"View = {Me.View}")

        ' Blank entries are dropped and each kept entry is indented by two spaces, one per line.
        Dim output = segments.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x)
        Return String.Join(Environment.NewLine, output)
      End Function

      #Region "equality"

      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' Mixes the View hash into the base hash, in line with Equivalents, which also compares
        ' View.
        Return MyBase.GetHashCode(comparer) Xor comparer.GetHashCode(Me.View)
      End Function

      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Private Function IEquatable_Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        ' Both the inherited attributes and the views must be equivalent under the same comparer.
        Return MyBase.Equivalents(other, comparer) AndAlso comparer.Equivalents(Of ModelView)(Me.View, other.View)
      End Function

      #End Region

      #Region "properties"

      Public Overloads Property View As ModelView

      #End Region

      #Region "overrides"
      Public Overrides Function ToModelData() As ModelData
        Return New ModelNamedView(Me)
      End Function

      #End Region

      #Region "i/o & rhino / grasshopper sdk"

      Friend Shared Function From(viewInfo As ViewInfo, Optional document As RhinoDoc = Nothing) As Attributes
        If viewInfo Is Nothing Then Return Nothing

        Dim instance = New Attributes()

        ' Comparing against Nothing means comparing against Guid.Empty, so an unsaved view gets no
        ' runtime id.
        instance.RuntimeId = If(viewInfo.NamedViewId <> Nothing, New ModelContentId?(New ModelContentId(viewInfo.NamedViewId)), New ModelContentId?())
        instance.Path = viewInfo.Name
        ' Takes the projection from the ViewInfo, so the attributes carry the camera as well as
        ' the name.
        instance.View = New ModelView(viewInfo)

        Return instance
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        WriteChunk(writer, VIEW_CHUNK, Me.View)

        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        ReadChunk(reader, VIEW_CHUNK, Me.View)

        Return True
      End Function
      #End Region

    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits Global.Grasshopper.Rhinoceros.ModelContentEnabler(Of ModelNamedView, ViewInfo)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          ' Used below as the key for the push batch.
          Return Global.Grasshopper.Rhinoceros.ContentType.[None]
        End Get
      End Property

      Protected Overrides Function SubPullContent(reference As ModelContentId) As ModelNamedView
        ' A null document short-circuits to Nothing; a missing id gives a null ViewInfo, which the
        ' operator also turns into Nothing.
        Return CType(reference.Document?.NamedViews.FirstOrDefault(Function(x) x.NamedViewId = reference.ContentId), ModelNamedView)
      End Function

      Protected Overrides Function SubPushContent(modelContent As ModelNamedView, context As PushContentContext, ByRef externalId As String) As Boolean
        'Only overwrite content in the document when permission has been given.
        Dim overwrite = context.Permisions.HasFlag(PushContentPermissions.Modify)

        'Content info & source id.
        Dim name = modelContent.Path
        ' The id is used only when the batch for this content type is the default one; otherwise
        ' matching falls back to the name alone.
        Dim id = If(context.Batch(Me.ContentType).IsDefault, modelContent.RuntimeId(context.Target), New Guid?())

        'Find the content embodiment.
        Dim info As ViewInfo = Nothing
        Dim index As Int32 = -1

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          'If we have a known id, search on this first.
          If id IsNot Nothing Then
            ' A known but empty id is treated as a failure rather than a cue to search by name.
            If id.Value = Guid.Empty Then Return False

            ' Linear scan; the first view whose id matches wins.
            For i = 0 To context.Target.NamedViews.Count - 1
              Dim view = context.Target.NamedViews.Item(i)
              If view.NamedViewId = id.Value Then
                index = i
                info = view
                Exit For
              End If
            Next
          End If

          'If we were unable to match by ID, let's try selecting by name.
          If info Is Nothing Then
            ' Without a usable name there is nothing left to match on.
            If name.IsDefaultOrEmpty Then Return False

            index = context.Target.NamedViews.FindByName(CStr(name))
            If index >= 0 Then info = context.Target.NamedViews.Item(index)
          End If

        Else
          ' Without Find permission a fresh suffixed name is always made, even if the plain name
          ' is free. Example: base "Top" with "Top (1)" present tries "Top (1)", then settles on
          ' "Top (2)".
          name = If(name.IsDefaultOrEmpty, "Named View", name)
          Dim i = 0
          ' Existing names are compared with ModelContentName.Comparer so the suffix loop uses the
          ' same name matching as the rest of the model content code.
          Dim distinctNamedViews = New HashSet(Of String)(context.Target.NamedViews.Select(Function(x) x.Name), ModelContentName.Comparer)
          Dim uniqueNamedView As String
          Do
            i += 1
            uniqueNamedView = $"{name} ({i})"
          Loop While distinctNamedViews.Contains(uniqueNamedView)
          name = uniqueNamedView
        End If

        'When no instance was found and the user is permitted to add new data to the document, let's time-travel.
        If info Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' A throwaway viewport carries the name and projection into a new ViewInfo.
          Dim viewport = New RhinoViewport() With {.Name = CStr(name)}
          If modelContent.View IsNot Nothing Then
            Dim clone = modelContent.View.ToViewportInfo
            ' When the stored target point is invalid, the viewport is asked to update its target
            ' location from the projection.
            viewport.SetViewProjection(clone, Not clone.TargetPoint.IsValid)
          End If
          Dim viewInfo = New ViewInfo(viewport)

          'If we fail to add the named view, let's get outta here.
          index = context.Target.NamedViews.Add(viewInfo)
          ' A negative index means the table refused the view, so the push fails.
          If index < 0 Then Return False

          info = context.Target.NamedViews.Item(index)

          'This pass-in may be a blank modelContent that we created here so no
          'overwrites need apply.
          overwrite = False
          ' The new entry is tracked under the context's tracking id; overwrite was cleared above
          ' so the primary block does not add it a second time.
          Me.TrackContent(info, context.TrackingId)
        End If

        ' Renaming and re-adding the projection happen only on the primary pass and only when a
        ' view was found or created.
        If context.Primary AndAlso info IsNot Nothing Then
          'Only modify the content if permission has been given.
          If overwrite Then
            ' Renames only when the names differ ordinally, so a case-only change still renames.
            If Not name.IsDefaultOrEmpty AndAlso Not String.Equals(CStr(name), info.Name, StringComparison.Ordinal) Then
              context.Target.NamedViews.Rename(index, CStr(name))
            End If

            'Only set definition properties on the primary instance.
            If modelContent.View IsNot Nothing Then
              Dim viewport = New RhinoViewport() With {.Name = CStr(name)}
              Dim clone = modelContent.View.ToViewportInfo
              viewport.SetViewProjection(clone, Not clone.TargetPoint.IsValid)
              Dim viewInfo = New ViewInfo(viewport)

              ' The stored projection goes in as another Add, and the index and info then follow
              ' the entry that Add returns.
              index = context.Target.NamedViews.Add(viewInfo)
              If index < 0 Then Return False
              info = context.Target.NamedViews.Item(index)
            End If
          End If
        End If

        ' The name is reported back; BakeGeometry and PushReference pass it to FindByName.
        externalId = CStr(name)
        Return info IsNot Nothing
      End Function

      Public Shared Iterator Function Collect(doc As RhinoDoc) As IEnumerable(Of Object)
        ' Each named view is yielded as Object, in table order.
        For Each view As Object In doc.NamedViews
          Yield view
        Next
      End Function

      Protected Overrides Function SubId(ByVal content As ViewInfo) As Guid
        ' Supplies the id the base enabler uses to identify this content.
        Return content.NamedViewId
      End Function
    End Class
    #End Region
  End Class
End Namespace
