' A dialog that shows two object proxies with the same ID side by side and records the resolution
' the user picks. A caller passes the loaded and conflicting proxies to SetupDialog before showing
' the form, which fills both label columns through SetupProxyInfo. The caller reads Solution after
' the form closes. Each button handler stores its choice and sets DialogResult to OK, which closes
' a modal form.
Imports System.IO
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI

  Public Class GH_ComponentGuidConflictDialog

    Protected m_loaded As Kernel.IGH_ObjectProxy
    Protected m_conflict As Kernel.IGH_ObjectProxy
    ''' <summary>
    ''' Stays Unset if the form closes without any handler running.
    ''' </summary>
    Protected m_solution As GH_GuidConflictSolution = GH_GuidConflictSolution.Unset

    Private Sub GH_ComponentGuidConflictDialog_Load(sender As Object, e As EventArgs) Handles Me.Load
      GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
      ' Skip All receives the initial focus.
      Me.btnSkipAll.Select()
    End Sub

    Public Sub SetupDialog(cLoaded As Kernel.IGH_ObjectProxy, cConflicted As Kernel.IGH_ObjectProxy)
      m_loaded = cLoaded
      m_conflict = cConflicted
      ' Doubled braces print literal braces around the ID, as in "Component ID conflict
      ' {<guid>}".
      Text = String.Format("Component ID conflict  {{{0}}}", cLoaded.Guid)
      SetupProxyInfo(cLoaded, lblLoadedName, lblLoadedIcon, lblLoadedType, lblLoadedVersion, lblLoadedAssembly)
      SetupProxyInfo(cConflicted, lblConflictingName, lblConflictingIcon, lblConflictingType, lblConflictingVersion, lblConflictingAssembly)
    End Sub

    Protected Shared Sub SetupProxyInfo(proxy As Kernel.IGH_ObjectProxy, name_label As Label, icon_label As Label, type_label As Label, version_label As Label, assembly_label As Label)
      name_label.Text = proxy.Desc.Name
      ' A null icon leaves the label's existing image in place.
      If (Not proxy.Icon Is Nothing) Then
        icon_label.Image = proxy.Icon
      End If
      type_label.Text = proxy.Type.FullName

      Dim assembly As Reflection.Assembly = proxy.Type.Assembly
      Dim asm As String
      Dim dateText As String

      ' When the location is not an existing file, placeholders replace the path and date, but the
      ' version is still read from the type's assembly.
      If File.Exists(proxy.Location) Then
        asm = proxy.Location
        dateText = String.Format("{0} {1}", File.GetLastWriteTime(asm).ToShortDateString, File.GetLastWriteTime(asm).ToLongTimeString)

        Dim adrs As String() = asm.Split(Path.DirectorySeparatorChar)
        Dim ind As Integer = adrs.GetUpperBound(0)
        ' Paths with more than six segments keep the root and the last four. For example,
        ' C:\a\b\c\d\e\f.gha splits into 7 parts, so ind=6, giving C:\…\c\d\e\f.gha.
        If ind > 5 Then
          asm = String.Format("{0}\…\{1}\{2}\{3}\{4}", adrs(0), adrs(ind - 3), adrs(ind - 2), adrs(ind - 1), adrs(ind))
        End If
      Else
        asm = "Assembly manifest could not be resolved…"
        dateText = "Assembly date could not be resolved…"
      End If

      version_label.Text = String.Format("{0}    {{{1}}}", dateText, assembly.GetName.Version)
      assembly_label.Text = asm
    End Sub

    ''' <summary>
    ''' Gets the Proxy that is already loaded in Grasshopper.
    ''' </summary>
    Public ReadOnly Property LoadedProxy As Kernel.IGH_ObjectProxy
      Get
        Return m_loaded
      End Get
    End Property

    Public ReadOnly Property ConflictingProxy As Kernel.IGH_ObjectProxy
      Get
        Return m_conflict
      End Get
    End Property

    Public ReadOnly Property Solution As GH_GuidConflictSolution
      Get
        Return m_solution
      End Get
    End Property

    Private Sub btnReplace_Click(sender As Object, e As EventArgs)
      m_solution = GH_GuidConflictSolution.Replace
      Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnReplaceAll_Click(sender As Object, e As EventArgs) Handles btnReplaceAll.Click
      ' The All variants differ from Replace and Skip only in the value stored.
      m_solution = GH_GuidConflictSolution.ReplaceAll
      Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnSkip_Click(sender As Object, e As EventArgs)
      m_solution = GH_GuidConflictSolution.Skip
      Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnSkipAll_Click(sender As Object, e As EventArgs) Handles btnSkipAll.Click
      m_solution = GH_GuidConflictSolution.SkipAll
      Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

  End Class

End Namespace
