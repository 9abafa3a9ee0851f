' Wraps a Rhino render content as Grasshopper model attributes. Construction moves the name, notes
' and tags out of the content into the attributes, and cloning writes them back onto a fresh copy.
' Equality and hashing compare the content type, the name without a trailing "(digits)" suffix,
' notes, tags, field values and the child tree, skipping the tracking-key field. The hash is
' cached until the content is replaced. Content is stored as XML, and the factory hands materials
' and environments to their own attribute types.
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Render
Imports Rhino.Render.Fields

Namespace Grasshopper.Rhinoceros.Render
<Kernel.Types.TypeName("Render Content")>
<Kernel.Types.TypeDescription("Rhino render content")>
Partial Public MustInherit Class ModelRenderContent
    Inherits ModelContent

#Region "Attributes"
    Partial Public MustInherit Class Attributes
        Inherits ModelContent.Attributes

#Region "Explanation"
        ''' <summary>
        ''' Keeps only non-blank entries, indents each by two spaces and joins them one per line; an
        ''' empty list yields an empty string.
        ''' </summary>
        Public Overrides Function ToDetails() As String
            Dim results = New List(Of String)()

            Return String.Join(Environment.NewLine, results.Where(Function(x) (Not String.IsNullOrWhiteSpace(x))).Select(Function(x) "  " & x))

        End Function
#End Region
#Region "Construction"
        Protected Friend Sub New()
        End Sub
        ''' <summary>
        ''' Name, notes and tags now live on the attributes and are blanked on the held content, so
        ''' SubClone must copy them back onto any content it hands out.
        ''' </summary>
        Protected Sub New(content As RenderContent)
            Path = CType(If(content.Name, String.Empty), ModelContentName)
            Notes = content.Notes
            Tags = content.Tags

            _RenderContent = content
            If _RenderContent IsNot Nothing Then
                _RenderContent.Name = String.Empty
                _RenderContent.Notes = String.Empty
                _RenderContent.Tags = String.Empty
            End If
        End Sub


        ''' <summary>
        ''' Replacing the content clears the cached render hash, so the next GetHashCode recomputes
        ''' it from the new content.
        ''' </summary>
        Protected Friend Property RenderContent As RenderContent
            Get
                Return _RenderContent
            End Get
            Set(value As RenderContent)
                _RenderContent = value
                _RenderHash = Nothing
            End Set
        End Property

#End Region
#Region "Equality / Hash"
        ''' <summary>
        ''' Computes the render hash once and caches it; only the RenderContent setter invalidates
        ''' the cache.
        ''' </summary>
        Private Function GetRenderHashCode(comparer As IEqualityComparer) As Integer
            If _RenderHash Is Nothing Then
                _RenderHash = GetRenderHashCode(_RenderContent, comparer)
            End If
            Return _RenderHash.Value
        End Function
        ''' <summary>
        ''' Combines parts with XOR, so children contribute regardless of sibling order, which
        ''' matches Equals sorting children before comparing them; a null content hashes to 0.
        ''' </summary>
        Private Shared Function GetRenderHashCode(content As RenderContent, comparer As IEqualityComparer) As Integer
            If content Is Nothing Then Return 0

            Dim hashCode As Integer
            hashCode = 0
            hashCode = hashCode Xor comparer.GetHashCode(content.TypeId)
            hashCode = hashCode Xor StringComparer.OrdinalIgnoreCase.GetHashCode(If(RemoveParenthesis(content.Name), String.Empty))
            hashCode = hashCode Xor StringComparer.OrdinalIgnoreCase.GetHashCode(If(content.Notes, String.Empty))
            hashCode = hashCode Xor StringComparer.OrdinalIgnoreCase.GetHashCode(If(content.Tags, String.Empty))
            For Each field In content.Fields
                ' Double fields are skipped because Equals treats doubles within 0.02 as equal,
                ' and hashing their exact values would let equal contents hash differently; the
                ' tracking key is skipped because Equals ignores it too.
                If field.Name = ModelContentEnabler.TrackingKeyField OrElse TypeOf (field) Is DoubleField Then Continue For
                hashCode = hashCode Xor comparer.GetHashCode(field.ValueAsObject)
            Next
            ' Each child is hashed recursively with the same rules, covering the whole content
            ' tree.
            For Each child In GetChilds(content)
                hashCode = hashCode Xor GetRenderHashCode(child, comparer)
            Next
            Return hashCode
        End Function

        ''' <summary>
        ''' Mixes the base attribute hash with the render hash so both parts must match for equal
        ''' hashes.
        ''' </summary>
        Protected Overrides Function [GetHashCode](comparer As IEqualityComparer) As Integer
            Return MyBase.GetHashCode(comparer) Xor GetRenderHashCode(comparer)
        End Function
        Protected Overrides Function [Equals](other As Object, comparer As IEqualityComparer) As Boolean
            Return Equivalents(TryCast(other, Attributes), Kernel.Equivalence.EquivalenceComparisons.AsEquivalenceComparer(comparer))
        End Function
        Private Overloads Function [Equals](other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
            Return Equivalents(other, Kernel.Equivalence.EquivalenceComparisons.DefaultEquivalence)
        End Function
        ''' <summary>
        ''' Base attributes are checked first, then the render contents with the shared static
        ''' comparison below, which ignores the passed comparer.
        ''' </summary>
        Friend Overloads Function Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
            If Not MyBase.Equivalents(other, comparer) Then
                Return False
            End If
            If Not [Equals](_RenderContent, other._RenderContent) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Strips a trailing "(digits)" suffix and the spaces before it: "Wood (2)" gives "Wood",
        ''' "Wood()" gives "Wood", while "Wood (a)" and "Wood" come back unchanged.
        ''' </summary>
        Private Shared Function RemoveParenthesis(Name As String) As String
            If Name Is Nothing Then
                Return Nothing
            End If

            ' Walks backwards: the last character must be ')', then digits are skipped until '('
            ' ends the scan with a cut, or any other character aborts it.
            For i As Integer = Name.Length - 1 To 0 Step -1
                If i = Name.Length - 1 AndAlso Name.Chars(i) <> ")"c Then
                    Exit For
                End If
                If i <> Name.Length - 1 AndAlso Not Char.IsDigit(Name.Chars(i)) Then
                    If Name.Chars(i) <> "("c Then
                        Exit For
                    Else
                        Return Name.Substring(0, i).TrimEnd()
                    End If
                End If
            Next
            Return Name
        End Function

        ''' <summary>
        ''' Identical references, including two nulls, are equal; otherwise the type id, the
        ''' suffix-stripped name and notes and tags are compared ignoring case before fields and
        ''' children.
        ''' </summary>
        Public Overloads Shared Function [Equals](left As RenderContent, right As RenderContent) As Boolean

            If Object.ReferenceEquals(left, right) Then Return True
            If left Is Nothing OrElse right Is Nothing Then Return False
            If left.TypeId <> right.TypeId Then Return False

            If Not String.Equals(RemoveParenthesis(left.Name), RemoveParenthesis(right.Name), StringComparison.OrdinalIgnoreCase) Then Return False
            If Not String.Equals(left.Notes, right.Notes, StringComparison.OrdinalIgnoreCase) Then Return False
            If Not String.Equals(left.Tags, right.Tags, StringComparison.OrdinalIgnoreCase) Then Return False

            Dim leftFields = left.Fields
            Dim rightFields = right.Fields

            ' Each field of the left content, except the tracking key, must exist by name on the
            ' right and hold an equal value.
            For Each field In left.Fields
                If field.Name = ModelContentEnabler.TrackingKeyField Then Continue For

                Dim matching = right.Fields.GetField(field.Name)
                If matching Is Nothing Then
                    Return False
                End If
                ' Doubles match when they differ by at most 0.02: 0.50 and 0.515 are equal, 0.50
                ' and 0.53 are not.
                If TypeOf (field) Is DoubleField AndAlso TypeOf (matching) Is DoubleField Then

                    'There is an issue on Rhino side where double field values are read with a certain amount of digits 
                    'while they are written as shorts internally.
                    If Not (Math.Abs(field.GetValue(Of Double)() - matching.GetValue(Of Double)()) > 0.02) Then Continue For
                    Return False
                End If

                If Not Object.Equals(field.ValueAsObject, matching.ValueAsObject) Then
                    Return False
                End If
            Next


            ' Children are sorted with the same comparer on both sides so they can be paired in
            ' order after the counts are checked.
            Dim leftChilds = GetChilds(left).ToArray()
            Dim rightChilds = GetChilds(right).ToArray()

            Dim childSorter = New ChildSlotNameComparer()
            Array.Sort(leftChilds, childSorter)
            Array.Sort(rightChilds, childSorter)

            If leftChilds.Length <> rightChilds.Length Then Return False

            ' Each pair must share a slot name ignoring case, the same slot-on state, slot amounts
            ' within 0.02 and recursively equal contents.
            Return leftChilds.Zip(rightChilds, Function(L, R) (L, R)).All(Function(child) (
                String.Equals(child.Item1.ChildSlotName, child.Item2.ChildSlotName, StringComparison.OrdinalIgnoreCase) AndAlso
                Object.Equals(left.ChildSlotOn(child.Item1.ChildSlotName), right.ChildSlotOn(child.Item2.ChildSlotName)) AndAlso
                Not (Math.Abs(left.ChildSlotAmount(child.Item1.ChildSlotName) - right.ChildSlotAmount(child.Item2.ChildSlotName)) > 0.02) AndAlso
                [Equals](child.Item1, child.Item2)))
        End Function


        ''' <summary>
        ''' Lazily yields the direct children by following FirstChild and then each NextSibling
        ''' until none remains.
        ''' </summary>
        Private Shared Iterator Function GetChilds(content As RenderContent) As IEnumerable(Of RenderContent)
            Dim child = content.FirstChild
            If child IsNot Nothing Then
                Yield child
                Dim current = child
                child = current.NextSibling
                While (child IsNot Nothing)
                    Yield child
                    current = child
                    child = current.NextSibling
                End While
            End If
        End Function
#End Region
#Region "Construction"

        Friend Shared Function FromId(document As RhinoDoc, id As Guid) As Attributes
            Return From(RenderContent.FromId(document, id), document)
        End Function
        ''' <summary>
        ''' Only materials and environments produce attributes; null input, reference contents and
        ''' any other kind of content return Nothing.
        ''' </summary>
        Friend Shared Function From(component As RenderContent, Optional document As RhinoDoc = Nothing) As Attributes
            If component Is Nothing Then Return Nothing
            If component.IsReference() Then Return Nothing

            Dim material = TryCast(component, RenderMaterial)
            If material IsNot Nothing Then
                Return ModelRenderMaterial.Attributes.From(material, document)
            End If

            Dim environment = TryCast(component, RenderEnvironment)
            If environment IsNot Nothing Then
                Return ModelRenderEnvironment.Attributes.From(environment, document)
            End If

            Return Nothing
        End Function

#End Region
#Region "Read/Write"
        ''' <summary>
        ''' Nothing is written under "ContentXML" when there is no content, so reading such data
        ''' passes Nothing to FromXml.
        ''' </summary>
        Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            If RenderContent IsNot Nothing Then
                ModelData.Write(writer, "ContentXML", RenderContent.Xml)
            End If

            Return True
        End Function
        Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
            Dim xml As String = Nothing

            ModelData.Read(reader, "ContentXML", xml)
            ' Assigning through the property rather than the field also clears the cached hash.
            RenderContent = RenderContent.FromXml(xml, Nothing)

            Return True
        End Function

        ''' <summary>
        ''' The clone gets its own copy of the content, so later edits to either side do not reach
        ''' the other.
        ''' </summary>
        Protected Overrides Function SubClone() As ModelData.Attributes
            Dim attributes = CType(MyBase.SubClone(), Attributes)
            attributes.RenderContent = RenderContent?.MakeCopy()
            If attributes.RenderContent IsNot Nothing Then
                attributes.RenderContent.Name = CStr(Path)
                attributes.RenderContent.Notes = If(Notes, String.Empty)
                ' The name, notes and tags that the constructor blanked on the content are
                ' restored on the copy; default or empty tags become an empty string.
                attributes.RenderContent.Tags = If(Tags.IsDefaultOrEmpty, String.Empty, CStr(Tags))
            End If
            Return attributes
        End Function
#End Region

    End Class
#End Region
#Region "Core"
    ''' <summary>
    ''' Returns a clone so callers cannot change the attributes this object holds.
    ''' </summary>
    Public Function ToAttributes() As Attributes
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

    ''' <summary>
    ''' Falls back to the base type name when there is no content or its type name is empty.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Dim contentTypeName = Attribs.RenderContent?.TypeName
            If String.IsNullOrEmpty(contentTypeName) Then
                Return MyBase.TypeName
            End If

            ' A content type name "X" produces "Model X".
            Return String.Format("Model {0}", contentTypeName)
        End Get
    End Property

    Protected Friend Sub New(attributes As Attributes)
        MyBase.New(attributes)
    End Sub
    Protected Friend Sub New(attributes As Attributes, id As Guid)
        MyBase.New(attributes, id)
    End Sub
#End Region

End Class
End Namespace
