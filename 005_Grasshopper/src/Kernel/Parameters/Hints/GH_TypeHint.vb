' Adapts incoming data to Rhino annotation geometry types: text dots, text entities, leaders,
' dimensions and the shared annotation base. Each concrete hint first tries a GH_Convert routine
' and, only if that fails, falls back to the generic base class. The base class unwraps IGH_Goo
' values through their own CastTo. The generic argument fixes both the type a hint converts to and
' the name it reports, so a new hint only supplies an identifier and its converter call.
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters.Hints

  Public Class GH_TextDotHint
    Inherits GH_GeometryBaseHint(Of TextDot)

    Public Overrides ReadOnly Property HintID As Guid
      Get
        ' The Guid is parsed from a fixed literal on every access, so each call returns an equal
        ' identifier, and each sibling hint uses a different literal.
        Return New Guid("{DCAC4BDC-14DD-4DBF-A9BF-C0FFE063C912}")
      End Get
    End Property

    Public Overrides Function Cast(data As Object, ByRef target As Object) As Boolean
      ' A null input fails at once and leaves target untouched; neither the converter nor the goo
      ' fallback runs.
      If data Is Nothing Then Return False

      Dim td As TextDot = Nothing
      ' The converter is tried first, so a value it accepts never reaches the base-class CastTo
      ' path.
      If GH_Convert.ToTextDot(data, td, GH_Conversion.Both) Then
        target = td
        Return True
      End If

      ' The fallback only succeeds for IGH_Goo wrappers that can cast themselves to the hint's
      ' geometry type.
      Return MyBase.Cast(data, target)
    End Function

  End Class

  Public Class GH_TextEntityHint
    Inherits GH_GeometryBaseHint(Of TextEntity)

    Public Overrides ReadOnly Property HintID As Guid
      Get
        Return New Guid("{EF3AA299-2C5D-41F8-8FA0-77CD7820AF9E}")
      End Get
    End Property

    Public Overrides Function Cast(data As Object, ByRef target As Object) As Boolean
      If data Is Nothing Then Return False

      Dim te As TextEntity = Nothing
      If GH_Convert.ToTextEntity(data, te, GH_Conversion.Both) Then
        target = te
        Return True
      End If

      Return MyBase.Cast(data, target)
    End Function

  End Class

  Public Class GH_LeaderHint
    Inherits GH_GeometryBaseHint(Of Leader)

    Public Overrides ReadOnly Property HintID As Guid
      Get
        Return New Guid("{23D3F942-A6C7-40E1-86D5-33EF632A6A86}")
      End Get
    End Property

    Public Overrides Function Cast(data As Object, ByRef target As Object) As Boolean
      If data Is Nothing Then Return False

      Dim lh As Leader = Nothing
      If GH_Convert.ToLeader(data, lh, GH_Conversion.Both) Then
        target = lh
        Return True
      End If

      Return MyBase.Cast(data, target)
    End Function

  End Class

  Public Class GH_DimensionHint
    Inherits GH_GeometryBaseHint(Of Dimension)

    Public Overrides ReadOnly Property HintID As Guid
      Get
        Return New Guid("{F053C659-8414-48E2-95A4-C6E13334F556}")
      End Get
    End Property

    Public Overrides Function Cast(data As Object, ByRef target As Object) As Boolean
      If data Is Nothing Then Return False

      Dim dh As Dimension = Nothing
      If GH_Convert.ToDimension(data, dh, GH_Conversion.Both) Then
        target = dh
        Return True
      End If

      Return MyBase.Cast(data, target)
    End Function

  End Class

  Public Class GH_AnnotationBaseHint
    Inherits GH_GeometryBaseHint(Of AnnotationBase)

    Public Overrides ReadOnly Property HintID As Guid
      Get
        Return New Guid("{0B4AE3D8-AAA4-46E3-B4C5-D43D38AD7766}")
      End Get
    End Property

    Public Overrides Function Cast(data As Object, ByRef target As Object) As Boolean
      If data Is Nothing Then Return False

      Dim ah As AnnotationBase = Nothing
      If GH_Convert.ToAnnotationBase(data, ah, GH_Conversion.Both) Then
        target = ah
        Return True
      End If

      Return MyBase.Cast(data, target)
    End Function

  End Class

  ''' <summary>
  ''' The constraint on R keeps every hint tied to a GeometryBase type, which is both the CastTo
  ''' target and the source of TypeName.
  ''' </summary>
  Public MustInherit Class GH_GeometryBaseHint(Of R As Rhino.Geometry.GeometryBase)
    Implements IGH_TypeHint

    Public MustOverride ReadOnly Property HintID As Guid Implements IGH_TypeHint.HintID

    Public ReadOnly Property TypeName As String Implements IGH_TypeHint.TypeName
      Get
        ' Uses the CLR short name of the generic argument, e.g. "TextDot" for GH_TextDotHint.
        Return GetType(R).Name
      End Get
    End Property

    Public Overridable Function Cast(data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      ' Only goo wrappers can be unwrapped here; any other object returns False.
      If TypeOf data Is IGH_Goo Then
        Dim gg As IGH_Goo = CType(data, IGH_Goo)
        Dim gr As R = Nothing
        ' CastTo fills gr by reference, and target is assigned only after it succeeds.
        If gg.CastTo(gr) Then
          target = gr
          Return True
        End If
      End If

      Return False
    End Function

    Protected Sub New()
      ' nop
    End Sub

  End Class

End Namespace
