' The form collects a user object's naming, category and toolbar placement from its controls and
' hands them back through properties. Exposure combines the hidden box, the section slider and the
' dropdown box into one flags value, and InstanceDescription packs the five text fields. Each time
' the category or subcategory combo box drops down, it refills itself from the non-hidden proxies
' on the component server. Subcategories are therefore listed for whatever category text is
' current at that moment.
Imports Grasshopper.Kernel
Imports GH_IO.Serialization

Namespace Grasshopper.GUI
Partial Public Class GH_UserObjectProperties
  Inherits Form

  Private Sub GH_UserObjectProperties_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub

  Private Sub chkHidden_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkHidden.CheckedChanged
    ' A hidden object has no toolbar placement, so the section and dropdown controls are disabled
    ' while hidden is checked.
    chkDropDown.Enabled = Not (chkHidden.Checked)
    SliderSection.Enabled = Not (chkHidden.Checked)
  End Sub


  Public Property ObjectIcon() As Drawing.Bitmap
    Get
      Return pckIcon.Icon
    End Get
    Set(value As Drawing.Bitmap)
      pckIcon.Icon = value
    End Set
  End Property

  Public ReadOnly Property Exposure() As GH_Exposure
    Get
      Dim primary As GH_Exposure
      If Me.chkHidden.Checked Then
        primary = GH_Exposure.hidden
      Else
        primary = GH_Exposure.primary

        ' A slider value of 1, or any value outside 2 to 8, keeps primary; for example, 3 gives
        ' tertiary.
        Select Case Convert.ToInt32(Me.SliderSection.Value)
          Case 2
            primary = GH_Exposure.secondary
          Case 3
            primary = GH_Exposure.tertiary
          Case 4
            primary = GH_Exposure.quarternary
          Case 5
            primary = GH_Exposure.quinary
          Case 6
            primary = GH_Exposure.senary
          Case 7
            primary = GH_Exposure.septenary
          Case 8
            primary = GH_Exposure.octonary
        End Select

        If Me.chkDropDown.Checked Then
          ' Dropdown is OR-ed as a flag onto the chosen section, so slider 2 with dropdown checked
          ' yields secondary Or dropdown; hidden never gets it.
          primary = primary Or GH_Exposure.dropdown
        End If
      End If

      Return primary

    End Get
  End Property

  Public ReadOnly Property InstanceDescription() As GH_InstanceDescription
    Get
      Return New GH_InstanceDescription(Me.txtName.Text, Me.txtNickName.Text, Me.txtDescription.Text, Me.cmbCategory.Text, Me.cmbSubCategory.Text)
    End Get
  End Property

  Private Sub cmbCategory_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCategory.DropDown
    Dim list As New List(Of String)

    For Each proxy As IGH_ObjectProxy In Instances.ComponentServer.ObjectProxies
      If proxy.Exposure = GH_Exposure.hidden Then Continue For
      ' Each category is kept once before sorting; duplicates from many proxies are skipped.
      If list.Contains(proxy.Desc.Category) Then Continue For
      list.Add(proxy.Desc.Category)
    Next

    list.Sort()

    Me.cmbCategory.Items.Clear()
    Me.cmbCategory.Items.AddRange(list.ToArray())
  End Sub

  Private Sub cmbSubCategory_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSubCategory.DropDown
    Dim forcategory As String = Me.cmbCategory.Text
    Dim list As New List(Of String)

    For Each proxy As IGH_ObjectProxy In Instances.ComponentServer.ObjectProxies
      If proxy.Exposure = GH_Exposure.hidden Then Continue For
      ' The comparison is ordinal, so a typed category that differs only in case lists no
      ' subcategories.
      If Not proxy.Desc.Category.Equals(forcategory, StringComparison.Ordinal) Then Continue For
      If list.Contains(proxy.Desc.SubCategory) Then Continue For
      list.Add(proxy.Desc.SubCategory)
    Next

    list.Sort()

    Me.cmbSubCategory.Items.Clear()
    Me.cmbSubCategory.Items.AddRange(list.ToArray())
  End Sub

End Class
End Namespace
