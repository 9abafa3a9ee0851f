' Builds a fixed HTML license text, shows it in a browser control when the form loads, and records
' acceptance only after the user ticks a checkbox and presses OK. On load, GenerateLicense is
' called, and it calls the section builders in a fixed order. Each builder returns a
' self-contained HTML fragment, and GenerateLicense appends them between the document's opening
' and closing tags. The checkbox and the OK button share one piece of state: the button's Enabled
' flag follows the checkbox. Pressing OK writes the "License:Accepted" setting, persists the
' settings, and then closes the dialog with an OK result.
Namespace Grasshopper.GUI
Partial Public Class GH_LicenseForm

  ''' <summary>
  ''' Every showing starts unaccepted. The HTML is rendered first, and then the button and checkbox
  ''' are reset, so an earlier acceptance in the same form instance is not carried over. Setting
  ''' Checked to False raises CheckedChanged only if the box was ticked, and in either case the
  ''' button ends up disabled.
  ''' </summary>
  Private Sub GH_LicenseForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    htmlContent.DocumentText = GenerateLicense()
    btnOK.Enabled = False
    chkEnableOK.Checked = False
  End Sub
  ''' <summary>
  ''' Keeps the OK button's enabled state equal to the checkbox state, so the dialog can only be
  ''' accepted while the box is ticked.
  ''' </summary>
  Private Sub chkEnableOK_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableOK.CheckedChanged
    btnOK.Enabled = chkEnableOK.Checked
  End Sub
  ''' <summary>
  ''' This guard checks the checkbox again rather than trusting the button's state. If the click
  ''' arrives while the box is unticked, nothing is saved and the dialog stays open.
  ''' </summary>
  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
    If (chkEnableOK.Checked = False) Then Return
    ' The setting is stored and written to persistent storage before DialogResult is set. Setting
    ' DialogResult closes a modal form, so acceptance is already saved when the caller resumes.
    Instances.Settings.SetValue("License:Accepted", True)
    Instances.Settings.WritePersistentSettings()
    Me.DialogResult = System.Windows.Forms.DialogResult.OK
  End Sub

  ''' <summary>
  ''' The order of the calls below is the order of the sections on screen. The section numbers live
  ''' inside each builder's own table, so moving a call here does not renumber anything.
  ''' </summary>
  Private Function GenerateLicense() As String
    Dim sRet As String
    ' Doubled quotes inside a VB string literal produce a single quote character, so the doctype
    ' line contains ordinary quoted identifiers.
    sRet = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">" & Environment.NewLine
    sRet &= "<HTML>" & Environment.NewLine
    sRet &= "<BODY>" & Environment.NewLine

    ' Each builder ends its fragment with Environment.NewLine, so the raw HTML keeps one section
    ' per line. That makes the raw source readable without affecting how it renders.
    sRet &= LicenseTitle()
    sRet &= LicenseHeader_01()
    sRet &= LicenseHeader_02()
    sRet &= License_Definitions()
    sRet &= License_SoftwareLicense()
    sRet &= License_ProhibitedAndPermittedActions()
    sRet &= License_AllRightsReserved()
    sRet &= License_Warranty()
    sRet &= License_Liability()

    sRet &= "</BODY>" & Environment.NewLine
    sRet &= "</HTML>" & Environment.NewLine

    Return sRet
  End Function
  ''' <summary>
  ''' Returns the centered heading lines, followed by a horizontal rule that separates them from the
  ''' header text.
  ''' </summary>
  Private Function LicenseTitle() As String
    Dim sRet As String
    sRet = "<h5 align=""center""> Northwind Software Group </h5><br>" & Environment.NewLine
    sRet &= "<h4 align=""center""> <font color=""#3c9600"">GRASSHOPPER®</font> LICENSE AGREEMENT </h4><br><hr><br>" & Environment.NewLine

    Return sRet
  End Function
  ''' <summary>
  ''' The introductory paragraphs are plain small-text markup rather than a numbered table. Line
  ''' breaks between paragraphs come from explicit br tags.
  ''' </summary>
  Private Function LicenseHeader_01() As String
    Dim sRet As String
    sRet = "<small><b>Read carefully:</b> Northwind Software Group, (<u>""NSG""</u>) licenses this software (<u>""Grasshopper®""</u>) to you only upon the condition that you accept all of the terms contained in this software license agreement (<u>""Agreement""</u>). <br><br>" & Environment.NewLine
    sRet &= "By selecting the <u>I Accept</u> button below this agreement or by accessing or using all or any portion of Grasshopper you agree to enter into this agreement. A contract is then formed between NSG and either you personally, if you acquire Grasshopper for yourself, or the company or other legal entity for which you are acquiring Grasshopper. <br><br>" & Environment.NewLine
    sRet &= "If you do not agree or do not wish to bind yourself or the entity you represent: <br>(A) do not copy, upload, access or use Grasshopper; <br>(B) select the <u>Cancel</u> button below this agreement (which will cancel the loading of Grasshopper). </small> <br><br><br>" & Environment.NewLine
    Return sRet
  End Function
  ''' <summary>
  ''' Returns one small-text paragraph, closed by a horizontal rule that separates the introduction
  ''' from the numbered sections.
  ''' </summary>
  Private Function LicenseHeader_02() As String
    Dim sRet As String
    sRet = "<small>Copying, uploading, access or use of Grasshopper or any accompanying documentation or materials except as permitted by agreement is unauthorized and constitutes a material breach of this agreement and an infringement of the copyright and other intellectual property rights in such software and documentation. If you copy, upload, access or use all or any portion of Grasshopper or its user documentation without entering into this agreement or otherwise obtaining written permission of NSG, you are violating copyright and other intellectual property law. You may be liable to NSG for damages, and you may be subject to criminal penalties. </small> <br><br><hr><br>" & Environment.NewLine
    Return sRet
  End Function
  ''' <summary>
  ''' Every numbered section follows the same layout, with the clause number in column 0 and the
  ''' clause text in column 1 of a two-column table. Border, padding, table width and first-column
  ''' width are set identically in each builder so the sections line up.
  ''' </summary>
  Private Function License_Definitions() As String

    ' The row count passed here must be one more than the highest row index used below. Here that
    ' is 5, for rows 0 to 4. Adding a clause means raising this number as well as filling the new
    ' row.
    Dim tabDef As New HTML.GH_HtmlTable(5, 2, False)
    tabDef.Border = 0
    tabDef.Padding = 5
    tabDef.Width = 90
    tabDef.ColumnWidth(0) = 5

    ' Row 0 holds the section number and its underlined heading. The rows after it hold the
    ' numbered sub-clauses in reading order.
    tabDef.Content(0, 0) = "1"
    tabDef.Content(1, 0) = "1.1"
    tabDef.Content(2, 0) = "1.2"
    tabDef.Content(3, 0) = "1.3"
    tabDef.Content(4, 0) = "1.4"

    tabDef.Content(0, 1) = "<u>DEFINITIONS</u>"
    tabDef.Content(1, 1) = "<u>""Access""</u> means to use or benefit from using the functionality of Grasshopper."
    tabDef.Content(2, 1) = "<u>""NSG Materials""</u> is the collective term for the Software, User Documentation and Excluded Materials."
    tabDef.Content(3, 1) = "<u>""Computer""</u> means a single electronic device with one or more central processing units (CPUs) that accepts information in digital or similar form and manipulates the information for a specific result based on a sequence of instructions."
    tabDef.Content(4, 1) = "<u>""You""</u> means you personally (<i>i.e.</i>, the individual who reads and is prompted to accept this Agreement) if you acquire Grasshopper for yourself or the company or other legal entity for whom you acquire Grasshopper."

    ' The table markup comes from FormatHtml, and a break plus horizontal rule is appended to
    ' separate it from the next section.
    Return tabDef.FormatHtml() & "<br><hr><br>" & Environment.NewLine
  End Function
  Private Function License_SoftwareLicense() As String

    ' Two rows: row 0 is the section heading and row 1 is the single clause 2.1.
    Dim tabSwLic As New HTML.GH_HtmlTable(2, 2, False)
    tabSwLic.Border = 0
    tabSwLic.Padding = 5
    tabSwLic.Width = 90
    tabSwLic.ColumnWidth(0) = 5

    tabSwLic.Content(0, 0) = "2"
    tabSwLic.Content(1, 0) = "2.1"

    tabSwLic.Content(0, 1) = "<u>SOFTWARE LICENSE</u>"
    tabSwLic.Content(1, 1) = "<u>License Grant.</u> NSG grants you a non-sublicensable, limited license to use copies of Grasshopper, within the scope of the License Parameters. NSG's license grant is conditioned on Your continuous compliance with all license limitations and restrictions described in this Agreement. If you violate any of these limitations or restrictions, the license grant will automatically and immediately expire. The license descriptions in this Section 2 (Software License) define the scope of rights that NSG grants to you. Any usage of Grasshopper outside the scope of the applicable license grant constitutes an infringement of NSG’s intellectual property rights as well as a material breach of this Agreement. No license is granted under the terms of this Agreement if you did not lawfully acquire the Software."

    Return tabSwLic.FormatHtml() & "<br><hr><br>" & Environment.NewLine
  End Function
  Private Function License_ProhibitedAndPermittedActions() As String

    ' Ten rows, indexed 0 to 9, hold the heading, two group headings (3.1 and 3.2) and their seven
    ' sub-clauses. The row numbering is kept flat, so the nesting shows only in the numbers typed
    ' into column 0.
    Dim tabPermission As New HTML.GH_HtmlTable(10, 2, False)
    tabPermission.Border = 0
    tabPermission.Padding = 5
    tabPermission.Width = 90
    tabPermission.ColumnWidth(0) = 5

    tabPermission.Content(0, 0) = "3"
    tabPermission.Content(1, 0) = "3.1"
    tabPermission.Content(2, 0) = "3.1.1"
    tabPermission.Content(3, 0) = "3.1.2"
    tabPermission.Content(4, 0) = "3.2"
    tabPermission.Content(5, 0) = "3.2.1"
    tabPermission.Content(6, 0) = "3.2.2"
    tabPermission.Content(7, 0) = "3.2.3"
    tabPermission.Content(8, 0) = "3.2.4"
    tabPermission.Content(9, 0) = "3.2.5"

    ' The group rows 3.1 and 3.2 carry only an underlined title, and the clauses under them follow
    ' on their own rows.
    tabPermission.Content(0, 1) = "<u>PERMITTED AND PROHIBITED ACTIONS</u>"
    tabPermission.Content(1, 1) = "<u>Permitted Actions.</u>"
    tabPermission.Content(2, 1) = "<u>Backup Copy.</u> With respect to any version of Grasshopper, you may make unlimited backup copies of Grasshopper for backup purposes in the event that your primary copy of Grasshopper becomes inoperable."
    tabPermission.Content(3, 1) = "<u>Installations.</u> With respect to any version of Grasshopper, you may install unlimited copies of Grasshopper for usage purposes."
    tabPermission.Content(4, 1) = "<u>Prohibited Actions.</u> NSG does not permit any of the following actions and you acknowledge that such actions shall be prohibited:"
    tabPermission.Content(5, 1) = "<u>Reverse Engineering.</u> You may not (and may not permit any third party to) reverse engineer, decompile, or disassemble Grasshopper."
    tabPermission.Content(6, 1) = "<u>Transfers.</u> You may not rent, loan, lease, sell, sublicense, or otherwise transfer all or any portion of Grasshopper, or any rights granted in this Agreement, to any other person without the prior written consent of NSG."
    tabPermission.Content(7, 1) = "<u>Notices.</u> You may not remove, alter, or obscure any proprietary notices, labels, or marks from the NSG Materials."
    tabPermission.Content(8, 1) = "<u>Modifications.</u> You may not modify or create derivative works based on the NSG Materials for any purpose."
    tabPermission.Content(9, 1) = "<u>Circumvention.</u> You may not utilize any equipment, device, software, or other means designed to circumvent or remove any form of copy protection used by NSG in connection with Grasshopper, or use Grasshopper together with any, authorization code, serial number, or other copy protection device not supplied by NSG directly or through an authorized distributor."

    Return tabPermission.FormatHtml() & "<br><hr><br>" & Environment.NewLine
  End Function
  Private Function License_AllRightsReserved() As String

    ' Two rows: the heading, plus clause 4.1.
    Dim tabReserved As New HTML.GH_HtmlTable(2, 2, False)
    tabReserved.Border = 0
    tabReserved.Padding = 5
    tabReserved.Width = 90
    tabReserved.ColumnWidth(0) = 5

    tabReserved.Content(0, 0) = "4"
    tabReserved.Content(0, 1) = "<u>ALL RIGHTS RESERVED</u>"

    tabReserved.Content(1, 0) = "4.1"
    ' Unlike sections 1 to 3, this clause text is wrapped in small tags. It also ends with a
    ' newline inside the cell content itself.
    tabReserved.Content(1, 1) = "<small> Except as expressly provided otherwise in this Agreement, title, ownership and all rights and interest including, without limitation, patents, copyrights, trademarks, trade secrets and other intellectual property rights, in and to the NSG Materials and any authorized copies made by you remain with NSG. The structure, organization, and code of the NSG Materials are somewhat valuable trade secrets of NSG and you shall keep such trade secrets confidential. The Software and User Documentation are licensed, not given away for free. </small>" & Environment.NewLine

    Return tabReserved.FormatHtml() & "<br><hr><br>" & Environment.NewLine
  End Function
  Private Function License_Warranty() As String

    ' Two rows: the heading, plus the single disclaimer clause 5.1.
    Dim tabWarranty As New HTML.GH_HtmlTable(2, 2, False)
    tabWarranty.Border = 0
    tabWarranty.Padding = 5
    tabWarranty.Width = 90
    tabWarranty.ColumnWidth(0) = 5

    tabWarranty.Content(0, 0) = "5"
    tabWarranty.Content(0, 1) = "<u>LIMITED WARRANTY AND DISCLAIMERS</u>"

    tabWarranty.Content(1, 0) = "5.1"
    tabWarranty.Content(1, 1) = "<small><u>Disclaimer</u> NSG makes and you receive no express warranties. Any statements or representations about the software and its functionality in the user documentation or any communication with you constitute technical information and not an express warranty or guarantee. In addition, NSG specifically disclaims any other warranty including, without limitation, the implied warranty of merchantability, fitness for a particular purpose and non-infringement. Without limiting the foregoing, NSG does not warrant that the operation of the software will be uninterrupted or error free. </small>" & Environment.NewLine

    Return tabWarranty.FormatHtml() & "<br><hr><br>" & Environment.NewLine
  End Function
  Private Function License_Liability() As String
    ' Two rows: the heading, plus clause 6.1. Inside that clause's text, a br tag splits the two
    ' paragraphs within one table cell.
    Dim tabLiability As New HTML.GH_HtmlTable(2, 2, False)
    tabLiability.Border = 0
    tabLiability.Padding = 5
    tabLiability.Width = 90
    tabLiability.ColumnWidth(0) = 5

    tabLiability.Content(0, 0) = "6"
    tabLiability.Content(0, 1) = "<u>LIMITATION OF LIABILITY</u>"

    tabLiability.Content(1, 0) = "6.1"
    tabLiability.Content(1, 1) = "<small> In no event shall NSG have any liability for any incidental, special, indirect, or consequential damages, loss of profits, revenue, data, or cost of cover. in addition, in no event shall the liability of nsg for any damages arising out of or in connection with the software, user documentation or this agreement exceed the amount paid or payable by you for the software directly responsible for such damages. The limitations of liability in this section 6 shall apply to any damages, however caused and regardless of the theory of liability, whether derived from contract, tort (including, but not limited to, negligence), or otherwise, even if NSG has been advised of the possibility of such damages and regardless of whether the limited remedies available hereunder fail of their essential purpose. <br>NSG shall have no responsibility or liability whatsoever arising from loss or theft of the software or the media on which the software is furnished to you. NSG shall not be obligated to replace any lost or stolen software or software media. You are solely responsible for safeguarding the software and the media on which the software is furnished. </small>" & Environment.NewLine

    ' This is the last section that GenerateLicense appends, so its trailing rule is the final
    ' element before the closing body tag.
    Return tabLiability.FormatHtml() & "<br><hr><br>" & Environment.NewLine
  End Function
End Class
End Namespace
