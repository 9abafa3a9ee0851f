' Extends the shared model-content wrapper with a user text table carried in its attributes.
' Reading goes through the current attributes. Changing the text never edits an element in place:
' the attributes are taken out with ToAttributes, given the new table and turned back into a new
' element. The nested attributes class adds the table to the details text, hashing, equivalence
' and serialization, each time after the inherited members have been handled. The nested enabler
' marks Rhino model components as tracked by storing a key in their user dictionary.
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros


  '''<summary>Serves as a base Rhino model content class. This class is abstract and cannot be instantiated.</summary>
  <TypeName("Model Content")>
  <TypeDescription("Rhino model content")>
  Public MustInherit Class GH_ModelComponentContent : Inherits GH_ModelContent
    Implements IGH_UserTextHolder


    '''<summary>Provides access to the original attributes of this model element.</summary>
    Public Overloads Function ToAttributes() As Attributes
      ' ChangeUserText edits the attributes returned here and builds a new element from them.
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function
    ''' <inheritdoc cref="GH_ModelContent.Attribs"/>
    Protected Overloads Property Attribs() As Attributes
      Get
        ' Narrows the base attributes to this level's type so that UserText is reachable; the cast
        ' fails if the base holds another attributes type.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property


    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' The id goes to the base constructor, which stores it as Reference, so the element refers to
    ''' an actual Rhino element.
    ''' </summary>
    Friend Sub New(attributes As Attributes, id As ModelContentId)
      MyBase.New(attributes, id)
    End Sub


#Region "User text"
    ''' <inheritdoc cref="IGH_UserTextHolder.UserText"/>
    Public ReadOnly Property UserText As ModelUserText Implements IGH_UserTextHolder.UserText
      Get
        Return Attribs.UserText
      End Get
    End Property

    ''' <summary>
    ''' Returns the same instance when the new table equals the current one. Otherwise it builds a
    ''' separate element from edited attributes, so callers must use the returned holder.
    ''' </summary>
    Private Function ChangeUserText(newUserText As ModelUserText) As IGH_UserTextHolder Implements IGH_UserTextHolder.SetUserText
      If (newUserText = Me.UserText) Then
        Return Me
      End If

      Dim copy = Me.ToAttributes()
      copy.UserText = newUserText
      Return DirectCast(copy.ToModelData(), IGH_UserTextHolder)
    End Function
#End Region


    '''<summary>Serves as a base Rhino model content attributes class. This class is abstract and cannot be instantiated.</summary>
    Public MustInherit Class Attributes : Inherits GH_ModelContent.Attributes
      Implements Equivalence.IEquivatable(Of GH_ModelComponentContent.Attributes)


      '''<summary>Initializes a new instance of the <see cref="GH_ModelComponentContent.Attributes"/> class.</summary>
      Protected Sub New()
      End Sub


#Region "Summary"
      ''' <summary>
      ''' Lists at most six entries and then a count of the rest. For example, 9 entries give six
      ''' lines plus "3 more values…", while 7 entries give "1 more value…". An empty or default
      ''' table gives an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String)

        If (Not Me.UserText.IsDefaultOrEmpty) Then
          details.Add("User Text Entries:")
          Dim handle As Integer = Me.UserText.Count
          For Each value In Me.UserText.Take(Math.Min(handle, 6))
            details.Add($"  {value.Key} = {value.Value}")
          Next
          If (handle > 6) Then
            If (handle = 7) Then
              details.Add($"  {handle - 6} more value…")
            Else
              details.Add($"  {handle - 6} more values…")
            End If
          End If
        End If

        ' Every line is indented by two more spaces, and blank or whitespace-only lines are
        ' dropped before joining.
        Return String.Join(Environment.NewLine, From line In details Where Not String.IsNullOrWhiteSpace(line) Select "  " & line)
      End Function
#End Region


      '''<inheritdoc/>
      Public Overrides Function GetHashCode() As Integer
        ' Combines the base hash with a structural hash of the table, so tables with equal
        ' contents hash alike. This matches Equivalents, which also compares the table.
        Return MyBase.GetHashCode() Xor StructuralComparisons.StructuralEqualityComparer.GetHashCode(Me.UserText)
      End Function
      '''<summary>Determines whether the specified object is equal to the current object.</summary>
      Public Overrides Function Equals(ByVal other As Object) As Boolean
        Return Me.Equals(TryCast(other, Attributes))
      End Function
      '''<summary>Implements the equality operator.</summary>
      Public Overloads Function Equals(ByVal other As Attributes) As Boolean
        If (other Is Nothing) Then
          Return False
        Else
          Return Me.Equivalents(other, Equivalence.EquivalenceComparisons.DefaultEquivalence)
        End If
      End Function

      ''' <summary>
      ''' Checks the inherited members first and stops there on a mismatch, then compares the user
      ''' text with the same comparer.
      ''' </summary>
      Friend Overloads Function Equivalents(ByVal other As GH_ModelComponentContent.Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean
        If Not MyBase.Equivalents(other, comparer) Then Return False

        If Not comparer.Equals(Me.UserText, other.UserText) Then Return False

        Return True
      End Function
      Private Overloads Function IEquivatable_Equivalents(ByVal other As Attributes, ByVal comparer As Equivalence.IEquivalenceComparer) As Boolean Implements Equivalence.IEquivatable(Of GH_ModelComponentContent.Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function


#Region "IO"
      ''' <inheritdoc cref="_UserText"/>
      Public Property UserText As ModelUserText



      '''<inheritdoc/>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Writes the table only after the base data has been written, so ReadData must read it
        ' back in the same order.
        If Not MyBase.WriteData(writer) Then Return False

        GH_ModelData.WriteValue(writer, NameOf(UserText), Me.UserText)

        Return True
      End Function
      '''<inheritdoc/>
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        GH_ModelData.ReadValue(reader, NameOf(UserText), Me.UserText)

        Return True
      End Function
#End Region

    End Class

    ''' <summary>
    ''' Tracking state lives in the component's own user dictionary under a single shared key, so it
    ''' stays with the Rhino component.
    ''' </summary>
    Friend Class ModelContentEnabler(Of TModelContent As GH_ModelComponentContent) : Inherits GH_ModelContent.ModelContentEnabler(Of TModelContent)

#Region "Tracking"
      ''' <inheritdoc/>
      Protected Overridable Overloads Function IsContentTracked(content As ModelComponent) As Boolean
        Return content.UserDictionary.ContainsKey(Rhinoceros.ModelContentEnabler.TrackingKeyField)
      End Function
      ''' <inheritdoc/>
      Protected Overridable Overloads Function IsContentTracked(content As ModelComponent, key As String) As Boolean
        Dim trackingKey As String = Nothing
        ' Tracked with this key only if the stored value is a string equal to key; a missing entry
        ' or a different value gives False.
        Return content.UserDictionary.TryGetString(Rhinoceros.ModelContentEnabler.TrackingKeyField, trackingKey) AndAlso (trackingKey = key)
      End Function
      ''' <inheritdoc/>
      Protected Overridable Overloads Sub TrackContent(content As ModelComponent, key As String)
        ' A Nothing key clears the tracking entry, so IsContentTracked then returns False.
        If (key IsNot Nothing) Then
          content.UserDictionary.Set(Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
        Else
          content.UserDictionary.Remove(Rhinoceros.ModelContentEnabler.TrackingKeyField)
        End If
      End Sub
#End Region


    End Class

  End Class


End Namespace
