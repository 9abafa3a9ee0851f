' Base model content for a Rhino viewport. It exposes user text, view projection, display mode and
' construction plane from a nested Attributes object that also serializes them. Attributes.From
' sends each live viewport to the standard or page viewport subclass according to its type. Baking
' runs PushContent with a bake context and turns the returned id string into an object Guid. The
' generic ModelContentEnabler marks views it tracks with a user string on their main viewport.
Imports GH_IO.Serialization

Imports Grasshopper.Rhinoceros

Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Display

  <Kernel.Types.TypeName("Viewport")>
  <Kernel.Types.TypeDescription("Viewport")>
  Public Class GH_ModelViewport
    Inherits GH_ModelContent
    Implements IGH_UserTextHolder
    Implements Kernel.IGH_BakeAwareData

#Disable Warning BC42105
#Disable Warning BC42106
    ''' <summary>
    ''' ModelSpace and Unset are the same instance: attributes whose Id is the empty Guid, turned
    ''' into a viewport by the widening operator from Attributes.
    ''' </summary>
    Shared Sub New()
      _DefaultAttribs = New Attributes()
      _ModelSpace = New Attributes() With {.Id = Guid.Empty}
      _Unset = ModelSpace
      SharedContentEnabler = New ModelContentEnabler(Of GH_ModelViewport)()
    End Sub
#Enable Warning BC42106
#Enable Warning BC42105

    Public Shadows Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Shadows the base property with the viewport Attributes type, so the read-only properties
    ''' below can return typed values.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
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

    Public Overridable ReadOnly Property ViewportType As ViewportType
      Get
        Return Rhino.Display.ViewportType.StandardModelingViewport
      End Get
    End Property

    Public Overridable ReadOnly Property Space As ActiveSpace
      Get
        Return ActiveSpace.ModelSpace
      End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property View As GH_ModelView
      Get
        Return Attribs.View
      End Get
    End Property

    Public ReadOnly Property DisplayMode As GH_ModelDisplayMode
      Get
        Return Attribs.DisplayMode
      End Get
    End Property

    Public ReadOnly Property ConstructionPlane As Plane?
      Get
        Return Attribs.ConstructionPlane
      End Get
    End Property

    Public ReadOnly Property UserText As ModelUserText Implements IGH_UserTextHolder.UserText
      Get
        Return Attribs.UserText
      End Get
    End Property

    Private Function ISetUserText(newUserText As ModelUserText) As IGH_UserTextHolder Implements IGH_UserTextHolder.SetUserText
      ' Equal user text returns this same instance. Otherwise a clone of the attributes gets the
      ' new text, and ToModelData of that attributes type builds the result. The base Attributes
      ' gives Nothing there.
      If newUserText = Me.UserText Then Return Me
      Dim newAttributes = ToAttributes()
      newAttributes.UserText = newUserText
      Return newAttributes.ToModelData()
    End Function

    Protected Friend Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Friend Sub New(attributes As Attributes, id As ModelContentId)
      MyBase.New(attributes, id)
    End Sub

    Friend Shared ReadOnly Property ModelSpace As GH_ModelViewport
      Get
        Return _ModelSpace
      End Get
    End Property

    Public Shared ReadOnly Property Unset As GH_ModelViewport
      Get
        Return _Unset
      End Get
    End Property

    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelViewport
      If attributes Is Nothing Then
        Return Nothing
      End If
      Return New GH_ModelViewport(attributes)
    End Operator

    Public Shared Widening Operator CType(viewport As RhinoViewport) As GH_ModelViewport
      ' Dispatches through Attributes.From, so viewports of types other than standard or page give
      ' Nothing.
      Return Attributes.From(viewport)
    End Operator

    Private Function IBakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry

      ' Invalid content is baked only when the user agrees to bake invalid objects of this type
      ' name.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then
        Return False
      End If

      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim pushedId As String = Nothing
      If Me.PushContent(context, pushedId) Then
        ' Guid.Parse runs only after a successful push, which supplies the id string.
        obj_guid = Guid.Parse(pushedId)
      End If
      ' Success depends on the Guid and not on the push result, so a push that found or created no
      ' view, and returned the empty Guid string, counts as failure.
      Return obj_guid <> Guid.Empty

    End Function

    ''' <summary>
    ''' Unlike the standard-viewport version, this neither pulls referenced data first nor checks
    ''' the viewport type of the found view.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelViewport) As Rhino.Display.RhinoView
      If value Is Nothing Then
        Return Nothing
      End If
      Dim referenceId As String = Nothing
      Dim viewId As Guid
      If context.Reference(value, referenceId) AndAlso Guid.TryParse(referenceId, viewId) Then
        Return context.Target.Views.Find(viewId)
      End If
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    Private Shared ReadOnly SharedContentEnabler As Rhinoceros.ModelContentEnabler

    Friend Shared ReadOnly _DefaultAttribs As Attributes

    Friend Shared ReadOnly _ModelSpace As GH_ModelViewport

    Friend Shared ReadOnly _Unset As GH_ModelViewport

    Public Class Attributes
      Inherits GH_ModelContent.Attributes

      Public Overrides Function ToDetails() As String
        Dim info = New List(Of String)
        If View IsNot Nothing Then
          info.Add($"View = {View}")
        End If
        If DisplayMode IsNot Nothing Then
          info.Add($"Display Mode = {DisplayMode.DisplayName}")
        End If
        If ConstructionPlane IsNot Nothing Then
          info.Add($"CPlane = {Kernel.GH_Format.FormatPlane(New Kernel.Types.GH_Plane(ConstructionPlane.Value))}")
        End If

        ' Blank entries are dropped, and each remaining line gets a two-space indent.
        Return String.Join(Environment.NewLine, info.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
      End Function

      Public Overrides Function GetHashCode() As Integer
        Dim comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        ' XOR of the base hash and each structural hash; every field compared in Equals below also
        ' enters the hash.
        Return MyBase.GetHashCode Xor comparer.GetHashCode(UserText) Xor comparer.GetHashCode(View) Xor comparer.GetHashCode(DisplayMode) Xor comparer.GetHashCode(ConstructionPlane)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.Equals(other) _
                AndAlso comparer.Equals(View, other.View) _
                AndAlso comparer.Equals(DisplayMode, other.DisplayMode) _
                AndAlso comparer.Equals(ConstructionPlane, other.ConstructionPlane) _
                AndAlso comparer.Equals(UserText, other.UserText)
      End Function

      ''' <summary>
      ''' Each property here stores its value in a protected field of the base attributes class, not
      ''' in a field of its own.
      ''' </summary>
      Public Property UserText As ModelUserText
        Get
          Return MyBase._UserText
        End Get
        Set(value As ModelUserText)
          MyBase._UserText = value
        End Set
      End Property

      Public Property View As GH_ModelView
        Get
          Return MyBase._View
        End Get
        Set(value As GH_ModelView)
          MyBase._View = value
        End Set
      End Property

      Public Property DisplayMode As GH_ModelDisplayMode
        Get
          Return MyBase._DisplayMode
        End Get
        Set(value As GH_ModelDisplayMode)
          MyBase._DisplayMode = value
        End Set
      End Property

      Public Property ConstructionPlane As Plane?
        Get
          Return MyBase._ConstructionPlane
        End Get
        Set(value As Plane?)
          MyBase._ConstructionPlane = value
        End Set
      End Property

      Public Overrides Function ToModelData() As GH_ModelData
        ' The base type builds no model data; the standard viewport Attributes override this to
        ' build their own content type.
        Return Nothing
      End Function

      Friend Shared Function From(rhinoViewport As RhinoViewport) As Attributes
        If rhinoViewport Is Nothing Then
          Return Nothing
        End If

        Dim attr As Attributes = Nothing
        ' Any viewport type other than standard modeling or page view main viewport falls through
        ' and returns Nothing.
        Select Case rhinoViewport.ViewportType
          Case Rhino.Display.ViewportType.StandardModelingViewport
            attr = GH_ModelStandardViewport.Attributes.From(rhinoViewport, Nothing)

          Case Rhino.Display.ViewportType.PageViewMainViewport
            attr = GH_ModelPageViewport.Attributes.From(rhinoViewport, Nothing)

        End Select

        Return attr
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then
          Return False
        End If
        ' The keys written here must match the keys ReadData reads.
        WriteValue(writer, "UserText", UserText)
        Write(writer, "View", View)
        Write(writer, "DisplayMode", DisplayMode)
        Write(writer, "ConstructionPlane", ConstructionPlane)
        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then
          Return False
        End If
        ' Reads the same four keys that WriteData writes.
        ReadValue(reader, "UserText", UserText)
        Read(reader, "View", View)
        Read(reader, "DisplayMode", DisplayMode)
        Read(reader, "ConstructionPlane", ConstructionPlane)
        Return True
      End Function

    End Class

    ''' <summary>
    ''' Marks Rhino views as tracked by storing a user string on their main viewport under a key
    ''' shared by every enabler of this generic type.
    ''' </summary>
    Friend Class ModelContentEnabler(Of T As GH_ModelViewport)
      Inherits GH_ModelContent.ModelContentEnabler(Of T)

      Shared Sub New()
        ' The leading dot gives viewport tracking a key name of its own, apart from the base
        ' enabler's tracking key.
        TrackingKeyField = "." & Rhinoceros.ModelContentEnabler.TrackingKeyField
      End Sub

      Private Shared ReadOnly Property TrackingKeyField As String

      Protected Function IsContentTracked(content As RhinoView) As Boolean
        ' A view counts as tracked when the key is present, whatever its value.
        Return content.MainViewport.GetUserString(TrackingKeyField) IsNot Nothing
      End Function

      Protected Function IsContentTracked(content As RhinoView, key As String) As Boolean
        ' A view matches only when its stored key value equals the given key.
        Return content.MainViewport.GetUserString(TrackingKeyField) = key
      End Function

      Protected Sub TrackContent(content As RhinoView, key As String)
        ' A Nothing key removes the mark instead of writing an empty value.
        If key IsNot Nothing Then
          content.MainViewport.SetUserString(TrackingKeyField, key)
        Else
          content.MainViewport.DeleteUserString(TrackingKeyField)
        End If
      End Sub

    End Class

  End Class

End Namespace
