Imports System
Imports System.Collections.Generic
Imports System.Linq


Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Runtime

Namespace Grasshopper.Rhinoceros.Annotations.Params
  ''' <summary>
  ''' Represents a date-time format parameter.
  ''' </summary>
  Public NotInheritable Class Param_DateTimeFormat

    Inherits GH_PersistentParam(Of AnnotationDateTimeFormat)

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the Param_DateTimeFormat class.
    ''' </summary>
    Public Sub New()

      ' Registered under Params > Revit with secondary exposure.
      MyBase.New("Date-Time Format", "NDTF", "Represents a DateTime Format.", "Params", "Revit")
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("DCB8DBEF-7C51-441e-AFA2-CF8FC6C1A756")
      End Get
    End Property

    ''' <summary>
    ''' Gets the exposure of this parameter in the UI.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    ''' <summary>
    ''' Gets the icon of this parameter.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.calendar_50px
      End Get
    End Property

    ''' <summary>
    ''' Casts the volatile data of a particular index to this instance's data type.(used internally)
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As AnnotationDateTimeFormat
      ' Ignores data and returns an empty format, the same as InstantiateT.
      Return New AnnotationDateTimeFormat()
    End Function

    Protected Overrides Function InstantiateT() As AnnotationDateTimeFormat
      Return New AnnotationDateTimeFormat()
    End Function

#End Region

#Region "UI methods"

    ''' <summary>
    ''' Query the user for a new date-time format(override of values is not allowed).
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As AnnotationDateTimeFormat) As GH_GetterResult
      ' Prompts always cancel, so formats cannot be typed in.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Query the user for a collection of date-time formats(override of values is not allowed).
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of AnnotationDateTimeFormat)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Custom UI for this menu item displays a reduced date-time format object.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim menu_item As ToolStripMenuItem = MyBase.Menu_CustomMultiValueItem()

      ' The base must return an item here; Nothing would throw on Text.
      menu_item.Text = "Manage Date-Time Formats..."
      Return menu_item
    End Function

    ''' <summary>
    ''' Appends the 'Set one date-time format' prompt to the existing menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)

      ' Menu_AppendGenericCallback returns the item so a handler can be attached to it; the second
      ' item is informational only.
      Dim item = Menu_AppendGenericCallback(menu, "Default Date-Time Format")

      Menu_AppendItem(menu, $"Defaulted {Me.GetType().Name}, add the Set Date-Time Format component")

      ' A handler on the item's DoubleClick opens the list of format examples.
      item.DoubleClickEnabled = True
      AddHandler item.DoubleClick, Sub(sender, e) Menu_SelectionDialogue(sender, e)

    End Sub

    ''' <summary>
    ''' Shows the available date-time format options.
    ''' </summary>
    Private Sub Menu_SelectionDialogue(sender As Object, e As EventArgs)

      ' The examples are fixed text and do not use DisplayDateTime; the dialog result is not used.
      Dim Inctructions = Rhino.UI.Dialogs.ShowMessageBox(
       ("Date Time Format: Format options:  (Note preview Date-Time format uses the computer time: ) " & vbLf & vbLf &
        "M/d/yyyy 2/10/2008" & vbLf &
        "dddd, MMMM dd, yyyy Sunday, February 10, 2008 " & vbLf &
        "dddd, MMMM dd Sunday, February 10  " & vbLf &
        "ddd, MMM d ""'Sun, Feb 10""  " & vbLf &
        "dddd, MMMM dd 2008  Sunday, February 10, 2008  " & vbLf &
        "M/yy  ""2/08""  " & vbLf &
        "yyMM ""0802""  " & vbLf &
        "MM/dd/yyyy  ""02/10/2008""  " & vbLf &
        "ddd, d MMM yyyy  ""Sun, 10 Feb 2008""  " & vbLf &
        "dddd, MMMM dd, yyyy  ""Sunday, February 10, 2008""  " & vbLf &
        "M/d/yyyy  ""2/10/2008""  " & vbLf &
        "d MMMM  ""10 February""  " & vbLf &
        "M/dd ""2/10""  " & vbLf &
        "yyyyMMdd ""20080210""  " & vbLf &
        "ddd, yyyy MMMM dd ""Sun, 2008 February 10""  " & vbLf &
        "yy/MM/dd ""08/02/10""  " & vbLf &
        "yy/MM ""08/02""  " & vbLf &
        "yyyyMM ""200802""  " & vbLf &
        "yyyy-MM-dd ""2008-02-10""  " & vbLf &
        "M.d.yyyy  2.10.2008  " & vbLf &
        "MM/dd ""02/10""  " & vbLf &
        "MM/dd/yyyy ""02/10/2008""  " & vbLf &
        "MM/yyyy ""02/2008""  " & vbLf &
        "yyyy-MM-dd  2008-02-10  " & vbLf &
        "MMMM dd  February 10  " & vbLf &
        "d. February 2008  ""10. February 2008""  " & vbLf &
        "M/yyyy ""2/2008""  " & vbLf &
        "dd.MM.yyyy ""10.02.2008""  " & vbLf &
        "yyyy.MM.dd G ""2008.02.10 AD""  " & vbLf & vbLf &
        "Some of the format from Microsoft Office Word but not sure, check the Mircrosoft specifications "), "Date-Time Format Options", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' Appends the remaining menu items to the existing menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' The separator goes before the base collection items.
      Menu_AppendSeparator(menu)

      MyBase.Menu_AppendManageCollection(menu)
    End Sub

#End Region

  End Class
End Namespace
