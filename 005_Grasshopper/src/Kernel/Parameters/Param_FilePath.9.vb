' Defines a parameter that stores file paths as GH_String values and sets them through open-file
' dialogs rather than prompts, which always return cancel. Two menu items each open a dialog: one
' allows a single selection and the other allows several. Both dialogs use the shared
' FilePathFilter string. A confirmed dialog records an undo step, replaces all persistent data
' with the chosen paths and expires the solution. A cancelled dialog changes nothing.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Imports System.Text
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel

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
        ''' Only String input is wrapped here; other types yield Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_String
            If TypeOf (data) Is String Then
                Return New GH_String(CType(data, String))
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Both prompts return cancel, so paths are never obtained this way; the menu dialogs are
        ''' the route for setting them.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Builds the OpenFileDialog filter as four description|pattern pairs joined by '|'. The
        ''' first three pairs end with a separator and the last does not, keeping the count of parts
        ''' even as the dialog requires. "All Files" comes first and is therefore the filter shown
        ''' by default.
        ''' </summary>
        Public Shared ReadOnly Property FilePathFilter() As String
            Get
                Dim sFilter = New StringBuilder()
                sFilter.Append("All Files|*.*|")
                sFilter.Append("Common Data Files|*.txt;*.xyz;*.dat;*.csv;*.xls;*.inf|")
                sFilter.Append("Common Image Files|*.bmp;*.jpg;*.jpeg;*.png;*.tif;*.tiff;*.gif|")
                sFilter.Append("Common 3D Files|*.3dm;*.wrl;*.vrml;*.obj;*.dwg;*.dxf;*.igs;*.iges;*dgn")

                Return sFilter.ToString()
            End Get
        End Property
#Region "UI"
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Combines two exposure flags with Or: tertiary placement plus dropdown.
                Return GH_Exposure.tertiary Or GH_Exposure.dropdown
            End Get
        End Property
        Protected Overrides ReadOnly Property Internal_Icon_24x24() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Path_24x24
            End Get
        End Property
        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Return New ToolStripMenuItem("Set one file path", Nothing, AddressOf Menu_SingleItemClicked)
        End Function
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return New ToolStripMenuItem("Set multiple file paths", Nothing, AddressOf Menu_MultipleItemClicked)
        End Function
        Private Sub Menu_SingleItemClicked(ByVal sender As Object, ByVal e As EventArgs)
            Dim ofdSingle = New OpenFileDialog()
            ofdSingle.Multiselect = False
            ofdSingle.Filter = FilePathFilter

            ' Cancel leaves the data untouched. On OK, the undo record is taken before Clear so
            ' the previous paths can be restored.
            If ofdSingle.ShowDialog() = DialogResult.OK Then
                RecordPersistentDataEvent("Set File Path")
                m_data_persistent.Clear()
                ' The chosen path becomes the only persistent entry.
                m_data_persistent.Add(New GH_String(ofdSingle.FileName))
                ExpireSolution(True)
            Else
                Return
            End If
        End Sub

        Private Sub Menu_MultipleItemClicked(ByVal sender As Object, ByVal e As EventArgs)
            Dim ofdMulti = New OpenFileDialog()
            ofdMulti.Multiselect = True
            ofdMulti.Filter = FilePathFilter

            If ofdMulti.ShowDialog() = DialogResult.OK Then
                RecordPersistentDataEvent("Set File Path")
                m_data_persistent.Clear()
                ' Each selected file becomes one entry, so selecting three files stores three
                ' paths.
                For Each path As String In ofdMulti.FileNames
                    m_data_persistent.Add(New GH_String(path))
                Next

                ExpireSolution(True)
            Else
                Return
            End If
        End Sub
#End Region

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Returns the same fixed GUID on every call, so all instances of this class share
                ' one identity.
                Return New Guid("{06953BDA-1D37-4d58-9B38-4B3C74E54C8F}")
            End Get
        End Property
    End Class
End Namespace
