' Defines the Boolean parameter, which holds true/false values that can be typed in at the Rhino
' command line or set from the parameter menu. It can also optionally negate every value that
' flows through it. User edits always follow the same order: record an undo event, replace the
' persistent data, then call ExpireSolution(True) so the solution recomputes. The Invert flag is
' the one piece of state shared across methods. The menu toggles it, OnVolatileDataCollected
' applies it to collected data, and Write/Read store it under the "NegateStream" key next to the
' base parameter data.
Imports System
Imports RMA.Rhino
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters
   ''' <summary>
   ''' Parameter describing Boolean true/false values.
   ''' </summary>
   Public Class Param_Boolean
      Inherits GH_PersistentParam(Of GH_Boolean)

#Region " Constructors "

      ''' <summary>
      ''' Create a new BooleanParameter.
      ''' </summary>
      Public Sub New()
         MyBase.New(New GH_InstanceDescription("Boolean", "Bool", "Represents a list of Boolean values", "Params", "Primitive"), False)
      End Sub

#End Region

#Region " GUI and Prompt "

      Protected Overrides Function InstantiateT() As Types.GH_Boolean
         Return New GH_Boolean
      End Function

      ''' <summary>
      ''' Asks for a single value through a command-line option getter that offers only "True" and
      ''' "False". Any other getter result, such as Escape, returns cancel and leaves the ByRef
      ''' value untouched.
      ''' </summary>
      Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Boolean) As IRhinoCommand.result

         Dim go As New MRhinoGetOption
         go.SetCommandPrompt("New Boolean value")
         go.AddCommandOption(New MRhinoCommandOptionName("True"))
         go.AddCommandOption(New MRhinoCommandOptionName("False"))

         Select Case go.GetOption()
            Case IRhinoGet.result.option
               ' Dispatch is on the English option name, so these strings must match the names
               ' registered above. A name that matches neither case still returns success with
               ' value unchanged.
               Select Case go.Option().m_english_option_name
                  Case "True" : value = New GH_Boolean(True)
                  Case "False" : value = New GH_Boolean(False)
               End Select
               Return IRhinoCommand.result.success
            Case Else
               Return IRhinoCommand.result.cancel
         End Select

      End Function

      ''' <summary>
      ''' Collects values one at a time until the user presses Enter, appending each chosen option
      ''' to the caller's list. For example, picking True, then False, then Enter leaves two items
      ''' and returns success. Pressing Enter at the first prompt returns cancel, and Escape at any
      ''' point returns cancel. Values already added to the list stay there on cancel.
      ''' </summary>
      Protected Overrides Function Prompt_Plural(ByVal value As System.Collections.Generic.List(Of Types.GH_Boolean)) As IRhinoCommand.result
         Dim i As Integer

         Dim go As New MRhinoGetOption
         ' Accepting an empty response is what lets Enter end the loop through the nothing branch
         ' below.
         go.AcceptNothing(True)

         i = 0
         Do
            i += 1
            If (i = 1) Then
               go.SetCommandPrompt("Specify first Boolean value")
            Else
               go.SetCommandPrompt("Specify Boolean value #" & i & " or press Enter to accept")
            End If
            ' Clearing first means each pass starts with exactly the two options, rather than
            ' gaining duplicates every iteration.
            go.ClearCommandOptions()
            go.AddCommandOption(New MRhinoCommandOptionName("True"))
            go.AddCommandOption(New MRhinoCommandOptionName("False"))

            Select Case go.GetOption()
               Case IRhinoGet.result.option
                  Select Case go.Option().m_english_option_name
                     Case "True" : value.Add(New GH_Boolean(True))
                     Case "False" : value.Add(New GH_Boolean(False))
                  End Select
               Case IRhinoGet.result.nothing
                  If (i = 1) Then Return IRhinoCommand.result.cancel
                  Return IRhinoCommand.result.success
               Case Else
                  Return IRhinoCommand.result.cancel
            End Select
         Loop

      End Function

#Region " Properties and serialization "

      ''' <summary>
      ''' Backing field for Invert. It is persisted by Write and Read under the "NegateStream" key.
      ''' </summary>
      Private m_bInvert As Boolean = False

      Public Property Invert() As Boolean
         Get
            Return m_bInvert
         End Get
         Set(ByVal value As Boolean)
            m_bInvert = value
         End Set
      End Property

      Public Overrides ReadOnly Property Exposure() As GH_Exposure
         Get
            Return GH_Exposure.primary
         End Get
      End Property

      Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
         Get
            Return My.Resources.Default_24x24_BooleanParameter
         End Get
      End Property

      Protected Friend Overrides Function HtmlHelp_Source() As String

         Dim HTML_GH_Param As New GUI.HTML.GH_HtmlFormatter(Me)
         With HTML_GH_Param
            .Title = "Boolean parameter"
            .Description = "Represents a list of Boolean (True/False) values. Boolean parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            .ContactURI = "contact@support.example"
            .AddRemark("Boolean values that pass through this parameter can be inverted on the fly by checking the 'Invert' option in the parameter menu.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            .AddRemark("Boolean parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types) values equal to zero are converted to False, non-zero values become True. Any other data-type is converted to a String representation and subsequently fed through the system standard Boolean Parser routine. <BR> " & Global_Proc.lf & "If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
         End With

         Return HTML_GH_Param.HtmlFormat

      End Function

#End Region

#Region " Menu Creation "


      Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
         MyBase.Menu_AppendDerivedItems(iMenu)

         ' Append Invert item
         If Me.Kind = GH_ParamKind.output Then Return
         Menu_AppendGenericMenuItem(iMenu, "Invert", AddressOf Menu_InvertClick, Nothing, Nothing, True, Me.Invert)

      End Sub

      ''' <summary>
      ''' The undo record is taken before the flag flips, so undoing restores the earlier setting.
      ''' Expiring the solution makes the new setting take effect on the next data collection.
      ''' </summary>
      Protected Sub Menu_InvertClick(ByVal sender As System.Object, ByVal e As EventArgs)
         Me.RecordGenericObjectUndoEvent("Invert")
         Me.Invert = Not Me.Invert
         Me.ExpireSolution(True)
      End Sub


      Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
         Dim myMenu_Single As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))

         ' The check marks reflect the stored value only when there is exactly one persistent
         ' record. For example, a single True record checks "True" and leaves "False" unchecked.
         ' With zero or several records, both items are unchecked.
         If (PersistentDataCount = 1) Then
            ' False
            Menu_AppendGenericMenuItem(myMenu_Single.DropDown, "False", AddressOf Me.Menu_SingleBooleanValueMouseClick, Nothing, Nothing, True, Not PersistentData(0).Value)

            ' True
            Menu_AppendGenericMenuItem(myMenu_Single.DropDown, "True", AddressOf Me.Menu_SingleBooleanValueMouseClick, Nothing, Nothing, True, PersistentData(0).Value)
         Else
            ' False
            Menu_AppendGenericMenuItem(myMenu_Single.DropDown, "False", AddressOf Me.Menu_SingleBooleanValueMouseClick, Nothing, Nothing, True, False)

            ' True
            Menu_AppendGenericMenuItem(myMenu_Single.DropDown, "True", AddressOf Me.Menu_SingleBooleanValueMouseClick, Nothing, Nothing, True, False)
         End If

         Return myMenu_Single
      End Function


      ''' <summary>
      ''' Chooses the value from the clicked item's text, so the text must stay "False" or "True".
      ''' The undo event is recorded before the data is cleared so it captures the old records.
      ''' Either way, the persistent data ends up as exactly one value.
      ''' </summary>
      Protected Sub Menu_SingleBooleanValueMouseClick(ByVal sender As Object, ByVal e As EventArgs)
         Dim mnu As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)

         RecordPersistentDataEvent("Set Boolean")

         Select Case mnu.Text
            Case "False"
               ClearPersistentData()
               PersistentData.Add(New GH_Boolean(False))
            Case "True"
               ClearPersistentData()
               PersistentData.Add(New GH_Boolean(True))
         End Select

         Me.ExpireSolution(True)

      End Sub

      ''' <summary>
      ''' Builds an editable multi-line text box pre-filled with the current persistent records,
      ''' typed to GH_Boolean so each line is parsed as a Boolean.
      ''' </summary>
      Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem

         Dim gtb As New GH_GenericDataMultiLineTextBox()
         gtb.SetTargetType(New GH_Boolean)
         gtb.SetValues(PersistentData)
         gtb.Width = 200
         gtb.Height = 250

         Dim myMenu_Multi As New ToolStripMenuItem("Set Multiple Booleans")
         Menu_AppendGenericCustomItem(myMenu_Multi.DropDown, gtb, AddressOf Me.Menu_MultiIntegerValueKeyDown, True, -1, True)

         Return myMenu_Multi

      End Function
      ''' <summary>
      ''' Enter replaces all persistent data with whatever the text box parses, then recomputes.
      ''' Escape closes the whole menu without changing anything.
      ''' </summary>
      Protected Sub Menu_MultiIntegerValueKeyDown(ByVal sender As Grasshopper.GUI.GH_MenuCustomControlCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
         Select Case e.KeyCode
            Case Keys.Enter
               Dim gtb As GH_GenericDataMultiLineTextBox = DirectCast(sender.Control, GH_GenericDataMultiLineTextBox)

               RecordPersistentDataEvent("Set Multiple Booleans")
               ClearPersistentData()

               PersistentData.AddRange(gtb.GetValues(Of GH_Boolean))
               Me.ExpireSolution(True)
            Case Keys.Escape
               sender.CloseEntireMenuStructure()
         End Select
      End Sub


#End Region

#End Region

#Region " Computation "

      ''' <summary>
      ''' Runs after volatile data has been gathered and does nothing unless Invert is set. Null
      ''' items are skipped, so gaps in a branch stay null rather than becoming a value.
      ''' </summary>
      Protected Overrides Sub OnVolatileDataCollected()
         If Me.Invert = False Then Return

         For Each branch As List(Of GH_Boolean) In m_VolatileData.Branches
            For i As Integer = 0 To branch.Count - 1
               If branch(i) Is Nothing Then Continue For
               ' The slot receives a new GH_Boolean instead of the existing instance being
               ' altered, so the original object keeps its value. For example, True becomes False,
               ' and a null entry is left as it is.
               branch(i) = New GH_Boolean(Not branch(i).Value)
            Next
         Next
      End Sub

#End Region

#Region " I/O "

      Public Overrides ReadOnly Property ComponentGuid() As System.Guid
         Get
            Return New Guid("{CB95DB89-6165-43b6-9C41-5702BC5BF137}")
         End Get
      End Property

      ''' <summary>
      ''' The base data is written first and the invert flag second. The result reflects only the
      ''' base write.
      ''' </summary>
      Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
         Dim rc As Boolean = MyBase.Write(writer)
         writer.SetBoolean("NegateStream", Me.m_bInvert)
         Return rc
      End Function
      ''' <summary>
      ''' Mirrors Write: the base data is read first, then the flag under the same "NegateStream"
      ''' key. The returned result comes from the base read alone.
      ''' </summary>
      Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
         Dim rc As Boolean = MyBase.Read(reader)
         Me.m_bInvert = reader.GetBoolean("NegateStream")
         Return rc
      End Function

#End Region

   End Class
End Namespace
