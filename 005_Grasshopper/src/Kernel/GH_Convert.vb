' Converts loosely typed values into primitives, Grasshopper goo wrappers, RhinoCommon geometry,
' screen types, text and archive bytes. Most converters take a GH_Conversion level. Primary
' accepts only the value itself or its direct Grasshopper container. Secondary tries looser
' readings, such as parsing text or rounding numbers, and its functions are built on the Primary
' ones. Both combines the two in the order each function chooses. The functions share no state
' beyond lookups in the active host document, and each reports success through its Boolean result
' with the value in a ByRef argument.
Option Explicit On
Option Strict On
Option Infer Off

Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports System.Guid
Imports System.Drawing

Imports Root = GH_IO
#If NET_FRAMEWORK Then
Imports System.Data.SqlTypes
#End If

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Convert

#Region "Writings"

#If MODEL_CONTENT Then
    ''' <summary>
    ''' Dispatches by level, the same way as the leader, single-dimension, text entity, hatch,
    ''' instance reference, light and clipping plane functions below. Primary and Secondary call
    ''' only their own converter. Both tries Primary first and falls back to Secondary with the same
    ''' target. Any other level value returns False.
    ''' </summary>
    Public Shared Function ToGHTextDot(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_TextDot) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHTextDot_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHTextDot_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHTextDot_Primary(data, target)) Then Return True
          Return ToGHTextDot_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
    Public Shared Function ToGHLeader(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Leader) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHLeader_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHLeader_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHLeader_Primary(data, target)) Then Return True
          Return ToGHLeader_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
    Public Shared Function ToGHLinearDimension(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_LinearDimension) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHLinearDimension_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHLinearDimension_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHLinearDimension_Primary(data, target)) Then Return True
          Return ToGHLinearDimension_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
    Public Shared Function ToGHRadialDimension(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_RadialDimension) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHRadialDimension_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHRadialDimension_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHRadialDimension_Primary(data, target)) Then Return True
          Return ToGHRadialDimension_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
    Public Shared Function ToGHAngularDimension(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_AngularDimension) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHAngularDimension_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHAngularDimension_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHAngularDimension_Primary(data, target)) Then Return True
          Return ToGHAngularDimension_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
    Public Shared Function ToGHOrdinateDimension(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_OrdinateDimension) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHOrdinateDimension_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHOrdinateDimension_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHOrdinateDimension_Primary(data, target)) Then Return True
          Return ToGHOrdinateDimension_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
    Public Shared Function ToGHCentermark(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Centermark) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHCentermark_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHCentermark_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHCentermark_Primary(data, target)) Then Return True
          Return ToGHCentermark_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
    ''' <summary>
    ''' Tries each dimension kind in a fixed order: linear, radial, angular, ordinate, then
    ''' centermark. The first converter that succeeds decides the concrete type stored in the
    ''' base-typed target. When nothing matches, or the level is unknown, control reaches the final
    ''' Return False.
    ''' </summary>
    Public Shared Function ToGHDimension(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Dimension) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary
          Dim dim_l As GH_LinearDimension = Nothing
          If (ToGHLinearDimension_Primary(data, dim_l)) Then
            target = dim_l
            Return True
          End If

          Dim dim_r As GH_RadialDimension = Nothing
          If (ToGHRadialDimension_Primary(data, dim_r)) Then
            target = dim_r
            Return True
          End If

          Dim dim_a As GH_AngularDimension = Nothing
          If (ToGHAngularDimension_Primary(data, dim_a)) Then
            target = dim_a
            Return True
          End If

          Dim dim_o As GH_OrdinateDimension = Nothing
          If (ToGHOrdinateDimension_Primary(data, dim_o)) Then
            target = dim_o
            Return True
          End If


          Dim cm As GH_Centermark = Nothing
          If (ToGHCentermark_Primary(data, cm)) Then
            target = cm
            Return True
          End If
        Case GH_Conversion.Secondary
          Dim dim_l As GH_LinearDimension = Nothing
          If (ToGHLinearDimension_Secondary(data, dim_l)) Then
            target = dim_l
            Return True
          End If

          Dim dim_r As GH_RadialDimension = Nothing
          If (ToGHRadialDimension_Secondary(data, dim_r)) Then
            target = dim_r
            Return True
          End If

          Dim dim_a As GH_AngularDimension = Nothing
          If (ToGHAngularDimension_Secondary(data, dim_a)) Then
            target = dim_a
            Return True
          End If


          Dim dim_o As GH_OrdinateDimension = Nothing
          If (ToGHOrdinateDimension_Secondary(data, dim_o)) Then
            target = dim_o
            Return True
          End If
          Dim ct As GH_Centermark = Nothing
          If (ToGHCentermark_Secondary(data, ct)) Then
            target = ct
            Return True
          End If
        Case GH_Conversion.Both
          ' Under Both, every dimension kind is tried at the Secondary level before any is tried
          ' at Primary, which is the reverse of the single-type dispatchers above.
          If (ToGHDimension(data, GH_Conversion.Secondary, target)) Then Return True
          If (ToGHDimension(data, GH_Conversion.Primary, target)) Then Return True
      End Select
      Return False
    End Function
    ''' <summary>
    ''' Tries a text entity, then a leader, then any dimension through ToGHDimension at the same
    ''' level. The first success fixes the concrete type in target.
    ''' </summary>
    Public Shared Function ToGHAnnotationBase(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_AnnotationBase) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary
          Dim text_entity As GH_TextEntity = Nothing
          If (ToGHTextEntity_Primary(data, text_entity)) Then
            target = text_entity
            Return True
          End If
          Dim leader As GH_Leader = Nothing
          If (ToGHLeader_Primary(data, leader)) Then
            target = leader
            Return True
          End If
          Dim dimension As GH_Dimension = Nothing
          If (ToGHDimension(data, GH_Conversion.Primary, dimension)) Then
            target = dimension
            Return True
          End If
        Case GH_Conversion.Secondary
          Dim text_entity As GH_TextEntity = Nothing
          If (ToGHTextEntity_Secondary(data, text_entity)) Then
            target = text_entity
            Return True
          End If
          Dim leader As GH_Leader = Nothing
          If (ToGHLeader_Secondary(data, leader)) Then
            target = leader
            Return True
          End If
          Dim dimension As GH_Dimension = Nothing
          If (ToGHDimension(data, GH_Conversion.Secondary, dimension)) Then
            target = dimension
            Return True
          End If
        Case GH_Conversion.Both
          ' As with dimensions, Both runs the whole Secondary chain before the Primary one.
          If (ToGHAnnotationBase(data, GH_Conversion.Secondary, target)) Then Return True
          If (ToGHAnnotationBase(data, GH_Conversion.Primary, target)) Then Return True
      End Select
      Return False
    End Function
    Public Shared Function ToGHTextEntity(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_TextEntity) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHTextEntity_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHTextEntity_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHTextEntity_Primary(data, target)) Then Return True
          Return ToGHTextEntity_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
    Public Shared Function ToGHHatch(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Hatch) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHHatch_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHHatch_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHHatch_Primary(data, target)) Then Return True
          Return ToGHHatch_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
    Public Shared Function ToGHInstanceReference(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_InstanceReference) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHInstanceReference_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHInstanceReference_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHInstanceReference_Primary(data, target)) Then Return True
          Return ToGHInstanceReference_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
#End If
    ''' <summary>
    ''' Compiled whether or not MODEL_CONTENT is defined, unlike the dispatchers around it.
    ''' Otherwise it follows the same Primary-then-Secondary rule.
    ''' </summary>
    Public Shared Function ToGHLight(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Light) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHLight_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHLight_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHLight_Primary(data, target)) Then Return True
          Return ToGHLight_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
#If MODEL_CONTENT Then
    Public Shared Function ToGHClippingPlane(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_ClippingPlane) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : Return ToGHClippingPlane_Primary(data, target)
        Case GH_Conversion.Secondary : Return ToGHClippingPlane_Secondary(data, target)
        Case GH_Conversion.Both
          If (ToGHClippingPlane_Primary(data, target)) Then Return True
          Return ToGHClippingPlane_Secondary(data, target)
        Case Else : Return False
      End Select
    End Function
#End If

#End Region

#Region "Primary Conversion"

    ''' <summary>
    ''' Primary converters compare the type id from GetTypeId against exactly two known ids: the
    ''' plain value and its Grasshopper container. Nothing or any other type returns False, and here
    ''' destination is left as it was.
    ''' </summary>
    Public Shared Function ToBoolean_Primary(ByVal data As Object, ByRef destination As Boolean) As Boolean
      If (data Is Nothing) Then Return False
      Dim tid As Guid = GetTypeId(data.GetType())

      If (tid = GH_TypeLib.id_bool) Then
        'base type.
        destination = CType(data, Boolean)
        Return True
      End If

      If (tid = GH_TypeLib.id_gh_bool) Then
        'Grasshopper boolean container.
        destination = CType(data, GH_Boolean).Value
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' A Double, even 3.0, is not accepted at this level; ToInt32_Secondary handles rounding
    ''' numbers to integers.
    ''' </summary>
    Public Shared Function ToInt32_Primary(ByVal data As Object, ByRef destination As Int32) As Boolean
      If (data Is Nothing) Then Return False
      Dim tid As Guid = GetTypeId(data.GetType())

      If (tid = GH_TypeLib.id_int32) Then
        'Integer.
        destination = CType(data, Int32)
        Return True
      End If

      If (tid = GH_TypeLib.id_gh_int) Then
        'Grasshopper integer container.
        Dim c As GH_Integer = CType(data, GH_Integer)
        destination = c.Value
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Integers are not widened here; only a Double or GH_Number passes.
    ''' </summary>
    Public Shared Function ToDouble_Primary(ByVal data As Object, ByRef destination As Double) As Boolean
      If (data Is Nothing) Then Return False
      Dim tid As Guid = GetTypeId(data.GetType())

      If (tid = GH_TypeLib.id_double) Then
        'Double.
        destination = CType(data, Double)
        Return True
      End If

      If (tid = GH_TypeLib.id_gh_number) Then
        'Grasshopper double.
        destination = CType(data, GH_Number).Value
        Return True
      End If

      Return False
    End Function
    Public Shared Function ToComplex_Primary(ByVal data As Object, ByRef destination As Complex) As Boolean
      If (data Is Nothing) Then Return False
      Dim tid As Guid = GetTypeId(data.GetType())

      If (tid = GH_TypeLib.id_gh_complex) Then
        'Grasshopper Complex.
        destination = CType(data, Complex)
        Return True
      End If

      If (tid = GH_TypeLib.id_gh_complexnumber) Then
        'Grasshopper complex.
        destination = CType(data, GH_ComplexNumber).Value
        Return True
      End If

      Return False
    End Function
    Public Shared Function ToDate_Primary(ByVal data As Object, ByRef destination As Date) As Boolean
      If (data Is Nothing) Then Return False
      Dim tid As Guid = GetTypeId(data.GetType())

      If (tid = GH_TypeLib.id_time) Then
        'Basic date.
        destination = CType(data, Date)
        Return True
      End If

      If (tid = GH_TypeLib.id_gh_time) Then
        'Grasshopper date.
        destination = CType(data, GH_Time).Value
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Besides the two GUID forms, this Primary converter also accepts text, so a string holding a
    ''' GUID counts as a direct match.
    ''' </summary>
    Public Shared Function ToGUID_Primary(ByVal data As Object, ByRef destination As Guid) As Boolean
      If (data Is Nothing) Then Return False
      Dim tid As Guid = GetTypeId(data.GetType())

      If (tid = GH_TypeLib.id_guid) Then
        'Basic GUID.
        destination = CType(data, Guid)
        Return True
      End If

      If (tid = GH_TypeLib.id_gh_guid) Then
        'Grasshopper GUID.
        destination = CType(data, GH_Guid).Value
        Return True
      End If

      If (tid = GH_TypeLib.id_string OrElse tid = GH_TypeLib.id_gh_string) Then
        ' The ToString form of either string type is parsed, and Guid.TryParse accepts the usual
        ' layouts with or without hyphens or braces. TryParse writes destination even when parsing
        ' fails, so a False result here does not leave the caller's value untouched.
        If (Guid.TryParse(data.ToString, destination)) Then
          Return True
        End If
      End If

      Return False
    End Function
    Public Shared Function ToColor_Primary(ByVal data As Object, ByRef destination As Color) As Boolean
      If (data Is Nothing) Then Return False
      Dim tid As Guid = GetTypeId(data.GetType())

      If (tid = GH_TypeLib.id_color) Then
        'System color.
        destination = CType(data, Color)
        Return True
      End If

      If (tid = GH_TypeLib.id_gh_colour) Then
        'Grasshopper color container.
        destination = CType(data, GH_Colour).Value
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' The two ids are computed through GetTypeId on every call instead of being read from
    ''' GH_TypeLib constants.
    ''' </summary>
    Public Shared Function ToCulture_Primary(ByVal data As Object, ByRef destination As Globalization.CultureInfo) As Boolean
      If (data Is Nothing) Then Return False
      Dim tid As Guid = GetTypeId(data.GetType())

      If (tid = GetTypeId(GetType(Globalization.CultureInfo))) Then
        'System culture container.
        destination = CType(data, Globalization.CultureInfo)
        Return True
      End If

      If (tid = GetTypeId(GetType(GH_Culture))) Then
        'Grasshopper culture container.
        destination = CType(data, GH_Culture).Value
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Only text itself passes; numbers and other values are not turned into strings at this level.
    ''' </summary>
    Public Shared Function ToString_Primary(ByVal data As Object, ByRef destination As String) As Boolean
      If (data Is Nothing) Then Return False
      Dim tid As Guid = GetTypeId(data.GetType())

      If (tid = GH_TypeLib.id_string) Then
        'Basic String.
        destination = CStr(data)
        Return True
      End If

      If (tid = GH_TypeLib.id_gh_string) Then
        'Grasshopper String.
        destination = CType(data, GH_String).Value
        Return True
      End If

      Return False
    End Function

#End Region

#Region "Secondary Conversion"

    ''' <summary>
    ''' Readings are tried in order and the first one that succeeds decides the result, so an Int32
    ''' is judged by the integer rule before the Double rule is considered.
    ''' </summary>
    Public Shared Function ToBoolean_Secondary(ByVal data As Object, ByRef destination As Boolean) As Boolean
      If (data Is Nothing) Then Return False

      Dim dint As Int32
      If (ToInt32_Primary(data, dint)) Then
        ' Converting an Int32 to Boolean yields True for any nonzero value: 0 gives False, while 5
        ' and -1 give True.
        destination = (CType(dint, Boolean)) : Return True
      End If

      Dim dnum As Double
      If (ToDouble_Primary(data, dnum)) Then
        ' Doubles within SqrtEpsilon of zero count as False, so 1e-10 gives False and 0.5 gives
        ' True.
        destination = (Math.Abs(dnum) > Rhino.RhinoMath.SqrtEpsilon) : Return True
      End If

      Dim str As String = Nothing
      If (ToString_Primary(data, str)) Then
        Dim sv As Expressions.GH_Variant

        ' Keywords are matched after upper-casing and trimming, so " yes " and "True" both match.
        ' An empty or all-blank string gives False.
        Select Case str.ToUpperInvariant.Trim()
          Case "T", "TRUE", "Y", "YES", "1", "ONE" : destination = True : Return True
          Case "F", "FALSE", "N", "NO", "0", "" : destination = False : Return True
          Case Else
            ' Any other text is evaluated as an expression. A result type other than the four
            ' handled here falls through to the complex, integer and IConvertible attempts below.
            sv = ParseExpression(str, True)
            If (sv.Type = Expressions.GH_VariantType.bool) Then
              destination = sv._Bool : Return True
            ElseIf (sv.Type = Expressions.GH_VariantType.int) Then
              destination = sv._Int <> 0 : Return True
            ElseIf (sv.Type = Expressions.GH_VariantType.double) Then
              ' Only an exact 0.0 gives False on this path, unlike the SqrtEpsilon tolerance
              ' applied to Double input above.
              destination = Not sv._Double.Equals(0.0) : Return True
            ElseIf (sv.Type = Expressions.GH_VariantType.string) Then
              ' A string result is run through the same keyword and expression rules again.
              Return ToBoolean_Secondary(sv._String, destination)
            End If
        End Select
      End If

      Dim cmp As Complex
      If (ToComplex_Primary(data, cmp)) Then
        ' Only a complex value that IsZero reports as zero gives False.
        destination = Not (cmp.IsZero)
        Return True
      End If

      Dim b32 As Int32
      ' Falls back to the looser integer reading, which also covers colours, dates and complex
      ' values. The integer it yields is then judged by the nonzero rule.
      If (ToInt32_Secondary(data, b32)) Then
        destination = CType(b32, Boolean) : Return True
      End If

      ' This is the last resort for other IConvertible values. Convert.ToBoolean throws for types
      ' with no Boolean meaning, such as Char, and the exception is swallowed so the function
      ' returns False.
      If (TypeOf (data) Is IConvertible) Then
        'Implicit numbers.
        Try
          destination = Convert.ToBoolean(data, System.Globalization.CultureInfo.InvariantCulture)
          Return True
        Catch ex As Exception
          'We tried our best...
        End Try
      End If

      Return False
    End Function
    ''' <summary>
    ''' Numbers come first, then Booleans, text, colours, complex values and dates. After those come
    ''' the Secondary double reading and finally IConvertible; the first success wins.
    ''' </summary>
    Public Shared Function ToInt32_Secondary(ByVal data As Object, ByRef destination As Int32) As Boolean
      If (data Is Nothing) Then Return False

      Dim dbln As Double
      If (ToDouble_Primary(data, dbln)) Then
        ' NaN and infinities have no integer value.
        If (Double.IsNaN(dbln) OrElse Double.IsInfinity(dbln)) Then Return False
        ' The range is checked before rounding. Int32.MaxValue itself is rejected because of the
        ' >= test, while Int32.MinValue is accepted.
        If (dbln >= Int32.MaxValue) Then Return False
        If (dbln < Int32.MinValue) Then Return False

        ' Rounds half away from zero before converting: 2.5 becomes 3, -2.5 becomes -3 and 2.4
        ' becomes 2. The value is already whole when Convert.ToInt32 sees it, so its banker's
        ' rounding never applies.
        dbln = Math.Round(dbln, MidpointRounding.AwayFromZero)
        destination = Convert.ToInt32(dbln)
        Return True
      End If

      Dim bol As Boolean
      If (ToBoolean_Primary(data, bol)) Then
        ' True becomes 1 and False becomes 0.
        destination = CType(IIf(bol, 1, 0), Int32)
        Return True
      End If

      Dim str As String = Nothing
      If (ToString_Primary(data, str)) Then
        ' Text is evaluated as an expression. A double result goes back through the numeric
        ' branch, so "2.5" gives 3 under the same range and rounding rules.
        Dim v As Grasshopper.Kernel.Expressions.GH_Variant = ParseExpression(str, True)
        If (v.Type = Expressions.GH_VariantType.int) Then
          destination = v._Int
          Return True
        ElseIf (v.Type = Expressions.GH_VariantType.double) Then
          Return ToInt32_Secondary(v._Double, destination)
        ElseIf (v.Type = Expressions.GH_VariantType.bool) Then
          If (v._Bool) Then destination = 1 Else destination = 0
          Return True
        ElseIf (v.Type = Expressions.GH_VariantType.string) Then
          Return ToInt32_Secondary(v._String, destination)
        End If
      End If

      Dim col As Color
      If (ToColor_Primary(data, col)) Then
        ' A colour becomes its packed ARGB value. Alpha fills the top byte, so opaque red gives
        ' -65536 and any colour with alpha of 128 or more is negative.
        destination = col.ToArgb
        Return True
      End If

      Dim cmpx As Complex
      If (ToComplex_Primary(data, cmpx)) Then
        ' The imaginary part is discarded and the real part is rounded, so 3.6+2i gives 4.
        Return ToInt32_Secondary(cmpx.Real, destination)
      End If

      Dim tim As Date
      If (ToDate_Primary(data, tim)) Then
        ' Counts 100 ns ticks from the reference moment written here. Int32 covers only about
        ' 214.7 seconds of ticks, so any date further from that moment returns False.
        Dim itim As Int64 = tim.Ticks - (New Date(1900, 1, 1).Ticks)
        If (itim < Int32.MinValue) Then Return False
        If (itim > Int32.MaxValue) Then Return False
        destination = Convert.ToInt32(itim)
        Return True
      End If

      Dim dbl As Double
      If (ToDouble_Secondary(data, dbl)) Then
        Return ToInt32_Secondary(dbl, destination)
      End If

      If (TypeOf (data) Is IConvertible) Then
        'Implicit numbers.
        Try
          ' For floating-point input, Convert.ToInt32 rounds to even and throws OverflowException
          ' when the value is out of range. Any exception makes the function return False.
          destination = Convert.ToInt32(data, System.Globalization.CultureInfo.InvariantCulture)
          Return True
        Catch ex As Exception
          'We tried our best...
        End Try
      End If

      Return False
    End Function

#End Region

#Region "screen types"
    ''' <summary>
    ''' Each edge is rounded on its own, so the size may change by one.
    ''' </summary>
    Public Shared Function ToRectangle(ByVal [in] As System.Drawing.RectangleF) As System.Drawing.Rectangle
      ' Convert.ToInt32 on a Single rounds halves to even, so each edge moves on its own. For
      ' example, Left 0.5 becomes 0 and Right 1.5 becomes 2, turning a width of 1.0 into 2.
      Return System.Drawing.Rectangle.FromLTRB(Convert.ToInt32([in].Left), Convert.ToInt32([in].Top), Convert.ToInt32([in].Right), Convert.ToInt32([in].Bottom))
    End Function
    Public Shared Function ToSize(ByVal [in] As System.Drawing.SizeF) As System.Drawing.Size
      ' Same rounding as above: a width of 2.5 becomes 2 and a height of 3.5 becomes 4.
      Return New System.Drawing.Size(Convert.ToInt32([in].Width), Convert.ToInt32([in].Height))
    End Function
    Public Shared Function ToPoint(ByVal [in] As System.Drawing.PointF) As System.Drawing.Point
      Return New System.Drawing.Point(Convert.ToInt32([in].X), Convert.ToInt32([in].Y))
    End Function
    ''' <summary>
    ''' The x and y of a 3D point, for drawing on the canvas.
    ''' </summary>
    Public Shared Function ToPointF(ByVal [in] As Point3d) As System.Drawing.PointF
      ' Z is dropped, and narrowing Double to Single keeps only about seven significant digits.
      Return New System.Drawing.PointF(CSng([in].X), CSng([in].Y))
    End Function
#End Region

#Region "goo"
    ''' <summary>
    ''' Wraps any object in the goo type that suits it best. Goo is returned as it is; anything no
    ''' type claims ends up in a GH_ObjectWrapper, so only Nothing gives Nothing.
    ''' </summary>
    Public Shared Function ToGoo(ByVal data As Object) As IGH_Goo
      If data Is Nothing Then Return Nothing
      ' Existing goo is returned as the same instance, without a copy.
      If TypeOf data Is IGH_Goo Then Return DirectCast(data, IGH_Goo)

      ' Plain values are matched before geometry is considered. Single widens into GH_Number and
      ' Byte into GH_Integer.
      If TypeOf data Is Boolean Then Return New GH_Boolean(DirectCast(data, Boolean))
      If TypeOf data Is Integer Then Return New GH_Integer(DirectCast(data, Integer))
      If TypeOf data Is Double Then Return New GH_Number(DirectCast(data, Double))
      If TypeOf data Is String Then Return New GH_String(DirectCast(data, String))
      If TypeOf data Is Color Then Return New GH_Colour(DirectCast(data, Color))
      If TypeOf data Is Single Then Return New GH_Number(DirectCast(data, Single))
      If TypeOf data Is Byte Then Return New GH_Integer(DirectCast(data, Byte))
      If TypeOf data Is Guid Then Return New GH_Guid(DirectCast(data, Guid))
      If TypeOf data Is Interval Then Return New GH_Interval(DirectCast(data, Interval))
      If TypeOf data Is UVInterval Then Return New GH_Interval2D(DirectCast(data, UVInterval))
      If TypeOf data Is Vector3d Then Return New GH_Vector(DirectCast(data, Vector3d))
      If TypeOf data Is MeshFace Then Return New GH_MeshFace(DirectCast(data, MeshFace))

      ' Anything ToGeometricGoo recognises is returned next. Everything else, whatever its type,
      ' is wrapped in a GH_ObjectWrapper.
      Dim geometry As IGH_GeometricGoo = ToGeometricGoo(data)
      If geometry IsNot Nothing Then Return geometry

      Return New GH_ObjectWrapper(data)
    End Function

    ''' <summary>
    ''' Wraps geometry in its goo type. Returns Nothing for anything that is not geometry.
    ''' </summary>
    ''' <summary>
    ''' Goo referencing the object of the active host document with this id, holding a copy of its
    ''' geometry; Nothing when there is no such object.
    ''' </summary>
    Public Shared Function ToGeometricGoo(ByVal id As Guid) As IGH_GeometricGoo
      ' The lookup always uses the active host document; without one the result is Nothing.
      Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return Nothing
      Dim obj As Rhino.DocObjects.RhinoObject = doc.Objects.FindId(id)
      If obj Is Nothing OrElse obj.Geometry Is Nothing Then Return Nothing
      ' The goo wraps a duplicate, so edits made through it do not reach the document object. The
      ' duplicate is typed as geometry, so this call goes to the Object overload below.
      Dim goo As IGH_GeometricGoo = ToGeometricGoo(obj.Geometry.Duplicate())
      If goo Is Nothing Then Return Nothing
      ' ReferenceID keeps the goo tied to the document object it came from.
      goo.ReferenceID = id
      Return goo
    End Function
    Public Shared Function ToGeometricGoo(ByVal data As Object) As IGH_GeometricGoo
      If data Is Nothing Then Return Nothing
      ' Existing geometric goo is passed back as the same instance.
      If TypeOf data Is IGH_GeometricGoo Then Return DirectCast(data, IGH_GeometricGoo)

      ' Value-type shapes are matched first. A Polyline is wrapped as a PolylineCurve inside
      ' GH_Curve, and a BoundingBox becomes a GH_Box.
      If TypeOf data Is Point3d Then Return New GH_Point(DirectCast(data, Point3d))
      If TypeOf data Is Point3f Then Return New GH_Point(New Point3d(DirectCast(data, Point3f)))
      If TypeOf data Is Plane Then Return New GH_Plane(DirectCast(data, Plane))
      If TypeOf data Is Line Then Return New GH_Line(DirectCast(data, Line))
      If TypeOf data Is Circle Then Return New GH_Circle(DirectCast(data, Circle))
      If TypeOf data Is Arc Then Return New GH_Arc(DirectCast(data, Arc))
      If TypeOf data Is Box Then Return New GH_Box(DirectCast(data, Box))
      If TypeOf data Is BoundingBox Then Return New GH_Box(DirectCast(data, BoundingBox))
      If TypeOf data Is Rectangle3d Then Return New GH_Rectangle(DirectCast(data, Rectangle3d))
      If TypeOf data Is Polyline Then Return New GH_Curve(New PolylineCurve(DirectCast(data, Polyline)))

      ' A document object is replaced by its Geometry, without calling Duplicate, and matching
      ' continues on that geometry.
      If TypeOf data Is Rhino.DocObjects.RhinoObject Then data = DirectCast(data, Rhino.DocObjects.RhinoObject).Geometry
      If TypeOf data Is Rhino.Geometry.Point Then Return New GH_Point(DirectCast(data, Rhino.Geometry.Point).Location)
      If TypeOf data Is Curve Then Return New GH_Curve(DirectCast(data, Curve))
      ' Extrusion is tested before Surface because Extrusion derives from Surface and would
      ' otherwise become GH_Surface.
      If TypeOf data Is Extrusion Then Return New GH_Extrusion(DirectCast(data, Extrusion))
      If TypeOf data Is Brep Then
        Dim brep As Brep = DirectCast(data, Brep)
        ' A brep with exactly one face is held as GH_Surface; a brep with no faces or with several
        ' faces becomes GH_Brep.
        If brep.Faces.Count = 1 Then Return New GH_Surface(brep)
        Return New GH_Brep(brep)
      End If
      If TypeOf data Is Surface Then Return New GH_Surface(DirectCast(data, Surface))
      If TypeOf data Is Mesh Then Return New GH_Mesh(DirectCast(data, Mesh))
      If TypeOf data Is SubD Then Return New GH_SubD(DirectCast(data, SubD))
      If TypeOf data Is PointCloud Then Return New GH_PointCloud(DirectCast(data, PointCloud))
      If TypeOf data Is InstanceReferenceGeometry Then Return New GH_InstanceReference(DirectCast(data, InstanceReferenceGeometry))
      If TypeOf data Is TextDot Then Return New GH_TextDot(DirectCast(data, TextDot))
      If TypeOf data Is Hatch Then Return New GH_Hatch(DirectCast(data, Hatch))
      If TypeOf data Is Light Then Return New GH_Light(DirectCast(data, Light))
      Dim annotation As GH_AnnotationBase = Nothing
      ' Annotations are converted at the Primary level only. A failed annotation conversion
      ' returns Nothing, the same as for non-geometry.
      If TypeOf data Is AnnotationBase AndAlso ToGHAnnotationBase(data, GH_Conversion.Primary, annotation) Then Return annotation
      Return Nothing
    End Function

    ''' <summary>
    ''' The geometry an object reference points at (the referenced piece when it names one), or
    ''' Nothing for a missing reference.
    ''' </summary>
    Public Shared Function ObjRefToGeometry(ByVal objref As Rhino.DocObjects.ObjRef) As GeometryBase
      If objref Is Nothing Then Return Nothing
      Return objref.Geometry()
    End Function

    ''' <summary>
    ''' Geometry held in goo, a document object or plain geometry, as a GeometryBase (a point,
    ''' line, polyline, circle or arc value as its point or curve).
    ''' </summary>
    Public Shared Function ToGeometryBase(ByVal data As Object) As GeometryBase
      Dim geometry As GeometryBase = Nothing
      If ToGeometryBase(data, geometry) Then Return geometry
      Return Nothing
    End Function
    Public Shared Function ToGeometryBase(ByVal data As Object, ByRef geometry As GeometryBase) As Boolean
      If data Is Nothing Then Return False
      ' Goo is unwrapped through ScriptVariable first. Whatever that yields then passes through
      ' the steps below, so a Point3d it returns still becomes geometry.
      If TypeOf data Is IGH_Goo Then data = DirectCast(data, IGH_Goo).ScriptVariable()
      If TypeOf data Is Rhino.DocObjects.RhinoObject Then data = DirectCast(data, Rhino.DocObjects.RhinoObject).Geometry
      ' Each step replaces data, so the checks run in sequence. Both Circle and Arc end up as an
      ' ArcCurve, while other value types such as Plane or Box are not GeometryBase and give
      ' False.
      If TypeOf data Is Point3d Then data = New Rhino.Geometry.Point(DirectCast(data, Point3d))
      If TypeOf data Is Line Then data = New LineCurve(DirectCast(data, Line))
      If TypeOf data Is Polyline Then data = New PolylineCurve(DirectCast(data, Polyline))
      If TypeOf data Is Circle Then data = New ArcCurve(DirectCast(data, Circle))
      If TypeOf data Is Arc Then data = New ArcCurve(DirectCast(data, Arc))
      If TypeOf data Is GeometryBase Then
        geometry = DirectCast(data, GeometryBase)
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' A copy of geometry, so the copy can change without changing the original. Value types
    ''' are copies already and come back as they are.
    ''' </summary>
    Public Shared Function DuplicateGeometry(Of T)(ByVal geometry As T) As T
      ' TryCast works on an unconstrained T because the value is boxed. Structs and non-geometry
      ' reference types yield Nothing and are returned unchanged.
      Dim geo As GeometryBase = TryCast(geometry, GeometryBase)
      If geo Is Nothing Then Return geometry
      Return DirectCast(CObj(geo.Duplicate()), T)
    End Function

    ''' <summary>
    ''' Objects owned by the host document are replaced by copies of their geometry, so goo never
    ''' holds the document's own instances.
    ''' </summary>
    Public Shared Function ToSafeRhinoCommonObject(ByVal data As Object) As Object
      ' A document object is replaced by a copy of its geometry. Nothing falls through to the last
      ' line and is returned as Nothing.
      If TypeOf data Is Rhino.DocObjects.RhinoObject Then Return DirectCast(data, Rhino.DocObjects.RhinoObject).Geometry.Duplicate()
      Dim geo As GeometryBase = TryCast(data, GeometryBase)
      ' Geometry controlled by a document is copied. All other geometry, and any non-geometry
      ' value, is returned as the same instance.
      If geo IsNot Nothing AndAlso geo.IsDocumentControlled Then Return geo.Duplicate()
      Return data
    End Function
#End Region

#Region "goo conversions"
    ''' <summary>
    ''' Number, point, interval, vector and 2D interval goo all follow this pattern. Primary and
    ''' Both try the Primary value conversion first; Primary stops there, while Secondary and Both
    ''' continue to the matching _Secondary goo converter.
    ''' </summary>
    Public Shared Function ToGHNumber(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Number) As Boolean
      If conversion_level <> GH_Conversion.Secondary Then
        Dim value As Double
        If ToDouble(data, value, GH_Conversion.Primary) Then
          ' An existing target is updated in place rather than replaced, so every holder of that
          ' instance sees the new value.
          If target Is Nothing Then target = New GH_Number(value) Else target.Value = value
          Return True
        End If
      End If
      If conversion_level = GH_Conversion.Primary Then Return False
      Return ToGHNumber_Secondary(data, target)
    End Function
    Public Shared Function ToGHPoint(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Point) As Boolean
      If conversion_level <> GH_Conversion.Secondary Then
        Dim value As Point3d
        If ToPoint3d(data, value, GH_Conversion.Primary) Then
          If target Is Nothing Then target = New GH_Point(value) Else target.Value = value
          Return True
        End If
      End If
      If conversion_level = GH_Conversion.Primary Then Return False
      Return ToGHPoint_Secondary(data, target)
    End Function
    Public Shared Function ToGHInterval(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Interval) As Boolean
      If conversion_level <> GH_Conversion.Secondary Then
        Dim value As Interval
        If ToInterval(data, value, GH_Conversion.Primary) Then
          If target Is Nothing Then target = New GH_Interval(value) Else target.Value = value
          Return True
        End If
      End If
      If conversion_level = GH_Conversion.Primary Then Return False
      Return ToGHInterval_Secondary(data, target)
    End Function
    Public Shared Function ToGHVector(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Vector) As Boolean
      If conversion_level <> GH_Conversion.Secondary Then
        Dim value As Vector3d
        If ToVector3d(data, value, GH_Conversion.Primary) Then
          If target Is Nothing Then target = New GH_Vector(value) Else target.Value = value
          Return True
        End If
      End If
      If conversion_level = GH_Conversion.Primary Then Return False
      Return ToGHVector_Secondary(data, target)
    End Function
    Public Shared Function ToGHInterval2D(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Interval2D) As Boolean
      If conversion_level <> GH_Conversion.Secondary Then
        Dim value As UVInterval
        If ToUVInterval(data, value, GH_Conversion.Primary) Then
          If target Is Nothing Then target = New GH_Interval2D(value) Else target.Value = value
          Return True
        End If
      End If
      If conversion_level = GH_Conversion.Primary Then Return False
      Return ToGHInterval2D_Secondary(data, target)
    End Function
    Public Shared Function ToGHMeshFace(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_MeshFace) As Boolean
      ' Mesh faces have no Secondary reading. Secondary alone therefore gives False, and Both
      ' behaves like Primary.
      If conversion_level = GH_Conversion.Secondary Then Return False
      Return ToGHMeshFace_Primary(data, target)
    End Function
    Public Shared Function ToGHPointCloud(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_PointCloud) As Boolean
      ' A Primary match is taken as it is. Otherwise a point cloud from the Secondary reading is
      ' stored, reusing target when one exists.
      If conversion_level <> GH_Conversion.Secondary AndAlso ToGHPointCloud_Primary(data, target) Then Return True
      If conversion_level = GH_Conversion.Primary Then Return False
      Dim value As PointCloud = Nothing
      If Not ToPointCloud(data, value, GH_Conversion.Secondary) Then Return False
      If target Is Nothing Then target = New GH_PointCloud(value) Else target.Value = value
      Return True
    End Function
    Public Shared Function ToGHBox(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Box) As Boolean
      Dim value As Box
      Dim bbox As BoundingBox
      ' Primary accepts only a Box and Secondary only a BoundingBox; Both tries the Box reading
      ' first and then the BoundingBox.
      If conversion_level <> GH_Conversion.Secondary AndAlso ToBox_Primary(data, value) Then
        ' A box as it is.
      ElseIf conversion_level <> GH_Conversion.Primary AndAlso ToBoundingBox_Primary(data, bbox) Then
        ' A bounding box becomes the world-aligned box it spans.
        value = New Box(bbox)
      Else
        Return False
      End If
      If target Is Nothing Then target = New GH_Box(value) Else target.Value = value
      Return True
    End Function
    Public Shared Function ToGHRectangle(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Rectangle) As Boolean
      Dim value As Rectangle3d
      ' The level is passed on unchanged, as it is for arcs, curves, breps, extrusions and SubDs
      ' below.
      If Not ToRectangle3d(data, value, conversion_level) Then Return False
      If target Is Nothing Then target = New GH_Rectangle(value) Else target.Value = value
      Return True
    End Function
    Public Shared Function ToGHArc(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Arc) As Boolean
      Dim value As Arc
      If Not ToArc(data, value, conversion_level) Then Return False
      If target Is Nothing Then target = New GH_Arc(value) Else target.Value = value
      Return True
    End Function
    Public Shared Function ToGHCurve(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Curve) As Boolean
      Dim value As Curve = Nothing
      If Not ToCurve(data, value, conversion_level) Then Return False
      If target Is Nothing Then target = New GH_Curve(value) Else target.Value = value
      Return True
    End Function
    Public Shared Function ToGHBrep(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Brep) As Boolean
      Dim value As Brep = Nothing
      If Not ToBrep(data, value, conversion_level) Then Return False
      If target Is Nothing Then target = New GH_Brep(value) Else target.Value = value
      Return True
    End Function
    ''' <summary>
    ''' A surface is held as a brep of one face, so only such breps convert.
    ''' </summary>
    Public Shared Function ToGHSurface(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Surface) As Boolean
      Dim value As Brep = Nothing
      Dim srf As Surface = Nothing
      ' A surface reading is tried first and wrapped as a one-face brep. CreateFromSurface can
      ' yield Nothing, which the check after this block catches.
      If ToSurface(data, srf, conversion_level) Then
        value = Brep.CreateFromSurface(srf)
      ElseIf Not ToBrep(data, value, conversion_level) OrElse value.Faces.Count <> 1 Then
        Return False
      End If
      If value Is Nothing Then Return False
      If target Is Nothing Then target = New GH_Surface(value) Else target.Value = value
      Return True
    End Function
    Public Shared Function ToGHExtrusion(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_Extrusion) As Boolean
      Dim value As Extrusion = Nothing
      If Not ToExtrusion(data, value, conversion_level) Then Return False
      If target Is Nothing Then target = New GH_Extrusion(value) Else target.Value = value
      Return True
    End Function
    Public Shared Function ToGHSubD(ByVal data As Object, ByVal conversion_level As GH_Conversion, ByRef target As GH_SubD) As Boolean
      Dim value As SubD = Nothing
      If Not ToSubD(data, value, conversion_level) Then Return False
      If target Is Nothing Then target = New GH_SubD(value) Else target.Value = value
      Return True
    End Function

    ''' <summary>
    ''' The brep of a document object: breps, surfaces and extrusions give one.
    ''' </summary>
    Public Shared Function GetBrepFromDocument(ByVal doc As Rhino.RhinoDoc, ByVal id As Guid, ByRef brep As Brep) As Boolean
      ' The object's geometry is converted with Both, so any reading ToBrep accepts at either
      ' level counts. The point, curve, surface, extrusion and SubD lookups below follow the same
      ' pattern.
      If doc Is Nothing Then Return False
      Dim obj As Rhino.DocObjects.RhinoObject = doc.Objects.FindId(id)
      If obj Is Nothing Then Return False
      Return ToBrep(obj.Geometry, brep, GH_Conversion.Both)
    End Function
    Public Shared Function GetPointFromDocument(ByVal doc As Rhino.RhinoDoc, ByVal id As Guid, ByRef pt As Point3d) As Boolean
      If doc Is Nothing Then Return False
      Dim obj As Rhino.DocObjects.RhinoObject = doc.Objects.FindId(id)
      If obj Is Nothing Then Return False
      Return ToPoint3d(obj.Geometry, pt, GH_Conversion.Both)
    End Function
    Public Shared Function GetCurveFromDocument(ByVal doc As Rhino.RhinoDoc, ByVal id As Guid, ByRef curve As Curve) As Boolean
      If doc Is Nothing Then Return False
      Dim obj As Rhino.DocObjects.RhinoObject = doc.Objects.FindId(id)
      If obj Is Nothing Then Return False
      Return ToCurve(obj.Geometry, curve, GH_Conversion.Both)
    End Function
    Public Shared Function GetSurfaceFromDocument(ByVal doc As Rhino.RhinoDoc, ByVal id As Guid, ByRef surface As Surface) As Boolean
      If doc Is Nothing Then Return False
      Dim obj As Rhino.DocObjects.RhinoObject = doc.Objects.FindId(id)
      If obj Is Nothing Then Return False
      Return ToSurface(obj.Geometry, surface, GH_Conversion.Both)
    End Function
    Public Shared Function GetExtrusionFromDocument(ByVal doc As Rhino.RhinoDoc, ByVal id As Guid, ByRef extrusion As Extrusion) As Boolean
      If doc Is Nothing Then Return False
      Dim obj As Rhino.DocObjects.RhinoObject = doc.Objects.FindId(id)
      If obj Is Nothing Then Return False
      Return ToExtrusion(obj.Geometry, extrusion, GH_Conversion.Both)
    End Function
    Public Shared Function GetSubDFromDocument(ByVal doc As Rhino.RhinoDoc, ByVal id As Guid, ByRef subd As SubD) As Boolean
      If doc Is Nothing Then Return False
      Dim obj As Rhino.DocObjects.RhinoObject = doc.Objects.FindId(id)
      If obj Is Nothing Then Return False
      Return ToSubD(obj.Geometry, subd, GH_Conversion.Both)
    End Function
    ''' <summary>
    ''' The first object of the active document with the given name (case-insensitive) and type.
    ''' </summary>
    Private Shared Function FindRhinoObjectByNameAndType(ByVal name As String, ByVal type As Rhino.DocObjects.ObjectType) As Rhino.DocObjects.RhinoObject
      ' Without an active document or a name there is nothing to search. Otherwise objects are
      ' scanned in document order and the first one matching both type and name is returned.
      Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing OrElse String.IsNullOrEmpty(name) Then Return Nothing
      For Each obj As Rhino.DocObjects.RhinoObject In doc.Objects
        If obj.ObjectType = type AndAlso String.Equals(obj.Name, name, StringComparison.OrdinalIgnoreCase) Then Return obj
      Next
      Return Nothing
    End Function
#End Region

#Region "text"
    ''' <summary>
    ''' The English plural of a type name: "Curve" gives "Curves", "Box" gives "Boxes" and
    ''' "Geometry" gives "Geometries".
    ''' </summary>
    Public Shared Function ToPlural(ByVal name As String) As String
      If String.IsNullOrEmpty(name) Then Return name
      Dim lower As String = name.ToLowerInvariant()
      ' Matching is done on a lower-case copy; the original casing is kept and the suffix is
      ' always lower-case. For example, "Bus" gives "Buses" and "Mesh" gives "Meshes".
      If lower.EndsWith("s") OrElse lower.EndsWith("x") OrElse lower.EndsWith("z") OrElse lower.EndsWith("ch") OrElse lower.EndsWith("sh") Then Return name & "es"
      ' A consonant followed by y turns into ies, as in "Geometry" to "Geometries", while "Key"
      ' keeps its y and becomes "Keys". A lone "Y" has no letter before it and becomes "Ys".
      If lower.Length > 1 AndAlso lower.EndsWith("y") AndAlso "aeiou".IndexOf(lower(lower.Length - 2)) < 0 Then Return name.Substring(0, name.Length - 1) & "ies"
      Return name & "s"
    End Function

    ''' <summary>
    ''' The fraction closest to a value whose denominator does not exceed the maximum, as
    ''' (numerator, denominator); the difference from the value is returned in deviation.
    ''' </summary>
    Public Shared Function ToRatio(ByVal value As Double, ByRef deviation As Double, ByVal maxDenominator As ULong) As (Double, Double)
      ' NaN and infinities come back as the value over 1, with a NaN deviation.
      If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
        deviation = Double.NaN
        Return (value, 1.0)
      End If
      ' Continued fraction expansion; the convergents are the best approximations.
      Dim h0 As Double = 0, h1 As Double = 1
      ' h holds the numerators and k the denominators of the last two convergents, seeded so that
      ' h2 = a*h1 + h0 and k2 = a*k1 + k0 build each new convergent. Negative values keep their
      ' sign in the numerator: -0.5 gives -1/1 and then -1/2.
      Dim k0 As Double = 1, k1 As Double = 0
      Dim x As Double = value
      Do
        Dim a As Double = Math.Floor(x)
        Dim h2 As Double = a * h1 + h0
        Dim k2 As Double = a * k1 + k0
        ' A convergent whose denominator is too large is dropped and the previous one is kept. For
        ' 0.75 with a maximum of 3, the convergents are 0/1, 1/1 and 3/4, so 3/4 is dropped and
        ' (1, 1) is returned with a deviation of -0.25.
        If k2 > maxDenominator Then Exit Do
        h0 = h1 : h1 = h2
        k0 = k1 : k1 = k2
        Dim frac As Double = x - a
        ' Stops when the remainder vanishes or the convergent matches within 1e-12. For 0.75 with
        ' a maximum of 100, this returns (3, 4) with a deviation of 0.
        If frac < 1.0E-12 OrElse Math.Abs(value - h1 / k1) < 1.0E-12 Then Exit Do
        x = 1.0 / frac
      Loop
      ' Deviation is signed: the value minus the fraction.
      deviation = value - h1 / k1
      Return (h1, k1)
    End Function

    ''' <summary>
    ''' The SHA-1 hash of everything in the stream, folded into a Guid.
    ''' </summary>
    Public Shared Function ToSHA_Hash(ByVal stream As IO.MemoryStream) As Guid
      Using sha As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
        ' ToArray hashes the whole buffer, whatever the stream's Position is.
        Dim hash As Byte() = sha.ComputeHash(stream.ToArray())
        Dim bytes(15) As Byte
        ' A SHA-1 digest is 20 bytes; the first 16 form the Guid and the last 4 are dropped.
        Array.Copy(hash, bytes, 16)
        Return New Guid(bytes)
      End Using
    End Function

    ''' <summary>
    ''' Type names written by the older version name classes with the EH_ prefix; they are read
    ''' as their GH_ classes.
    ''' </summary>
    Public Shared Function To_GH_ClassPrefixTypeName(ByVal typeName As String) As String
      If String.IsNullOrEmpty(typeName) Then Return typeName
      ' A leading prefix with no namespace is renamed, so "EH_Curve" becomes "GH_Curve".
      If typeName.StartsWith("EH_") Then typeName = "GH_" & typeName.Substring(3)
      ' Every ".EH_" in a qualified name is renamed, so "Ns.EH_Param" becomes "Ns.GH_Param".
      Return typeName.Replace(".EH_", ".GH_")
    End Function
#End Region

#Region "archives"
    ''' <summary>
    ''' Writes a host object into the archive as a byte array under "ON_Data".
    ''' </summary>
    Public Shared Function WriteCommonObject(Of T As Rhino.Runtime.CommonObject)(ByVal writer As Root.Serialization.GH_IWriter, ByVal data As T) As Boolean
      ' Nothing writes no item and returns False.
      If data Is Nothing Then Return False
      Dim bytes As Byte() = CommonObjectToByteArray(data)
      If bytes Is Nothing Then Return False
      ' ReadCommonObject looks up this same key.
      writer.SetByteArray("ON_Data", bytes)
      Return True
    End Function
    ''' <summary>
    ''' Reads a host object written by WriteCommonObject. Returns False when there is none.
    ''' </summary>
    Public Shared Function ReadCommonObject(Of T As Rhino.Runtime.CommonObject)(ByVal reader As Root.Serialization.GH_IReader, ByRef data As T) As Boolean
      ' A missing item returns False and leaves data as it was.
      If Not reader.ItemExists("ON_Data") Then Return False
      Dim obj As T = ByteArrayToCommonObject(Of T)(reader.GetByteArray("ON_Data"))
      ' A failed read, or an object that is not a T, also leaves data unchanged.
      If obj Is Nothing Then Return False
      data = obj
      Return True
    End Function
    Public Shared Function CommonObjectToByteArray(ByVal data As Rhino.Runtime.CommonObject) As Byte()
      If data Is Nothing Then Return Nothing
      Try
        Using stream As New IO.MemoryStream()
          ' Only SerializationException is caught, and it gives Nothing; any other exception from
          ' Serialize reaches the caller.
          Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
          formatter.Serialize(stream, data)
          Return stream.ToArray()
        End Using
      Catch ex As Runtime.Serialization.SerializationException
        Return Nothing
      End Try
    End Function
    Public Shared Function ByteArrayToCommonObject(Of T As Rhino.Runtime.CommonObject)(ByVal bytes As Byte()) As T
      ' Nothing or an empty array returns Nothing without running the formatter.
      If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
      Try
        Using stream As New IO.MemoryStream(bytes)
          Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
          ' An object of a type other than T gives Nothing through TryCast instead of throwing.
          Return TryCast(formatter.Deserialize(stream), T)
        End Using
      Catch ex As Runtime.Serialization.SerializationException
        Return Nothing
      End Try
    End Function
#End Region

  End Class
End Namespace
