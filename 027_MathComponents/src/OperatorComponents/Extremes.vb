' Finds the lowest and highest value across a variable number of optional generic inputs. Each
' solve gathers the non-null inputs as quick-cast values and agrees on one common type through
' CompareTypes. CompareTypes widens bool to int to num, and turns any mix with text into text. The
' items are then reduced according to that type. The m_textcastwarning flag is shared between
' SolveInstance and CompareTypes so the text warning appears once per solution. The
' variable-parameter members let users add or remove inputs only, keeping at least one, while the
' two outputs stay fixed.
Imports System
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace OperatorComponents
    Public Class Extremes
        Inherits GH_Component
        Implements IGH_VariableParameterComponent

#Region " Component stuff "

        Sub New()
            MyBase.New("Extremes", "Extrz", "Find the extremes in a list of values", "Math", "Util")
        End Sub

        Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Extremes
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{37084B3F-2B66-4f3a-9737-80D0B0B7F0CB}")
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            With pManager
                .Register_GenericParam("A", "A", "Value for comparison")
                .Register_GenericParam("B", "B", "Value for comparison")
                ' Both starting inputs are optional, so unconnected ones are simply skipped
                ' instead of blocking the solve.
                .Param(0).Optional = True
                .Param(1).Optional = True
            End With
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            With pManager
                .Register_GenericParam("Mininum", "V-", "Lowest of all values")
                .Register_GenericParam("Maximum", "V+", "Highest of all values")
            End With
        End Sub

#End Region

#Region " Runtime "

        ''' <summary>
        ''' Set by CompareTypes the first time text is mixed with non-text, so the warning is not
        ''' repeated on every iteration.
        ''' </summary>
        Private m_textcastwarning As Boolean = False
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            ' The flag is cleared only on the first iteration, which limits the warning to once
            ' per solution.
            If (DA.Iteration = 0) Then m_textcastwarning = False

            Dim data As New List(Of IGH_QuickCast)
            Dim Q0 As GH_QuickCastType
            For i As Integer = 0 To Params.Input.Count - 1
                Dim raw As IGH_QuickCast = Nothing
                DA.GetData(Of IGH_QuickCast)(i, raw)
                ' Null or missing inputs are ignored, so they never count as a minimum or maximum.
                If (raw Is Nothing) Then Continue For
                Dim Q As GH_QuickCastType = raw.QC_Type
                Select Case Q
                    Case GH_QuickCastType.bool
                    Case GH_QuickCastType.int
                    Case GH_QuickCastType.num
                    Case GH_QuickCastType.text
                    Case GH_QuickCastType.vec
                    ' Any other type, such as a point, stops this iteration before either output
                    ' is set.
                    Case Else
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Only booleans, integers, numbers and vectors can be handled by this component")
                        Return
                End Select

                ' The first accepted item sets the starting type, and later items may widen it.
                If (data.Count = 0) Then Q0 = Q
                ' Q0 is passed ByRef and can be promoted in place. If the types cannot be
                ' combined, the error is logged and this iteration ends with no outputs.
                If Not (CompareTypes(Q0, Q)) Then Return
                data.Add(raw)
            Next

            If (data.Count = 0) Then
                ' When no usable values exist, both outputs are set to null rather than left
                ' unset.
                DA.SetData(0, Nothing)
                DA.SetData(1, Nothing)
                Return
            End If

            Select Case Q0
                Case GH_QuickCastType.bool
                    ' The minimum starts True and the maximum starts False. For {True, False} any
                    ' False gives a minimum of False and any True gives a maximum of True.
                    Dim a As Boolean = True
                    Dim b As Boolean = False
                    For i As Integer = 0 To data.Count - 1
                        If data(i).QC_Bool Then
                            b = True
                        Else
                            a = False
                        End If
                    Next
                    DA.SetData(0, a)
                    DA.SetData(1, b)

                Case GH_QuickCastType.int
                    ' The starting values are the extreme bounds, and the list is never empty
                    ' here, so the first value always replaces them.
                    Dim a As Integer = Int32.MaxValue
                    Dim b As Integer = Int32.MinValue
                    For i As Integer = 0 To data.Count - 1
                        Dim v As Integer = data(i).QC_Int
                        a = Math.Min(a, v)
                        b = Math.Max(b, v)
                    Next
                    DA.SetData(0, a)
                    DA.SetData(1, b)

                Case GH_QuickCastType.num
                    ' Double.MinValue is the most negative finite double. A NaN input would carry
                    ' through Math.Min and Math.Max into both outputs.
                    Dim a As Double = Double.MaxValue
                    Dim b As Double = Double.MinValue
                    For i As Integer = 0 To data.Count - 1
                        Dim v As Double = data(i).QC_Num
                        a = Math.Min(a, v)
                        b = Math.Max(b, v)
                    Next
                    DA.SetData(0, a)
                    DA.SetData(1, b)

                Case GH_QuickCastType.text
                    ' Seeding from the first item and looping from index 1 means that, when values
                    ' tie, the earliest one is kept.
                    Dim a As String = data(0).QC_Text
                    Dim b As String = data(0).QC_Text
                    For i As Integer = 1 To data.Count - 1
                        Dim v As String = data(i).QC_Text
                        ' The comparison uses Visual Basic string ordering, which depends on the
                        ' project's Option Compare setting.
                        If (v < a) Then a = v
                        If (v > b) Then b = v
                    Next
                    DA.SetData(0, a)
                    DA.SetData(1, b)

                Case GH_QuickCastType.vec
                    Dim a As Vector3d = data(0).QC_Vec
                    Dim b As Vector3d = data(0).QC_Vec
                    For i As Integer = 1 To data.Count - 1
                        Dim v As Vector3d = data(i).QC_Vec
                        ' Vectors are ranked by length only. For example, (3,4,0) with length 5
                        ' against (0,0,6) with length 6 gives min (3,4,0) and max (0,0,6).
                        If (v.Length < a.Length) Then a = v
                        If (v.Length > b.Length) Then b = v
                    Next
                    DA.SetData(0, a)
                    DA.SetData(1, b)

                Case Else
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Unhandled data type")
            End Select
        End Sub

        ''' <summary>
        ''' Promotes t0 so that it can hold both types. For example, int 3 followed by num 2.5 turns
        ''' t0 into num, giving min 2.5 and max 3.0.
        ''' </summary>
        Private Function CompareTypes(ByRef t0 As GH_QuickCastType, ByVal t1 As GH_QuickCastType) As Boolean
            If (t0 = t1) Then Return True


            ' text and non-text
            If (t0 = GH_QuickCastType.text) Or (t1 = GH_QuickCastType.text) Then
                If Not (m_textcastwarning) Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Since you are comparing text and non-text, all data will be treated as text")
                    m_textcastwarning = True
                End If
                ' Once text is involved the whole list is treated as text, so later numeric items
                ' cannot change it back.
                t0 = GH_QuickCastType.text
                Return True
            End If

            ' bool and int
            If (t0 = GH_QuickCastType.int) And (t1 = GH_QuickCastType.bool) Then
                Return True
            ElseIf (t0 = GH_QuickCastType.bool) And (t1 = GH_QuickCastType.int) Then
                t0 = GH_QuickCastType.int
                Return True
            End If

            ' bool and num
            If (t0 = GH_QuickCastType.num) And (t1 = GH_QuickCastType.bool) Then
                Return True
            ElseIf (t0 = GH_QuickCastType.bool) And (t1 = GH_QuickCastType.num) Then
                t0 = GH_QuickCastType.num
                Return True
            End If

            ' int and num
            If (t0 = GH_QuickCastType.num) And (t1 = GH_QuickCastType.int) Then
                Return True
            ElseIf (t0 = GH_QuickCastType.int) And (t1 = GH_QuickCastType.num) Then
                t0 = GH_QuickCastType.num
                Return True
            End If

            ' Reached for pairs with no widening rule, such as a vector with a number or with
            ' text-free booleans.
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Extremes can only be computed for data items of similar type")
            Return False
        End Function

#End Region

#Region " IGH_VariableParameterComponent implementation "

        Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
            ' Outputs are fixed at two, so parameters can only be added on the input side.
            If (side = GH_ParameterSide.Output) Then Return False
            Return True
        End Function
        Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
            If (side = GH_ParameterSide.Output) Then Return False
            ' At least one input must remain.
            If (Params.Input.Count <= 1) Then Return False
            Return True
        End Function
        Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
            Dim p As New Parameters.Param_GenericObject
            Dim p_names As New List(Of String)
            ' Collects the current nicknames so the new input gets one that does not clash with
            ' them.
            For Each p_current As IGH_Param In Params.Input
                p_names.Add(p_current.NickName)
            Next
            p.NickName = GH_ComponentParamServer.InventUniqueNickname("ABCDEFGHIJKLMNOPQRSTUVWXYZ", p_names)
            Return p
        End Function
        Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
            Return True
        End Function
        ''' <summary>
        ''' Reapplies the name, description and optional flag to every input after any change, so
        ''' new inputs behave like the original two.
        ''' </summary>
        Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
            For Each p As IGH_Param In Params.Input
                p.Name = p.NickName
                p.Description = "Value for comparison"
                p.Optional = True
            Next
        End Sub

#End Region

    End Class
End Namespace
