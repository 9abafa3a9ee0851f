' Holds the shared comparer instances that the kernel uses for equality and equivalence, and the
' factories that wrap other comparers. Each comparer checks a value against IEquivatable,
' IStructuralEquatable and IEquatable in a fixed order before it falls back to Object.Equals. It
' passes itself as the comparer argument, so nested elements are compared under the same rules.
' ProxyComparer adapts a plain IEqualityComparer, and the two epsilon classes add a tolerance for
' Double values on top of an inner comparer. The alike comparer treats a missing value as matching
' anything.
Namespace Grasshopper.Kernel.Equivalence
  Partial Friend Module EquivalenceComparisons

#Region "Default Comparer"
    ''' <summary>
    ''' Both fields hold DefaultComparer instances, so the Default and NoDeep properties give the
    ''' same comparison results and differ only in object identity.
    ''' </summary>
    Private ReadOnly _DefaultComparer As New DefaultComparer
    Private ReadOnly _NoDeepComparer As New DefaultComparer()

    ''' <summary>
    ''' The same instance is returned through each interface, so a caller can switch between the
    ''' IEqualityComparer and IEquivalenceComparer views without allocating.
    ''' </summary>
    Public ReadOnly Property DefaultEquality As IEqualityComparer
      Get
        Return _DefaultComparer
      End Get
    End Property
    Public ReadOnly Property DefaultEquivalence As IEquivalenceComparer
      Get
        Return _DefaultComparer
      End Get
    End Property
    Public ReadOnly Property NoDeepEquality As IEqualityComparer
      Get
        Return _NoDeepComparer
      End Get
    End Property
    Public ReadOnly Property NoDeepEquivalence As IEquivalenceComparer
      Get
        Return _NoDeepComparer
      End Get
    End Property

    ''' <summary>
    ''' An argument that already implements IEquivalenceComparer is returned as is. Anything else,
    ''' including Nothing, gets a new ProxyComparer on every call.
    ''' </summary>
    Friend Function AsEquivalenceComparer(comparer As IEqualityComparer) As IEquivalenceComparer
      If TypeOf comparer Is IEquivalenceComparer Then
        Return CType(comparer, IEquivalenceComparer)
      Else
        Return New ProxyComparer(comparer)
      End If
    End Function

    ''' <summary>
    ''' This comparer is stateless, so one shared instance can serve all callers.
    ''' </summary>
    Private Class DefaultComparer
      Implements IEquivalenceComparer
      Implements IEqualityComparer

      Public Sub New()
      End Sub

      Public ReadOnly Property Commutative As Boolean Implements IEquivalenceComparer.Commutative
        Get
          Return True
        End Get
      End Property
      ''' <summary>
      ''' TypeOf on a generic structure boxes x. IStructuralEquatable is tried first and receives
      ''' Me, so its elements are compared again through EqualityComparer_Equals below.
      ''' </summary>
      Public Overloads Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean Implements IEquivalenceComparer.Equals
        If TypeOf x Is IStructuralEquatable Then
          Return CType(x, IStructuralEquatable).Equals(y, Me)
        ElseIf TypeOf x Is IEquatable(Of T) Then
          Return CType(x, IEquatable(Of T)).Equals(y)
        Else
          Return x.Equals(y)
        End If
      End Function
      ''' <summary>
      ''' Two empty nullables are equivalent and an empty value never matches a filled one. After
      ''' that, IEquivatable takes precedence over structural and typed equality.
      ''' </summary>
      Public Overloads Function Equivalents(Of T As Structure)(ByRef x As Nullable(Of T), ByRef y As Nullable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        If x.HasValue <> y.HasValue Then Return False
        If Not x.HasValue Then Return True

        If TypeOf x.Value Is IEquivatable(Of T) Then
          Return CType(x.Value, IEquivatable(Of T)).Equivalents(y.Value, Me)
        ElseIf TypeOf x.Value Is IStructuralEquatable Then
          Return CType(x.Value, IStructuralEquatable).Equals(y.Value, Me)
        ElseIf TypeOf x.Value Is IEquatable(Of T) Then
          Return CType(x.Value, IEquatable(Of T)).Equals(y.Value)
        Else
          ' In this last branch Nullable's own Equals is used, which defers to the wrapped value's
          ' Object.Equals.
          Return x.Equals(y)
        End If
      End Function
      ''' <summary>
      ''' There is no null check here, so a Nothing y is handed straight to x.Equivalents.
      ''' </summary>
      Public Overloads Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return x.Equivalents(y, Me)
      End Function
      ''' <summary>
      ''' IEquivatable is not consulted in this overload. Only the dedicated IEquivatable overload
      ''' below reaches Equivalents for reference types.
      ''' </summary>
      Public Overloads Function Equivalents(Of T As Class)(x As T, y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        ' The identity test comes first, so two Nothing arguments are equivalent, while exactly
        ' one Nothing is not.
        If x Is y Then Return True
        If x Is Nothing Then Return False
        If y Is Nothing Then Return False

        If TypeOf x Is IStructuralEquatable Then
          Return CType(x, IStructuralEquatable).Equals(y, Me)
        ElseIf TypeOf x Is IEquatable(Of T) Then
          Return CType(x, IEquatable(Of T)).Equals(y)
        Else
          Return x.Equals(y)
        End If
      End Function
      ''' <summary>
      ''' Same null rules as the class overload, then the comparison is delegated to x with Me
      ''' passed on for nested comparisons.
      ''' </summary>
      Public Overloads Function Equivalents(Of T As {Class, IEquivatable(Of T)})(x As IEquivatable(Of T), y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        If x Is y Then Return True
        If x Is Nothing Then Return False
        If y Is Nothing Then Return False

        Return x.Equivalents(y, Me)
      End Function

      ''' <summary>
      ''' This is the callback that IStructuralEquatable implementations use for their elements,
      ''' because every structural branch above passes Me.
      ''' </summary>
      Private Function EqualityComparer_Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer.Equals
        If x Is y Then Return True
        If x Is Nothing Then Return False
        If y Is Nothing Then Return False
        If TypeOf x Is IStructuralEquatable Then
          Return CType(x, IStructuralEquatable).Equals(y, Me)
        Else
          Return x.Equals(y)
        End If
      End Function
      ''' <summary>
      ''' Nothing fails the TypeOf test, so the type check can come before the null check and a null
      ''' still hashes to 0.
      ''' </summary>
      Private Function EqualityComparer_GetHashCode(obj As Object) As Integer Implements IEqualityComparer.GetHashCode
        If TypeOf obj Is IStructuralEquatable Then Return CType(obj, IStructuralEquatable).GetHashCode(Me)
        If obj Is Nothing Then Return 0
        Return obj.GetHashCode
      End Function

    End Class
    ''' <summary>
    ''' Wraps a plain IEqualityComparer. The typed overloads pass the proxy itself, so structural
    ''' elements are routed back to the wrapped comparer through EqualityComparer_Equals.
    ''' </summary>
    Private Class ProxyComparer
      Implements IEquivalenceComparer
      Implements IEqualityComparer

      ''' <summary>
      ''' Set once in the constructor. The IEqualityComparer members consult it only for
      ''' IStructuralEquatable values.
      ''' </summary>
      Private ReadOnly EqualityComparer As IEqualityComparer
      Public Sub New(comparer As IEqualityComparer)
        Me.EqualityComparer = comparer
      End Sub

      Public ReadOnly Property Commutative As Boolean Implements IEquivalenceComparer.Commutative
        Get
          Return True
        End Get
      End Property
      Public Overloads Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean Implements IEquivalenceComparer.Equals
        If TypeOf x Is IStructuralEquatable Then
          Return CType(x, IStructuralEquatable).Equals(y, Me)
        ElseIf TypeOf x Is IEquatable(Of T) Then
          Return CType(x, IEquatable(Of T)).Equals(y)
        Else
          Return x.Equals(y)
        End If
      End Function
      Public Overloads Function Equivalents(Of T As Structure)(ByRef x As Nullable(Of T), ByRef y As Nullable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        If x.HasValue <> y.HasValue Then Return False
        If Not x.HasValue Then Return True

        If TypeOf x.Value Is IEquivatable(Of T) Then
          Return CType(x.Value, IEquivatable(Of T)).Equivalents(y.Value, Me)
        ElseIf TypeOf x.Value Is IStructuralEquatable Then
          Return CType(x.Value, IStructuralEquatable).Equals(y.Value, Me)
        ElseIf TypeOf x.Value Is IEquatable(Of T) Then
          Return CType(x.Value, IEquatable(Of T)).Equals(y.Value)
        Else
          Return x.Equals(y)
        End If
      End Function
      Public Overloads Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return x.Equivalents(y, Me)
      End Function
      Public Overloads Function Equivalents(Of T As Class)(x As T, y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        If x Is y Then Return True
        If x Is Nothing Then Return False
        If y Is Nothing Then Return False

        If TypeOf x Is IStructuralEquatable Then
          Return CType(x, IStructuralEquatable).Equals(y, Me)
        ElseIf TypeOf x Is IEquatable(Of T) Then
          Return CType(x, IEquatable(Of T)).Equals(y)
        Else
          Return x.Equals(y)
        End If
      End Function
      Public Overloads Function Equivalents(Of T As {Class, IEquivatable(Of T)})(x As IEquivatable(Of T), y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        If x Is y Then Return True
        If x Is Nothing Then Return False
        If y Is Nothing Then Return False

        Return x.Equivalents(y, Me)
      End Function

      ''' <summary>
      ''' Identity, null and non-structural cases are settled here with Object.Equals. Only
      ''' structural values reach the wrapped comparer.
      ''' </summary>
      Private Function EqualityComparer_Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer.Equals
        If x Is y Then Return True
        If x Is Nothing Then Return False
        If y Is Nothing Then Return False
        If TypeOf x Is IStructuralEquatable Then
          Return CType(x, IStructuralEquatable).Equals(y, EqualityComparer)
        Else
          Return x.Equals(y)
        End If
      End Function
      ''' <summary>
      ''' Structural values are hashed with the wrapped comparer, which keeps them consistent with
      ''' EqualityComparer_Equals above.
      ''' </summary>
      Private Function EqualityComparer_GetHashCode(obj As Object) As Integer Implements IEqualityComparer.GetHashCode
        If TypeOf obj Is IStructuralEquatable Then Return CType(obj, IStructuralEquatable).GetHashCode(EqualityComparer)
        If obj Is Nothing Then Return 0
        Return obj.GetHashCode
      End Function

    End Class
    ''' <summary>
    ''' Works like DefaultComparer except that Nothing, or an empty nullable, on either side is
    ''' treated as matching anything. IEquivatable is also checked first in every typed branch.
    ''' </summary>
    Private Class AlikeEquivalenceComparer
      Implements IEquivalenceComparer
      Implements IEqualityComparer

      Public ReadOnly Property Commutative As Boolean Implements IEquivalenceComparer.Commutative
        Get
          Return True
        End Get
      End Property
      ''' <summary>
      ''' Unlike the other comparers, this Equals prefers IEquivatable, so for structures Equals and
      ''' Equivalents give the same result here.
      ''' </summary>
      Public Overloads Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean Implements IEquivalenceComparer.Equals
        If TypeOf x Is IEquivatable(Of T) Then
          Return CType(x, IEquivatable(Of T)).Equivalents(y, Me)
        ElseIf TypeOf x Is IStructuralEquatable Then
          Return CType(x, IStructuralEquatable).Equals(y, Me)
        ElseIf TypeOf x Is IEquatable(Of T) Then
          Return CType(x, IEquatable(Of T)).Equals(y)
        Else
          Return x.Equals(y)
        End If
      End Function
      ''' <summary>
      ''' If either side is empty the values are considered alike. Only when both have a value are
      ''' their contents compared.
      ''' </summary>
      Public Overloads Function Equivalents(Of T As Structure)(ByRef x As Nullable(Of T), ByRef y As Nullable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        If Not x.HasValue Then Return True
        If Not y.HasValue Then Return True

        If TypeOf x.Value Is IEquivatable(Of T) Then
          Return CType(x.Value, IEquivatable(Of T)).Equivalents(y.Value, Me)
        ElseIf TypeOf x.Value Is IStructuralEquatable Then
          Return CType(x.Value, IStructuralEquatable).Equals(y.Value, Me)
        ElseIf TypeOf x.Value Is IEquatable(Of T) Then
          Return CType(x.Value, IEquatable(Of T)).Equals(y.Value)
        Else
          Return x.Equals(y)
        End If
      End Function
      Public Overloads Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return x.Equivalents(y, Me)
      End Function
      ''' <summary>
      ''' The null checks come before the identity test, so Nothing versus any object returns True
      ''' rather than False.
      ''' </summary>
      Public Overloads Function Equivalents(Of T As Class)(x As T, y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        If x Is Nothing Then Return True
        If y Is Nothing Then Return True
        If x Is y Then Return True

        If TypeOf x Is IEquivatable(Of T) Then
          Return CType(x, IEquivatable(Of T)).Equivalents(y, Me)
        ElseIf TypeOf x Is IStructuralEquatable Then
          Return CType(x, IStructuralEquatable).Equals(y, Me)
        ElseIf TypeOf x Is IEquatable(Of T) Then
          Return CType(x, IEquatable(Of T)).Equals(y)
        Else
          Return x.Equals(y)
        End If
      End Function
      Public Overloads Function Equivalents(Of T As {Class, IEquivatable(Of T)})(x As IEquivatable(Of T), y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        If x Is Nothing Then Return True
        If y Is Nothing Then Return True
        If x Is y Then Return True

        Return x.Equivalents(y, Me)
      End Function

      ''' <summary>
      ''' With Nothing matching every value, equality here is not transitive. That is why the hash
      ''' below must be a single constant.
      ''' </summary>
      Private Function IEqualityComparer_Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer.Equals
        If x Is Nothing Then Return True
        If y Is Nothing Then Return True
        If x Is y Then Return True

        If TypeOf x Is IStructuralEquatable Then
          Return CType(x, IStructuralEquatable).Equals(y, Me)
        Else
          Return x.Equals(y)
        End If
      End Function
      Private Function IEqualityComparer_GetHashCode(obj As Object) As Integer Implements IEqualityComparer.GetHashCode
        'all objects are considered alike
        Return 0
      End Function


    End Class
    ''' <summary>
    ''' A single shared instance, exposed through AlikeEquivalence.
    ''' </summary>
    Private ReadOnly _AlikeComparer As New AlikeEquivalenceComparer()

    ''' <summary>
    ''' Compares Doubles within a fixed tolerance and leaves other values to the wrapped comparer.
    ''' The shared members can also be called directly for raw Doubles.
    ''' </summary>
    Friend Class EpsilonEqualityComparer
      Implements IEqualityComparer

      ''' <summary>
      ''' RhinoMath.ZeroTolerance is used by both the shared Equals and EpsilonEquivalenceComparer.
      ''' </summary>
      Public Shared ReadOnly Tolerance As Double = Rhino.RhinoMath.ZeroTolerance

      ''' <summary>
      ''' Shadows is needed because these shared overloads reuse the names of Object.Equals and
      ''' Object.GetHashCode.
      ''' </summary>
      Public Shared Shadows Function Equals(x As Double, y As Double) As Boolean
        Return Rhino.RhinoMath.EpsilonEquals(x, y, Tolerance)
      End Function
      Public Shared Shadows Function GetHashCode(value As Double) As Integer
        ' Values within Tolerance may lie on either side of any bucket edge, so no bucketing can
        ' agree with Equals; every Double gets the same hash.
        Return 0
      End Function

      ''' <summary>
      ''' This comparer must not be Nothing, since both interface members call it without a check.
      ''' </summary>
      Private ReadOnly EqualityComparer As IEqualityComparer
      Public Sub New(comparer As IEqualityComparer)
        Me.EqualityComparer = comparer
      End Sub

      ''' <summary>
      ''' The wrapped comparer is asked first, so exact matches and non-Double values keep its
      ''' rules, and the tolerance only applies when it says no. For example, a boxed Integer and a
      ''' boxed Double both reach the final False.
      ''' </summary>
      Private Function IEqualityComparer_Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer.Equals
        If Me.EqualityComparer.Equals(x, y) Then
          Return True
        ElseIf x Is Nothing OrElse y Is Nothing Then
          Return False
        ElseIf TypeOf x Is Double AndAlso TypeOf y Is Double Then
          Return Equals(CType(x, Double), CType(y, Double))
        ElseIf TypeOf x Is Double? AndAlso TypeOf y Is Double? Then
          Return Equals(CType(x, Double?).Value, CType(y, Double?).Value)
        Else
          Return False
        End If
      End Function
      ''' <summary>
      ''' Every Double hashes to 0, so values that are equal within tolerance land in the same hash
      ''' bucket. Other objects use the wrapped comparer's hash, which matches how Equals delegates
      ''' to it.
      ''' </summary>
      Private Function IEqualityComparer_GetHashCode(obj As Object) As Integer Implements IEqualityComparer.GetHashCode
        If obj Is Nothing Then
          Return 0
        ElseIf TypeOf obj Is Double Then
          Return GetHashCode(CType(obj, Double))
        End If
        If TypeOf obj Is Double? Then
          Return GetHashCode(CType(obj, Double?).Value)
        End If
        Return Me.EqualityComparer.GetHashCode(obj)
      End Function

    End Class
    ''' <summary>
    ''' Adds the Double tolerance to an inner IEquivalenceComparer. Only structure Equals and
    ''' nullable Equivalents are affected; the other overloads forward unchanged.
    ''' </summary>
    Private Class EpsilonEquivalenceComparer
      Implements IEquivalenceComparer

      Private ReadOnly EquivalenceComparer As IEquivalenceComparer
      Public Sub New(comparer As IEquivalenceComparer)
        Me.EquivalenceComparer = comparer
      End Sub

      Public ReadOnly Property Commutative As Boolean Implements IEquivalenceComparer.Commutative
        Get
          Return EquivalenceComparer.Commutative
        End Get
      End Property

      ''' <summary>
      ''' The CObj step is needed because VB cannot convert an unconstrained generic T straight to
      ''' Double or to an interface of T.
      ''' </summary>
      Public Overloads Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean Implements IEquivalenceComparer.Equals
        If TypeOf x Is Double Then
          ' For example, two Doubles that differ by less than Tolerance return True here, even
          ' though the inner comparer would call them unequal.
          Return EpsilonEqualityComparer.Equals(CType(CObj(x), Double), CType(CObj(y), Double))
        ElseIf TypeOf x Is Rhino.IEpsilonComparable(Of T) Then
          Return CType(CObj(x), Rhino.IEpsilonComparable(Of T)).EpsilonEquals(y, EpsilonEqualityComparer.Tolerance)
        Else
          Return EquivalenceComparer.Equals(Of T)(x, y)
        End If
      End Function

      ''' <summary>
      ''' The inner comparer gets the first say, so an alike inner comparer can still accept an
      ''' empty value.
      ''' </summary>
      Public Overloads Function Equivalents(Of T As Structure)(ByRef x As Nullable(Of T), ByRef y As Nullable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        If Me.EquivalenceComparer.Equivalents(Of T)(x, y) Then
          Return True
        ElseIf x.HasValue <> y.HasValue Then
          Return False
        ElseIf Not x.HasValue Then
          Return True
        Else
          ' Both sides have values that the inner comparer rejected, so they are retried through
          ' the epsilon-aware Equals above. The Value properties are passed ByRef as temporary
          ' copies.
          Return Me.Equals(Of T)(x.Value, y.Value)
        End If
      End Function
      ''' <summary>
      ''' These overloads carry no Double tolerance, so reference types and IEquivatable values
      ''' behave exactly as they do in the inner comparer.
      ''' </summary>
      Public Overloads Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Me.EquivalenceComparer.Equivalents(Of T)(x, y)
      End Function
      Public Overloads Function Equivalents(Of T As Class)(x As T, y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Me.EquivalenceComparer.Equivalents(Of T)(x, y)
      End Function
      Public Overloads Function Equivalents(Of T As {Class, IEquivatable(Of T)})(x As IEquivatable(Of T), y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Me.EquivalenceComparer.Equivalents(Of T)(x, y)
      End Function

    End Class

#End Region

#Region "Bitwise Comparer"

    ''' <summary>
    ''' The single instance in _BitwiseComparer is returned through three interface views, including
    ''' the generic IEqualityComparer(Of Object).
    ''' </summary>
    Public ReadOnly Property BitwiseEqualityComparer As IEqualityComparer(Of Object)
      Get
        Return _BitwiseComparer
      End Get
    End Property
    Public ReadOnly Property BitwiseEquality As IEqualityComparer
      Get
        Return _BitwiseComparer
      End Get
    End Property
    Public ReadOnly Property BitwiseEquivalence As IEquivalenceComparer
      Get
        Return _BitwiseComparer
      End Get
    End Property
    Private ReadOnly _BitwiseComparer As New BitwiseComparer()

#End Region

#Region "Alike Comparer"

    ''' <summary>
    ''' Unlike the default comparers, this one reports Nothing as equivalent to any value, so
    ''' callers that use it get lenient matching.
    ''' </summary>
    Public ReadOnly Property AlikeEquivalence As IEquivalenceComparer
      Get
        Return _AlikeComparer
      End Get
    End Property

#End Region

#Region "Epsilon Comparer"

    ''' <summary>
    ''' A new wrapper is created on every call and nothing is cached. The overload is chosen from
    ''' the argument's static type.
    ''' </summary>
    Friend Function AsEpsilonComparer(comparer As IEqualityComparer) As IEqualityComparer
      Return New EpsilonEqualityComparer(comparer)
    End Function
    ''' <summary>
    ''' The result keeps the inner comparer's Commutative value.
    ''' </summary>
    Friend Function AsEpsilonComparer(comparer As IEquivalenceComparer) As IEquivalenceComparer
      Return New EpsilonEquivalenceComparer(comparer)
    End Function

#End Region

  End Module
End Namespace
