Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>Display mode</summary>
  <TypeName("Display Mode")>
  <TypeDescription("Rhino display mode")>
  Public NotInheritable Class ModelDisplayMode
    Inherits ModelContent
    Implements IGH_BakeAwareData

#Region "NESTED"

    ''' <summary>Constant model reference data</summary>
    Public NotInheritable Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes)
      Implements IEquivatable(Of Attributes)

      ''' <summary>
      ''' Creates a new instance of <see cref="Attributes"/>
      ''' </summary>
      Public Sub New()
        ' A new instance is a DisplayMode reference with no id and no name.
        MyBase.New(New ModelContentId(ContentType.DisplayMode))
      End Sub

      ''' <inheritdoc/>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer)
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return MyBase.Equals(other, comparer)
      End Function

      ''' <inheritdoc/>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return MyBase.Equals(other)
      End Function

      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return MyBase.Equivalents(other, comparer)
      End Function

      ''' <inheritdoc/>
      Public Overrides Function ToModelData() As ModelData
        ' The duplicate keeps the new display mode from sharing this attributes instance.
        Return New ModelDisplayMode With {.Attribs = Me.Duplicate(Of Attributes)}
      End Function

      ''' <inheritdoc/>
      Public Overrides Function ToString() As String
        ' Interpolation turns a Nothing name into an empty string.
        Return $"{Name}"
      End Function

      Friend Shared Shadows Function From(displayMode As DisplayModeDescription) As Attributes
        ' A Nothing displayMode gives a reference with no id and no name. The English name is
        ' stored, and baking later looks modes up by that name.
        Return New Attributes With {.reference = New ModelContentId(ContentType.DisplayMode, id:=displayMode?.Id),
                                    .name = displayMode?.EnglishName}
      End Function

      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        Return MyBase.WriteData(writer)
      End Function

      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        Return MyBase.ReadData(reader)
      End Function

    End Class

    ''' <summary>Constant enabler for <see cref="ModelDisplayMode"/> class</summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelDisplayMode, DisplayModeDescription)

      ''' <inheritdoc/>
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.DisplayMode
        End Get
      End Property

      ''' <inheritdoc/>
      Protected Overrides Function SubId(content As DisplayModeDescription) As Guid
        ' Nothing content maps to Guid.Empty.
        Return If(content?.Id, Guid.Empty)
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function SubPullReference(content As ModelDisplayMode, document As RhinoDoc) As Boolean
        'Pulled by Id in Attributes class
        Return True
      End Function

      Protected Overrides Function SubPushContent(modelContent As ModelDisplayMode, context As PushContentContext, ByRef externalId As String) As Boolean
        ' The push result is converted to Boolean. externalId is never assigned here, so it keeps
        ' the caller's value.
        Dim displayMode = modelContent.ContentEnabler.PushContent(context)
        Return CType(displayMode, Boolean)
      End Function

    End Class

#End Region

    ''' <summary>The singleton instance</summary>
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return GetEnabler(Of ModelContentEnabler)()
      End Get
    End Property

    ''' <summary>Returns the data needed to the save the current instance of the model reference</summary>
    Public Shadows Function ToAttributes() As Attributes
      Return Attribs
    End Function

    ''' <summary>Model reference data that is saved to the file</summary>
    Protected Shadows Property Attribs As Attributes
      Get
        ' DirectCast assumes the base slot only holds this Attributes type, which
        ' DefaultAttributes and the setter below supply.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        ' Returns a fresh instance each time, so defaults are never shared.
        Return New Attributes
      End Get
    End Property

#Region "SHARED MODES AND UNSET STATES"

    ''' <summary>Displaymode ByView, for Parameters</summary>
    Friend Shared ReadOnly Property ByView As ModelDisplayMode
      Get
        ' The single-argument ModelContentId sets only an id, with no name. ToString therefore
        ' returns an empty string for this mode.
        Return New ModelDisplayMode With {.Attribs = New Attributes With {.reference = New ModelContentId(New Guid("00000000-0000-0000-0000-000000000000"))}}
      End Get
    End Property

    ''' <summary>Displaymode Wireframe, for usage in Components</summary>
    Friend Shared ReadOnly Property Wireframe As ModelDisplayMode
      Get
        ' This reference is by id only with an empty name, and each access builds a new instance.
        Return New ModelDisplayMode With {.Attribs = New Attributes With {.reference = New ModelContentId(New Guid("3eedef4e-16af-43e7-a0cd-1c7f90387382"))}}
      End Get
    End Property

    ''' <summary>Displaymode Shaded, for usage in Components</summary>
    Friend Shared ReadOnly Property Shaded As ModelDisplayMode
      Get
        ' This reference is by id only with an empty name, and each access builds a new instance.
        Return New ModelDisplayMode With {.Attribs = New Attributes With {.reference = New ModelContentId(New Guid("26bc1506-e8e1-11d3-bfee-00c04f3c3dbc"))}}
      End Get
    End Property

    ''' <summary>An unset view</summary>
    Public Shared Overloads ReadOnly Property [Unset] As ModelDisplayMode
      Get
        ' Unset is a default-constructed mode built from DefaultAttributes.
        Return New ModelDisplayMode
      End Get
    End Property

    ''' <summary>Casts a CRC into a <see cref="ModelDisplayMode"/> model reference</summary>
    ''' <param name="mode">CRC as <see cref="DisplayModeDescription"/></param>
    Public Overloads Shared Widening Operator CType(mode As DisplayModeDescription) As ModelDisplayMode
      ' A Nothing mode becomes an unset ModelDisplayMode, never Nothing.
      Return If(mode Is Nothing,
        New ModelDisplayMode,
        New ModelDisplayMode With {.Attribs = Attributes.From(mode)})
    End Operator

    ''' <summary>Casts an ID into a <see cref="ModelDisplayMode"/> reference</summary>
    ''' <param name="id">ID of a find display mode in the document</param>
    Public Overloads Shared Widening Operator CType(id As Guid) As ModelDisplayMode
      ' The reference carries only the id. The name stays empty, so ToString shows nothing until a
      ' name is set.
      Return New ModelDisplayMode With {.Attribs = New Attributes With {.reference = New ModelContentId(id)}}
    End Operator

    ''' <summary>Casts a name into a <see cref="ModelDisplayMode"/> reference</summary>
    ''' <param name="name">Case-insensitve name of a display mode in the document</param>
    Public Overloads Shared Widening Operator CType(name As String) As ModelDisplayMode
      ' A name reference keeps the DisplayMode content type and has no id.
      Return New ModelDisplayMode With {.Attribs = New Attributes With {.reference = New ModelContentId(ContentType.DisplayMode, name)}}
    End Operator

#End Region


    Public Overloads Shared Function Cast(source As Object) As ModelDisplayMode
      With New ModelDisplayMode
        ' Returns a duplicate so the caller never shares the temporary. If CastFrom fails,
        ' execution reaches End Function and Nothing is returned without throwing.
        If .CastFrom(source) Then Return .Duplicate
      End With
    End Function

    ''' <summary>
    ''' Creates an internal copy of the given display mode.
    ''' </summary>
    ''' <param name="doc">Document containing the display mode</param>
    ''' <param name="att">Ignored parameter</param>
    ''' <param name="obj_guid">This value will be populated with the copied display mode Id</param>
    ''' <returns>True when the display mode was found and copied</returns>
    Private Function IGH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' The source mode is found by Attribs.Name first, then by the reference id when no mode
      ' matches that name.
      Dim originalDisplayMode As DisplayModeDescription = DisplayModeDescription.FindByName(Attribs.Name)
      If originalDisplayMode Is Nothing Then originalDisplayMode = DisplayModeDescription.GetDisplayMode(If(Attribs.reference?.Id, Guid.Empty))
      If originalDisplayMode Is Nothing Then Return False
      'The following method copies a display mode and returns the GUID of the new display mode.
      obj_guid = DisplayModeDescription.CopyDisplayMode(originalDisplayMode.Id, originalDisplayMode.EnglishName)
      Return True
    End Function

    ''' <inheritdoc/>
    Public Overrides Function TooltipString() As String
      ' Example: "ModelDisplayMode: by view" when the id equals the enabler's default id.
      ' Otherwise the name is shown, or the id if the name is blank, or "nothing" when no value is
      ' set. A Nothing reference takes the non-by-view branch.
      Return $"{GetType(ModelDisplayMode).Name}: {If(reference?.Id.Equals(ContentEnabler.DefaultId), "by view", If(hasValue, If(String.IsNullOrWhiteSpace(Attribs.Name), reference?.Id.ToString, Attribs.Name), "nothing"))}"
    End Function
    Public Overrides Function ToString() As String
      ' A Nothing name prints as an empty string.
      Return $"{Attribs.Name}"
    End Function

    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      ' Only non-Nothing references are collected, and the set removes duplicates.
      If Attribs.reference IsNot Nothing Then references.Add(Attribs.reference)
    End Sub

    Friend Shared Function PushReference(context As PushContentContext, value As ModelDisplayMode) As DisplayModeDescription
      ' PullContent resolves the reference. A Nothing result passes through, and any result other
      ' than DisplayModeDescription throws InvalidCastException.
      Return DirectCast(value.ContentEnabler.PullContent(context), DisplayModeDescription)
    End Function

  End Class

End Namespace
