' Removes the lowest and highest values from a list and outputs the sorted remainder, with t
' setting the fraction cut, split evenly between the two ends. SolveInstance first scans the items
' to choose between an integer path and a floating-point path. During that scan it parses text
' items as expressions and replaces them in Values with the parsed number, so the later passes
' read converted values. The chosen path copies the non-null items into a typed list, sorts it and
' keeps the middle range.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Rhino.Geometry
Imports System.Collections.Generic
Imports System.Drawing

Namespace OperatorComponents
Public Class Component_Truncate
    Inherits Grasshopper.Kernel.GH_Component

#Region " Component "
    Public Sub New()
        MyBase.New("Truncate", "Trunc", "Perform truncation of numerical extremes", "Math", "Util")
    End Sub

    Protected Overloads Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Input", "I", "Input values for truncation", GH_ParamAccess.list)
        pManager.Register_DoubleParam("Truncation factor", "t", "Truncation factor. Must be between 0.0 (no trucation) and 1.0 (full truncation)", 0.0)
    End Sub

    Protected Overloads Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Result", "T", "Truncated set")
    End Sub

    Protected Overloads Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
        Dim Values As New List(Of IGH_QuickCast)
        Dim TruncF As Double = Double.NaN

        ' Get data
        If (Not DA.GetDataList(0, Values)) Then Return
        If (Not DA.GetData(1, TruncF)) Then Return

        ' Check Data
        If (Values.Count = 0) Then Return
        If (Not Rhino.RhinoMath.IsValidDouble(TruncF)) Then Return
        ' A negative factor is clamped to 0, which makes splitL 0, so the whole sorted list is
        ' output.
        If (TruncF <= 0) Then TruncF = 0
        ' A factor of 1 or more would remove everything, so the method returns with no output
        ' instead.
        If (TruncF >= 1) Then Return

        ' aryInts stays true only while every item is a boolean, an integer or text that parses to
        ' an integer; any floating-point value sends the list to the Double path.
        Dim aryInts As Boolean = True
        Dim aryNums As Boolean = True

        ' Identify Values
        For i As Integer = 0 To Values.Count - 1 Step +1
            If (Values(i) Is Nothing) Then Continue For
            ' Label for re-examining the same item after a text item has been replaced by its
            ' parsed number.
            IdentifyI:
            Select Case Values(i).QC_Type
                Case GH_QuickCastType.bool, GH_QuickCastType.int : GoTo NextI
                Case GH_QuickCastType.num : aryInts = False
                Case GH_QuickCastType.text
                    ' An integer result becomes a GH_Integer and a double result becomes a
                    ' GH_Number; any other result type is treated as an unsupported item.
                    Dim pExp As GH_Variant = GH_Convert.ParseExpression(Values(i).QC_Text, True)
                    Select Case pExp.Type
                        Case GH_VariantType.int : Values(i) = New GH_Integer(pExp._Int)
                        Case GH_VariantType.[double] : Values(i) = New GH_Number(pExp._Double)
                        Case Else : GoTo FailType
                    End Select
                    ' Jumping back re-runs the Select on the replaced item, which now falls into
                    ' the integer case or the number case.
                    GoTo IdentifyI
                Case Else : GoTo FailType
            End Select

            GoTo NextI

            ' Unsupported types clear both flags, which triggers the error check just below.
            FailType:
            aryInts = False
            aryNums = False

            NextI:
            ' With both flags cleared the list cannot be read as numbers, so the method stops with
            ' an error and no output.
            If (Not (aryInts OrElse aryNums)) Then
                Me.AddRuntimeMessage(Kernel.GH_RuntimeMessageLevel.Error, "Truncation requires lists of pure, non-complex numbers")
                Return
            End If
        Next

        If (aryInts) Then
            'TRUNCATION OF INTEGER LIST

            ' Forge working list
            Dim Ints As New List(Of Integer)(Values.Count)
            For i As Integer = 0 To Values.Count - 1 Step +1
                If (Values(i) Is Nothing) Then Continue For
                Ints.Add(Values(i).QC_Int)
            Next

            ' Truncation
            Dim splitL As Integer = CInt(TruncF * 0.5 * Ints.Count)
            Dim splitR As Integer = Ints.Count - splitL

            ' Sorting first puts the extremes at both ends, so the kept range is the middle of the
            ' data.
            Ints.Sort()

            ' The range is narrower than the list only when splitL is above 0; with splitL = 0 the
            ' sorted list is output whole.
            If ((splitR - splitL) < Ints.Count) Then
                ' Equal split points leave nothing to keep. For example, 2 items with t = 0.9 give
                ' 0.9, which rounds to splitL = 1, so splitR is also 1.
                If (splitL = splitR) Then
                    Ints.Clear()
                Else
                    Ints = Ints.GetRange(splitL, splitR - splitL)
                End If
            End If

            DA.SetDataList(0, Ints)

        ElseIf (aryNums) Then
            'TRUNCATION OF DOUBLE LIST

            ' Forge working list
            Dim Nums As New List(Of Double)(Values.Count)
            For i As Integer = 0 To Values.Count - 1 Step +1
                If (Values(i) Is Nothing) Then Continue For
                Nums.Add(Values(i).QC_Num)
            Next

            ' Truncation
            Dim splitL As Integer = CInt(TruncF * 0.5 * Nums.Count)
            Dim splitR As Integer = Nums.Count - splitL

            Nums.Sort()

            If ((splitR - splitL) < Nums.Count) Then
                If (splitL = splitR) Then
                    Nums.Clear()
                Else
                    Nums = Nums.GetRange(splitL, splitR - splitL)
                End If
            End If

            DA.SetDataList(0, Nums)

        End If
    End Sub


    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
        Get
            Return GH_Exposure.tertiary
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{BD96F893-D57B-4f04-90D0-DCA0D72FF2F9}")
        End Get
    End Property

#End Region

#Region " Values "
    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Default_24x24_BoxPlot
        End Get
    End Property

#End Region
End Class
End Namespace
