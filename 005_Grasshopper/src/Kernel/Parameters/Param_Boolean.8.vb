' Defines the Boolean parameter, which wraps raw Boolean values as GH_Boolean. Users can enter
' values through a command-line option loop or through the parameter's context menu. Every menu
' handler records an undo event before it changes anything, then expires the solution so the
' change reaches downstream objects. The Invert flag is read or written in several places: the
' menu toggle, the state tag, the hook that runs after collection and flips values, and the
' Write/Read pair that stores it under the key NegateStream.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Geometry

Imports Rhino.Collections
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports Rhino.Input
Imports Rhino.Input.Custom

Imports Grasshopper

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Boolean
    Inherits GH_PersistentParam(Of GH_Boolean)

#Region " Properties "
    ''' <summary>
    ''' Registers the name, nickname and description, and places the parameter on the Params &gt;
    ''' Primitive tab through its instance description.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean", "Bool", "Represents a collection of Boolean values", "Params", "Primitive"))
    End Sub

    ''' <summary>
    ''' Supplies a fresh default GH_Boolean whenever the base class needs an empty instance of the
    ''' data type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Boolean
      Return New GH_Boolean()
    End Function
#End Region

    ''' <summary>
    ''' Fast path for raw System.Boolean input, which is wrapped directly; any other object yields
    ''' Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Boolean
      If TypeOf (data) Is System.Boolean Then
        Return New GH_Boolean(DirectCast(data, System.Boolean))
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Picking a single value on the command line is not offered: the method reports cancel and
    ''' leaves value untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Boolean) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Collects Booleans one at a time until the user presses Enter. For example, picking True,
    ''' then False, then pressing Enter reaches Enter at iCount 3 and returns success with [True,
    ''' False]. Pressing Enter at the first prompt returns cancel with an empty list.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Boolean)) As GH_GetterResult
      value = New List(Of GH_Boolean)()

      Dim iCount As Integer = 0

      While True
        ' A new GetOption is built on each pass, so the prompt and options start clean every time.
        ' AcceptNothing lets a bare Enter come back as GetResult.Nothing instead of being refused.
        Dim Go As GetOption = New GetOption
        Go.AcceptNothing(True)
        ' The counter is raised before the prompt is chosen, so it numbers the value being asked
        ' for, not the values already stored.
        iCount += 1
        If iCount = 1 Then
          Go.SetCommandPrompt("Specify first Boolean value.")
        ElseIf iCount = 2 Then
          Go.SetCommandPrompt("Specify second Boolean value or press Enter to accept.")
        ElseIf iCount = 3 Then
          Go.SetCommandPrompt("Specify third Boolean value or press Enter to accept.")
        ElseIf iCount = 4 Then
          Go.SetCommandPrompt("Specify fourth Bo.... ah you get the point by now.")
        Else
          Go.SetCommandPrompt(String.Format("Specify Boolean value #{0} or press Enter to accept.", iCount))
        End If
        Go.AddOption("True")
        Go.AddOption("False")

        ' Picking an option appends a value and loops again. An option whose English name matches
        ' neither case adds nothing but still advances the counter.
        Select Case Go.Get()
          Case GetResult.Option
            Select Case Go.Option().EnglishName
              Case "True"
                value.Add(New GH_Boolean(True))
              Case "False"
                value.Add(New GH_Boolean(False))
            End Select
          Case GetResult.Nothing
            ' Enter on the very first prompt means no value was given, so the whole entry is
            ' cancelled.
            If iCount = 1 Then
              Return GH_GetterResult.cancel
            Else
              Return GH_GetterResult.success
            End If
          ' Escape or any other result cancels and discards the values already gathered in the
          ' list.
          Case Else
            Return GH_GetterResult.cancel
        End Select
      End While
    End Function

#Region "Additional UI and menus"
    ''' <summary>
    ''' When True, the values this parameter collects are negated after collection. The flag also
    ''' drives the menu check mark, the state tag and serialization.
    ''' </summary>
    Public Property Invert As Boolean
      Get
        Return m_invert
      End Get
      Set(ByVal value As Boolean)
        m_invert = value
      End Set
    End Property
    Private m_invert As Boolean = False

    Public Overrides ReadOnly Property StateTags() As Grasshopper.Kernel.GH_StateTagList
      Get
        Dim list As Grasshopper.Kernel.GH_StateTagList = MyBase.StateTags
        ' Adds the invert marker to the tags the base class reports, so the canvas shows that the
        ' parameter is negating its stream.
        If (Me.m_invert) Then list.Add(New GH_StateTag_Invert())
        Return list
      End Get
    End Property
#End Region

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Boolean_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)

      html.Title = "Boolean parameter"
      html.Description = "Represents a collection of Boolean (True/False) values. Boolean parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "developer@vendor.example"

      html.AddRemark("Boolean values that pass through this parameter can be inverted on the fly by checking the 'Invert' option in the parameter menu.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Boolean parameters accept data in multiple formats. " & _
                     "When confronted with numeric data (both integer types and floating point types) values equal to zero are converted to False, non-zero values become True. " & _
                     "Any other data-type is converted to a String representation and subsequently fed through the system standard Boolean Parser routine. <BR> " & lf & _
                     "If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

    Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
      MyBase.Menu_AppendDerivedItems(iMenu)

      ' Output parameters return right after the base items, so the Invert toggle appears for
      ' every other kind. Its check mark mirrors the current Invert value.
      If Kind = GH_ParamKind.output Then Return
      GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Invert", AddressOf Menu_InvertClick, Nothing, Nothing, True, Me.Invert)
    End Sub
    Protected Sub Menu_InvertClick(ByVal sender As Object, ByVal e As System.EventArgs)
      ' Undo is recorded before the flag flips, so undoing restores the previous setting. Expiring
      ' afterwards recomputes with the new polarity.
      RecordUndoEvent("Invert")
      Me.Invert = Not Me.Invert
      ExpireSolution(True)
    End Sub
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim item As ToolStripMenuItem = New ToolStripMenuItem(String.Format("Set {0}", TypeName))

      ' With exactly one persistent value, the entry matching that value is checked. With zero or
      ' several values, neither entry is checked.
      If PersistentDataCount = 1 Then
        GH_DocumentObject.Menu_AppendGenericMenuItem(item.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, Nothing, Nothing, True, Not PersistentData(0).Value)
        GH_DocumentObject.Menu_AppendGenericMenuItem(item.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, Nothing, Nothing, True, PersistentData(0).Value)
      Else
        GH_DocumentObject.Menu_AppendGenericMenuItem(item.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, Nothing, Nothing, True, False)
        GH_DocumentObject.Menu_AppendGenericMenuItem(item.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, Nothing, Nothing, True, False)
      End If

      Return item
    End Function
    Protected Sub Menu_SingleBooleanValueMouseClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Dim tsi As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)

      ' Recorded before the data is cleared, so undo brings back the former persistent records.
      RecordPersistentDataEvent("Set Boolean")
      ' Dispatches on the clicked item's caption. Either choice replaces all persistent data with
      ' a single value.
      Select Case tsi.Text
        Case "False"
          ClearPersistentData()
          PersistentData.Add(New GH_Boolean(False))
        Case "True"
          ClearPersistentData()
          PersistentData.Add(New GH_Boolean(True))
      End Select
      ExpireSolution(True)
    End Sub
    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim item As ToolStripMenuItem = Nothing

      ' The editor is typed to GH_Boolean so its text is parsed as Booleans. It is seeded with the
      ' current persistent records.
      Dim tb As GH_GenericDataMultiLineTextBox = New GH_GenericDataMultiLineTextBox()
      tb.SetTargetType(New GH_Boolean())
      tb.SetValues(PersistentData)
      tb.Width = 200
      tb.Height = 250

      item = New ToolStripMenuItem("Set Multiple Booleans")
      GH_DocumentObject.Menu_AppendGenericCustomItem(item.DropDown, tb, AddressOf Menu_MultiBooleanValueKeyDown, True, -1, True)

      Return item
    End Function
    Protected Sub Menu_MultiBooleanValueKeyDown(ByVal sender As GH_MenuCustomControlCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        ' Enter replaces the persistent data with whatever the text box parses, keeping its order.
        Case Keys.Enter
          Dim tb As GH_GenericDataMultiLineTextBox = CType(sender.Control, GH_GenericDataMultiLineTextBox)
          RecordPersistentDataEvent("Set Multiple Booleans")
          ClearPersistentData()
          PersistentData.AddRange(tb.GetValues(Of GH_Boolean)())
          ' ModifierKeys is compared for equality, so the menu closes only when exactly Shift or
          ' exactly Control is held. A plain Enter leaves the menu open for more edits.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) <> False Then sender.CloseEntireMenuStructure()
          ExpireSolution(True)
        ' Escape closes the menu without touching the persistent data.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
#Region " Misc "
    ''' <summary>
    ''' Runs after volatile data is gathered. With Invert off, the data stays exactly as collected.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      If Not Me.Invert Then Return

      For Each list As List(Of GH_Boolean) In m_data.Branches
        For i As Integer = 0 To list.Count - 1
          ' Null slots are left as gaps rather than turned into values.
          If list(i) Is Nothing Then Continue For
          ' Each entry is replaced by a new negated GH_Boolean instead of being changed in place.
          ' For example, [True, null, False] becomes [False, null, True].
          list(i) = New GH_Boolean(Not list(i).Value)
        Next
      Next
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{CB95DB89-6165-43b6-9C41-5702BC5BF137}")
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Base data is written first, then the invert flag under the key NegateStream. Read must use
    ''' the same key.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim result As Boolean = MyBase.Write(writer)
      writer.SetBoolean("NegateStream", m_invert)
      Return result
    End Function
    ''' <summary>
    ''' Mirrors Write: base state is restored first, then the flag is read back from NegateStream.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim result As Boolean = MyBase.Read(reader)
      m_invert = reader.GetBoolean("NegateStream")
      Return result
    End Function

  End Class

End Namespace
