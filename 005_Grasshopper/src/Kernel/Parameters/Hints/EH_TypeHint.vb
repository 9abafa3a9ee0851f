' Looks up type-hint objects by reflection and defines three hints. Both lookups walk the types in
' the assembly that holds EH_TypeLib.t_eh_objectwrapper, instantiate each concrete class that
' implements IEH_TypeHint, and compare its HintID or TypeName with the argument. The name lookup
' makes an exact ordinal pass before a case-insensitive one. EH_HintSeparator never reports a
' successful cast, EH_NullHint passes data through unchanged, and EH_DefaultHint unwraps goo into
' plain values or OpenNURBS geometry objects.
Imports System.Reflection
Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Parameters.Hints

  ''' <summary>
  ''' Provides access to Type-Hints.
  ''' </summary>
  Public NotInheritable Class EH_TypeHintServer

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Finds an instance of <see cref="IEH_TypeHint"/> by its unique ID.
    ''' For a hint to be found it needs to be embedded inside the assembly that holds EH_TypeLib.t_eh_objectwrapper.
    ''' </summary>
    ''' <param name="hint_id">Unique ID of hint.</param>
    ''' <returns>A Rhino-Hint if found, else null.</returns>
    Public Shared Function FindHintByID(ByVal hint_id As Guid) As IEH_TypeHint
      ' Each call rescans the assembly and builds candidates afresh, so nothing is cached between
      ' lookups and every returned hint is a new object.
      Dim types As Type() = Assembly.GetAssembly(EH_TypeLib.t_eh_objectwrapper).GetTypes()
      If (types Is Nothing) Then Return Nothing

      Dim interface_name As String = GetType(IEH_TypeHint).FullName
      For Each candidate_type As Type In types
        If (Not candidate_type.IsClass) Then Continue For
        If (candidate_type.IsAbstract) Then Continue For

        ' Matches by full interface name with ignoreCase set, so classes without IEH_TypeHint are
        ' skipped before any instance is made.
        Dim iface As Type = candidate_type.GetInterface(interface_name, True)
        If (iface Is Nothing) Then Continue For

        Try
          ' Needs a public parameterless constructor. A class that lacks one, or whose constructor
          ' or HintID getter throws, lands in the empty Catch, and the scan moves on to the next
          ' type.
          Dim instance As Object = Activator.CreateInstance(candidate_type)
          If (instance Is Nothing) Then Continue For

          Dim hint As IEH_TypeHint = DirectCast(instance, IEH_TypeHint)
          ' The first type in GetTypes order whose HintID equals the argument is returned, and
          ' later types are not examined.
          If (hint.HintID.Equals(hint_id)) Then Return hint
        Catch ex As Exception
        End Try
      Next ' end foreach

      ' Reached when no candidate matched or when every candidate failed to construct.
      Return Nothing
    End Function

    ''' <summary>
    ''' Finds an instance of <see cref="IEH_TypeHint"/> by type name.
    ''' For a hint to be found it needs to be embedded inside the assembly that holds EH_TypeLib.t_eh_objectwrapper.
    ''' </summary>
    ''' <param name="hint_name">Full class name of hint.</param>
    ''' <returns>A Rhino-Hint if found, else null.</returns>
    Public Shared Function FindHintByName(ByVal hint_name As String) As IEH_TypeHint
      Dim hint As IEH_TypeHint = Nothing
      ' The whole assembly is tried with exact case first, so an exact match wins even if a
      ' different-case match comes earlier in the scan: searching "a.Foo" with hints named "A.Foo"
      ' then "a.Foo" returns the second.
      hint = FindHintByName(hint_name, StringComparison.Ordinal)
      If (hint IsNot Nothing) Then Return hint
      hint = FindHintByName(hint_name, StringComparison.OrdinalIgnoreCase)
      If (hint IsNot Nothing) Then Return hint
      Return Nothing
    End Function

    Private Shared Function FindHintByName(ByVal hint_name As String, ByVal comp As StringComparison) As IEH_TypeHint
      Dim types As Type() = Assembly.GetAssembly(EH_TypeLib.t_eh_objectwrapper).GetTypes()
      If (types Is Nothing) Then Return Nothing

      Dim interface_name As String = GetType(IEH_TypeHint).FullName
      For Each candidate_type As Type In types
        If (Not candidate_type.IsClass) Then Continue For
        If (candidate_type.IsAbstract) Then Continue For

        Dim iface As Type = candidate_type.GetInterface(interface_name, True)
        If (iface Is Nothing) Then Continue For

        Try
          Dim instance As Object = Activator.CreateInstance(candidate_type)
          If (instance Is Nothing) Then Continue For

          Dim hint As IEH_TypeHint = DirectCast(instance, IEH_TypeHint)
          ' EH_NullHint and EH_DefaultHint both report System.Object, so a lookup for that name
          ' returns whichever of the two the scan meets first.
          If (hint.TypeName.Equals(hint_name, comp)) Then Return hint
        Catch ex As Exception
        End Try
      Next ' end foreach

      Return Nothing
    End Function
  End Class

  ''' <summary>
  ''' Implements the hint interface but reports neither an ID nor a name, because HintID and
  ''' TypeName return Nothing.
  ''' </summary>
  Public Class EH_HintSeparator
    Implements IEH_TypeHint

#Region "IEH_TypeHint Members"
    ''' <summary>
    ''' Target still receives the data unchanged, so a caller has to go by the False result rather
    ''' than by target.
    ''' </summary>
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      target = data
      Return False
    End Function

    Public ReadOnly Property HintID() As Guid Implements IEH_TypeHint.HintID
      Get
        Return Nothing
      End Get
    End Property

    Public ReadOnly Property TypeName() As String Implements IEH_TypeHint.TypeName
      Get
        Return Nothing
      End Get
    End Property
#End Region
  End Class

  ''' <summary>
  ''' Respects null-data.
  ''' </summary>
  Public Class EH_NullHint
    Implements IEH_TypeHint

#Region "IEH_TypeHint Members"
    ''' <summary>
    ''' Passes every input through untouched and reports success, including Nothing and goo, which
    ''' stays wrapped.
    ''' </summary>
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      target = data
      Return True
    End Function

    Public ReadOnly Property HintID() As Guid Implements IEH_TypeHint.HintID
      Get
        ' A new Guid is built from the same literal on each read, so FindHintByID equality checks
        ' see one stable value.
        Dim id As New Guid("{6A184B65-BAA3-42d1-A548-3915B401DE53}")
        Return id
      End Get
    End Property

    Public ReadOnly Property TypeName() As String Implements IEH_TypeHint.TypeName
      Get
        Return "System.Object"
      End Get
    End Property
#End Region
  End Class

  ''' <summary>
  ''' Respects null-data.
  ''' </summary>
  Public Class EH_DefaultHint
    Implements IEH_TypeHint

#Region "IEH_TypeHint Members"
    ''' <summary>
    ''' Nothing becomes Nothing with success, and data that is not IEH_Goo is passed on as it is.
    ''' Goo that wraps a simple value is unwrapped to that value. Geometry is rebuilt with a New
    ''' OpenNURBS constructor or obtained through Duplicate/DuplicateCurve instead of handing out
    ''' the wrapped field. Unlisted goo types return goo.Duplicate(), so they stay goo.
    ''' </summary>
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      ' Null input counts as a successful cast to Nothing.
      If (data Is Nothing) Then
        target = Nothing
        Return True
      End If
      Dim goo As IEH_Goo = TryCast(data, IEH_Goo)
      If (goo Is Nothing) Then
        target = data
        Return True
      End If

      ' The checks run in this order and the first TypeOf match returns, so a goo object that fits
      ' several listed types takes the earliest branch.
      If TypeOf goo Is EH_Boolean Then
        target = DirectCast(goo, EH_Boolean).Value
        Return True
      End If
      If TypeOf goo Is EH_Integer Then
        target = DirectCast(goo, EH_Integer).Value
        Return True
      End If
      If TypeOf goo Is EH_Number Then
        target = DirectCast(goo, EH_Number).Value
        Return True
      End If
      If TypeOf goo Is EH_String Then
        target = DirectCast(goo, EH_String).Value
        Return True
      End If
      If TypeOf goo Is EH_Time Then
        target = DirectCast(goo, EH_Time).Value
        Return True
      End If
      If TypeOf goo Is EH_Colour Then
        target = DirectCast(goo, EH_Colour).Value
        Return True
      End If

      ' For interval, vector, plane, line, circle and arc, the goo object itself is converted with
      ' CType to the OpenNURBS interface and handed to a New constructor.
      If TypeOf goo Is EH_Interval Then
        target = New OnInterval(CType(DirectCast(goo, EH_Interval), IOnInterval))
        Return True
      End If
      If TypeOf goo Is EH_Guid Then
        target = DirectCast(goo, EH_Guid).Value
        Return True
      End If
      If TypeOf goo Is EH_Point Then
        ' A point goo whose Point is Nothing yields Nothing with success, not a failure.
        If DirectCast(goo, EH_Point).Point Is Nothing Then
          target = Nothing
          Return True
        End If
        target = New On3dPoint(CType(DirectCast(goo, EH_Point).Point, IOn3dPoint))
        Return True
      End If
      If TypeOf goo Is EH_Vector Then
        target = New On3dVector(CType(DirectCast(goo, EH_Vector), IOn3dVector))
        Return True
      End If
      If TypeOf goo Is EH_Plane Then
        target = New OnPlane(CType(DirectCast(goo, EH_Plane), IOnPlane))
        Return True
      End If
      If TypeOf goo Is EH_Line Then
        target = New OnLine(CType(DirectCast(goo, EH_Line), IOnLine))
        Return True
      End If
      If TypeOf goo Is EH_Circle Then
        target = New OnCircle(CType(DirectCast(goo, EH_Circle), IOnCircle))
        Return True
      End If
      If TypeOf goo Is EH_Arc Then
        target = New OnArc(CType(DirectCast(goo, EH_Arc), IOnArc))
        Return True
      End If

      ' Curve, mesh, surface and brep follow the same pattern: an empty wrapped field gives
      ' Nothing and True.
      If TypeOf goo Is EH_Curve Then
        If DirectCast(goo, EH_Curve).Curve Is Nothing Then
          target = Nothing
          Return True
        End If
        target = DirectCast(goo, EH_Curve).Curve.DuplicateCurve()
        Return True
      End If
      If TypeOf goo Is EH_Mesh Then
        If DirectCast(goo, EH_Mesh).Mesh Is Nothing Then
          target = Nothing
          Return True
        End If
        target = DirectCast(goo, EH_Mesh).Mesh.Duplicate()
        Return True
      End If
      ' Surface goo is read through its BRep property, so a surface comes out as the result of
      ' BRep.Duplicate.
      If TypeOf goo Is EH_Surface Then
        If DirectCast(goo, EH_Surface).BRep Is Nothing Then
          target = Nothing
          Return True
        End If
        target = DirectCast(goo, EH_Surface).BRep.Duplicate()
        Return True
      End If
      If TypeOf goo Is EH_Brep Then
        If DirectCast(goo, EH_Brep).BRep Is Nothing Then
          target = Nothing
          Return True
        End If
        target = DirectCast(goo, EH_Brep).BRep.Duplicate()
        Return True
      End If

      ' last fallback.
      target = goo.Duplicate()
      ' Every branch returns True, so this hint never reports a failed cast.
      Return True
    End Function

    Public ReadOnly Property HintID() As Guid Implements IEH_TypeHint.HintID
      Get
        Dim id As New Guid("{96C66611-C249-4591-A9D4-187C69C17DE5}")
        Return id
      End Get
    End Property

    Public ReadOnly Property TypeName() As String Implements IEH_TypeHint.TypeName
      Get
        Return "System.Object"
      End Get
    End Property
#End Region
  End Class

End Namespace
