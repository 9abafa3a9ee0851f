' Interleaves several input lists into one by walking an integer pattern repeatedly, with each
' pattern value naming the stream whose next unread item is appended. SolveInstance keeps one read
' cursor per stream, and each pass over the whole pattern advances the cursors of the streams it
' names. Passes continue until a pass reads no real item. The NullGaps flag, toggled from the
' context menu and saved with the document, decides whether exhausted or invalid picks leave null
' placeholders. The variable-parameter members allow extra stream inputs after the first two and
' renumber them whenever the inputs change.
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


    Public Class Component_Weave
        Inherits GH_Component
        Implements IGH_VarParamComponent

#Region " Class Members "

        ''' <summary>
        ''' Backs NullGaps. When False, depleted streams and bad pattern indices are skipped rather
        ''' than filled with nulls. Read resets it to False before loading.
        ''' </summary>
        Protected m_null_gaps As Boolean = False

#End Region

#Region " Constructor & Destructor "

        Public Sub New()
            MyBase.New("Weave", "Weave", _
                        "Weave a set of input streams using a custom pattern.", _
                        "Sets", "List")
        End Sub

#End Region


#Region " GH_Component Methods "

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)

            ' Pattern values index streams from 0, where stream k is input k+1.
            pManager.Register_IntegerParam("Pattern", "P", "Weave pattern of input indices", GH_ParamAccess.list)
            pManager.Register_GenericParam("Stream 0", "0", "Input stream 0", GH_ParamAccess.list)
            pManager.Register_GenericParam("Stream 1", "1", "Input stream 1", GH_ParamAccess.list)

            ' Nicknames stay fixed because they show the stream number used in the pattern.
            Me.Params.Input(1).MutableNickName = False
            Me.Params.Input(2).MutableNickName = False

            ' The default pattern {0, 1} alternates the first two streams. For example, {A;B} and
            ' {a;b;c} weave to {A;a;B;b;c}, or to {A;a;B;b;*;c} with nulls inserted.
            With DirectCast(Params.Input(0), Param_Integer)
                .AddPersistentData(0)
                .AddPersistentData(1)
            End With

        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

            pManager.Register_GenericParam("Weave", "W", "Weave result")

        End Sub

        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                Return Me.Description + " " + _
                    "The pattern is specified as a list of index values (integers) that define the " + _
                    "order in which input data is collected. For example, imagine three input " + _
                    "streams: <BR><BR> " + Environment.NewLine + _
                    "<code>" + Environment.NewLine + _
                    "(0) = {A;B;C;D;E;F} <BR>" + Environment.NewLine + _
                    "(1) = {a;b;c;d;e;f} <BR>" + Environment.NewLine + _
                    "(2) = {X;Y;Z} </code><BR><BR>" + Environment.NewLine + _
                    "When we weave these three streams using this pattern {0, 1, 0, 1, 2} we'll get " + _
                    "the following output stream:<BR><BR>" + Environment.NewLine + _
                    "<code> {A;a;B;b;X;C;c;D;d;Y;E;e;F;f;Z} </code> <BR><BR> " + Environment.NewLine + _
                    "The indices {0} and {1} occur twice as often in the pattern as {2} and the length of " + _
                    "the first two streams is also twice the length of the third. This means the pattern " + _
                    "can be repeated a whole number of times without there being any gaps. <BR><BR> " + Environment.NewLine + _
                    "When the pattern and the streams do not match perfectly, this component can either " + _
                    "insert nulls into the output streams or it can ignore streams which have already " + _
                    "been depleted. For example: <BR><BR>" + Environment.NewLine + _
                    "<code>" + Environment.NewLine + _
                    "(0) = {A;B;C} <BR>" + Environment.NewLine + _
                    "(1) = {a;b;c;d;e;f} <BR>" + Environment.NewLine + _
                    "(2) = {X;Y;Z} </code><BR><BR>" + Environment.NewLine + _
                    "When we weave these three streams using the same pattern as last time, we'll " + _
                    "get the following output if [Insert nulls] is enabled: <BR><BR>" + Environment.NewLine + _
                    "<code> {A;a;B;b;X;C;c;*;d;Y;*;e;*;f;Z} </code> <BR><BR> " + Environment.NewLine + _
                    "and when [Insert nulls] is disabled: <BR><BR>" + Environment.NewLine + _
                    "<code> {A;a;B;b;X;C;c;d;Y;e;f;Z} </code> <BR><BR>" + Environment.NewLine + _
                    "You can add any number of input streams via the [Input Manager] in the menu."
            End Get
        End Property

#End Region

#Region " Properties "

        Public Property NullGaps() As Boolean
            Get
                Return m_null_gaps
            End Get
            Set(ByVal value As Boolean)
                m_null_gaps = value
            End Set
        End Property

#End Region

#Region " Document I/O "

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            ' Collect pattern input data.
            Dim weaves As New List(Of GH_Integer)
            ' Items are fetched as GH_Integer rather than Integer so that null pattern entries can
            ' be detected in the loop below.
            If Not DA.GetDataList(0, weaves) Then
                Return
            End If

            If weaves.Count = 0 Then
                Return
            End If

            ' Collect input streams.
            Dim streams As New List(Of List(Of IGH_Goo))
            ' Cursors start at -1 because each pick increments before reading, which makes the
            ' first item read index 0.
            Dim stream_index As New List(Of Integer)

            ' streams(k) and stream_index(k) both belong to input k+1. The fetch result is ignored
            ' so every input still gets a slot and the indices stay aligned.
            For i As Integer = 1 To Params.Input.Count - 1
                Dim stream As New List(Of IGH_Goo)
                DA.GetDataList(i, stream)
                streams.Add(stream)
                stream_index.Add(-1)
            Next

            ' Create output data.
            Dim output As New List(Of IGH_Goo)

            ' Each iteration is one full pass over the pattern. Every valid entry advances a
            ' cursor, so the streams eventually run out and a pass finds nothing to read. A
            ' pattern with no valid index ends the loop on the first pass.
            While (True)

                ' Each pass is buffered so that the final pass, which holds only nulls or nothing,
                ' can be discarded instead of appended; trailing nulls from that pass never reach
                ' the output.
                Dim temp_output As New List(Of IGH_Goo)
                Dim all_finished As Boolean = True
                Dim item_index As Integer

                For i As Integer = 0 To weaves.Count - 1

                    ' Make sure we've been provided with a valid pattern index.
                    If weaves(i) Is Nothing Then
                        ' A null entry is replaced in the pattern list itself, so it reads from
                        ' stream 0 on this pass and on every later pass.
                        weaves(i) = New GH_Integer(0)
                    End If

                    Dim weave_index As Integer = weaves(i).Value

                    ' An out-of-range index raises an error on every pass and reads nothing. It
                    ' leaves all_finished unchanged, so it cannot keep the loop running.
                    If weave_index < 0 OrElse weave_index >= streams.Count Then
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Weave index {0} out of bounds {{0 <= i < {1}}}", weave_index, streams.Count))
                        If NullGaps Then
                            temp_output.Add(Nothing)
                        End If
                        Continue For
                    End If

                    ' Bump the currently selected input-stream-index.
                    stream_index(weave_index) += 1
                    ' A stream named twice in the pattern is advanced twice per pass, so it is
                    ' consumed twice as fast. Once a cursor passes the end it keeps growing on
                    ' later passes, and the test below still treats the stream as consumed.
                    item_index = stream_index(weave_index)

                    If item_index >= streams(weave_index).Count Then
                        ' This stream has been consumed.
                        If NullGaps Then
                            temp_output.Add(Nothing)
                        End If
                    Else
                        ' Get the next item for the current stream.
                        temp_output.Add(streams(weave_index)(item_index))
                        ' One real item is enough to keep weaving. For example, with pattern
                        ' {0,1,0,1,2} and streams {A;B;C}, {a..f} and {X;Y;Z}, the passes give
                        ' {A;a;B;b;X}, {C;c;*;d;Y} and {*;e;*;f;Z}, followed by an all-exhausted
                        ' pass that is dropped. With nulls off, the * entries are simply absent.
                        all_finished = False
                    End If
                Next

                If all_finished Then Exit While
                output.AddRange(temp_output)
            End While

            ' Save output and finish.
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
                Return My.Resources.Default_24x24_Weave
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' This fixed GUID identifies the component type in saved documents, so it must not
                ' change.
                Return New Guid("{160C1DF2-E2E8-48e5-B538-F2D6981007E3}")
            End Get
        End Property

#End Region

#Region " Component Menu "

        ''' <summary>
        ''' Adds an "Insert nulls" toggle after the base menu items, and its check mark mirrors the
        ''' current NullGaps value.
        ''' </summary>
        Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As ToolStripDropDown)
            MyBase.AppendAdditionalComponentMenuItems(menu)

            'Append our item.
            GH_DocumentObject.Menu_AppendGenericMenuItem(menu, "Insert nulls", AddressOf Menu_NullGapsClicked, Nothing, Nothing, True, NullGaps)
        End Sub

        Private Sub Menu_NullGapsClicked(ByVal sender As Object, ByVal e As EventArgs)
            NullGaps = Not NullGaps
            ' Toggling the flag changes the result, so the solution is expired and recomputed at
            ' once.
            ExpireSolution(True)
        End Sub

#End Region

#Region " Component Serialization "

        ''' <summary>
        ''' The flag is stored under the "NullGaps" key before the base data, and Read looks for the
        ''' same key.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

            ' Write our null gap flag out.
            writer.SetBoolean("NullGaps", NullGaps)

            Return MyBase.Write(writer)
        End Function

        ''' <summary>
        ''' NullGaps is reset first, so documents saved without the key load with nulls disabled
        ''' instead of keeping the previous value.
        ''' </summary>
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean

            ' Set null gaps to default value
            NullGaps = False

            ' Read our null gap flag in.
            If reader.ItemExists("NullGaps") Then
                NullGaps = reader.GetBoolean("NullGaps")
            End If

            Return MyBase.Read(reader)
        End Function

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
        ''' Only stream inputs past index 2 are variable, so the pattern and streams 0 and 1 always
        ''' remain. Outputs never vary.
        ''' </summary>
        Public Function IsVariableParam(ByVal e As GH_VarParamEventArgs) As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsVariableParam
            If e.Side = GH_VarParamSide.Output Then Return False
            If e.Index <= 2 Then Return False

            Return True
        End Function

        ''' <summary>
        ''' The stream number is the input index minus one because input 0 holds the pattern.
        ''' </summary>
        Private Sub FixParameterFields(ByVal param As IGH_Param, ByVal index As Integer)
            param.NickName = String.Format("{0}", index - 1)
            param.Name = String.Format("Stream {0}", index - 1)
            param.Description = String.Format("Input stream {0}", index - 1)
            param.Access = GH_ParamAccess.list
            param.MutableNickName = False
        End Sub

        Public Function ConstructVariable(ByVal e As GH_VarParamEventArgs) As IGH_Param Implements Grasshopper.Kernel.IGH_VarParamComponent.ConstructVariable
            Dim param As New Parameters.Param_GenericObject

            FixParameterFields(param, e.Index)

            Return param
        End Function
        Public Sub ManagerConstructed(ByVal side As GH_VarParamSide, ByVal manager As Grasshopper.GUI.GH_VariableParameterManager) Implements Grasshopper.Kernel.IGH_VarParamComponent.ManagerConstructed
        End Sub
        ''' <summary>
        ''' Renumbers every stream after inputs are added or removed, so names stay contiguous and
        ''' match the pattern values that address them.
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
