Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Params

  ''' <summary>
  ''' Represents a collection of text patterns used for matching.
  ''' </summary>
  Public Class Param_MatchText
    Inherits GH_PersistentParam(Of GH_String)

    Private m_negate As Boolean
    Private m_matchingMode As GH_PatternMatching.MatchingMode

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the Param_MatchText class.
    ''' </summary>
    Public Sub New()
      ' Registered under Params > Revit and hidden from the toolbar.
      MyBase.New("Match Text", "Match", "Contains a collection of text patterns", "Params", "Revit")
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("4D2A1C5E-8B7F-4E3A-9C61-2F0B7D9E3A15")
      End Get
    End Property

    ''' <summary>
    ''' Gets the exposure of this parameter in the UI.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <summary>
    ''' Gets the icon of this parameter.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Casts the volatile data of a particular index to this instance's data type.
    ''' </summary>
    ''' <param name="data">Data to cast to this instance's type.</param>
    Protected Overrides Function PreferredCast(data As Object) As GH_String
      ' Only GH_String passes through; any other data gives Nothing.
      Return TryCast(data, GH_String)
    End Function

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String
    End Function

#End Region

#Region "I/O"

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      If Not MyBase.Read(reader) Then
        Return False
      End If

      reader.TryGetBoolean("Negate", m_negate)
      Dim mode As Integer = 0
      ' A missing key leaves the current mode. The integer is cast without a range check, so an
      ' unknown stored number becomes an unnamed enum value.
      If reader.TryGetInt32("MatchingMode", mode) Then
        m_matchingMode = CType(mode, GH_PatternMatching.MatchingMode)
      End If

      Return True
    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If Not MyBase.Write(writer) Then
        Return False
      End If

      writer.SetBoolean("Negate", m_negate)
      ' The mode is saved as its integer value, so renumbering the enum changes how saved files
      ' load.
      writer.SetInt32("MatchingMode", CInt(m_matchingMode))

      Return True
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets whether the result of a match is inverted.
    ''' </summary>
    Public Property Negate As Boolean
      Get
        Return m_negate
      End Get
      Set(value As Boolean)
        m_negate = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the matching mode of the patterns.
    ''' </summary>
    Public Property MatchingMode As GH_PatternMatching.MatchingMode
      Get
        Return m_matchingMode
      End Get
      Set(value As GH_PatternMatching.MatchingMode)
        m_matchingMode = value
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Return MyBase.StateTags
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Match Text"
      End Get
    End Property

#End Region

#Region "Matching"

    ''' <summary>
    ''' Compares a text with a pattern, taking the negate flag into account.
    ''' </summary>
    Public Function MatchText(value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean
      ' A null value or pattern counts as no match, so the result is just the Negate flag.
      If value Is Nothing OrElse pattern Is Nothing Then Return m_negate
      ' A null culture falls back to the invariant culture.
      If culture Is Nothing Then culture = CultureInfo.InvariantCulture

      ' Tests the text under the stored matching mode. "Wall" against "wall" in Equals mode with
      ' ignoreCase matches, and with Negate on the result becomes False.
      Dim rc As Boolean = GH_PatternMatching.IsMatch(m_matchingMode, value, pattern, ignoreCase, culture)
      Return rc Xor m_negate
    End Function

    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Clears Negate but keeps the matching mode.
      m_negate = False
    End Sub

#End Region

#Region "UI methods"

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      Menu_AppendItem(menu, "Negate", AddressOf Menu_NegateClicked, True, m_negate)
    End Sub

    Private Sub Menu_NegateClicked(sender As Object, e As EventArgs)
      ' The undo event is recorded before the flip, so undo restores the earlier value.
      RecordUndoEvent("Negate")
      m_negate = Not m_negate
      ExpireSolution(True)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      ' Prompts always cancel; patterns come from the Set Pattern box or the manage dialog.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim menu_item As New ToolStripMenuItem("Set Pattern")
      Dim box As New GH_MenuTextBox(menu_item.DropDown, String.Empty, True)
      AddHandler box.KeyDown, AddressOf Menu_SingleStringValueKeyDown
      Return menu_item
    End Function

    Protected Sub Menu_SingleStringValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      ' Only Enter commits; any other key keeps editing.
      If e.KeyCode <> Keys.Enter Then Return

      RecordPersistentDataEvent("Set Pattern")
      ' Replaces every stored pattern with the single typed text. Empty text is still stored as an
      ' empty string.
      PersistentData.Clear()
      PersistentData.Append(New GH_String(sender.Text))
      ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim menu_item As ToolStripMenuItem = MyBase.Menu_CustomMultiValueItem()
      If menu_item IsNot Nothing Then
        menu_item.Text = "Manage Patterns..."
      End If
      Return menu_item
    End Function

#End Region

  End Class

End Namespace
