' Wraps a Rhino model component as Grasshopper model content that carries a sorted key/value
' user-text table. The outer class reads its typed attributes through a shadowed Attribs property,
' hands out independent copies through ToAttributes, and exposes UserText from those attributes.
' The nested Attributes class deep-copies the user-text list on Clone and stores it as two
' parallel string arrays, one of keys and one of values. The enabler class marks a Rhino
' ModelComponent by putting a tracking key in its UserDictionary under TrackingKeyField, and it
' can test for that mark or clear it.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Rhino.DocObjects
Imports Rhino.Runtime

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Base class for all component content parameter and goo model content classes.
  ''' </summary>
  <TypeName("Model Content")>
  <TypeDescription("Rhino model content")>
  Public MustInherit Class GH_ModelComponentContent
    Inherits GH_ModelContent

#Region "rendering"

    Public Overrides Function ToString() As String
      Dim output As New List(Of String)

      ' A user-text section appears only when there are entries; at most six are listed and the
      ' rest are counted.
      If UserText IsNot Nothing AndAlso UserText.Count > 0 Then
        output.Add("User Text:")

        For i As Integer = 0 To Math.Min(UserText.Count, 6) - 1
          output.Add($"  {UserText.ElementAt(i).Key} = {UserText.ElementAt(i).Value}")
        Next
        ' For example, 9 entries list entries 0 to 5 and then "3 more values...", while 7 entries
        ' end with the singular "1 more value...".
        If UserText.Count > 6 Then
          If UserText.Count = 7 Then
            output.Add($"  {UserText.Count - 6} more value...")
          Else
            output.Add($"  {UserText.Count - 6} more values...")
          End If
        End If
      End If

      ' Blank lines are dropped and every remaining line is indented two spaces, so entries end up
      ' four deep; the tooltip string goes first and is not indented.
      Return String.Join(Environment.NewLine, output.
                         Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
                         Select(Function(x) "  " + x).
                         Prepend(TooltipString()))
    End Function

#End Region

#Region "attributes"

    ''' <summary>
    ''' The clone keeps caller changes from reaching this content's own attributes.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Me.Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Gives a typed view of the base attributes; DirectCast throws if the base holds any other
    ''' attributes type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

#End Region

#Region "construction / destruction"

    Protected Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Protected Sub New(ByVal attributes As Attributes, ByVal guid As Guid)
      MyBase.New(attributes)
      ' The guid is set as ReferenceID after base construction.
      Me.ReferenceID = guid
    End Sub

#End Region

#Region "members"

    ''' <summary>
    ''' <inheritdoc cref="Rhino.DocObjects.ModelComponent.UserText"/>
    ''' </summary>
    Public ReadOnly Property UserText As IReadOnlyDictionary(Of String, String)
      Get
        ' Returns the attributes' SortedList, so keys come out in sorted order; the result is
        ' Nothing when the attributes hold no user text.
        Return Attribs.UserText
      End Get
    End Property

#End Region

#Region "attributes"

    Public MustInherit Class Attributes
      Inherits GH_ModelContent.Attributes

      Protected Sub New()

      End Sub

      ''' <summary>
      ''' <inheritdoc cref="ModelComponent.Attributes.UserText"/>
      ''' </summary>
      Public Property UserText As SortedList(Of String, String)

      ''' <summary>
      ''' <inheritdoc/>
      ''' </summary>
      Public Overrides Function Clone() As GH_ModelData.Attributes
        ' The base clone creates the copy, and its user text is then replaced with a fresh list so
        ' the copy and the original never share one.
        Dim model_content_attributes = DirectCast(MyBase.Clone(), GH_ModelComponentContent.Attributes)

        ' Clone user text list
        If UserText IsNot Nothing Then
          model_content_attributes._UserText = New SortedList(Of String, String)(_UserText.Count)

          For Each item In _UserText
            model_content_attributes._UserText.Add(item.Key, item.Value)
          Next
        End If

        Return model_content_attributes
      End Function

#Region "io"

      ''' <inheritdoc cref="ModelComponent.Write"/>
      Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Base data is written first, and a failure there stops the write.
        If Not MyBase.WriteData(writer) Then
          Return False
        End If

        ' Collect user strings.
        GH_ModelData.Write(writer, "UserTextKeys", UserText?.Select(Function(t) t.Key).ToArray())
        ' Keys and values come from enumerating the same SortedList, so index i of each array
        ' forms a pair; a Nothing UserText writes Nothing for both arrays.
        GH_ModelData.Write(writer, "UserTextValues", UserText?.Select(Function(t) t.Value).ToArray())

        Return True
      End Function
      ''' <inheritdoc cref="ModelComponent.Read"/>
      Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then
          Return False
        End If

        Dim tKeys As String() = Nothing
        GH_ModelData.Read(reader, "UserTextKeys", tKeys)
        Dim tValues As String() = Nothing
        GH_ModelData.Read(reader, "UserTextValues", tValues)

        ' A missing array yields Nothing user text, which mirrors what WriteData stores for a
        ' Nothing list.
        If tKeys Is Nothing OrElse tValues Is Nothing Then
          _UserText = Nothing
        Else
          ' Mismatched lengths drop the extras; for example, 5 keys and 4 values give 4 entries. A
          ' duplicate key makes SortedList.Add throw.
          Dim n = Math.Min(tKeys.Length, tValues.Length)
          _UserText = New SortedList(Of String, String)(n)

          For i = 0 To n - 1
            UserText.Add(tKeys(i), tValues(i))
          Next
        End If

        Return True
      End Function

#End Region

    End Class

#End Region

    ''' <summary>
    ''' Allows the use of internal members. Access only on your own risk.
    ''' </summary>
    Friend Class ModelContentEnabler(Of TModelContent As GH_ModelComponentContent)
      Inherits GH_ModelContent.ModelContentEnabler(Of TModelContent)

#Region "tracking"

      Protected Overridable Function IsContentTracked( _
        ByVal content As ModelComponent) _
      As Boolean

        ' Content counts as tracked whenever the field exists, whatever its value.
        Return content.UserDictionary.ContainsKey(TrackingKeyField)
      End Function
      Protected Overridable Function IsContentTracked( _
        ByVal content As ModelComponent, _
        ByVal key As String) _
      As Boolean

        Dim tracking_key As String = Nothing

        ' Matches only when the lookup succeeds and the stored string equals key.
        If content.UserDictionary.TryGetString(TrackingKeyField, tracking_key) Then
          Return (tracking_key = key)
        End If

        Return False
      End Function
      Protected Overridable Sub TrackContent( _
        ByVal content As ModelComponent, _
        ByVal key As String)

        ' Passing Nothing as key removes the tracking mark.
        If key IsNot Nothing Then
          content.UserDictionary.Set(TrackingKeyField, key)
        Else
          content.UserDictionary.Remove(TrackingKeyField)
        End If
      End Sub

#End Region

    End Class

  End Class

End Namespace
