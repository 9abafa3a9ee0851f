' Defines the Boolean parameter, which holds GH_Boolean values that can be set from the context
' menu, typed in at the Rhino command line, or inverted as data passes through. The m_invert flag
' is the one piece of state several members share. The Invert menu item toggles it, StateTags
' shows it, OnVolatileDataCollected applies it to freshly collected data, RemoveEffects clears it,
' and Write/Read persist it. A click on a single-value menu entry replaces all persistent data
' with one value and then expires the solution, so the change reaches downstream objects.
Imports Grasshopper

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas

Imports GH_IO.Serialization


Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Represents a Boolean value holding parameter.
    ''' </summary>
    Public Class Param_Boolean
        Inherits GH_PersistentParam(Of GH_Boolean)

        Public Sub New()
            ' Name, nickname, description, category and subcategory are passed to the base as one
            ' GH_InstanceDescription.
            MyBase.New(New GH_InstanceDescription("Boolean", "Bool", "Contains a collection of boolean values", "Params", "Primitive"))
        End Sub

        ''' <summary>
        ''' Supplies a fresh empty GH_Boolean whenever the base class needs a blank instance of the
        ''' held type.
        ''' </summary>
        Protected Overrides Function InstantiateT() As Types.GH_Boolean
            Return New GH_Boolean()
        End Function

        ''' <summary>
        ''' Only a boxed System.Boolean is wrapped directly. Any other object yields Nothing, which
        ''' signals that this method offers no direct conversion for it.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As Types.GH_Boolean
            If TypeOf data Is Boolean Then
                Return New GH_Boolean(CType(data, Boolean))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Single-value command-line input is not offered, so this prompt always reports cancel
        ''' without touching value.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Boolean) As Grasshopper.Kernel.GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Builds a list by repeatedly offering True/False options until the user presses Enter.
        ''' For example, picking True, then False, then pressing Enter leaves iNum at 3 and returns
        ''' success with two values. Pressing Enter at the very first prompt returns cancel with an
        ''' empty list. Escape, or any other result, returns cancel even if values were already
        ''' picked.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef value As System.Collections.Generic.List(Of Types.GH_Boolean)) As Grasshopper.Kernel.GH_GetterResult
            value = New List(Of GH_Boolean)
            Dim iNum As Integer = 0
            While (True)
                ' A new GetOption is created on each pass, so options and prompt text do not pile
                ' up from earlier rounds.
                Dim go As New Rhino.Input.Custom.GetOption()
                ' Accepting "nothing" lets a bare Enter come back as GetResult.Nothing, which ends
                ' the loop below.
                go.AcceptNothing(True)
                ' iNum counts prompts shown, not values collected. It chooses the prompt wording
                ' and tells a first-prompt Enter (cancel) apart from a later one (accept).
                iNum = iNum + 1
                If iNum = 1 Then
                    go.SetCommandPrompt("Specify first Boolean value.")
                ElseIf iNum = 2 Then
                    go.SetCommandPrompt("Specify second Boolean value or press Enter to accept.")
                ElseIf iNum = 3 Then
                    go.SetCommandPrompt("Specify third Boolean value or press Enter to accept.")
                ElseIf iNum = 4 Then
                    go.SetCommandPrompt("Specify fourth Bo.... ah you get the point by now.")
                Else
                    ' From the fifth prompt on, the count is formatted into the text, e.g.
                    ' "Specify Boolean value #5 or press Enter to accept."
                    go.SetCommandPrompt(String.Format("Specify Boolean value #{0} or press Enter to accept.", iNum))
                End If

                go.AddOption("True")
                go.AddOption("False")
                Dim res As Rhino.Input.GetResult = go.Get()

                If res = Rhino.Input.GetResult.[Option] Then
                    ' The picked option is matched by its English name. A name other than "True"
                    ' or "False" adds nothing, but the loop continues.
                    Dim sName As String = go.[Option]().EnglishName
                    If sName = "True" Then
                        value.Add(New GH_Boolean(True))
                    ElseIf sName = "False" Then
                        value.Add(New GH_Boolean(False))
                    End If
                ElseIf res = Rhino.Input.GetResult.[Nothing] Then
                    ' Enter on the first prompt means nothing was chosen, so it counts as cancel.
                    ' Enter later accepts whatever has been collected so far.
                    If iNum = 1 Then
                        Return GH_GetterResult.cancel
                    Else
                        Return GH_GetterResult.success
                    End If
                Else
                    Return GH_GetterResult.cancel
                End If
            End While
        End Function

#Region "Custom GUI"
        ''' <summary>
        ''' When True, every non-null value collected into this parameter's volatile data is negated
        ''' (see OnVolatileDataCollected). It defaults to False and is reset by RemoveEffects.
        ''' </summary>
        Private m_invert As Boolean = False

        Public Property Invert() As Boolean
            Get
                Return m_invert
            End Get
            Set(ByVal value As Boolean)
                m_invert = value
            End Set
        End Property

        ''' <summary>
        ''' Extends the base tag list with an invert tag only while inversion is on, so the
        ''' parameter's display reflects the flag.
        ''' </summary>
        Public Overrides ReadOnly Property StateTags() As Kernel.GH_StateTagList
            Get
                Dim list As GH_StateTagList = MyBase.StateTags
                If m_invert Then
                    list.Add(New GH_StateTag_Invert())
                End If
                Return list
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Boolean_24x24
            End Get
        End Property

        ''' <summary>
        ''' Builds the HTML help page from a title, a description and two remarks, rendered through
        ''' GH_HtmlFormatter.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New GH_HtmlFormatter(Me)
            html.Title = "Boolean parameter"
            html.Description = "Represents a collection of Boolean (True/False) values. Boolean parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            html.ContactURI = "support@params.example"

            html.AddRemark("Boolean values that pass through this parameter can be inverted on the fly by checking the 'Invert' option in the parameter menu.", _
                           GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("Boolean parameters accept data in multiple formats. When confronted with numeric data " & _
                           "(both integer types and floating point types) values equal to zero are converted to False, " & _
                           "non-zero values become True. Any other data-type is converted to a textual representation " & _
                           "and subsequently fed through the system standard Boolean Parser routine. <BR> " & Environment.NewLine & _
                           "If confronted with uncastable data, the parameter will contain an error message for each failed conversion", _
                           GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function

        ''' <summary>
        ''' The Invert toggle is added only for parameters that are not outputs. It is shown checked
        ''' when Invert is already on and is moved to sit among the Simplify/Graft/Flatten/Reverse
        ''' items.
        ''' </summary>
        Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
            MyBase.AppendAdditionalMenuItems(menu)
            If Me.Kind = Kernel.GH_ParamKind.output Then Return
            Dim subItem As ToolStripMenuItem = Menu_AppendItem(menu, "Invert", AddressOf Menu_InvertClick, My.Resources.Res_ContextMenu.Modifier_Invert_16x16, True, Me.Invert)
            Menu_MoveItem(subItem, "Simplify", "Graft", "Flatten", "Reverse")
        End Sub

        ''' <summary>
        ''' The undo event is recorded before the flag flips, so undo restores the earlier state.
        ''' Expiring the solution re-collects data, so OnVolatileDataCollected applies the new
        ''' setting.
        ''' </summary>
        Protected Sub Menu_InvertClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
            RecordUndoEvent("Invert")
            Me.Invert = Not Me.Invert
            ' For an output parameter, the owning component is expired as well, so it recomputes
            ' rather than only this parameter.
            If Me.Kind = Kernel.GH_ParamKind.output Then Me.ExpireOwner()
            Me.ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Offers False/True choices. A checkmark appears only when exactly one persistent value
        ''' exists, and it marks that value. With zero or several values, neither entry is checked.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
            Dim item As ToolStripMenuItem = New ToolStripMenuItem(String.Format("Set {0}", TypeName))
            If (PersistentDataCount() = 1) Then
                Menu_AppendItem(item.DropDown, "False", AddressOf Me.Menu_SingleBooleanValueMouseClick, True, Not PersistentData.DataItem(0).Value)
                Menu_AppendItem(item.DropDown, "True", AddressOf Me.Menu_SingleBooleanValueMouseClick, True, PersistentData.DataItem(0).Value)
            Else
                Menu_AppendItem(item.DropDown, "False", AddressOf Me.Menu_SingleBooleanValueMouseClick, True, False)
                Menu_AppendItem(item.DropDown, "True", AddressOf Me.Menu_SingleBooleanValueMouseClick, True, False)
            End If
            Return item
        End Function

        ''' <summary>
        ''' The clicked entry is identified by its text. Either choice clears all persistent data
        ''' and stores exactly one value. The undo record is taken first, while the old data is
        ''' still present.
        ''' </summary>
        Protected Sub Menu_SingleBooleanValueMouseClick(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
            RecordPersistentDataEvent("Set Boolean")
            Select Case item.Text
                Case "False"
                    Me.PersistentData.Clear()
                    Me.PersistentData.Append(New GH_Boolean(False))
                    Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
                Case "True"
                    Me.PersistentData.Clear()
                    Me.PersistentData.Append(New GH_Boolean(True))
                    Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
            End Select
            ' Runs for any clicked item, even one whose text matched neither case, so the solution
            ' is always recomputed after a click.
            Me.ExpireSolution(True)
        End Sub

        Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
            Return Me.Menu_CreateMultilineTextEditItem()
        End Function

        ''' <summary>
        ''' Runs after volatile data has been collected. When inverting, each item in every branch
        ''' is replaced with a new, negated GH_Boolean in its list slot. Null entries are skipped
        ''' and stay null, so gaps in the data are kept.
        ''' </summary>
        Protected Overrides Sub OnVolatileDataCollected()
            If Invert Then
                For Each branch As List(Of GH_Boolean) In m_data.Branches
                    For i As Integer = 0 To branch.Count - 1
                        If branch(i) Is Nothing Then Continue For
                        branch(i) = New GH_Boolean(Not branch(i).Value)
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' The base effects are removed first, then inversion is switched off, so a parameter
        ''' returned to its plain state no longer negates values.
        ''' </summary>
        Public Overrides Sub RemoveEffects()
            MyBase.RemoveEffects()
            m_invert = False
        End Sub
#End Region

        ''' <summary>
        ''' A fixed GUID, returned identically on every call, that identifies this parameter type.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{CB95DB89-6165-43b6-9C41-5702BC5BF137}")
            End Get
        End Property

        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
            Dim rc As Boolean = MyBase.Write(writer)
            ' The invert flag is written only when True. Read treats a missing key as False, so
            ' nothing is lost by leaving it out.
            If (m_invert) Then writer.SetBoolean("InvertBooleans", m_invert)
            Return rc
        End Function

        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            Dim rc As Boolean = MyBase.Read(reader)
            ' The flag is reset before reading, so a file that holds neither key gives False. Both
            ' "NegateStream" and "InvertBooleans" are accepted. If both are present, the later
            ' read decides the result.
            m_invert = False
            reader.TryGetBoolean("NegateStream", m_invert)
            reader.TryGetBoolean("InvertBooleans", m_invert)
            Return rc
        End Function


    End Class



End Namespace
