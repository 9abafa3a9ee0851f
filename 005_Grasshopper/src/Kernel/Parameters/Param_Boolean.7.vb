' Holds Boolean values for a canvas parameter, either as persistent records set from its menu or
' as data collected from upstream. The persistent records are edited through a True/False submenu
' or a multi-line text box. Each edit records an undo event, replaces the whole set and then
' expires the solution. An Invert flag, toggled from the menu on non-output parameters, flips
' every collected value right after collection and adds a state tag while it is set. The flag is
' saved under the NegateStream key after the base data.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a collection of Boolean values on the Grasshopper canvas.
  ''' </summary>
  Public Class Param_Boolean
    Inherits GH_PersistentParam(Of GH_Boolean)

#Region "Class Properties"
    ''' <summary>
    ''' The invert value can be used by components to process Boolean inversion.
    ''' </summary>
    Private m_invert As Boolean = False
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Call the base constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean", "Bool", "Represents a collection of Boolean values", "Params", "Primitive"))
    End Sub
#End Region

#Region "UI methods"
    Protected Overrides Function InstantiateT() As GH_Boolean
      Return New GH_Boolean()
    End Function
    ''' <summary>
    ''' Only a boxed Boolean is wrapped directly; any other object yields Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Boolean
      If TypeOf data Is Boolean Then
        Dim b As Boolean = CBool(data)
        Return New GH_Boolean(b)
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' Single-value prompting is not offered here: the method returns cancel and leaves value
    ''' untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Boolean) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Collects values one prompt at a time until the user presses Enter or the get ends some other
    ''' way. The argument is replaced with a new empty list first, so any list passed in is dropped.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Boolean)) As GH_GetterResult
      value = New List(Of GH_Boolean)()

      Dim index As Integer = 0
      While True
        Dim go As New Rhino.Input.Custom.GetOption()
        ' Accepting nothing lets a bare Enter end the sequence; it comes back below as
        ' GetResult.Nothing.
        go.AcceptNothing(True)

        ' The counter is raised before prompting, so the first prompt sees 1; from the fifth value
        ' on the numbered text is used, e.g. index 5 gives 'Specify Boolean value #5'.
        index += 1
        If index = 1 Then
          go.SetCommandPrompt("Specify first Boolean value.")
        ElseIf index = 2 Then
          go.SetCommandPrompt("Specify second Boolean value or press Enter to accept.")
        ElseIf index = 3 Then
          go.SetCommandPrompt("Specify third Boolean value or press Enter to accept.")
        ElseIf index = 4 Then
          go.SetCommandPrompt("Specify fourth Bo.... ah you get the point by now.")
        Else
          go.SetCommandPrompt(String.Format("Specify Boolean value #{0} or press Enter to accept.", index))
        End If

        go.AddOption("True")
        go.AddOption("False")

        Dim res As Rhino.Input.GetResult = go.Get()
        If res = Rhino.Input.GetResult.Option Then
          ' The chosen option is matched by its English name, which must equal the text passed to
          ' AddOption above.
          Dim str As String = go.Option().EnglishName
          If str = "True" Then
            value.Add(New GH_Boolean(True))
          ElseIf str = "False" Then
            value.Add(New GH_Boolean(False))
          End If
          ' After each pick the loop builds a fresh GetOption for the next index.
          Continue While
        ElseIf res = Rhino.Input.GetResult.Nothing Then
          ' Enter on the first prompt means nothing was picked, which counts as cancel. Enter
          ' later accepts what was gathered, e.g. True, False, then Enter succeeds with two items.
          If index = 1 Then Return GH_GetterResult.cancel
          Return GH_GetterResult.success
        End If

        ' Any other result, such as the user cancelling, ends with cancel even though value may
        ' already hold the earlier picks.
        Return GH_GetterResult.cancel
      End While
      Return GH_GetterResult.cancel
    End Function
#End Region


#Region "Properties"
    ''' <summary>
    ''' Invert flag. If Invert is set to true, then all boolean values are reversed.
    ''' </summary>
    Public Property Invert() As Boolean
      Get
        Return m_invert
      End Get
      Set(ByVal value As Boolean)
        m_invert = value
      End Set
    End Property

    ''' <summary>
    ''' Adds a few flags to the state tags enumeration.
    ''' </summary>
    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        ' The base tags are taken first, and the invert tag is appended only while the flag is
        ' set.
        Dim tags As GH_StateTagList = MyBase.StateTags

        If m_invert Then
          tags.Add(New GH_StateTag_Invert())
        End If

        Return tags
      End Get
    End Property

    ''' <summary>
    ''' Gets the primary exposure of the Boolean parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' Gets the default icon for the Boolean parameter.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Boolean_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
      html.Title = "Boolean parameter"
      html.Description = "Represents a collection of Boolean (True/False) values. Boolean parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "developer@plugin.example"
      html.AddRemark("Boolean values that pass through this parameter can be inverted on the fly by checking the 'Invert' option in the parameter menu.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("Boolean parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types) values equal to zero are converted to False, non-zero values become True. Any other data-type is converted to a String representation and subsequently fed through the system standard Boolean Parser routine. <BR> " & Global_Proc.lf & "If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function
#End Region

#Region "IO methods"
    ''' <summary>
    ''' Flips the Invert flag.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' Output parameters get no Invert item from this menu.
      If Kind = GH_ParamKind.output Then Return

      Menu_AppendGenericMenuItem(menu, "Invert", AddressOf Menu_InvertClick, Nothing, Nothing, True, Invert)
    End Sub
    Protected Sub Menu_InvertClick(ByVal sender As Object, ByVal e As System.EventArgs)
      ' The undo record is taken before the flag changes, so undoing restores the previous state.
      RecordUndoEvent("Invert")

      Invert = Not Invert

      ' For an output parameter the owner is expired too so the owning component recomputes; the
      ' whole solution is expired in every case.
      If Kind = GH_ParamKind.output Then ExpireOwner()

      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Pops a single <see cref="GH_Boolean"/> value on the canvas.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      ' Check marks reflect the stored value only when exactly one persistent record exists. A
      ' single True record checks True and unchecks False, while zero or several records leave
      ' both unchecked.
      Dim false_value As Boolean, true_value As Boolean
      If PersistentDataCount = 1 Then
        false_value = Not PersistentData(0).Value
        true_value = PersistentData(0).Value
      Else
        false_value = False
        true_value = False
      End If

      Dim item As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      Menu_AppendGenericMenuItem(item.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, Nothing, Nothing, True, false_value)
      Menu_AppendGenericMenuItem(item.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, Nothing, Nothing, True, true_value)
      Return item
    End Function
    Protected Sub Menu_SingleBooleanValueMouseClick(ByVal sender As Object, ByVal e As System.EventArgs)
      Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)

      ' The undo record is taken before the data is cleared, so the old records can be restored.
      RecordPersistentDataEvent("Set Boolean")

      ' The clicked item is identified by its caption, which must match the texts used when the
      ' submenu was built.
      Select Case item.Text
        Case "False"
          Me.ClearPersistentData()
          PersistentData.Add(New GH_Boolean(False))
        Case "True"
          Me.ClearPersistentData()
          PersistentData.Add(New GH_Boolean(True))
      End Select

      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Pops a multiline textbox on the canvas.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      ' The text box is seeded with the current persistent records and reads its lines as
      ' GH_Boolean through the target type.
      Dim mtb As New GUI.GH_GenericDataMultiLineTextBox()
      mtb.SetTargetType(New GH_Boolean())
      mtb.SetValues(Of GH_Boolean)(PersistentData)
      mtb.Width = 200
      mtb.Height = 250

      Dim item As New ToolStripMenuItem("Set Multiple Booleans")
      Menu_AppendGenericCustomItem(item.DropDown, mtb, AddressOf Menu_MultiBooleanValueKeyDown, True, -1, True)
      Return item
    End Function
    Protected Sub Menu_MultiBooleanValueKeyDown(ByVal sender As GUI.GH_MenuCustomControlCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          ' Enter replaces all persistent records with whatever the text box yields.
          Dim mtb As GUI.GH_GenericDataMultiLineTextBox = DirectCast(sender.Control, GUI.GH_GenericDataMultiLineTextBox)
          RecordPersistentDataEvent("Set Multiple Booleans")
          Me.ClearPersistentData()
          Me.PersistentData.AddRange(mtb.GetValues(Of GH_Boolean)())
          ' Shift alone or Control alone held with Enter closes the whole menu, while a plain
          ' Enter keeps it open for more edits. Because this is an equality test, Shift and
          ' Control held together do not close it.
          If System.Windows.Forms.Control.ModifierKeys = Keys.Shift OrElse System.Windows.Forms.Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If
          ExpireSolution(True)

        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
#End Region

#Region "Preview methods"
    ''' <summary>
    ''' Preview any inverted values.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      ' With the flag off the collected data is left as is.
      If Not Me.Invert Then Return

      For Each st As List(Of GH_Boolean) In m_data.Branches
        For i As Integer = 0 To st.Count - 1
          ' Null entries stay null.
          If st(i) Is Nothing Then Continue For
          ' Each slot gets a new GH_Boolean instead of changing the existing object, so any other
          ' holder of that object keeps its value. For example, a branch {True, Nothing, False}
          ' becomes {False, Nothing, True}.
          st(i) = New GH_Boolean(Not st(i).Value)
        Next
      Next
    End Sub
#End Region

#Region "Old IO methods"
    ''' <summary>
    ''' This GUID determines this particular type of param.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{CB95DB89-6165-43b6-9C41-5702BC5BF137}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Base data is written first and the invert flag is added under NegateStream; only the base
      ' result is returned.
      Dim rc As Boolean = MyBase.Write(writer)
      writer.SetBoolean("NegateStream", m_invert)
      Return rc
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      ' Reads the NegateStream key that Write stores; the returned result comes from the base read
      ' alone.
      m_invert = reader.GetBoolean("NegateStream")
      Return rc
    End Function
#End Region

  End Class

End Namespace
