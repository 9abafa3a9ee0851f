' Builds a plain-text listing of every loaded component and shows it in a read-only dialog.
' Proxies from the component server are written in three sections. The first holds non-hidden
' components, the second holds hidden ones, and the third is a table of each component's Guid hash
' code sorted by value, where equal neighbouring hashes are flagged as conflicts. All text goes
' into one StringBuilder in that order and is shown only once complete.
#Region "Namespaces"

Imports System.Text
Imports RMA.Rhino
Imports Grasshopper.GUI
Imports System.Windows.Forms
Imports Grasshopper.Plugin
Imports Grasshopper.Kernel
#End Region

Namespace Grasshopper.Plugin
Public Class GH_GrasshopperComponentDumpCommand
    Inherits MRhinoCommand

#Region "overrides"
    Public Overrides Function CommandUUID() As System.Guid
        Return New Guid("{F4DA3769-2781-4dbd-A160-B982009AA811}")
    End Function

    Public Overrides Function EnglishCommandName() As String
        Return "GrasshopperComponentList"
    End Function

    Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As IRhinoCommand.result

        Dim obj_pool As IList(Of IGH_ObjectProxy) = GH_InstanceServer.ComponentServer.ObjectProxies

        ' 10000 is only an initial capacity; the builder grows as needed.
        Dim str_master As New StringBuilder(10000)
        str_master.AppendLine(String.Format("// Grasshopper ({0}) Component Library", Versioning.Version.ToString))
        str_master.AppendLine(String.Format("// Dump created on: {0}, {1}", Date.Now.ToLongDateString, Date.Now.ToLongTimeString))
        str_master.AppendLine("")

        str_master.AppendLine("")
        str_master.AppendLine("// Components (name :: category.subcategory {id}")
        str_master.AppendLine("{")
        ' The same pool is walked twice, once per exposure group, so each proxy appears in exactly
        ' one of the two sections.
        For Each proxy As IGH_ObjectProxy In obj_pool
            If Not proxy.Exposure = GH_Exposure.hidden Then str_master.AppendLine(ComponentListDescription(proxy))
        Next
        str_master.AppendLine("}")
        str_master.AppendLine("")

        str_master.AppendLine("")

        str_master.AppendLine("// Hidden components...")
        str_master.AppendLine("{")
        For Each proxy As IGH_ObjectProxy In obj_pool
            If proxy.Exposure = GH_Exposure.hidden Then str_master.AppendLine(ComponentListDescription(proxy))
        Next
        str_master.AppendLine("}")
        str_master.AppendLine("")

        str_master.AppendLine("")

        ' hashes and guids are parallel arrays: index i of each describes the same proxy.
        Dim hashes(obj_pool.Count - 1) As Integer
        Dim guids(obj_pool.Count - 1) As Guid
        For i As Integer = 0 To obj_pool.Count - 1
            hashes(i) = obj_pool(i).Guid.GetHashCode
            guids(i) = obj_pool(i).Guid
        Next
        ' Array.Sort with a keys array reorders guids along with hashes, so each pair stays
        ' matched and equal hashes end up next to each other.
        Array.Sort(hashes, guids)

        str_master.AppendLine("// Component hash table  (hash, {id})")
        str_master.AppendLine("{")
        For i As Integer = 0 To hashes.Length - 1

            Dim hash As String = Math.Abs(hashes(i)).ToString
            Dim gid As String = guids(i).ToString
            Dim comment As String = String.Empty
            ' Because the arrays are sorted, any guids sharing a hash code are adjacent; every
            ' entry after the first of such a run gets the mark.
            If i > 0 AndAlso hashes(i) = hashes(i - 1) Then comment = "  hash conflict!"

            ' The magnitude is zero-padded to ten digits and then signed, e.g. hash -12345 becomes
            ' "-0000012345", so all entries have the same width.
            If hash.Length < 10 Then hash = New String("0"c, 10 - hash.Length) & hash
            If hashes(i) < 0 Then
                hash = "-" & hash
            Else
                hash = "+" & hash
            End If

            str_master.AppendLine(String.Format("  {0}, {{{1}}}{2}", hash, gid, comment))

        Next
        str_master.AppendLine("}")

        Dim dialog As New GH_SimpleTextDialog
        GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)
        ' A read-only text box normally takes a greyed background; resetting it to Window keeps it
        ' looking normal, and DeselectAll stops the text opening fully selected.
        dialog.txtContent.ReadOnly = True
        dialog.txtContent.BackColor = System.Drawing.SystemColors.Window
        dialog.txtContent.Text = str_master.ToString
        dialog.txtContent.DeselectAll()
        dialog.ShowDialog(RhUtil.RhinoApp.MainWnd)

        Return IRhinoCommand.result.success

    End Function

#End Region

#Region "aux"
    ''' <summary>
    ''' Pads names shorter than 30 characters with spaces and cuts longer ones to 29 characters plus
    ''' an ellipsis, so the category column always starts at the same place; e.g. a 35-character
    ''' name keeps its first 29 characters.
    ''' </summary>
    Private Function ComponentListDescription(ByVal proxy As IGH_ObjectProxy) As String
        Dim name As String = proxy.Desc.Name
        If name.Length < 30 Then
            name &= New String(" "c, 30 - name.Length)
        ElseIf name.Length > 30 Then
            name = name.Substring(0, 29) & "…"
        End If

        Return String.Format("  {0} :: {1}.{2} {{{3}}}", name, proxy.Desc.Category, proxy.Desc.SubCategory, proxy.Guid)
    End Function

#End Region

End Class
End Namespace
