Imports System.Runtime.InteropServices
Imports GH_IO.Serialization

Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a predicate, which is in turn defined by a Predicate System.Predicate(Of Object).
  ''' A predicate defines the criteria and determines whether an Object meets those criteria:
  ''' <code>If(predicate.Invoke(item) Then Return item On Error Return Nothing</code>
  ''' </summary>
  Public NotInheritable Class GH_Predicate
    Implements IGH_Goo

    ''' <summary>
    ''' Nothing marks the Empty predicate: IsValid is False and Invoke returns False for every
    ''' value.
    ''' </summary>
    Private _Predicate As System.Predicate(Of Object)
    ''' <summary>
    ''' Composite format text where {0} stands for the input; Nothing makes Format fall back to
    ''' λ(value).
    ''' </summary>
    Private __Format As String = String.Empty

    ''' <summary>
    ''' Each shared property below returns the same instance every time, so these predicates can be
    ''' compared by reference.
    ''' </summary>
    Private Shared _Missing As New GH_Predicate(Function(x) x Is Nothing, "{0} is null")
    Private Shared _Present As New GH_Predicate(Function(x) x IsNot Nothing, "{0} is not null")
    ''' <summary>
    ''' "True" and "False" hold no {0}, so Format returns that text whatever the input.
    ''' </summary>
    Private Shared _True As New GH_Predicate(Function(x) True, "True")
    Private Shared _False As New GH_Predicate(Function(x) False, "False")
    Private Shared _Empty As New GH_Predicate(Nothing, Nothing)

    Public Sub New(ByVal predicate As System.Predicate(Of Object), ByVal description As String)
      'if the predicate is a method and the caller does not specify a description then the method name is used by default

      Me._Predicate = predicate
      ' With no predicate the description is ignored and __Format keeps String.Empty.
      If predicate IsNot Nothing Then
        If description IsNot Nothing Then
          'called specified an explicit description, '{0}' generally refers to the input, otherwise empty '{}' is also ok (hence the escaping dance)
          description = description.Replace("{0}", "$0$")
          description = description.Replace("{", "{{")
          description = description.Replace("}", "}}")
          description = description.Replace("$0$", "{0}")
          Me.__Format = description
        Else
          ' Example: a method named IsEven yields "IsEven({0})", so Description reads "IsEven(x)".
          If CodeDom.Compiler.CodeGenerator.IsValidLanguageIndependentIdentifier(predicate.Method.Name) Then
            Me.__Format = String.Format("{0}({{0}})", predicate.Method.Name)
          Else
            'the method name contains something weird like brackets i.e. `.<.ctor>_.<FromFunc>b__._(Object ) 
            'no sense in displaying this in Grasshopper, which just leaves it up to the code which contains the def of the func/predicate and its usage
            Me.__Format = Nothing
          End If
        End If
      End If

    End Sub

    ''' <summary>
    ''' predicate must not be Nothing because its Method is read at once. Inputs that are not T and
    ''' cannot be converted make the wrapper return False instead of throwing.
    ''' </summary>
    Friend Shared Function FromFunc(Of T)(ByVal predicate As Func(Of T, Boolean)) As GH_Predicate
      Dim description As String = Nothing
      If CodeDom.Compiler.CodeGenerator.IsValidLanguageIndependentIdentifier(predicate.Method.Name) Then
        description = String.Format("{0}({{0}})", predicate.Method.Name)
      End If

      Dim wrapper = Function(value As Object) As Boolean
                      If TypeOf value Is T Then Return predicate.Invoke(DirectCast(value, T))
                      Dim item As T = Nothing
                      If TryCastTo(Of T)(value, item) Then Return predicate.Invoke(item)
                      Return False
                    End Function
      Return New GH_Predicate(New System.Predicate(Of Object)(AddressOf wrapper.Invoke), description)
    End Function
    Friend Shared Function FromPredicate(Of T)(ByVal predicate As System.Predicate(Of T), ByVal description As String) As GH_Predicate
      ' A Predicate(Of T) is a Predicate(Of Object) only when T is Object; then it is used as is,
      ' otherwise it is wrapped with the same conversion rules as FromFunc.
      Dim wrapped As System.Predicate(Of Object) = If(TypeOf CObj(predicate) Is System.Predicate(Of Object),
                                                  DirectCast(CObj(predicate), System.Predicate(Of Object)),
                                                  Function(value As Object) As Boolean
                                                    If TypeOf value Is T Then Return predicate.Invoke(DirectCast(value, T))
                                                    Dim item As T = Nothing
                                                    If TryCastTo(Of T)(value, item) Then Return predicate.Invoke(item)
                                                    Return False
                                                  End Function)
      Return New GH_Predicate(wrapped, description)
    End Function

    Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      ' MemberwiseClone shares the delegate and the format text, so the copy tests values exactly
      ' like this instance.
      Return DirectCast(Me.MemberwiseClone, IGH_Goo)
    End Function

    ''' <summary>
    ''' Cast the the specified source into the target using the Grasshopper type system
    ''' </summary>
    ''' <typeparam name="T"> The target type </typeparam>
    ''' <param name="source"> The source object to be cast </param>
    ''' <param name="target"> the target of the cast - this is only returned when the cast is successful </param>
    ''' <returns> returns True is successful, otherwise False </returns>
    Public Shared Function TryCastTo(Of T)(ByVal source As Object, <Out> ByRef target As T) As Boolean
      ' Plain Visual Basic conversion rules come first; any failure is swallowed so the
      ' Grasshopper conversions below get their turn.
      Try
        target = CTypeDynamic(Of T)(source)
        Return True
      Catch
      End Try
      'attempt to convert the object to a smart-value, if it is one, and then try to cast it
      Dim smartvalue = TryCast(source, IGH_Goo)
      If smartvalue IsNot Nothing Then
        ' The value's own CastTo wins; the GH_Convert secondary conversions below are only a
        ' fallback, one per supported target type.
        If smartvalue.CastTo(Of T)(target) Then
          Return True
        End If
        Dim targetType = GetType(T)
        If targetType Is GetType(Boolean) Then
          Dim value As Boolean = Nothing
          If Not GH_Convert.ToBoolean_Secondary(smartvalue, value) Then Return False
          ' Each branch produces exactly type T, so DirectCast on the boxed value succeeds without
          ' further conversion.
          target = DirectCast(CObj(value), T)
        ElseIf targetType Is GetType(Char) Then
          Dim value As String = Nothing
          If Not GH_Convert.ToString_Secondary(smartvalue, value) OrElse value.Length <> 1 Then Return False
          target = DirectCast(CObj(value(0)), T)
        ElseIf targetType Is GetType(String) Then
          Dim value As String = Nothing
          If Not GH_Convert.ToString_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)
        ElseIf targetType Is GetType(Globalization.CultureInfo) Then
          Dim value As Globalization.CultureInfo = Nothing
          If Not GH_Convert.ToCulture_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)
        ElseIf targetType Is GetType(Byte) Then
          ' Byte and Short narrow an Int32 result; CByte and CShort throw OverflowException
          ' outside their range, and nothing here catches it.
          Dim value As Integer = Nothing
          If Not GH_Convert.ToInt32_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(CByte(value)), T)
        ElseIf targetType Is GetType(Short) Then
          Dim value As Integer = Nothing
          If Not GH_Convert.ToInt32_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(CShort(value)), T)
        ElseIf targetType Is GetType(Integer) Then
          Dim value As Integer = Nothing
          If Not GH_Convert.ToInt32_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)
        ElseIf targetType Is GetType(Long) Then
          ' Long goes through Int32, so only values within the Int32 range come out.
          Dim value As Integer = Nothing
          If Not GH_Convert.ToInt32_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(CLng(value)), T)
        ElseIf targetType Is GetType(Single) Then
          ' Single narrows the Double result and may lose precision.
          Dim value As Double = Nothing
          If Not GH_Convert.ToDouble_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(CSng(value)), T)
        ElseIf targetType Is GetType(Double) Then
          Dim value As Double = Nothing
          If Not GH_Convert.ToDouble_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)
        ElseIf targetType Is GetType(Complex) Then
          Dim value As Complex = Nothing
          If Not GH_Convert.ToComplex_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)
        ElseIf targetType Is GetType(Guid) Then
          Dim value As Guid = Nothing
          If Not GH_Convert.ToGUID_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)
        ElseIf targetType Is GetType(Date) Then
          Dim value As Date = Nothing
          If Not GH_Convert.ToDate_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)

          'more greedy conversions to common types
        ElseIf targetType Is GetType(System.Drawing.Color) Then
          Dim value As System.Drawing.Color = Nothing
          If Not GH_Convert.ToColor_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)
        ElseIf targetType Is GetType(Interval) Then
          Dim value As Interval = Nothing
          If Not GH_Convert.ToInterval_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)
        ElseIf targetType Is GetType(Point3d) Then
          Dim value As Point3d = Nothing
          If Not GH_Convert.ToPoint3d_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)
        ElseIf targetType Is GetType(Vector3d) Then
          Dim value As Vector3d = Nothing
          If Not GH_Convert.ToVector3d_Secondary(smartvalue, value) Then Return False
          target = DirectCast(CObj(value), T)
        Else
          Return False
        End If
        Return True
      End If
      Return False
    End Function

    Public Shared ReadOnly Property Missing As GH_Predicate
      Get
        Return _Missing
      End Get
    End Property
    Public Shared ReadOnly Property Present As GH_Predicate
      Get
        Return _Present
      End Get
    End Property
    Public Shared ReadOnly Property [True] As GH_Predicate
      Get
        Return _True
      End Get
    End Property
    Public Shared ReadOnly Property [False] As GH_Predicate
      Get
        Return _False
      End Get
    End Property
    Public Shared ReadOnly Property Empty As GH_Predicate
      Get
        Return _Empty
      End Get
    End Property

    ''' <summary>
    ''' Constucts or returns a new predicate which qualifies objects in the same way except in an explicitely negative way e.g.
    ''' <code>if (!predicate.Invoke(object)) Then return object On Error Return Nothing</code>
    ''' </summary>
    ''' <returns>Negated Predicate</returns>
    Public Function Negate() As GH_Predicate
      ' Invalid predicates negate to Empty. The new description is fixed text with x, e.g. Present
      ' gives "!(x is not null)", and the lambda keeps calling this instance's predicate.
      Return If(Not Me.IsValid, GH_Predicate.Empty, New GH_Predicate(Function(x) Not Me.Predicate.Invoke(x), String.Format("!({0})", Me.Description)))
    End Function

    ''' <summary>
    ''' Determines if the predicate is a valid, non-null reference
    ''' </summary>
    ''' <value> </value>
    ''' <returns>True if value is valid, false otherwise</returns>
    Public ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        Return Me.Predicate IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' Provide some description of why a value is not valid
    ''' </summary>
    ''' <value> </value>
    ''' <returns> An explanation of why isn't not valid - unless IsValid is True </returns>
    Public ReadOnly Property IsValidWhyNot As String Implements IGH_Goo.IsValidWhyNot
      Get
        Return If(Me.Predicate Is Nothing, "Predicate is a null reference.", String.Empty)
      End Get
    End Property

    ''' <summary>
    ''' Gets the name of the type of the instance.
    ''' </summary>
    ''' <value> </value>
    ''' <returns> Type name of the instance. </returns>
    Public ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
      Get
        Return "Predicate"
      End Get
    End Property

    ''' <summary>
    ''' Gets the short description of the type of the instance. Typically shows up as a tooltip.
    ''' </summary>
    ''' <value> </value>
    ''' <returns> Type description of the instance. </returns>
    Public ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
      Get
        Return "A predicate defines the criteria and determines whether an object meets those criteria"
      End Get
    End Property

    Private ReadOnly Property Predicate As System.Predicate(Of Object)
      Get
        Return _Predicate
      End Get
    End Property
    Private ReadOnly Property _Format As String
      Get
        Return __Format
      End Get
    End Property
    ''' <summary>
    ''' Example: for Missing, Format(5) gives "5 is null". An invalid predicate gives Nothing.
    ''' </summary>
    Public Function Format(ByVal value As Object) As String
      If Not Me.IsValid Then Return Nothing
      If Me._Format Is Nothing Then Return String.Format("λ({0})", value)
      ' Without a placeholder the text is returned unchanged, e.g. "True" or an empty description.
      If Me._Format.Contains("{0}") Then Return String.Format(Me._Format, value)
      Return Me._Format
    End Function
    ''' <summary>
    ''' value must not be Nothing. GH_String values are quoted; all others use their ToString.
    ''' </summary>
    Friend Shared Function FormatValue(ByVal value As IGH_Goo) As String
      Dim text = TryCast(value, GH_String)
      If text IsNot Nothing Then Return FormatValue(text.Value)
      Return value.ToString
    End Function
    Friend Shared Function FormatValue(ByVal value As String) As String
      ' Example: the text a, NewLine, b becomes "a ⤶ b" with the quotes included, keeping it on
      ' one line. Only the Environment.NewLine sequence is replaced.
      Return String.Format("""{0}""", value.ToString.Replace(Environment.NewLine, " ⤶ "))
    End Function
    Public ReadOnly Property Description As String
      Get
        ' The letter x stands for the input, matching the "x => ..." form of ToString.
        Return Me.Format("x")
      End Get
    End Property
    Private Function GooToString() As String Implements IGH_Goo.ToString
      ' Example: Missing gives "Predicate : x is null"; a blank Description leaves just
      ' "Predicate".
      If Not Me.IsValid Then Return "Null " + Me.TypeName
      Dim result As String = Me.TypeName
      If Not String.IsNullOrWhiteSpace(Me.Description) Then result += String.Format(" : {0}", Me.Description)
      Return result
    End Function
    Public Overrides Function ToString() As String
      ' Unlike the IGH_Goo text, this returns Nothing for an invalid predicate.
      If Not Me.IsValid Then Return Nothing
      Return String.Format("x => {0}", Me.Description)
    End Function

    ''' <summary>
    ''' source must not be Nothing. Only delegates with one parameter that return Boolean are
    ''' accepted; anything else gives Nothing.
    ''' </summary>
    Friend Shared Function DelegateCast(ByVal source As Object) As GH_Predicate
      Dim typeInfo = source.GetType
      If typeInfo.BaseType IsNot GetType(MulticastDelegate) Then Return Nothing

      Dim invoke = typeInfo.GetMethod("Invoke")
      If invoke.ReturnType IsNot GetType(Boolean) Then Return Nothing

      Dim params = invoke.GetParameters
      If params.Length <> 1 Then Return Nothing

      ' FromFunc is looked up by name, so renaming it breaks this call; NonPublic is needed
      ' because it is Friend.
      Dim funcType = GetType(Func(Of ,)).MakeGenericType(params(0).ParameterType, GetType(Boolean))
      Dim func As Object = If(funcType.IsInstanceOfType(source), source, [Delegate].CreateDelegate(funcType, source, invoke))
      Return DirectCast(GetType(GH_Predicate).GetMethod("FromFunc", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic) _
                                 .MakeGenericMethod(params(0).ParameterType) _
                                 .Invoke(Nothing, {func}), GH_Predicate)
    End Function
    ''' <summary>
    ''' Casts any Grasshopper type to a GH_Predicate
    ''' <para>- True => True</para>
    ''' <para>- False => False</para>
    ''' <para>- func/predicate delegate => GH_Predicate()</para>
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    Public Shared Function Cast(ByVal source As Object) As GH_Predicate
      Dim value = TryCast(source, GH_Boolean)
      'grasshopper typically represents false as a null value
      'if we naively use the Predicate(false) then we are always returning false
      'instead return a known predicate which returns false
      If value IsNot Nothing Then Return If(value.Value, GH_Predicate.[True], GH_Predicate.[False])
      ' Everything other than GH_Boolean goes to DelegateCast, so source must not be Nothing.
      Return DelegateCast(source)
    End Function
    Private Function CastFrom(ByVal source As Object) As Boolean Implements IGH_Goo.CastFrom
      ' Always False: a GH_Predicate is built through Cast or the factories, never filled in
      ' place.
      Return False
    End Function

    Public Function CastTo(Of T)(<Out> ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      ' Succeeds for Predicate(Of Object) and wider types such as Object or Delegate; an Empty
      ' predicate yields Nothing and still returns True.
      If GetType(T).IsAssignableFrom(GetType(System.Predicate(Of Object))) Then
        target = DirectCast(CObj(Me.Predicate), T)
        Return True
      Else
        Return False
      End If
    End Function

    Public Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      Return Me.Predicate
    End Function
    Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function

    Public Function Invoke(ByVal value As Object) As Boolean
      ' Exceptions thrown by the predicate itself reach the caller.
      If Me.Predicate Is Nothing Then Return False
      Return Me.Predicate.Invoke(value)
    End Function

    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements IGH_Goo.Write
      ' Nothing is stored and Read leaves the instance unchanged, so a predicate does not survive
      ' saving and loading.
      Return True
    End Function
    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements IGH_Goo.Read
      Return True
    End Function
  End Class
End Namespace
