' Stores file paths as GH_String values in a persistent parameter. Paths are never prompted for.
' Instead, two menu items open a file dialog, one for a single file and one for several, and both
' use the shared FilePathFilter. On OK, each handler replaces the persistent data with the chosen
' paths, raises a persistent-data change event and expires the solution.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_FilePath
    Inherits GH_PersistentParam(Of GH_String)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("File Path", "Path", "Represents a collection of file paths", "Params", "Primitive"))
    End Sub
    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String
    End Function
    ''' <summary>
    ''' Only String inputs are wrapped directly, and any other object returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_String
      If TypeOf data Is String Then Return New GH_String(CStr(data))
      Return Nothing
    End Function
    ''' <summary>
    ''' Both prompt overrides return cancel, so paths can be set only through the dialog menu items.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As System.Collections.Generic.List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Builds an OpenFileDialog filter of description|pattern pairs with semicolon-separated
    ''' patterns. Of the four pairs, only the last lacks a trailing bar. The string is rebuilt on
    ''' every access.
    ''' </summary>
    Public Shared ReadOnly Property FilePathFilter() As String
      Get
        Dim str As New System.Text.StringBuilder
        str.Append("All Files|*.*|")
        str.Append("Common Data Files|*.txt;*.xyz;*.dat;*.csv;*.xls;*.inf|")
        str.Append("Common Image Files|*.bmp;*.jpg;*.jpeg;*.png;*.tif;*.tiff;*.gif|")
        str.Append("Common 3D Files|*.3dm;*.wrl;*.vrml;*.obj;*.dwg;*.dxf;*.igs;*.iges;*dgn")
        Return str.ToString
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Path_24x24
      End Get
    End Property


    Protected Overrides Function Menu_CustomSingleValueItem() As Windows.Forms.ToolStripMenuItem
      Dim menuItem As New ToolStripMenuItem("Set one file path", Nothing, AddressOf Menu_SingleItemClicked)
      Return menuItem
    End Function
    Protected Overrides Function Menu_CustomMultiValueItem() As Windows.Forms.ToolStripMenuItem
      Dim menuItem As New ToolStripMenuItem("Set Multiple File Paths", Nothing, AddressOf Menu_MultipleItemClicked)
      Return menuItem
    End Function
    Private Sub Menu_SingleItemClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      ' Multiselect is off, so FileName holds exactly one path when OK is returned.
      Dim fd As New OpenFileDialog
      fd.Multiselect = False
      fd.Filter = FilePathFilter
      Dim rc As DialogResult = fd.ShowDialog()
      ' Any result other than OK leaves the persistent data and the solution untouched.
      If rc = DialogResult.OK Then
        RecordPersistentDataEvent("Set File Path")
        ' Clear followed by Append replaces any earlier paths rather than adding to them.
        Me.PersistentData.Clear()
        Me.PersistentData.Append(New Types.GH_String(fd.FileName))
        ' Listeners are notified of the data change before the solution is expired and recomputed.
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_MultipleItemClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      Dim fd As New OpenFileDialog
      fd.Multiselect = True
      fd.Filter = FilePathFilter
      Dim rc As DialogResult = fd.ShowDialog()

      If rc = DialogResult.OK Then
        RecordPersistentDataEvent("Set Multiple File Paths")

        Me.PersistentData.Clear()
        ' Paths are appended in FileNames order, so choosing three files gives three items at
        ' indices 0, 1 and 2.
        For i As Integer = 0 To fd.FileNames.Length - 1
          Me.PersistentData.Append(New Types.GH_String(fd.FileNames(i)))
        Next

        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{06953BDA-1D37-4d58-9B38-4B3C74E54C8F}")
      End Get
    End Property
  End Class
End Namespace
