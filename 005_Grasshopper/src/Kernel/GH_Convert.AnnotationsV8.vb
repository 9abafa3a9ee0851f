Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Rhino.Geometry

Namespace Grasshopper.Kernel

	Public NotInheritable Partial Class GH_Convert

#Region "ToArc"
		''' <summary>
		''' Attempts to cast or parse an object to an Arc.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToArc(data As Object, ByRef rc As Arc, conversion_level As GH_Conversion) As Boolean
			' Primary and Secondary each make a single attempt. Both tries Primary first and
			' reaches Secondary only when Primary fails. Any other level returns False, and every
			' To* method in this file follows this shape.
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToArc_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToArc_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToArc_Primary(data, rc) Then Return True
					If ToArc_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToCurve"
		''' <summary>
		''' Attempts to cast or parse an object to a Curve.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToCurve(data As Object, ByRef rc As Curve, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToCurve_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToCurve_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToCurve_Primary(data, rc) Then Return True
					If ToCurve_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToSurface"
		''' <summary>
		''' Attempts to cast or parse an object to a Surface.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToSurface(data As Object, ByRef rc As Surface, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToSurface_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToSurface_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToSurface_Primary(data, rc) Then Return True
					If ToSurface_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToBrep"
		''' <summary>
		''' Attempts to cast or parse an object to a Brep.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToBrep(data As Object, ByRef rc As Brep, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToBrep_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToBrep_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToBrep_Primary(data, rc) Then Return True
					If ToBrep_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToExtrusion"
		''' <summary>
		''' Attempts to cast or parse an object to an Extrusion.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToExtrusion(data As Object, ByRef rc As Extrusion, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToExtrusion_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToExtrusion_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToExtrusion_Primary(data, rc) Then Return True
					If ToExtrusion_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToSubD"
		''' <summary>
		''' Attempts to cast or parse an object to an SubD.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToSubD(data As Object, ByRef rc As SubD, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToSubD_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToSubD_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToSubD_Primary(data, rc) Then Return True
					If ToSubD_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToMesh"
		''' <summary>
		''' Attempts to cast or parse an object to an Mesh.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToMesh(data As Object, ByRef rc As Mesh, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToMesh_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToMesh_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToMesh_Primary(data, rc) Then Return True
					If ToMesh_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToPointCloud"
		''' <summary>
		''' Attempts to cast or parse an object to an PointCloud.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToPointCloud(data As Object, ByRef rc As PointCloud, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToPointCloud_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToPointCloud_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToPointCloud_Primary(data, rc) Then Return True
					If ToPointCloud_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#If MODEL_CONTENT Then
#Region "ToHatch"
		''' <summary>
		''' Attempts to cast or parse an object to an Hatch.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToHatch(data As Object, ByRef rc As Hatch, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToHatch_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToHatch_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToHatch_Primary(data, rc) Then Return True
					If ToHatch_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToTextDot"
		''' <summary>
		''' Attempts to cast or parse an object to an TextDot.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToTextDot(data As Object, ByRef rc As TextDot, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToTextDot_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToTextDot_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToTextDot_Primary(data, rc) Then Return True
					If ToTextDot_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToTextEntity"
		''' <summary>
		''' Attempts to cast or parse an object to an TextEntity.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToTextEntity(data As Object, ByRef rc As TextEntity, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToTextEntity_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToTextEntity_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToTextEntity_Primary(data, rc) Then Return True
					If ToTextEntity_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToLeader"
		''' <summary>
		''' Attempts to cast or parse an object to an Leader.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToLeader(data As Object, ByRef rc As Leader, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToLeader_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToLeader_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToLeader_Primary(data, rc) Then Return True
					If ToLeader_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToDimension"
		''' <summary>
		''' Attempts to cast or parse an object to an Dimension.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToDimension(data As Object, ByRef rc As Dimension, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToDimension_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToDimension_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToDimension_Primary(data, rc) Then Return True
					If ToDimension_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToAnnotationBase"
		''' <summary>
		''' Attempts to cast or parse an object to an AnnotationBase.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToAnnotationBase(data As Object, ByRef rc As AnnotationBase, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToAnnotationBase_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToAnnotationBase_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToAnnotationBase_Primary(data, rc) Then Return True
					If ToAnnotationBase_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#Region "ToClippingPlane"
		''' <summary>
		''' Attempts to cast or parse an object to an ClippingPlaneSurface.
		''' </summary>
		''' <param name="data">Object to convert.</param>
		''' <param name="rc">Conversion target.</param>
		''' <param name="conversion_level">Preferred level of conversion. Use <see cref="GH_Conversion.Primary"/> 
		''' to speed up the process when you know that there is no parseable string and you do not wish to perform
		''' any possibly ambiguous conversions.</param>
		''' <returns>True if the conversion was successful, false otherwise.</returns>
		Public Shared Function ToClippingPlane(data As Object, ByRef rc As ClippingPlaneSurface, conversion_level As GH_Conversion) As Boolean
			Select Case conversion_level
				Case GH_Conversion.Primary
					Return ToClippingPlane_Primary(data, rc)
				Case GH_Conversion.Secondary
					Return ToClippingPlane_Secondary(data, rc)
				Case GH_Conversion.Both
					If ToClippingPlane_Primary(data, rc) Then Return True
					If ToClippingPlane_Secondary(data, rc) Then Return True
			End Select
			Return False
		End Function
#End Region
#End If

#Region "expressions"
		''' <summary>
		''' Evaluates an expression string, optionally re-evaluating a textual result.
		''' </summary>
		Public Shared Function ParseExpression(exp As String, recursive As Boolean) As Expressions.GH_Variant
			' Null or empty text yields an empty variant rather than an error.
			If String.IsNullOrEmpty(exp) Then Return New Expressions.GH_Variant()

			Try
				exp = Expressions.GH_ExpressionSyntaxWriter.RewriteAll(exp)

				Dim P As Expressions.GH_ExpressionParser = New Expressions.GH_ExpressionParser()
				Dim v As Expressions.GH_Variant = P.Evaluate(exp)

				' In recursive mode a string result is itself evaluated again, so a formula that
				' produces formula text is followed through to its final value.
				If Not recursive Then Return v
				If v.Type = Expressions.GH_VariantType.[string] Then
					Try
						Dim vv As Expressions.GH_Variant = ParseExpression(v._String, True)
						' If the inner text yields nothing or throws, the outer string result is
						' kept.
						If vv.Type = Expressions.GH_VariantType.[null] Then Return v
						Return vv
					Catch ex As Exception
						Return v
					End Try
				End If
				Return v
			Catch ex As Exception
				' Any failure while rewriting or evaluating gives an empty variant, never an
				' exception.
				Return New Expressions.GH_Variant()
			End Try
		End Function

		''' <summary>
		''' Searches [minimum, maximum] by repeated sampling for the variable value whose result is
		''' closest to target. t and v receive the best sample found.
		''' </summary>
		Public Shared Function BackSolveExpression(exp As String, variable As String, target As Double, minimum As Double, maximum As Double, steps As Integer, <Out> ByRef t As Double, <Out> ByRef v As Double) As Boolean
			' Equal bounds would make every sample identical, so they are rejected. Reversed
			' bounds are swapped instead.
			If minimum = maximum Then Throw New InvalidOperationException("minimum and maximum must be different values")
			If minimum > maximum Then
				Dim b As Double = minimum
				minimum = maximum
				maximum = b
			End If
			' A NaN target makes every distance NaN, so no sample could ever become the best.
			If Double.IsNaN(target) Then Throw New InvalidOperationException("Target must be a valid number")

			Dim P = New Expressions.GH_ExpressionParser(False)
			Try
				' The expression is prepared once here, and each sample below only sets the
				' variable and evaluates. If preparation fails, the method returns False before t
				' and v are set.
				P.CacheSymbols(Expressions.GH_ExpressionSyntaxWriter.RewriteAll(exp))
			Catch ex As Exception
				Return False
			End Try

			' Samples run from index 0 to N, so there are N + 1 of them. For example, steps of 10
			' gives 10 samples, and steps of 4 or fewer gives 4.
			Dim N As Integer = Math.Max(3, steps - 1)
			Dim rg As Interval = New Interval(minimum, maximum)

			t = Double.NaN
			v = Double.NaN
			' d_o holds the best distance over all rounds, so t and v only ever improve. d_b is
			' reset each round and only chooses where to narrow.
			Dim d_o As Double = Double.MaxValue
			' The search runs a fixed 32 rounds. Each round keeps at most the two sample gaps
			' around the best sample, so the width shrinks to at most 2/N of the previous width.
			' At N = 3 that is (2/3)^32, about 2.3e-6 of the starting width.
			For iter As Integer = 1 To 32
				Dim samples(N) As Double
				For i As Integer = 0 To N
					samples(i) = rg.ParameterAt(CDbl(i) / CDbl(N))
				Next

				Dim b As Integer = 0
				Dim d_b As Double = Double.MaxValue
				For i As Integer = 0 To N
					Dim v_i As Double = EvalExpression(P, variable, samples(i))
					' Non-numeric results are skipped. If a whole round is non-numeric, b stays 0
					' and the range narrows to its first gap.
					If Double.IsNaN(v_i) Then Continue For

					Dim d_i As Double = Math.Abs(v_i - target)
					If d_i < d_o Then
						d_o = d_i
						v = v_i
						t = samples(i)
						' A distance below 1e-32 counts as an exact hit and ends the search early.
						If d_o < 1.0E-32 Then Return True
					End If
					If d_i < d_b Then
						b = i
						d_b = d_i
					End If
				Next

				' Only the neighbourhood of the best sample is kept, so other regions where the
				' expression also nears the target are dropped.
				If b = 0 Then
					rg.T1 = samples(1)
				ElseIf b = N Then
					rg.T0 = samples(N - 1)
				Else
					rg.T0 = samples(b - 1)
					rg.T1 = samples(b + 1)
				End If
			Next

			' This also returns True when no sample produced a number, in which case t and v are
			' still NaN. Callers must test t and v, not just the return value.
			Return True
		End Function
		''' <summary>
		''' A non-numeric result maps to NaN so the search can skip that sample.
		''' </summary>
		Private Shared Function EvalExpression(expression As Expressions.GH_ExpressionParser, variableName As String, variableValue As Double) As Double
			expression.AddVariable(variableName, variableValue)
			Dim v = expression.Evaluate()
			If v.IsNumeric Then Return v._Double
			Return Double.NaN
		End Function
#End Region

#Region "timespan"
		''' <summary>
		''' Determines a time instant represents a pure Date instant.
		''' Pure dates use the least significant bit in <see cref="DateTime.Ticks"/> to indicate that
		''' the time should not be interpreted. In other words, a pure date has no time component.
		''' </summary>
		''' <param name="potentialDate">Date to examine.</param>
		''' <returns>True if <paramref name="potentialDate"/> is a pure date, false otherwise.</returns>
		Public Shared Function IsPureDate(potentialDate As DateTime) As Boolean
			' A pure date is midnight plus exactly one tick, as CreatePureDate builds it. Any
			' other time of day, plain midnight included, is not a pure date.
			Return (potentialDate - potentialDate.Date).Ticks = 1L
		End Function
		''' <summary>
		''' Determines a time instant represents a pure Time instant.
		''' Pure times use the least significant bit in <see cref="DateTime.Ticks"/> to indicate that
		''' the date should not be interpreted. In other words, a pure date has no date component.
		''' </summary>
		''' <param name="potentialTime">Date to examine.</param>
		''' <returns>True if <paramref name="potentialTime"/> is a pure time, false otherwise.</returns>
		Public Shared Function IsPureTime(potentialTime As DateTime) As Boolean
			' A pure time is a whole second plus exactly two ticks. Truncating to the second and
			' testing for a remainder of 2 keeps it apart from a pure date, whose remainder from
			' its whole second is 1.
			Return (potentialTime - New DateTime(potentialTime.Year, potentialTime.Month, potentialTime.Day,
				potentialTime.Hour, potentialTime.Minute, potentialTime.Second)).Ticks = 2L
		End Function

		''' <summary>
		''' Gets the kind of time instant based on the meta bits stored in <see cref="DateTime.Ticks"/>.
		''' </summary>
		''' <param name="time">Time instant to test.</param>
		''' <returns>Kind of Time instant.</returns>
		Public Shared Function GetTimeKind(time As DateTime) As GH_TimeKind
			' The two markers leave different remainders (1 and 2), so they exclude each other and
			' the order of these checks does not change the result.
			If IsPureDate(time) Then Return GH_TimeKind.PureDate
			If IsPureTime(time) Then Return GH_TimeKind.PureTime
			Return GH_TimeKind.DateAndTime
		End Function

		''' <summary>
		''' Gets the best kind of time based on two sources.
		''' </summary>
		''' <param name="A">A time source.</param>
		''' <param name="B">Another time source.</param>
		''' <returns>Kind of time.</returns>
		Public Shared Function GetTimeKind(A As DateTime, B As DateTime) As GH_TimeKind
			' A pure time on either side is decided first. Two pure times give PureTime, and one
			' alone gives Mixed.
			If IsPureTime(A) Then
				If IsPureTime(B) Then
					Return GH_TimeKind.PureTime
				Else
					Return GH_TimeKind.Mixed
				End If
			ElseIf IsPureTime(B) Then
				Return GH_TimeKind.Mixed
			End If

			' Only two pure dates stay PureDate. A pure date paired with a full date-time gives
			' DateAndTime, in either order.
			If IsPureDate(A) Then
				If IsPureDate(B) Then
					Return GH_TimeKind.PureDate
				Else
					Return GH_TimeKind.DateAndTime
				End If
			End If

			Return GH_TimeKind.DateAndTime
		End Function

		''' <summary>
		''' Creates a pure Date instant.
		''' Pure Dates use the least significant bit in <see cref="DateTime.Ticks"/> to indicate whether
		''' the date should be interpreted. Therefore, pure dates have no time component.
		''' </summary>
		''' <param name="date">Date to convert to Pure date.</param>
		''' <returns>Pure date instance.</returns>
		Public Shared Function CreatePureDate([date] As DateTime) As DateTime
			' The result is the input's midnight plus one tick. The time of day is discarded, and
			' Kind becomes Unspecified.
			Return New DateTime([date].Date.Ticks + 1L)
		End Function

		''' <summary>
		''' Creates a pure Time instant.
		''' Pure Times use the least significant bit in <see cref="DateTime.Ticks"/> to indicate whether
		''' the date should be interpreted. Therefore, pure times have no date component.
		''' </summary>
		''' <param name="date">Date to convert to Pure time.</param>
		''' <returns>Pure time instance.</returns>
		Public Shared Function CreatePureTime([date] As DateTime) As DateTime
			' Sub-second ticks of the input are dropped so that the 2-tick marker is the whole
			' remainder. The calendar date of the input is kept unchanged.
			Return New DateTime([date].Year, [date].Month, [date].Day, [date].Hour, [date].Minute, [date].Second) + New TimeSpan(2L)
		End Function

		''' <summary>
		''' Creates a pure Time instant using time components.
		''' Pure Times use the least significant bit in <see cref="DateTime.Ticks"/> to indicate whether
		''' the date should be interpreted. Therefore, pure times have no date component.
		''' </summary>
		''' <param name="hours">Hours.</param>
		''' <param name="minutes">Minutes.</param>
		''' <param name="seconds">Seconds.</param>
		''' <returns>Pure time instance.</returns>
		Public Shared Function CreatePureTime(hours As Integer, minutes As Integer, seconds As Integer) As DateTime
			' Start from the 2-tick marker. There are 10,000,000 ticks in a second, so an hour is
			' 36,000,000,000. For 1, 30, 0 the result is 54,000,000,002 ticks on the tick-zero
			' day.
			Dim ticks As Long = 2L

			' Components are not range-checked and carry over: 0, 90, 0 gives the same value as 1,
			' 30, 0, and negative parts subtract.
			ticks += 36000000000L * CLng(hours)
			ticks += 600000000L * CLng(minutes)
			ticks += 10000000L * CLng(seconds)

			' A negative total clamps to a 00:00:00 pure time on the earliest representable day.
			If ticks < 0L Then
				Return DateTime.MinValue + New TimeSpan(2L)
			End If
			' A total past the last tick clamps to a 23:59:59 pure time on the last day. That
			' second still has room for the 2-tick marker.
			If ticks > DateTime.MaxValue.Ticks Then
				Return New DateTime(9999, 12, 31, 23, 59, 59) + New TimeSpan(2L)
			End If
			Return New DateTime(ticks)
		End Function

		''' <summary>
		''' Creates a Date and Time instant.
		''' Pure Dates and pure times represent a limit case but not an actual time instant.
		''' They are useful to interpret instants but they do not represent a specific date
		''' and time. This method will convert a Pure Date to midnight and a pure time to
		''' zero date.
		''' </summary>
		Public Shared Function CreateDateAndTime(dateTime As DateTime) As DateTime
			' Removing the marker turns a pure value into a plain one, which GetTimeKind reports
			' as DateAndTime. Kind is kept, and any other input is returned as is.
			If IsPureDate(dateTime) Then Return New DateTime(dateTime.Ticks - 1L, dateTime.Kind)
			If IsPureTime(dateTime) Then Return New DateTime(dateTime.Ticks - 2L, dateTime.Kind)
			Return dateTime
		End Function

		''' <summary>
		''' Combines a pure <paramref name="date"/> instant with a pure <paramref name="time"/> instant.
		''' You will get an exception if the two inputs are not pure instants.
		''' </summary>
		''' <param name="date">Pure Date instant.</param>
		''' <param name="time">Pure Time instant.</param>
		''' <returns>Date and Time instant.</returns>
		Public Shared Function CombineDateAndTime([date] As DateTime, time As DateTime) As DateTime
			' Both checks run before any arithmetic, so a non-pure input throws instead of being
			' shifted by the marker subtraction.
			If Not IsPureDate([date]) Then Throw New InvalidOperationException("Date is not pure")
			If Not IsPureTime(time) Then Throw New InvalidOperationException("Time is not pure")

			' The date carries 1 marker tick and the time 2, so subtracting 3 leaves the plain
			' sum. The time's own date ticks are added as well, so the result lands on the
			' intended day only when the time sits on the tick-zero day, as CreatePureTime(hours,
			' minutes, seconds) produces.
			Dim ticks As Long = [date].Ticks + time.Ticks
			ticks -= 3L

			Return New DateTime(ticks)
		End Function

		''' <summary>
		''' Attempts to convert a string to a Date instant.
		''' </summary>
		''' <param name="text">Text to convert.</param>
		''' <param name="date">Date (preferably UTC) instance for the year month and day components.
		''' The time components in this variable will be ignored.</param>
		''' <returns>True if the string could be converted, false otherwise.</returns>
		Public Shared Function StringToDate(text As String, ByRef [date] As DateTime) As Boolean
			If String.IsNullOrWhiteSpace(text) Then Return False

			' The parsers are tried in order: named words, then the comma and parenthesis layout,
			' then culture parsing. The first success wins.
			If ParseGrasshopperDateConstants(text, [date]) Then Return True
			If ParseGrasshopperDateFormat(text, [date]) Then Return True
			If ParseDotNETDateFormat(text, [date]) Then Return True

			Return False
		End Function

		Private Shared Function ParseGrasshopperDateConstants(text As String, ByRef [date] As DateTime) As Boolean
			Try
				' The text is upper-cased with the invariant culture and trimmed, so matching
				' ignores case and surrounding spaces in every locale.
				text = text.ToUpperInvariant().Trim()
				Select Case text
					Case "NOW"
						' CreateDateAndTime strips a marker if the clock happens to sit on one, so
						' NOW is never read back as a pure value.
						[date] = CreateDateAndTime(DateTime.Now)
						Return True
					Case "TODAY"
						' TODAY is the only word that yields a pure date; all the others carry a
						' time of day.
						[date] = CreatePureDate(DateTime.Now.Date)
						Return True
					Case "LUNCH", "LUNCHTIME", "NOON", "MIDDAY"
						[date] = CreateDateAndTime(DateTime.Now.Date + New TimeSpan(12, 0, 0))
						Return True
					Case "MIDNIGHT"
						' Adding 24 hours gives the start of the next day, not the start of today.
						[date] = CreateDateAndTime(DateTime.Now.Date + New TimeSpan(24, 0, 0))
						Return True
					Case "TOMORROW"
						' These keep the current time of day and shift it by whole days.
						[date] = CreateDateAndTime(DateTime.Now + New TimeSpan(1, 0, 0, 0))
						Return True
					Case "YESTERDAY"
						[date] = CreateDateAndTime(DateTime.Now - New TimeSpan(1, 0, 0, 0))
						Return True
					Case "NEXTWEEK", "NEXT WEEK"
						[date] = CreateDateAndTime(DateTime.Now + New TimeSpan(7, 0, 0, 0))
						Return True
					Case "LASTWEEK", "LAST WEEK"
						[date] = CreateDateAndTime(DateTime.Now - New TimeSpan(7, 0, 0, 0))
						Return True
				End Select
			Catch ex As Exception

			End Try
			Return False
		End Function
		Private Shared Function ParseGrasshopperDateFormat(text As String, ByRef destination As DateTime) As Boolean
			Try
				' The Like pattern requires a comma with a character on each side, later a space
				' before a digit, and later a space before four digits. Text without that shape
				' falls through to the next parser.
				If text Like "*?,?* #* ####*" Then
					' The search for "(" starts at index 10, so a parenthesis among the first ten
					' characters is not taken as the start of the time part.
					Dim dateEnd As Integer = text.IndexOf("("c, 10)
					' Without "(", dateEnd is -1 and the whole text is treated as the date. With
					' "(" but no ")", timeEnd is -1, the Substring length goes negative, and the
					' resulting throw ends in False.
					Dim timeEnd As Integer = text.IndexOf(")"c, Math.Max(0, dateEnd))
					Dim dateStr As String = text
					Dim timeStr As String = String.Empty
					If dateEnd > 0 Then
						dateStr = text.Substring(0, dateEnd)
						timeStr = text.Substring(dateEnd + 1, timeEnd - dateEnd - 1)
					End If
					Dim dateStart As Integer = dateStr.IndexOf(","c)
					' Everything up to and including the first comma, such as a leading day name,
					' is dropped before parsing.
					If dateStart > 0 Then dateStr = dateStr.Substring(dateStart + 1)
					If Not TryParseDate(dateStr, destination) Then
						Return False
					End If
					If Not String.IsNullOrWhiteSpace(timeStr) Then
						Dim clockTime As DateTime = New DateTime()
						' If the time part does not parse, the date alone is returned and the call
						' still succeeds.
						If StringToTime(timeStr, clockTime) Then
							' CombineDateAndTime throws unless destination is a pure date and
							' clockTime a pure time. The throw is caught below and the method
							' returns False, but destination already holds the parsed date.
							destination = CombineDateAndTime(destination, clockTime)
						End If
					End If
					Return True
				End If
			Catch ex As Exception
			End Try
			Return False
		End Function
		Private Shared Function ParseFlexibleDateFormat(str As String, ByRef destination As DateTime) As Boolean
			If TryParseDate(str, destination) Then Return True
			Return False
		End Function
		Private Shared Function ParseDotNETDateFormat(str As String, ByRef destination As DateTime) As Boolean
			Try
				Dim style = DateTimeStyles.AllowLeadingWhite Or DateTimeStyles.AllowTrailingWhite Or DateTimeStyles.AllowInnerWhite Or DateTimeStyles.AssumeLocal
				' The first attempt uses the current culture with no whitespace allowance. The
				' later attempts tolerate extra spaces and read text without a zone as local time.
				' The current culture is tried before the fixed cultures, so an ambiguous
				' day/month order follows the user's locale.
				If TryParseDate(str, DateTimeFormatInfo.CurrentInfo, DateTimeStyles.None, destination) Then Return True
				If TryParseDate(str, CultureInfo.CurrentCulture.DateTimeFormat, style, destination) Then Return True
				If TryParseDate(str, CultureInfo.CreateSpecificCulture("en-US"), style, destination) Then Return True
				If TryParseDate(str, CultureInfo.CreateSpecificCulture("en-GB"), style, destination) Then Return True
			Catch ex As Exception
			End Try
			Return False
		End Function

		Private Shared Function TryParseDate(str As String, formatProvider As IFormatProvider, styles As DateTimeStyles, ByRef result As DateTime) As Boolean
			' Falls back to ":" when the provider supplies no DateTimeFormatInfo.
			Dim timeSeparator As String = If(TryCast(formatProvider.GetFormat(GetType(DateTimeFormatInfo)), DateTimeFormatInfo)?.TimeSeparator, ":")
			Dim done As Boolean = DateTime.TryParse(str, formatProvider, styles, result)
			If Not done Then Return False

			' Only the presence of the time separator decides the kind. With it, the value is a
			' full date-time; without it, the value is a pure date and any parsed time of day is
			' dropped.
			If str.Contains(timeSeparator) Then
				result = CreateDateAndTime(result)
			Else
				result = CreatePureDate(result)
			End If

			Return True
		End Function
#End Region

	End Class

End Namespace
