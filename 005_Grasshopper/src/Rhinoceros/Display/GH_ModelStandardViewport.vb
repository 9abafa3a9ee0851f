' Wraps a standard modeling viewport of a Rhino document as Grasshopper model content, keeping its
' name, user text, projection, display mode and construction plane in a nested Attributes object.
' Attributes.From reads these values from a live RhinoViewport. The nested ModelContentEnabler
' moves data both ways: SubPullContent fills referenced content from the view whose id it holds,
' and SubPushContent finds, names or creates a view in a target document and writes the attributes
' into it. The static constructor builds the enabler and the default attributes once, and every
' instance shares them.
Imports System.Drawing

Imports GH_IO.Serialization

Imports Grasshopper.Rhinoceros

Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Display

  <Kernel.Types.TypeName("Model Viewport")>
  <Kernel.Types.TypeDescription("Standard modeling viewport")>
  Public NotInheritable Class GH_ModelStandardViewport
    Inherits GH_ModelViewport

#Disable Warning BC42105
#Disable Warning BC42106
    ''' <summary>
    ''' The default attributes must exist before any instance is built, because the parameterless
    ''' and document/guid constructors pass them to the base class.
    ''' </summary>
    Shared Sub New()
      _DefaultAttribs = New Attributes()
      SharedContentEnabler = New ModelContentEnabler()
    End Sub
#Enable Warning BC42106
#Enable Warning BC42105

    Public Overloads Function ToAttributes() As Attributes
      ' Returns a clone, so callers can edit the result without changing this instance's stored
      ' attributes.
      Return DirectCast(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Narrows the base attributes to this class's Attributes type, so code here can use the
    ''' standard-viewport members without casting each time.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    Public Overrides ReadOnly Property ViewportType As ViewportType
      Get
        Return Rhino.Display.ViewportType.StandardModelingViewport
      End Get
    End Property

    Public Overrides ReadOnly Property Space As ActiveSpace
      Get
        Return ActiveSpace.ModelSpace
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Public Sub New(viewport As RhinoViewport)
      ' Attributes.From returns Nothing for a viewport with no parent view or of another type, and
      ' that Nothing goes straight to the base constructor.
      MyBase.New(Attributes.From(viewport, Nothing))
    End Sub

    Public Sub New(doc As Rhino.RhinoDoc, guid As Guid)
      ' Builds a reference to the view with this id in the document; the real attributes are
      ' filled in later by SubPullContent.
      MyBase.New(_DefaultAttribs, New ModelContentId(doc, guid))
    End Sub

    Public Shared Shadows Function PreferredCast(data As Object) As GH_ModelStandardViewport
      Return GH_ModelContent.PreferredCast(Of Attributes, GH_ModelStandardViewport)(data)
    End Function

    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelStandardViewport
      If attributes Is Nothing Then
        Return Nothing
      End If
      Return New GH_ModelStandardViewport(attributes)
    End Operator

    Public Shared Widening Operator CType(viewport As RhinoViewport) As GH_ModelStandardViewport
      ' Goes through the Attributes widening operator, so a viewport that From rejects becomes
      ' Nothing and not an empty instance.
      Return Attributes.From(viewport, Nothing)
    End Operator

    ''' <summary>
    ''' Resolves content to a view in the push target, and returns a view only when its main
    ''' viewport is a standard modeling viewport.
    ''' </summary>
    Friend Shadows Shared Function PushReference(context As PushContentContext, value As GH_ModelStandardViewport) As Rhino.Display.RhinoView
      If value Is Nothing Then
        Return Nothing
      End If
      ' Referenced content is pulled from its source document first; if that fails, nothing is
      ' pushed and Nothing is returned.
      If Not value.IsReferencedDataLoaded AndAlso Not DirectCast(SharedContentEnabler, Rhinoceros.ModelContentEnabler(Of GH_ModelStandardViewport)).PullContent(value) Then
        Return Nothing
      End If
      Dim referenceId As String = Nothing
      Dim viewId As Guid
      ' context.Reference gives an external id string, and only a string that parses as a Guid is
      ' looked up among the target's views.
      If context.Reference(value, referenceId) AndAlso Guid.TryParse(referenceId, viewId) Then
        Dim foundView As Rhino.Display.RhinoView = context.Target.Views.Find(viewId)
        If foundView IsNot Nothing AndAlso foundView.MainViewport.ViewportType = Rhino.Display.ViewportType.StandardModelingViewport Then
          Return foundView
        End If
      End If
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    Private Shared ReadOnly SharedContentEnabler As Rhinoceros.ModelContentEnabler

    Private Shared ReadOnly _DefaultAttribs As Attributes

    Public Class Attributes
      Inherits GH_ModelViewport.Attributes

      ''' <summary>
      ''' The list starts empty and nothing is added, so this override returns an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim info = New List(Of String)
        Return String.Join(Environment.NewLine, info.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
      End Function

      Public Overrides Function GetHashCode() As Integer
        Dim comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        ' Mixes the base hash with the view, display mode and construction plane, using the
        ' structural comparer so that equal values give equal hashes.
        Return MyBase.GetHashCode Xor comparer.GetHashCode(View) Xor comparer.GetHashCode(DisplayMode) Xor comparer.GetHashCode(ConstructionPlane)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        ' TryCast gives Nothing for any other type, and that goes to the typed overload below.
        Return Equals(TryCast(other, Attributes))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.Equals(other) _
                AndAlso comparer.Equals(View, other.View) _
                AndAlso comparer.Equals(DisplayMode, other.DisplayMode) _
                AndAlso comparer.Equals(ConstructionPlane, other.ConstructionPlane)
      End Function

      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_ModelStandardViewport(Me)
      End Function

      ''' <summary>
      ''' Only a viewport that has a parent view and is of the standard modeling type is accepted;
      ''' any other gives Nothing.
      ''' </summary>
      Friend Overloads Shared Function From(rhinoViewport As RhinoViewport, Optional document As Rhino.RhinoDoc = Nothing) As Attributes
        If rhinoViewport Is Nothing Then
          Return Nothing
        End If

        document = If(rhinoViewport.ParentView?.Document, document)

        If rhinoViewport.ParentView Is Nothing _
        OrElse rhinoViewport.ViewportType <> Rhino.Display.ViewportType.StandardModelingViewport Then
          Return Nothing
        End If

        Dim attr As Attributes = New Attributes() With
        {
            .Path = rhinoViewport.Name,
            .UserText = If(rhinoViewport.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(rhinoViewport.GetUserStrings())),
            .DisplayMode = rhinoViewport.DisplayMode,
            .View = New GH_ModelView(rhinoViewport),
            .ConstructionPlane = rhinoViewport.ConstructionPlane()
        }

        Return attr
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' No fields of its own are written; the base writer stores all viewport values.
        If Not MyBase.WriteData(writer) Then
          Return False
        End If
        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        ' Mirrors WriteData, so only the base reader runs.
        If Not MyBase.ReadData(reader) Then
          Return False
        End If
        Return True
      End Function

    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelViewport.ModelContentEnabler(Of GH_ModelStandardViewport)

      ''' <summary>
      ''' Content that is not referenced is just marked as loaded. Referenced content is filled from
      ''' the view whose id it holds, and fails when the document, the view or the standard viewport
      ''' type is missing.
      ''' </summary>
      Protected Overrides Function SubPullContent(modelContent As GH_ModelStandardViewport) As Boolean
        If Not modelContent.IsReferencedDataLoaded Then
          If modelContent.IsReferencedData Then
            Dim document = modelContent.Reference.Document
            If document Is Nothing Then Return False
            Dim foundView = document.Views.Find(modelContent.Reference.ContentId)
            If foundView Is Nothing Then Return False
            If foundView.MainViewport.ViewportType <> Rhino.Display.ViewportType.StandardModelingViewport Then Return False
            modelContent.Attribs = Attributes.From(foundView.MainViewport, Nothing)
            ' From does not set Id, so it is copied here to keep the loaded attributes tied to the
            ' source viewport.
            modelContent.Attribs.Id = foundView.MainViewport.Id
          End If
          modelContent.IsReferencedDataLoaded = True
        End If
        ' Returns the flag, so a second call on loaded content succeeds without reading the
        ' document again.
        Return modelContent.IsReferencedDataLoaded
      End Function

      Protected Overrides Function SubPushContent(modelContent As GH_ModelStandardViewport, context As PushContentContext, ByRef externalId As String) As Boolean
        ' Modify permission both turns on the id lookup below and allows the found or new view to
        ' be overwritten.
        Dim createNew As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim viewportName As ModelContentName = modelContent.Path

        Dim targetView As RhinoView = Nothing
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          ' With Find permission, content that may be modified and carries an Id is looked up by
          ' that Id; an empty Guid stops the push. A view found under that Id with another
          ' viewport type is dropped, so a new one may be added.
          If createNew AndAlso modelContent.Id IsNot Nothing Then
            If modelContent.Id.Value = Guid.Empty Then
              Return False
            End If
            targetView = context.Target.Views.Find(modelContent.Id.Value)
            If targetView IsNot Nothing AndAlso targetView.MainViewport.ViewportType <> Rhino.Display.ViewportType.StandardModelingViewport Then
              targetView = Nothing
            End If

          Else
            ' Otherwise, search by name...
            If String.IsNullOrWhiteSpace(viewportName) Then
              Return False
            End If
            ' Matches the first standard view whose main viewport has exactly this name.
            targetView = context.Target.Views.GetStandardRhinoViews().FirstOrDefault(Function(x) x.MainViewport.Name = viewportName)
          End If

        Else
          ' User imposed content creation mode, in which case a unique name is generated.
          ' We post fix w/ (#).
          viewportName = If(viewportName.IsDefaultOrEmpty, "Viewport", viewportName)
          ' Without Find permission a suffix is always added, even when the plain name is free.
          ' For example, if "Viewport (1)" and "Viewport (2)" exist, count runs 1, 2, 3 and the
          ' new name is "Viewport (3)".
          Dim count = 0
          Dim uniqueName As String
          Dim hashNames = New HashSet(Of String)(context.Target.Views.GetStandardRhinoViews().Select(Function(x) x.MainViewport.Name))
          Do
            count += 1
            uniqueName = $"{viewportName} ({count})"
          Loop While hashNames.Contains(uniqueName) ' closed pathway due to finite length of hash.
          viewportName = uniqueName
        End If

        ' Create a new view if required.
        If targetView Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' Adding a view makes it active, so the current active view is saved here and restored
          ' after the new view is created.
          Dim activeView = context.Target.Views.ActiveView
          ' New views are perspective views in a 1000 by 1000 window and get the name chosen
          ' above.
          targetView = context.Target.Views.Add(viewportName, DefinedViewportProjection.Perspective, New Rectangle(0, 0, 1000, 1000), True)
          If targetView Is Nothing Then
            Return False
          End If
          ' If a new view is created, then let's presume we need to modify it...
          createNew = True
          ' Restore the active view...
          context.Target.Views.ActiveView = activeView
          ' Setup the tracking key
          TrackContent(targetView, context.TrackingId)
        End If

        ' Lastly modify the content if required...
        If targetView IsNot Nothing Then
          If createNew Then
            Dim viewport = targetView.MainViewport
            Dim modelAttribs = Attributes.From(viewport, Nothing)
            ' The Id is copied so that the comparison below does not find a difference just
            ' because From leaves Id unset.
            modelAttribs.Id = viewport.Id
            ' The viewport is written only when its current attributes differ from the content's,
            ' so pushing matching data changes nothing.
            If Not modelContent.Attribs.Equals(modelAttribs) Then
              ' Set name...
              viewport.Name = viewportName
              ' Push data into viewport...
              If modelContent.View IsNot Nothing Then
                Using rhV = modelContent.View.ToViewportInfo()
                  viewport.SetViewProjection(rhV, True)
                End Using
              End If
              If modelContent.DisplayMode IsNot Nothing Then
                ' Falls back to the wireframe display mode when the display mode reference cannot
                ' be resolved in the target.
                viewport.DisplayMode = If(GH_ModelDisplayMode.PushReference(context, modelContent.DisplayMode),
                                          DisplayModeDescription.GetDisplayMode(DisplayModeDescription.WireframeId))
              End If
              ' A construction plane is set only when one is stored and it is a valid plane.
              If modelContent.ConstructionPlane IsNot Nothing AndAlso modelContent.ConstructionPlane.Value.IsValid Then
                viewport.SetConstructionPlane(modelContent.ConstructionPlane.Value)
              End If
              If Not modelContent.UserText.IsDefault Then
                viewport.SetUserStrings(modelContent.UserText)
              End If
            End If
          End If
        End If

        ' When no view was found or added, the external id is the empty Guid string, yet the push
        ' still returns True.
        externalId = If(targetView Is Nothing, Guid.Empty, targetView.MainViewport.Id).ToString()
        Return True

      End Function

    End Class

  End Class

End Namespace
