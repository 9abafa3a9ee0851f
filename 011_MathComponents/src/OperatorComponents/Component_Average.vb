' Averages a list of generic Grasshopper values, choosing the arithmetic by the kind of data found
' in the list. SolveInstance first scans every non-null item and clears the flag of each kind that
' item rules out. It then runs the branch of the first flag still set, in the order number,
' complex, point, vector, colour. Each branch sums the non-null items and divides by how many
' there were, so nulls neither count nor shift the mean. Colours are averaged per ARGB channel and
' rebuilt through ColourFromARGB.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Collections.Generic
Imports System.Drawing
Imports MathComponents.ColourComponents.ColourUtil

Namespace OperatorComponents
Public Class Component_Average
    Inherits Grasshopper.Kernel.GH_Component

#Region " Component "
    Public Sub New()
        MyBase.New("Average", "Avr", "Solve the arithmetic average for a set of items", "Math", "Util")
    End Sub

    Protected Overloads Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
        ' List access hands SolveInstance the whole list at once, and the generic parameter lets
        ' numbers, complexes, points, vectors and colours arrive through this one input.
        pManager.Register_GenericParam("Input", "I", "Input values for averaging", GH_ParamAccess.list)
    End Sub

    Protected Overloads Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Arithmetic mean", "AM", "Arithmetic mean (average) of all input values")
    End Sub

    Protected Overloads Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
        Dim Values As New List(Of IGH_QuickCast)

        ' An empty or unreadable list produces no output at all, rather than a zero mean.
        If (Not DA.GetDataList(0, Values)) Then Return
        If (Values.Count = 0) Then Return

        ' Each flag starts true and can only be cleared, so a flag ends true only if no item ruled
        ' its kind out. Numbers mixed with complexes leave only areCpx set and are averaged as
        ' complexes. Points mixed with vectors leave only areVec set and are averaged as vectors.
        Dim areNum, areCpx, arePt, areVec, areCol As Boolean
        areNum = True
        areCpx = True
        arePt = True
        areVec = True
        areCol = True

        ' Identify Values
        For i As Integer = 0 To Values.Count - 1 Step +1
            ' Null items are skipped here and in every averaging loop below.
            If (Values(i) Is Nothing) Then Continue For
            Select Case Values(i).QC_Type
                Case GH_QuickCastType.bool, GH_QuickCastType.int, GH_QuickCastType.num
                    arePt = False
                    areVec = False
                    areCol = False

                Case GH_QuickCastType.complex
                    areNum = False
                    arePt = False
                    areVec = False
                    areCol = False

                Case GH_QuickCastType.pt
                    areNum = False
                    areCpx = False
                    areCol = False

                Case GH_QuickCastType.vec
                    areNum = False
                    areCpx = False
                    arePt = False
                    areCol = False

                Case GH_QuickCastType.col
                    areNum = False
                    areCpx = False
                    arePt = False
                    areVec = False
            End Select

            ' Once all five flags are cleared, no kind can hold the whole list, so the scan stops
            ' with an error and no output; a number followed by a colour does this.
            If (Not (areNum OrElse areCpx OrElse arePt OrElse areVec OrElse areCol)) Then
                Me.AddRuntimeMessage(Kernel.GH_RuntimeMessageLevel.Error, "Averaging requires lists of identical data types")
                Return
            End If
        Next

        ' The branches are tested in this fixed order, so when several flags survive the scan the
        ' earliest one decides how every item is read.
        If (areNum) Then
            'Compute averaging for scalar input
            Dim Sum As Double = 0.0
            Dim Ct As Integer = 0

            For i As Integer = 0 To Values.Count - 1 Step +1
                If (Values(i) Is Nothing) Then Continue For
                Sum += Values(i).QC_Num
                Ct += 1
            Next

            ' Nothing to average?
            If (Ct = 0) Then Exit Sub

            ' Sum / Ct is Double division: for inputs 2, 3 and 7 the sum 12 over 3 items gives 4.
            DA.SetData(0, Sum / Ct)

        ElseIf (areCpx) Then
            ' Compute averaging for complex input
            Dim Sum As Complex = Complex.Zero
            Dim Ct As Integer = 0

            For i As Integer = 0 To Values.Count - 1 Step +1
                If (Values(i) Is Nothing) Then Continue For
                Sum += Values(i).QC_Complex
                Ct += 1
            Next

            If (Ct = 0) Then Exit Sub
            DA.SetData(0, Sum / Ct)

        ElseIf (arePt) Then
            ' Compute averaging for point input
            Dim Sum = Point3d.Origin
            Dim Ct As Integer = 0

            For i As Integer = 0 To Values.Count - 1 Step +1
                If (Values(i) Is Nothing) Then Continue For
                Sum = Sum + Values(i).QC_Pt
                Ct += 1
            Next

            If (Ct = 0) Then Exit Sub
            ' The count is converted to Double for the point division: points (0,0,0) and (4,2,0)
            ' sum to (4,2,0), and dividing by 2 gives (2,1,0).
            DA.SetData(0, Sum / CDbl(Ct))

        ElseIf (areVec) Then
            ' Compute averaging for VECTOR input
            Dim Sum = Vector3d.Zero
            Dim Ct As Integer = 0

            For i As Integer = 0 To Values.Count - 1 Step +1
                If (Values(i) Is Nothing) Then Continue For
                Sum = Sum + Values(i).QC_Vec
                Ct += 1
            Next

            If (Ct = 0) Then Exit Sub
            DA.SetData(0, Sum / CDbl(Ct))

        ElseIf (areCol) Then
            ' Compute ARGB average for colour input
            Dim sumR As Integer = 0
            Dim sumG As Integer = 0
            Dim sumB As Integer = 0
            Dim sumA As Integer = 0

            Dim pCol As Color
            Dim Ct As Integer = 0

            For i As Integer = 0 To Values.Count - 1 Step +1
                If (Values(i) Is Nothing) Then Continue For
                pCol = Values(i).QC_Col
                sumA += pCol.A
                sumR += pCol.R
                sumG += pCol.G
                sumB += pCol.B
                Ct += 1
            Next

            ' Nothing to average?
            If (Ct = 0) Then Exit Sub

            ' CInt rounds each channel mean to the nearest whole number, with ties going to the
            ' even one, so alphas 255 and 0 give 127.5 and then 128.
            DA.SetData(0, ColourFromARGB(CInt(sumA / CDbl(Ct)), _
                CInt(sumR / CDbl(Ct)), CInt(sumG / CDbl(Ct)), CInt(sumB / CDbl(Ct))))

        End If
    End Sub

    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
        Get
            Return GH_Exposure.tertiary
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            ' Grasshopper matches saved components by this fixed GUID, so keeping it unchanged
            ' lets existing definitions find this component again.
            Return New Guid("{7986486C-621A-48fb-8F27-A28A22C91CC9}")
        End Get
    End Property

#End Region

#Region " Values "
    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Default_24x24_Average
        End Get
    End Property

#End Region
End Class
End Namespace
