' Wraps a Rhino hatch pattern as Grasshopper model content whose whole state is a nested
' Attributes object holding a name, notes and an array of hatch lines. Conversions from a Rhino
' pattern, a name string or Attributes all build Attributes first and then wrap them, and
' ToHatchPattern goes the other way. Pushing into a document runs through
' ModelContentEnabler.SubPushContent, which finds, adds or renames a pattern according to the
' context's permissions and writes the content only when it differs. Baking and PushReference both
' use that push path and parse the returned id string back into a Guid. Fill type is never stored:
' a non-empty line array means Lines, anything else Solid.
Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting

  ''' <summary>
  ''' Represents a Rhino hatch pattern.
  ''' </summary>
  <Kernel.Types.TypeName("Model Hatch Pattern")>
  <Kernel.Types.TypeDescription("Rhino model hatch pattern")>
  Public NotInheritable Class GH_ModelHatchPattern
    Inherits GH_ModelComponentContent
    Implements Kernel.IGH_BakeAwareData

    ''' <summary>
    ''' The same shared instance is handed to the base by the parameterless and Guid constructors
    ''' and is returned by DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Creates a new instance.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub


    ''' <summary>
    ''' Creates a new instance from the provided attributes.
    ''' </summary>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub


    ''' <summary>
    ''' Creates a new instance with the specified Guid.
    ''' </summary>
    Public Sub New(guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub


    ''' <summary>
    ''' Creates a new instance from the provided <see cref="Rhino.DocObjects.HatchPattern"/>
    ''' </summary>
    Public Sub New(pattern As Rhino.DocObjects.HatchPattern)
      ' Attributes.From returns Nothing for a null pattern and throws InvalidCastException for a
      ' non-system pattern that belongs to no document.
      MyBase.New(Attributes.From(pattern))
    End Sub


    ''' <summary>
    ''' Gets the collection of hatch lines defining a custom pattern.
    ''' </summary>
    Public ReadOnly Property Lines As IReadOnlyList(Of GH_ModelHatchLine)
      Get
        ' The stored array is returned as is, so this can be Nothing.
        Return Attribs.Lines
      End Get
    End Property


    ''' <summary>
    ''' Gets a value indicating the type of pre-defined pattern.
    ''' </summary>
    Public ReadOnly Property FillType As Rhino.DocObjects.HatchPatternFillType
      Get
        Dim attr As Attributes = Me.Attribs
        ' For example, an array of three lines gives Lines, while Nothing or an empty array gives
        ' Solid.
        Return If(attr.Lines IsNot Nothing AndAlso attr.Lines.Length > 0,
            Rhino.DocObjects.HatchPatternFillType.Lines,
            Rhino.DocObjects.HatchPatternFillType.Solid
        )
      End Get
    End Property


    ''' <summary>
    ''' Each is built once during type initialization through the HatchPattern widening operator, so
    ''' every caller of these properties shares the same instances.
    ''' </summary>
    Private Shared ReadOnly _Solid As GH_ModelHatchPattern = Rhino.DocObjects.HatchPattern.Defaults.Solid
    Private Shared ReadOnly _Hatch1 As GH_ModelHatchPattern = Rhino.DocObjects.HatchPattern.Defaults.Hatch1
    Private Shared ReadOnly _Hatch2 As GH_ModelHatchPattern = Rhino.DocObjects.HatchPattern.Defaults.Hatch2
    Private Shared ReadOnly _Hatch3 As GH_ModelHatchPattern = Rhino.DocObjects.HatchPattern.Defaults.Hatch3
    Private Shared ReadOnly _Dash As GH_ModelHatchPattern = Rhino.DocObjects.HatchPattern.Defaults.Dash
    Private Shared ReadOnly _Grid As GH_ModelHatchPattern = Rhino.DocObjects.HatchPattern.Defaults.Grid
    Private Shared ReadOnly _Grid60 As GH_ModelHatchPattern = Rhino.DocObjects.HatchPattern.Defaults.Grid60
    Private Shared ReadOnly _Plus As GH_ModelHatchPattern = Rhino.DocObjects.HatchPattern.Defaults.Plus
    Private Shared ReadOnly _Squares As GH_ModelHatchPattern = Rhino.DocObjects.HatchPattern.Defaults.Squares

    Public Shared ReadOnly Property Solid As GH_ModelHatchPattern
      Get
        Return _Solid
      End Get
    End Property
    Public Shared ReadOnly Property Hatch1 As GH_ModelHatchPattern
      Get
        Return _Hatch1
      End Get
    End Property
    Public Shared ReadOnly Property Hatch2 As GH_ModelHatchPattern
      Get
        Return _Hatch2
      End Get
    End Property
    Public Shared ReadOnly Property Hatch3 As GH_ModelHatchPattern
      Get
        Return _Hatch3
      End Get
    End Property
    Public Shared ReadOnly Property Dash As GH_ModelHatchPattern
      Get
        Return _Dash
      End Get
    End Property
    Public Shared ReadOnly Property Grid As GH_ModelHatchPattern
      Get
        Return _Grid
      End Get
    End Property
    Public Shared ReadOnly Property Grid60 As GH_ModelHatchPattern
      Get
        Return _Grid60
      End Get
    End Property
    Public Shared ReadOnly Property Plus As GH_ModelHatchPattern
      Get
        Return _Plus
      End Get
    End Property
    Public Shared ReadOnly Property Squares As GH_ModelHatchPattern
      Get
        Return _Squares
      End Get
    End Property

#Region ""
    ''' <summary>
    ''' Clone gives the copy its own Lines array, so the caller can replace entries without changing
    ''' this instance.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function
    ''' <summary>
    ''' The typed view uses DirectCast, which throws if the base holds attributes of another type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
#End Region

#Region "Childrens"

    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      ''' <summary>
      ''' For example, notes "Brick" and two lines give "  Description = Brick" and "  Hatch Line
      ''' Count: 2". An empty array adds "Solid", and a Nothing array adds neither count nor
      ''' "Solid".
      ''' </summary>
      Public Overrides Function ToDetails() As String

        Dim _lines As New List(Of String)

        If Not String.IsNullOrEmpty(Me.Notes) Then
          _lines.Add("Description = " & Me.Notes)
        End If

        If Me.Lines IsNot Nothing AndAlso Me.Lines.Count > 0 Then
          _lines.Add(String.Format("Hatch Line Count: {0}", Kernel.GH_Format.FormatInteger(Me.Lines.Count)))
        End If

        If Me.Lines IsNot Nothing AndAlso Me.Lines.Count = 0 Then
          _lines.Add("Solid")
        End If

        Return String.Join(System.Environment.NewLine,
          _lines.
           Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
           Select(Function(x) "  " & x))

      End Function

      ''' <summary>
      ''' Nothing and an empty array both read as solid in FillType and ToHatchPattern, but Equals
      ''' treats them as different and ToDetails shows them differently.
      ''' </summary>
      Public Property Lines As GH_ModelHatchLine()


      Public Overrides Function GetHashCode() As Integer
        ' Hashing the array element by element keeps equal line arrays on equal hashes, matching
        ' the structural comparison in Equals.
        Dim comparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor comparer.GetHashCode(Lines)
      End Function


      Public Overrides Function Equals(other As Object) As Boolean
        ' Any object that is not Attributes becomes Nothing and so compares unequal.
        Return Me.Equals(TryCast(other, Attributes))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        Dim _strComp = System.Collections.StructuralComparisons.StructuralEqualityComparer
        ' The line arrays are compared element by element using each element's Equals, not by
        ' array reference.
        Return MyBase.Equals(other) AndAlso
               _strComp.Equals(Me.Lines, other.Lines)
      End Function

      ''' <inheritdoc/>
      Public Overrides Function Clone() As GH_ModelData.Attributes
        ' Array.Clone copies only the array and shares its elements.
        Dim _rc As Attributes = DirectCast(MyBase.Clone(), Attributes)
        If Me.Lines IsNot Nothing Then
          _rc.Lines = DirectCast(_rc.Lines.Clone(), GH_ModelHatchLine())
        End If
        Return _rc
      End Function

      ''' <inheritdoc/>
      Public Overrides Function ToGoo() As IGH_Goo
        ' The new goo wraps this attributes instance itself.
        Return New GH_ModelHatchPattern(Me)
      End Function

      ''' <summary>
      ''' Creates attributes from the provided string.
      ''' </summary>
      ''' <param name="name">The full name of the pattern.</param>
      Public Shared Widening Operator CType(name As String) As Attributes
        ' A null name yields Nothing instead of an error. Only FullName is set, so Lines stays
        ' Nothing.
        If name Is Nothing Then Return Nothing
        If Not ModelComponent.IsValidComponentName(name) Then
          Throw New InvalidCastException(String.Format("'{0}' is not a valid hatch pattern name.", name))
        End If
        Return New Attributes With {.FullName = name}
      End Operator

      ''' <summary>
      ''' Creates attributes from the provided <see cref="Rhino.DocObjects.HatchPattern"/>
      ''' </summary>
      ''' <param name="hatchPattern">The source pattern.</param>
      Public Shared Function From(hatchPattern As Rhino.DocObjects.HatchPattern) As Attributes
        If hatchPattern Is Nothing Then Return Nothing

        ' Built-in system patterns are accepted without a document; any other pattern must belong
        ' to one.
        If Not hatchPattern.IsSystemComponent AndAlso hatchPattern.Document Is Nothing Then
          Throw New InvalidCastException("Input hatch pattern has no Document")
        End If

        ' Each Rhino hatch line goes through GH_ModelHatchLine's conversion operator. A pattern
        ' with no lines gives an empty array, not Nothing.
        Dim _rc As New Attributes With {
          .FullName = hatchPattern.Name,
          .Notes = hatchPattern.Description,
          .Lines = hatchPattern.HatchLines.Select(Function(x) CType(x, GH_ModelHatchLine)).ToArray
        }
        Return _rc
      End Function

      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Lines is written after the base data under the key "Lines", and ReadData reads it back
        ' under the same key and in the same order.
        If Not MyBase.WriteData(writer) Then Return False
        GH_ModelData.Write(writer, "Lines", Lines)
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        GH_ModelData.Read(reader, "Lines", Lines)
        Return True
      End Function

    End Class

#End Region

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' A single enabler is shared by all instances through ContentEnabler.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As New ModelContentEnabler

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelHatchPattern)


      ''' <summary>
      ''' The pattern is located first, then added if nothing was found and Add is allowed, then
      ''' overwritten if Modify applies. On success externalId is set to the document pattern's Id.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_ModelHatchPattern, context As PushContentContext, ByRef externalId As String) As Boolean

        ' _modify is also forced to True after an add, so a newly created, still empty pattern
        ' receives the content.
        Dim _modify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim _name As String = modelContent.FullName
        Dim _pattern As Rhino.DocObjects.HatchPattern = Nothing
        Dim _index As Integer = -1

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then

          ' With Modify and an Id, lookup is by Id in the manifest. An empty Guid fails outright,
          ' and a pattern found but deleted fails rather than being reused.
          If _modify AndAlso modelContent.Id IsNot Nothing Then
            If modelContent.Id.Value = Guid.Empty Then Return False
            _pattern = TryCast(
              context.Target.Manifest.FindId(modelContent.Id.Value, Rhino.DocObjects.ModelComponentType.HatchPattern),
              Rhino.DocObjects.HatchPattern)
            _index = If(_pattern Is Nothing, -1, _pattern.Index)
            If _index >= 0 AndAlso _pattern.IsDeleted Then Return False
          Else

            ' Otherwise the lookup is by name, and a blank name fails.
            If String.IsNullOrWhiteSpace(_name) Then Return False

            _pattern = context.Target.HatchPatterns.FindName(_name)

            _index = If(_pattern Is Nothing, -1, _pattern.Index)

          End If

        Else

          ' Without Find, an existing pattern is never reused. The first free "name (n)" is
          ' chosen: if "Brick (1)" exists but "Brick (2)" does not, "Brick (2)" is used, and a
          ' blank name becomes "Pattern (1)".
          _name = If(String.IsNullOrWhiteSpace(_name), "Pattern", _name)

          Dim cnt As Integer = 0
          Dim sName As String

          Do
            cnt = cnt + 1
            sName = String.Format("{0} ({1})", _name, cnt)
          Loop While context.Target.HatchPatterns.FindName(sName) IsNot Nothing

          _name = sName

        End If

        If _index < 0 AndAlso
          context.Permisions.HasFlag(PushContentPermissions.Add) Then

          ' The content's Id is reused when present, otherwise a new Guid is generated.
          _pattern = New Rhino.DocObjects.HatchPattern With {
            .Id = If(modelContent.Id, Guid.NewGuid),
            .Name = _name
          }

          _index = context.Target.HatchPatterns.Add(_pattern)

          If _index < 0 Then Return False
          _modify = True

          ' The pattern is fetched again from the table so that tracking and later edits act on
          ' the document's pattern, not on the local object.
          _pattern = context.Target.HatchPatterns.Item(_index)
          TrackContent(_pattern, context.TrackingId)

        End If


        If _index >= 0 Then

          ' The document pattern is read back into attributes and compared, so Modify is skipped
          ' when nothing differs.
          If _modify AndAlso
             Not modelContent.Attribs.Equals(GH_ModelHatchPattern.Attributes.From(_pattern)) Then

            ' ToHatchPattern returns Nothing when the name is blank, and the existing pattern is
            ' then kept. The name is set again afterwards so that the unique name chosen earlier
            ' is kept.
            _pattern = If(modelContent.ToHatchPattern(_pattern), _pattern)
            _pattern.Name = _name

            If Not context.Target.HatchPatterns.Modify(_pattern, _index, True) Then
              Return False
            End If

          End If

        End If

        ' The result reflects only whether a pattern was found or created. A Modify that is
        ' skipped because the content already matches still succeeds.
        externalId = If(_pattern Is Nothing, Nothing, _pattern.Id.ToString)
        Return _pattern IsNot Nothing

      End Function

    End Class

#Region "Casters"
    ''' <summary>
    ''' Converts attributes to a <see cref="GH_ModelHatchPattern"/>
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelHatchPattern
      ' Nothing maps to Nothing.
      Return If(attributes Is Nothing, Nothing, New GH_ModelHatchPattern(attributes))
    End Operator

    ''' <summary>
    ''' Creates a new instance with the specified full name.
    ''' </summary>
    Public Shared Widening Operator CType(name As String) As GH_ModelHatchPattern
      ' This goes through the string-to-Attributes operator, so a null name gives Nothing and an
      ' invalid name throws InvalidCastException.
      Return CType(CType(name, Attributes), GH_ModelHatchPattern)
    End Operator

    Public Shared Widening Operator CType(hatchPattern As Rhino.DocObjects.HatchPattern) As GH_ModelHatchPattern
      Return CType(Attributes.From(hatchPattern), GH_ModelHatchPattern)
    End Operator
#End Region

#Region "IO"
    ''' <summary>
    ''' Returns Nothing when there is no name. Otherwise it writes into the given target in place,
    ''' or into a new pattern, and returns that object.
    ''' </summary>
    Friend Function ToHatchPattern(Optional target As HatchPattern = Nothing) As Rhino.DocObjects.HatchPattern
      Dim attr As Attributes = Me.Attribs
      If attr Is Nothing OrElse String.IsNullOrWhiteSpace(attr.FullName) Then Return Nothing

      If target Is Nothing Then target = New HatchPattern
      target.Name = attr.FullName
      target.Description = attr.Notes

      target.FillType = If(Lines IsNot Nothing AndAlso Lines.Count > 0,
        HatchPatternFillType.Lines,
        HatchPatternFillType.Solid
          )
      ' Hatch lines are set only for the Lines fill type.
      If target.FillType = HatchPatternFillType.Lines Then
        target.SetHatchLines(Lines.Select(Function(x) CType(x, HatchLine)))
      End If

      Return target
    End Function

    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, <Runtime.InteropServices.Out> ByRef obj_guid As Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry

      ' Invalid content is baked only if the user agrees to bake an invalid object of this type
      ' name.
      If Not IsValid Then
        If Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then
          Return False
        End If
      End If

      Dim context As PushContentContext =
          PushContentContext.Bake.Content(doc, att)

      Dim _extId As String = Nothing
      ' The push uses a bake context, and the id string it returns is the Guid of the document
      ' pattern.
      If ModelContentExtension.PushContent(Me, context, _extId) Then
        obj_guid = Guid.Parse(_extId)
      End If

      ' Success is judged by obj_guid holding a non-empty Guid.
      Return Not obj_guid = Guid.Empty

    End Function

    ''' <summary>
    ''' Returns the document pattern for value, or Nothing if the push fails or the returned id does
    ''' not parse. A Nothing value goes through NullReference with Solid passed as the pattern to
    ''' use in its place.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelHatchPattern) As HatchPattern
      Dim _extId As String = Nothing
      Dim _id As Guid
      If value Is Nothing Then
        If context.NullReference(Solid, _extId) AndAlso Guid.TryParse(_extId, _id) Then
          Return context.Target.HatchPatterns.FindId(_id)
        End If
      ElseIf context.Reference(value, _extId) AndAlso Guid.TryParse(_extId, _id) Then
        Return context.Target.HatchPatterns.FindId(_id)
      End If
      Return Nothing
    End Function
#End Region

  End Class

End Namespace
