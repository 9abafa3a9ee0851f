' Builds one output list by taking, for each position i in the integer pattern, the item at that
' same position i from the input stream the pattern value names. SolveInstance reads the pattern
' from input 0 and every later input as a stream, so pattern value k addresses input k+1, which
' the renaming helpers label "Stream k". The variable-parameter members let extra stream inputs
' follow the two fixed ones, and they renumber all streams whenever the inputs change. Whenever
' output is set, its length equals the pattern length, with nulls where a pick cannot be made.
Imports System
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Imports Grasshopper.GUI.Base
Imports System.Drawing.Drawing2D
Imports Grasshopper
Imports Grasshopper.GUI


Namespace ArrayComponents


    Public Class Component_PickNChoose
        Inherits GH_Component
        Implements IGH_VarParamComponent

#Region " Constructor & Destructor "

        Public Sub New()
            MyBase.New("Pick'n'Choose", "P'n'C", _
                        "Pick and choose from a set of input lists.", _
                        "Sets", "List")
        End Sub

#End Region


#Region " GH_Component Methods "

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)

            'Setup basic streams.
            pManager.Register_IntegerParam("Pattern", "P", "Pick pattern of input indices", GH_ParamAccess.list)
            ' Inputs 1 and 2 are the two stream slots that always exist. IsVariableParam reports
            ' them and the pattern as not variable, so only inputs from index 3 on are managed.
            pManager.Register_GenericParam("Stream 0", "0", "Input stream 0", GH_ParamAccess.list)
            pManager.Register_GenericParam("Stream 1", "1", "Input stream 1", GH_ParamAccess.list)

            ' Nicknames stay fixed because they carry the stream number that pattern values refer
            ' to. FixParameterFields applies the same rule to added streams.
            Me.Params.Input(1).MutableNickName = False
            Me.Params.Input(2).MutableNickName = False

            ' Input streams are optional.
            Me.Params.Input(1).Optional = True
            Me.Params.Input(2).Optional = True

            ' The default pattern {0, 1} takes position 0 from stream 0 and position 1 from stream
            ' 1, giving a two-item result.
            With DirectCast(Params.Input(0), Param_Integer)
                .AddPersistentData(0)
                .AddPersistentData(1)
            End With

        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

            pManager.Register_GenericParam("Result", "R", "Picked result")

        End Sub
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                Return Me.Description + " " + _
                "The pattern is specified as a list of index values (integers) that define the " + _
                "order in which input data is collected. For example, imagine three input " + _
                "streams: <BR><BR> " + Environment.NewLine + _
                "<code>" + Environment.NewLine + _
                "(0) = {A;B;C;D;E;F} <BR>" + Environment.NewLine + _
                "(1) = {K;L;M;N;O;P} <BR>" + Environment.NewLine + _
                "(2) = {U;V;W;X;Y;Z} </code><BR><BR>" + Environment.NewLine + _
                "When we pick from these three streams using this pattern {0, 1, 0, 1, 2, 2} we'll " + _
                "get the following output stream:<BR><BR>" + Environment.NewLine + _
                "<code> {A;L;C;N;Y;Z} </code>"
            End Get
        End Property

#End Region

#Region " Document I/O "

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            'Declare placeholder variables.
            Dim pattern As New List(Of Integer)

            'Attempt to fetch the pattern.
            If Not (DA.GetDataList(Of Integer)(0, pattern)) Then Return

            'Check the list is not empty.
            If pattern.Count = 0 Then Return

            'Collect input streams.
            Dim streams As New List(Of List(Of IGH_Goo))


            ' Input i becomes streams(i - 1), which is why pattern values start at 0. The fetch
            ' result is ignored, so every input still gets a slot and streams(k) stays aligned
            ' with pattern value k.
            For i As Integer = 1 To Params.Input.Count - 1
                Dim stream As New List(Of IGH_Goo)
                DA.GetDataList(i, stream)
                streams.Add(stream)
            Next

            'Create output data.
            Dim output As New List(Of IGH_Goo)

            ' The item index and the pattern position are the same i, so each stream is read only
            ' at the positions where it is chosen. For example, pattern {0,1,0} with streams
            ' {A;B;C} and {K;L;M} gives {A;L;C}, and B and K are never used.
            For i As Integer = 0 To pattern.Count - 1
                Dim index As Integer = pattern(i)
                ' An out-of-range index yields a null, so later items still line up with
                ' their pattern positions.
                If index < 0 OrElse index >= streams.Count Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Pattern index is out of range")
                    output.Add(Nothing)
                Else
                    Dim selection As List(Of IGH_Goo) = streams(index)
                    ' A stream only fails at positions beyond its own end. For example, a 3-item
                    ' stream picked at position 4 yields null while its earlier picks still
                    ' succeed.
                    If i >= selection.Count Then
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input stream too short for pattern")
                        output.Add(Nothing)
                    Else
                        output.Add(selection(i))
                    End If
                End If
            Next

            'Set data.
            DA.SetDataList(0, output)

        End Sub

#End Region

#Region " Component Guid, Exposure and Icon "

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_PickNChoose
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' This fixed GUID identifies the component type in saved documents, so changing it
                ' stops existing files from resolving to this component.
                Return New Guid("{4356EF8F-0CA1-4632-9C39-9E6DCD2B9496}")
            End Get
        End Property

#End Region

#Region " IGH_VarParamComponent Members "

        Public ReadOnly Property IsInputVariable() As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsInputVariable
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property IsOutputVariable() As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsOutputVariable
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Only inputs past index 2 count as variable, so the pattern and the first two streams
        ''' stay in place. Outputs never vary.
        ''' </summary>
        Public Function IsVariableParam(ByVal e As GH_VarParamEventArgs) As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsVariableParam
            If e.Side = GH_VarParamSide.Output Then Return False
            If e.Index <= 2 Then Return False

            Return True
        End Function

        ''' <summary>
        ''' The stream number is one less than the input index because input 0 holds the pattern.
        ''' For example, input 3 becomes "Stream 2" with nickname "2".
        ''' </summary>
        Private Sub FixParameterFields(ByVal param As IGH_Param, ByVal index As Integer)
            param.NickName = String.Format("{0}", index - 1)
            param.Name = String.Format("Stream {0}", index - 1)
            param.Description = String.Format("Input stream {0}", index - 1)
            param.Access = GH_ParamAccess.list
            param.MutableNickName = False

            ' Streams are optional.
            param.Optional = True
        End Sub

        ''' <summary>
        ''' Each new stream is a generic object parameter whose name comes from its insertion index.
        ''' </summary>
        Public Function ConstructVariable(ByVal e As GH_VarParamEventArgs) As IGH_Param Implements Grasshopper.Kernel.IGH_VarParamComponent.ConstructVariable
            Dim param As New Parameters.Param_GenericObject

            FixParameterFields(param, e.Index)

            Return param
        End Function
        Public Sub ManagerConstructed(ByVal side As GH_VarParamSide, ByVal manager As Grasshopper.GUI.GH_VariableParameterManager) Implements Grasshopper.Kernel.IGH_VarParamComponent.ManagerConstructed
        End Sub
        ''' <summary>
        ''' Renumbers every stream input after the inputs change, so names stay contiguous and match
        ''' the pattern values that address them. Input 0 is left alone.
        ''' </summary>
        Public Sub ParametersModified(ByVal side As GH_VarParamSide) Implements Grasshopper.Kernel.IGH_VarParamComponent.ParametersModified
            If side = GH_VarParamSide.Input Then
                For i = 1 To Params.Input.Count - 1
                    FixParameterFields(Params.Input(i), i)
                Next
            End If
        End Sub

#End Region

    End Class

End Namespace
