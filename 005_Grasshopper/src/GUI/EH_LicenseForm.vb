' Shows a license agreement as a generated HTML page and records when the user accepts it. On
' load, GenerateLicense joins a title, two header paragraphs and six numbered clause sections into
' one HTML document for htmlContent, and the OK button starts disabled with the checkbox clear.
' Ticking the checkbox enables OK. Clicking OK stores LicenseAgreementAccepted as True, writes the
' settings out and ends the dialog with an OK result. Each clause section builds its own
' two-column EH_HtmlTable with identical layout settings and closes with a horizontal-rule
' separator.
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Plugin

Namespace Grasshopper.GUI

  Public Class EH_LicenseForm

    ''' <summary>
    ''' Resets the controls on every load so each showing starts unaccepted, whatever state the
    ''' controls held before.
    ''' </summary>
    Private Sub EH_LicenseForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
      Me.htmlContent.DocumentText = GenerateLicense()
      Me.btnOK.Enabled = False
      ' If the box was ticked, clearing it also raises CheckedChanged, which disables OK a second
      ' time; the outcome is the same either way.
      Me.chkEnableOK.Checked = False
    End Sub

#Region "View control methods"
    Private Sub chkEnableOK_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableOK.CheckedChanged
      ' OK follows the checkbox in both directions, so unticking the box disables OK again.
      Me.btnOK.Enabled = Me.chkEnableOK.Checked
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
      ' Repeats the checkbox test inside the click handler, so acceptance is never recorded while
      ' the box is clear, even if OK is enabled some other way.
      If (Me.chkEnableOK.Checked = False) Then Return
      ' The value is set before WritePersistentSettings so that the write includes it.
      EH_InstanceServer.SettingsServer.SetValue("LicenseAgreementAccepted", True)
      EH_InstanceServer.SettingsServer.WritePersistentSettings()
      ' Setting DialogResult on a modally shown form closes it and hands OK back to the caller.
      Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

#End Region

#Region "License generation methods"
    ''' <summary>
    ''' Builds the whole page as one string. The order of the appends below is the order in which
    ''' the text appears in htmlContent.
    ''' </summary>
    Private Function GenerateLicense() As String
      Dim a As String

      ' Create the HTML page header.
      a = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">" & ASSERT_Util.lf
      a &= "<HTML>" & ASSERT_Util.lf
      a &= "<BODY>" & ASSERT_Util.lf

      ' Generate the license header
#Region "header"
      ' The title ends in a horizontal rule, and the two header paragraphs follow it before any
      ' numbered clause.
      a &= LicenseTitle()
      a &= LicenseHeader_01()
      a &= LicenseHeader_02()
#End Region
      ' Generate the actual license 
#Region "conetent"
      ' Clause numbers are literal strings inside each section method (1 through 6), so these
      ' calls must stay in this order or the numbering will read out of sequence.
      a &= License_Definitions()
      a &= License_SoftwareLicense()
      a &= License_ProhibitedAndPermittedActions()
      a &= License_AllRightsReserved()
      a &= License_Warranty()
      a &= License_Liability()
#End Region


      ' Insert the footer
      a &= "</BODY>" & ASSERT_Util.lf
      ' Closes the tags opened at the top, after the last section's separator.
      a &= "</HTML>" & ASSERT_Util.lf

      ' The string is a complete HTML document, ready for DocumentText.
      Return a
    End Function
    ''' <summary>
    ''' Two centred headings, with the product name in a coloured font element, followed by a rule.
    ''' </summary>
    Private Function LicenseTitle() As String
      Return "<h5 align=""center""> Northwind Software Group </h5><br>" & ASSERT_Util.lf & _
              "<h4 align=""center""> <font color=""#3c9600"">GRASSHOPPER®</font> LICENSE AGREEMENT </h4><br><hr><br>" & ASSERT_Util.lf
    End Function
    ''' <summary>
    ''' The text sits inside a small element, and paragraphs are split by double line breaks instead
    ''' of p tags. The Cancel button named in the text is not handled in this form.
    ''' </summary>
    Private Function LicenseHeader_01() As String
      Return "<small>" & _
             "<b>Read carefully:</b> Northwind Software Group, (<u>""NSG""</u>) licenses this software (<u>""Grasshopper®""</u>) to you only upon the condition that you accept all of the terms contained in this software license agreement (<u>""Agreement""</u>). <br><br>" & ASSERT_Util.lf & _
             "By selecting the <u>I Accept</u> button below this agreement or by accessing or using all or any portion of Grasshopper you agree to enter into this agreement. A contract is then formed between NSG and either you personally, if you acquire Grasshopper for yourself, or the company or other legal entity for which you are acquiring Grasshopper. <br><br>" & ASSERT_Util.lf & _
             "If you do not agree or do not wish to bind yourself or the entity you represent: " & _
             "<br>(A) do not copy, upload, access or use Grasshopper; " & _
             "<br>(B) select the <u>Cancel</u> button below this agreement (which will cancel the loading of Grasshopper). " & _
             "</small> <br><br><br>" & ASSERT_Util.lf
    End Function
    ''' <summary>
    ''' Ends with a rule, which separates the header text from the first numbered section.
    ''' </summary>
    Private Function LicenseHeader_02() As String
      Return "<small>" & _
          "Copying, uploading, access or use of Grasshopper or any accompanying documentation or materials except as permitted by agreement is unauthorized and constitutes a material breach of this agreement and an infringement of the copyright and other intellectual property rights in such software and documentation. If you copy, upload, access or use all or any portion of Grasshopper or its user documentation without entering into this agreement or otherwise obtaining written permission of NSG, you are violating copyright and other intellectual property law. You may be liable to NSG for damages, and you may be subject to criminal penalties. " & _
          "</small> <br><br><hr><br>" & ASSERT_Util.lf
    End Function
    Private Function License_Definitions() As String
      ' In every section, the first two constructor arguments equal the ranges used by Content:
      ' here the first index runs 0 to 4 and the second 0 to 1. Adding a clause row therefore
      ' means raising the first argument as well.
      Dim nTable As New EH_HtmlTable(5, 2, False)

      ' These four layout values are repeated in all six sections so the tables line up; changing
      ' one means changing them all.
      nTable.Border = 0
      nTable.Padding = 5
      nTable.Width = 90
      nTable.ColumnWidth(0) = 5


      ' Column 0 holds the clause number as plain text. Row 0 is the section heading, and each
      ' later row is a subclause.
      nTable.Content(0, 0) = "1"
      nTable.Content(1, 0) = "1.1"
      nTable.Content(2, 0) = "1.2"
      nTable.Content(3, 0) = "1.3"
      nTable.Content(4, 0) = "1.4"

      ' Column 1 holds HTML markup. A doubled quote inside a VB literal produces one quote
      ' character in the page.
      nTable.Content(0, 1) = "<u>DEFINITIONS</u>"
      nTable.Content(1, 1) = "<u>""Access""</u> means to use or benefit from using the functionality of Grasshopper."
      nTable.Content(2, 1) = "<u>""NSG Materials""</u> is the collective term for the Software, User Documentation and Excluded Materials."
      nTable.Content(3, 1) = "<u>""Computer""</u> means a single electronic device with one or more central processing units (CPUs) that accepts information in digital or similar form and manipulates the information for a specific result based on a sequence of instructions."
      nTable.Content(4, 1) = "<u>""You""</u> means you personally (<i>i.e.</i>, the individual who reads and is prompted to accept this Agreement) if you acquire Grasshopper for yourself or the company or other legal entity for whom you acquire Grasshopper."

      ' Each section returns its table's FormatHtml output followed by the same break, rule and
      ' break separator.
      Return nTable.FormatHtml & "<br><hr><br>" & ASSERT_Util.lf
    End Function
    Private Function License_SoftwareLicense() As String
      ' A heading row plus a single clause row, so the table is 2 by 2.
      Dim nTable As New EH_HtmlTable(2, 2, False)

      nTable.Border = 0
      nTable.Padding = 5
      nTable.Width = 90
      nTable.ColumnWidth(0) = 5

      nTable.Content(0, 0) = "2"
      nTable.Content(1, 0) = "2.1"

      nTable.Content(0, 1) = "<u>SOFTWARE LICENSE</u>"
      nTable.Content(1, 1) = "<u>License Grant.</u> NSG grants you a non-sublicensable, limited license to use copies of Grasshopper, within the scope of the License Parameters. NSG's license grant is conditioned on Your continuous compliance with all license limitations and restrictions described in this Agreement. If you violate any of these limitations or restrictions, the license grant will automatically and immediately expire. The license descriptions in this Section 2 (Software License) define the scope of rights that NSG grants to you. Any usage of Grasshopper outside the scope of the applicable license grant constitutes an infringement of NSG’s intellectual property rights as well as a material breach of this Agreement. No license is granted under the terms of this Agreement if you did not lawfully acquire the Software."

      Return nTable.FormatHtml & "<br><hr><br>" & ASSERT_Util.lf
    End Function
    Private Function License_ProhibitedAndPermittedActions() As String
      ' Ten rows: the section heading, subheadings 3.1 and 3.2, and their numbered items are each
      ' a row of their own. For example, 3.2 is row 4 and 3.2.5 is row 9.
      Dim nTable As New EH_HtmlTable(10, 2, False)

      nTable.Border = 0
      nTable.Padding = 5
      nTable.Width = 90
      nTable.ColumnWidth(0) = 5

      nTable.Content(0, 0) = "3"
      nTable.Content(1, 0) = "3.1"
      nTable.Content(2, 0) = "3.1.1"
      nTable.Content(3, 0) = "3.1.2"
      nTable.Content(4, 0) = "3.2"
      nTable.Content(5, 0) = "3.2.1"
      nTable.Content(6, 0) = "3.2.2"
      nTable.Content(7, 0) = "3.2.3"
      nTable.Content(8, 0) = "3.2.4"
      nTable.Content(9, 0) = "3.2.5"

      nTable.Content(0, 1) = "<u>PERMITTED AND PROHIBITED ACTIONS</u>"
      nTable.Content(1, 1) = "<u>Permitted Actions.</u>"
      nTable.Content(2, 1) = "<u>Backup Copy.</u> With respect to any version of Grasshopper, you may make unlimited backup copies of Grasshopper for backup purposes in the event that your primary copy of Grasshopper becomes inoperable."
      nTable.Content(3, 1) = "<u>Installations.</u> With respect to any version of Grasshopper, you may install unlimited copies of Grasshopper for usage purposes."
      nTable.Content(4, 1) = "<u>Prohibited Actions.</u> NSG does not permit any of the following actions and you acknowledge that such actions shall be prohibited:"
      nTable.Content(5, 1) = "<u>Reverse Engineering.</u> You may not (and may not permit any third party to) reverse engineer, decompile, or disassemble Grasshopper."
      nTable.Content(6, 1) = "<u>Transfers.</u> You may not rent, loan, lease, sell, sublicense, or otherwise transfer all or any portion of Grasshopper, or any rights granted in this Agreement, to any other person without the prior written consent of NSG."
      nTable.Content(7, 1) = "<u>Notices.</u> You may not remove, alter, or obscure any proprietary notices, labels, or marks from the NSG Materials."
      nTable.Content(8, 1) = "<u>Modifications.</u> You may not modify or create derivative works based on the NSG Materials for any purpose."
      nTable.Content(9, 1) = "<u>Circumvention.</u> You may not utilize any equipment, device, software, or other means designed to circumvent or remove any form of copy protection used by NSG in connection with Grasshopper, or use Grasshopper together with any, authorization code, serial number, or other copy protection device not supplied by NSG directly or through an authorized distributor."

      Return nTable.FormatHtml & "<br><hr><br>" & ASSERT_Util.lf
    End Function
    Private Function License_AllRightsReserved() As String
      Dim nTable As New EH_HtmlTable(2, 2, False)

      nTable.Border = 0
      nTable.Padding = 5
      nTable.Width = 90
      nTable.ColumnWidth(0) = 5

      nTable.Content(0, 0) = "4"
      nTable.Content(0, 1) = "<u>ALL RIGHTS RESERVED</u>"

      nTable.Content(1, 0) = "4.1"
      ' Unlike sections 1 to 3, the clause text here is wrapped in its own small element inside
      ' the cell. Sections 5 and 6 do the same.
      nTable.Content(1, 1) = _
        "<small> " & _
          "Except as expressly provided otherwise in this Agreement, title, ownership and all rights and interest including, without limitation, patents, copyrights, trademarks, trade secrets and other intellectual property rights, in and to the NSG Materials and any authorized copies made by you remain with NSG. The structure, organization, and code of the NSG Materials are somewhat valuable trade secrets of NSG and you shall keep such trade secrets confidential. The Software and User Documentation are licensed, not given away for free. " & _
        "</small>" & ASSERT_Util.lf

      Return nTable.FormatHtml & "<br><hr><br>" & ASSERT_Util.lf
    End Function
    Private Function License_Warranty() As String
      Dim nTable As New EH_HtmlTable(2, 2, False)

      nTable.Border = 0
      nTable.Padding = 5
      nTable.Width = 90
      nTable.ColumnWidth(0) = 5

      nTable.Content(0, 0) = "5"
      nTable.Content(0, 1) = "<u>LIMITED WARRANTY AND DISCLAIMERS</u>"

      nTable.Content(1, 0) = "5.1"
      ' The heading and the clause text share the table, so 5.1 sits in row 1 under heading row 0.
      nTable.Content(1, 1) = _
        "<small>" & _
          "<u>Disclaimer</u> NSG makes and you receive no express warranties. Any statements or representations about the software and its functionality in the user documentation or any communication with you constitute technical information and not an express warranty or guarantee. In addition, NSG specifically disclaims any other warranty including, without limitation, the implied warranty of merchantability, fitness for a particular purpose and non-infringement. Without limiting the foregoing, NSG does not warrant that the operation of the software will be uninterrupted or error free. " & _
        "</small>" & ASSERT_Util.lf

      Return nTable.FormatHtml & "<br><hr><br>" & ASSERT_Util.lf
    End Function
    Private Function License_Liability() As String
      Dim nTable As New EH_HtmlTable(2, 2, False)

      nTable.Border = 0
      nTable.Padding = 5
      nTable.Width = 90
      nTable.ColumnWidth(0) = 5

      nTable.Content(0, 0) = "6"
      nTable.Content(0, 1) = "<u>LIMITATION OF LIABILITY</u>"

      nTable.Content(1, 0) = "6.1"
      ' Two paragraphs share one cell, split by a line break inside the small element.
      nTable.Content(1, 1) = _
        "<small> " & _
          "In no event shall NSG have any liability for any incidental, special, indirect, or consequential damages, loss of profits, revenue, data, or cost of cover. in addition, in no event shall the liability of nsg for any damages arising out of or in connection with the software, user documentation or this agreement exceed the amount paid or payable by you for the software directly responsible for such damages. The limitations of liability in this section 6 shall apply to any damages, however caused and regardless of the theory of liability, whether derived from contract, tort (including, but not limited to, negligence), or otherwise, even if NSG has been advised of the possibility of such damages and regardless of whether the limited remedies available hereunder fail of their essential purpose. " & _
          "<br>NSG shall have no responsibility or liability whatsoever arising from loss or theft of the software or the media on which the software is furnished to you. NSG shall not be obligated to replace any lost or stolen software or software media. You are solely responsible for safeguarding the software and the media on which the software is furnished. " & _
        "</small>" & ASSERT_Util.lf

      Return nTable.FormatHtml & "<br><hr><br>" & ASSERT_Util.lf
    End Function
#End Region

  End Class
End Namespace
