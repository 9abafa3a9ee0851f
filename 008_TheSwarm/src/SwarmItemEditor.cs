/*
 * A Windows Forms dialog for editing a SwarmEntry, with project fields on one tab and author
 * fields on another. The constructor fills the author boxes from saved application settings, and
 * clicking OK writes them back. UpdateValidity runs on load and after each change to a required
 * field, and enables OK only when no required field is empty. Reading the SwarmEntry property
 * builds a new entry from the controls; assigning it copies an entry into the controls.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
namespace TheSwarm
{
  public class SwarmItemEditor : Form
  {
    #region Constructors
    /// <summary>
    /// InitializeComponent must run first: it creates the text boxes and wires their TextChanged
    /// handlers. Setting txtAuthorName here therefore already triggers UpdateValidity. m_validity
    /// is ready by then because field initializers run before the constructor body.
    /// </summary>
    public SwarmItemEditor()
    {
      InitializeComponent();
      this.txtAuthorName.Text = Properties.Settings.Default.txtAuthorName;
      this.txtAuthorEmail.Text = Properties.Settings.Default.txtAuthorEmail;
      this.txtAuthorCompany.Text = Properties.Settings.Default.txtAuthorCompany;
      this.txtAuthorAddress.Text = Properties.Settings.Default.txtAuthorAddress;
      this.txtAuthorWebsite.Text = Properties.Settings.Default.txtAuthorWebsite;
      this.txtAuthorFullName.Text = Properties.Settings.Default.txtAuthorFullName;
    }
    #endregion
    #region Event Handlers
    private void SwarmItemEditor_Load(object sender, EventArgs e)
    {
      this.UpdateValidity();
    }

    /// <summary>
    /// The button's DialogResult is OK, so the dialog closes after this runs. Author settings are
    /// saved only on this path; Cancel leaves the stored values unchanged.
    /// </summary>
    private void btnOK_Click(object sender, EventArgs e)
    {
      Properties.Settings.Default.txtAuthorName = this.txtAuthorName.Text;
      Properties.Settings.Default.txtAuthorFullName = this.txtAuthorFullName.Text;
      Properties.Settings.Default.txtAuthorCompany = this.txtAuthorCompany.Text;
      Properties.Settings.Default.txtAuthorEmail = this.txtAuthorEmail.Text;
      Properties.Settings.Default.txtAuthorWebsite = this.txtAuthorWebsite.Text;
      Properties.Settings.Default.txtAuthorAddress = this.txtAuthorAddress.Text;
      Properties.Settings.Default.Save();
    }
    /// <summary>
    /// The list is rebuilt from scratch on every call. For example, an empty name and an empty
    /// version add two messages, so OK is disabled. Keywords, e-mail, website, company, full name
    /// and address are never checked.
    /// </summary>
    private void UpdateValidity()
    {
      m_validity.Clear();
      if (this.txtProjectName.TextLength == 0)
      {
        m_validity.Add("You must supply a Project Name");
      }
      if (this.txtProjectVersion.TextLength == 0)
      {
        m_validity.Add("You must supply a Project Version");
      }
      if (this.txtDescription.TextLength == 0)
      {
        m_validity.Add("You must supply a Project Description");
      }
      if (this.brsIcon.Icon == null)
      {
        m_validity.Add("You must supply a Project Icon");
      }
      if (this.txtAuthorName.TextLength == 0)
      {
        m_validity.Add("You must supply an Author Name");
      }
      this.btnOK.Enabled = m_validity.Count == 0;
    }

    private void txtProjectName_TextChanged(object sender, EventArgs e)
    {
      this.UpdateValidity();
    }
    private void txtProjectVersion_TextChanged(object sender, EventArgs e)
    {
      this.UpdateValidity();
    }
    private void txtDescription_TextChanged(object sender, EventArgs e)
    {
      this.UpdateValidity();
    }
    private void brsIcon_IconChanged(object sender, EventArgs e)
    {
      this.UpdateValidity();
    }
    private void txtAuthorName_TextChanged(object sender, EventArgs e)
    {
      this.UpdateValidity();
    }

    #endregion
    #region Public Properties
    /// <summary>
    /// Each read creates fresh Guids for the author and the project, so two reads give entries with
    /// different ids. The project type is always set to assembly.
    /// </summary>
    public SwarmEntry SwarmEntry
    {
      get
      {
        var result = new SwarmEntry();
        result.Author.m_id = Guid.NewGuid();
        result.Author.Name = this.txtAuthorName.Text;
        result.Author.EMail = this.txtAuthorEmail.Text;
        result.Author.Website = this.txtAuthorWebsite.Text;
        result.Author.Address = this.txtAuthorAddress.Text;
        result.Author.Company = this.txtAuthorCompany.Text;
        result.Author.FullName = this.txtAuthorFullName.Text;

        result.Project.m_id = Guid.NewGuid();
        result.Project.m_type = SwarmProjectType.assembly;
        result.Project.Icon = this.brsIcon.Icon;
        result.Project.Name = this.txtProjectName.Text;
        result.Project.Description = this.txtDescription.Text;
        // Keywords are one per line and empty lines are skipped. For example, "a", "", "b" yields
        // the keys a and b.
        if (this.txtKeywords.TextLength > 0)
        {
          var lines = this.txtKeywords.Lines;
          foreach (var line in lines)
          {
            if ((line == null) || (line.Length == 0)) continue;
            result.Project.m_keys.Add(line);
          }
        }

        return result;
      }
      // Null is replaced by a new default entry. The version box is always reset to "1.0". The
      // keyword box is overwritten only when the entry has keys; otherwise its earlier text stays.
      // The TextChanged and IconChanged events these assignments raise refresh the validity state.
      set
      {
        if (value == null) value = new SwarmEntry();

        this.txtAuthorName.Text = value.Author.Name;
        this.txtAuthorEmail.Text = value.Author.EMail;
        this.txtAuthorWebsite.Text = value.Author.Website;
        this.txtAuthorAddress.Text = value.Author.Address;
        this.txtAuthorCompany.Text = value.Author.Company;
        this.txtAuthorFullName.Text = value.Author.FullName;

        this.brsIcon.Icon = value.Project.Icon;
        this.txtProjectName.Text = value.Project.Name;
        this.txtProjectVersion.Text = "1.0";
        this.txtDescription.Text = value.Project.Description;
        if (value.Project.m_keys.Count > 0)
        {
          this.txtKeywords.Text = string.Join(Environment.NewLine, value.Project.m_keys.ToArray());
        }
      }
    }
    #endregion

    /// <summary>
    /// Holds one message per missing required field. Only its count is read, to enable OK.
    /// </summary>
    private List<string> m_validity = new List<string>();

    #region UI Stuff
    /// <summary>
    /// Disposes the component container, which owns the tooltip, before the base form cleanup.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null)) components.Dispose();
      base.Dispose(disposing);
    }
    /// <summary>
    /// Minimum and maximum sizes share a height of 375, so the dialog can be resized only in width,
    /// from 375 to 2000.
    /// </summary>
    void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      System.Windows.Forms.Panel pnlButtons;
      this.btnOK = new System.Windows.Forms.Button();
      this.btnCancel = new System.Windows.Forms.Button();

      System.Windows.Forms.TableLayoutPanel tblFields;
      this.txtProjectVersion = new System.Windows.Forms.TextBox();
      System.Windows.Forms.Label lblProjectVersion;
      this.txtProjectName = new System.Windows.Forms.TextBox();
      System.Windows.Forms.Label lblProjectName;
      SwarmHorizontalSeparator swarmHorizontalSeparator1;
      System.Windows.Forms.Label lblDescription;
      this.txtDescription = new System.Windows.Forms.TextBox();
      System.Windows.Forms.Label lblKeywords;
      this.txtKeywords = new System.Windows.Forms.TextBox();
      SwarmHorizontalSeparator swarmHorizontalSeparator2;
      System.Windows.Forms.Label lblIcon;
      this.brsIcon = new SwarmIconBrowser();

      this.tooltip = new System.Windows.Forms.ToolTip(this.components);

      System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
      this.txtAuthorAddress = new System.Windows.Forms.TextBox();
      System.Windows.Forms.Label lblAuthorAddress;
      this.txtAuthorEmail = new System.Windows.Forms.TextBox();
      System.Windows.Forms.Label lblAuthorEmail;
      this.txtAuthorWebsite = new System.Windows.Forms.TextBox();
      this.txtAuthorFullName = new System.Windows.Forms.TextBox();
      System.Windows.Forms.Label lblAuthorFullName;
      this.txtAuthorName = new System.Windows.Forms.TextBox();
      System.Windows.Forms.Label lblAuthorName;
      SwarmHorizontalSeparator swarmHorizontalSeparator3;
      System.Windows.Forms.Label lblAuthorCompany;
      this.txtAuthorCompany = new System.Windows.Forms.TextBox();
      System.Windows.Forms.Label lblAuthorWebsite;
      this.tabPages = new System.Windows.Forms.TabControl();
      this.tabProject = new System.Windows.Forms.TabPage();
      this.tabAuthor = new System.Windows.Forms.TabPage();
      this.tabAccess = new System.Windows.Forms.TabPage();

      pnlButtons = new System.Windows.Forms.Panel();
      tblFields = new System.Windows.Forms.TableLayoutPanel();
      lblProjectVersion = new System.Windows.Forms.Label();
      lblProjectName = new System.Windows.Forms.Label();
      swarmHorizontalSeparator1 = new SwarmHorizontalSeparator();
      lblDescription = new System.Windows.Forms.Label();
      lblKeywords = new System.Windows.Forms.Label();
      swarmHorizontalSeparator2 = new SwarmHorizontalSeparator();
      lblIcon = new System.Windows.Forms.Label();
      tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
      lblAuthorAddress = new System.Windows.Forms.Label();
      lblAuthorEmail = new System.Windows.Forms.Label();
      lblAuthorFullName = new System.Windows.Forms.Label();
      lblAuthorName = new System.Windows.Forms.Label();
      swarmHorizontalSeparator3 = new SwarmHorizontalSeparator();
      lblAuthorCompany = new System.Windows.Forms.Label();
      lblAuthorWebsite = new System.Windows.Forms.Label();

      pnlButtons.SuspendLayout();
      tblFields.SuspendLayout();
      tableLayoutPanel1.SuspendLayout();
      this.tabPages.SuspendLayout();
      this.tabProject.SuspendLayout();
      this.tabAuthor.SuspendLayout();
      this.SuspendLayout();
      // 
      // pnlButtons
      // 
      pnlButtons.Controls.Add(this.btnOK);
      pnlButtons.Controls.Add(this.btnCancel);
      pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom;
      pnlButtons.Location = new System.Drawing.Point(3, 313);
      pnlButtons.Name = "pnlButtons";
      pnlButtons.Padding = new System.Windows.Forms.Padding(0, 8, 0, 0);
      pnlButtons.Size = new System.Drawing.Size(436, 32);
      pnlButtons.TabIndex = 0;
      // 
      // btnOK
      // 
      this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.btnOK.Dock = System.Windows.Forms.DockStyle.Right;
      this.btnOK.Location = new System.Drawing.Point(276, 8);
      this.btnOK.Name = "btnOK";
      this.btnOK.Size = new System.Drawing.Size(80, 24);
      this.btnOK.TabIndex = 1;
      this.btnOK.Text = "OK";
      this.btnOK.UseVisualStyleBackColor = true;
      this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
      // 
      // btnCancel
      // 
      this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.btnCancel.Dock = System.Windows.Forms.DockStyle.Right;
      this.btnCancel.Location = new System.Drawing.Point(356, 8);
      this.btnCancel.Name = "btnCancel";
      this.btnCancel.Size = new System.Drawing.Size(80, 24);
      this.btnCancel.TabIndex = 0;
      this.btnCancel.Text = "Cancel";
      this.btnCancel.UseVisualStyleBackColor = true;
      // 
      // tblFields
      // 
      tblFields.ColumnCount = 2;
      tblFields.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100F));
      tblFields.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
      tblFields.Controls.Add(this.txtProjectVersion, 1, 1);
      tblFields.Controls.Add(lblProjectVersion, 0, 1);
      tblFields.Controls.Add(this.txtProjectName, 1, 0);
      tblFields.Controls.Add(lblProjectName, 0, 0);
      tblFields.Controls.Add(swarmHorizontalSeparator1, 0, 2);
      tblFields.Controls.Add(lblDescription, 0, 3);
      tblFields.Controls.Add(this.txtDescription, 1, 3);
      tblFields.Controls.Add(lblKeywords, 0, 4);
      tblFields.Controls.Add(this.txtKeywords, 1, 4);
      tblFields.Controls.Add(swarmHorizontalSeparator2, 0, 5);
      tblFields.Controls.Add(lblIcon, 0, 6);
      tblFields.Controls.Add(this.brsIcon, 1, 6);
      tblFields.Dock = System.Windows.Forms.DockStyle.Fill;
      tblFields.Location = new System.Drawing.Point(3, 3);
      tblFields.Margin = new System.Windows.Forms.Padding(0);
      tblFields.Name = "tblFields";
      tblFields.Padding = new System.Windows.Forms.Padding(5);
      tblFields.RowCount = 8;
      tblFields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      tblFields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      tblFields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 8F));
      tblFields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
      tblFields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 120F));
      tblFields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 8F));
      tblFields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
      tblFields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
      tblFields.Size = new System.Drawing.Size(422, 278);
      tblFields.TabIndex = 1;
      // 
      // txtProjectVersion
      // 
      this.txtProjectVersion.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtProjectVersion.Location = new System.Drawing.Point(105, 25);
      this.txtProjectVersion.Margin = new System.Windows.Forms.Padding(0);
      this.txtProjectVersion.Name = "txtProjectVersion";
      this.txtProjectVersion.Size = new System.Drawing.Size(312, 20);
      this.txtProjectVersion.TabIndex = 10;
      this.txtProjectVersion.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
      this.tooltip.SetToolTip(this.txtProjectVersion, "Project Version. Try to adhere to a <major.minor> format");
      this.txtProjectVersion.TextChanged += new System.EventHandler(this.txtProjectVersion_TextChanged);
      // 
      // lblProjectVersion
      // 
      lblProjectVersion.Dock = System.Windows.Forms.DockStyle.Fill;
      lblProjectVersion.Location = new System.Drawing.Point(10, 25);
      lblProjectVersion.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblProjectVersion.Name = "lblProjectVersion";
      lblProjectVersion.Size = new System.Drawing.Size(95, 20);
      lblProjectVersion.TabIndex = 9;
      lblProjectVersion.Text = "Version";
      lblProjectVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // txtProjectName
      // 
      this.txtProjectName.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtProjectName.Location = new System.Drawing.Point(105, 5);
      this.txtProjectName.Margin = new System.Windows.Forms.Padding(0);
      this.txtProjectName.Name = "txtProjectName";
      this.txtProjectName.Size = new System.Drawing.Size(312, 20);
      this.txtProjectName.TabIndex = 3;
      this.txtProjectName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
      this.tooltip.SetToolTip(this.txtProjectName, "Project Name");
      this.txtProjectName.TextChanged += new System.EventHandler(this.txtProjectName_TextChanged);
      // 
      // lblProjectName
      // 
      lblProjectName.Dock = System.Windows.Forms.DockStyle.Fill;
      lblProjectName.Location = new System.Drawing.Point(10, 5);
      lblProjectName.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblProjectName.Name = "lblProjectName";
      lblProjectName.Size = new System.Drawing.Size(95, 20);
      lblProjectName.TabIndex = 2;
      lblProjectName.Text = "Name";
      lblProjectName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // swarmHorizontalSeparator1
      // 
      tblFields.SetColumnSpan(swarmHorizontalSeparator1, 2);
      swarmHorizontalSeparator1.Dock = System.Windows.Forms.DockStyle.Fill;
      swarmHorizontalSeparator1.Location = new System.Drawing.Point(5, 45);
      swarmHorizontalSeparator1.Margin = new System.Windows.Forms.Padding(0);
      swarmHorizontalSeparator1.Name = "swarmHorizontalSeparator1";
      swarmHorizontalSeparator1.Size = new System.Drawing.Size(412, 8);
      swarmHorizontalSeparator1.TabIndex = 11;
      // 
      // lblDescription
      // 
      lblDescription.Dock = System.Windows.Forms.DockStyle.Fill;
      lblDescription.Location = new System.Drawing.Point(10, 53);
      lblDescription.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblDescription.Name = "lblDescription";
      lblDescription.Size = new System.Drawing.Size(95, 50);
      lblDescription.TabIndex = 4;
      lblDescription.Text = "Description";
      lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // txtDescription
      // 
      this.txtDescription.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtDescription.Location = new System.Drawing.Point(105, 53);
      this.txtDescription.Margin = new System.Windows.Forms.Padding(0);
      this.txtDescription.Multiline = true;
      this.txtDescription.Name = "txtDescription";
      this.txtDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
      this.txtDescription.Size = new System.Drawing.Size(312, 50);
      this.txtDescription.TabIndex = 5;
      this.tooltip.SetToolTip(this.txtDescription, "Supply a brief description of the project");
      this.txtDescription.TextChanged += new System.EventHandler(this.txtDescription_TextChanged);
      // 
      // lblKeywords
      // 
      lblKeywords.Dock = System.Windows.Forms.DockStyle.Fill;
      lblKeywords.Location = new System.Drawing.Point(10, 103);
      lblKeywords.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblKeywords.Name = "lblKeywords";
      lblKeywords.Size = new System.Drawing.Size(95, 120);
      lblKeywords.TabIndex = 6;
      lblKeywords.Text = "Keywords";
      lblKeywords.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // txtKeywords
      // 
      this.txtKeywords.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtKeywords.Location = new System.Drawing.Point(105, 103);
      this.txtKeywords.Margin = new System.Windows.Forms.Padding(0);
      this.txtKeywords.Multiline = true;
      this.txtKeywords.Name = "txtKeywords";
      this.txtKeywords.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
      this.txtKeywords.Size = new System.Drawing.Size(312, 120);
      this.txtKeywords.TabIndex = 7;
      this.tooltip.SetToolTip(this.txtKeywords, "Supply a list of optional keywords (one per line)");
      // 
      // swarmHorizontalSeparator2
      // 
      tblFields.SetColumnSpan(swarmHorizontalSeparator2, 2);
      swarmHorizontalSeparator2.Dock = System.Windows.Forms.DockStyle.Fill;
      swarmHorizontalSeparator2.Location = new System.Drawing.Point(5, 223);
      swarmHorizontalSeparator2.Margin = new System.Windows.Forms.Padding(0);
      swarmHorizontalSeparator2.Name = "swarmHorizontalSeparator2";
      swarmHorizontalSeparator2.Size = new System.Drawing.Size(412, 8);
      swarmHorizontalSeparator2.TabIndex = 12;
      // 
      // lblIcon
      // 
      lblIcon.Dock = System.Windows.Forms.DockStyle.Fill;
      lblIcon.Location = new System.Drawing.Point(10, 231);
      lblIcon.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblIcon.Name = "lblIcon";
      lblIcon.Size = new System.Drawing.Size(95, 36);
      lblIcon.TabIndex = 8;
      lblIcon.Text = "Icon";
      lblIcon.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // brsIcon
      // 
      this.brsIcon.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
      this.brsIcon.Dock = System.Windows.Forms.DockStyle.Fill;
      this.brsIcon.Icon = null;
      this.brsIcon.IconPath = null;
      this.brsIcon.Location = new System.Drawing.Point(105, 231);
      this.brsIcon.Margin = new System.Windows.Forms.Padding(0);
      this.brsIcon.Name = "brsIcon";
      this.brsIcon.Size = new System.Drawing.Size(312, 36);
      this.brsIcon.TabIndex = 13;
      this.brsIcon.IconChanged += new System.EventHandler(this.brsIcon_IconChanged);
      // 
      // tableLayoutPanel1
      // 
      tableLayoutPanel1.ColumnCount = 2;
      tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100F));
      tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
      tableLayoutPanel1.Controls.Add(this.txtAuthorAddress, 1, 6);
      tableLayoutPanel1.Controls.Add(lblAuthorAddress, 0, 6);
      tableLayoutPanel1.Controls.Add(this.txtAuthorEmail, 1, 5);
      tableLayoutPanel1.Controls.Add(lblAuthorEmail, 0, 5);
      tableLayoutPanel1.Controls.Add(this.txtAuthorWebsite, 1, 4);
      tableLayoutPanel1.Controls.Add(this.txtAuthorFullName, 1, 1);
      tableLayoutPanel1.Controls.Add(lblAuthorFullName, 0, 1);
      tableLayoutPanel1.Controls.Add(this.txtAuthorName, 1, 0);
      tableLayoutPanel1.Controls.Add(lblAuthorName, 0, 0);
      tableLayoutPanel1.Controls.Add(swarmHorizontalSeparator3, 0, 2);
      tableLayoutPanel1.Controls.Add(lblAuthorCompany, 0, 3);
      tableLayoutPanel1.Controls.Add(this.txtAuthorCompany, 1, 3);
      tableLayoutPanel1.Controls.Add(lblAuthorWebsite, 0, 4);
      tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
      tableLayoutPanel1.Location = new System.Drawing.Point(3, 3);
      tableLayoutPanel1.Margin = new System.Windows.Forms.Padding(0);
      tableLayoutPanel1.Name = "tableLayoutPanel1";
      tableLayoutPanel1.Padding = new System.Windows.Forms.Padding(5);
      tableLayoutPanel1.RowCount = 8;
      tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 8F));
      tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 80F));
      tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      tableLayoutPanel1.Size = new System.Drawing.Size(422, 278);
      tableLayoutPanel1.TabIndex = 2;
      // 
      // txtAuthorAddress
      // 
      this.txtAuthorAddress.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtAuthorAddress.Location = new System.Drawing.Point(105, 113);
      this.txtAuthorAddress.Margin = new System.Windows.Forms.Padding(0);
      this.txtAuthorAddress.Multiline = true;
      this.txtAuthorAddress.Name = "txtAuthorAddress";
      this.txtAuthorAddress.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
      this.txtAuthorAddress.Size = new System.Drawing.Size(312, 80);
      this.txtAuthorAddress.TabIndex = 17;
      this.tooltip.SetToolTip(this.txtAuthorAddress, "Optional author address fields");
      // 
      // lblAuthorAddress
      // 
      lblAuthorAddress.Dock = System.Windows.Forms.DockStyle.Fill;
      lblAuthorAddress.Location = new System.Drawing.Point(10, 113);
      lblAuthorAddress.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblAuthorAddress.Name = "lblAuthorAddress";
      lblAuthorAddress.Size = new System.Drawing.Size(95, 80);
      lblAuthorAddress.TabIndex = 16;
      lblAuthorAddress.Text = "Address";
      lblAuthorAddress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // txtAuthorEmail
      // 
      this.txtAuthorEmail.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtAuthorEmail.Location = new System.Drawing.Point(105, 93);
      this.txtAuthorEmail.Margin = new System.Windows.Forms.Padding(0);
      this.txtAuthorEmail.Name = "txtAuthorEmail";
      this.txtAuthorEmail.Size = new System.Drawing.Size(312, 20);
      this.txtAuthorEmail.TabIndex = 15;
      this.tooltip.SetToolTip(this.txtAuthorEmail, "Optional author e-mail contact");
      // 
      // lblAuthorEmail
      // 
      lblAuthorEmail.Dock = System.Windows.Forms.DockStyle.Fill;
      lblAuthorEmail.Location = new System.Drawing.Point(10, 93);
      lblAuthorEmail.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblAuthorEmail.Name = "lblAuthorEmail";
      lblAuthorEmail.Size = new System.Drawing.Size(95, 20);
      lblAuthorEmail.TabIndex = 14;
      lblAuthorEmail.Text = "E-Mail";
      lblAuthorEmail.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // txtAuthorWebsite
      // 
      this.txtAuthorWebsite.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtAuthorWebsite.Location = new System.Drawing.Point(105, 73);
      this.txtAuthorWebsite.Margin = new System.Windows.Forms.Padding(0);
      this.txtAuthorWebsite.Name = "txtAuthorWebsite";
      this.txtAuthorWebsite.Size = new System.Drawing.Size(312, 20);
      this.txtAuthorWebsite.TabIndex = 13;
      this.tooltip.SetToolTip(this.txtAuthorWebsite, "Optional Web-space address");
      // 
      // txtAuthorFullName
      // 
      this.txtAuthorFullName.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtAuthorFullName.Location = new System.Drawing.Point(105, 25);
      this.txtAuthorFullName.Margin = new System.Windows.Forms.Padding(0);
      this.txtAuthorFullName.Name = "txtAuthorFullName";
      this.txtAuthorFullName.Size = new System.Drawing.Size(312, 20);
      this.txtAuthorFullName.TabIndex = 10;
      this.txtAuthorFullName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
      this.tooltip.SetToolTip(this.txtAuthorFullName, "Full Name of Author");
      // 
      // lblAuthorFullName
      // 
      lblAuthorFullName.Dock = System.Windows.Forms.DockStyle.Fill;
      lblAuthorFullName.Location = new System.Drawing.Point(10, 25);
      lblAuthorFullName.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblAuthorFullName.Name = "lblAuthorFullName";
      lblAuthorFullName.Size = new System.Drawing.Size(95, 20);
      lblAuthorFullName.TabIndex = 9;
      lblAuthorFullName.Text = "Full Name";
      lblAuthorFullName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // txtAuthorName
      // 
      this.txtAuthorName.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtAuthorName.Location = new System.Drawing.Point(105, 5);
      this.txtAuthorName.Margin = new System.Windows.Forms.Padding(0);
      this.txtAuthorName.Name = "txtAuthorName";
      this.txtAuthorName.Size = new System.Drawing.Size(312, 20);
      this.txtAuthorName.TabIndex = 3;
      this.txtAuthorName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
      this.tooltip.SetToolTip(this.txtAuthorName, "Author Name");
      this.txtAuthorName.TextChanged += new System.EventHandler(this.txtAuthorName_TextChanged);
      // 
      // lblAuthorName
      // 
      lblAuthorName.Dock = System.Windows.Forms.DockStyle.Fill;
      lblAuthorName.Location = new System.Drawing.Point(10, 5);
      lblAuthorName.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblAuthorName.Name = "lblAuthorName";
      lblAuthorName.Size = new System.Drawing.Size(95, 20);
      lblAuthorName.TabIndex = 2;
      lblAuthorName.Text = "Name";
      lblAuthorName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // swarmHorizontalSeparator3
      // 
      tableLayoutPanel1.SetColumnSpan(swarmHorizontalSeparator3, 2);
      swarmHorizontalSeparator3.Dock = System.Windows.Forms.DockStyle.Fill;
      swarmHorizontalSeparator3.Location = new System.Drawing.Point(5, 45);
      swarmHorizontalSeparator3.Margin = new System.Windows.Forms.Padding(0);
      swarmHorizontalSeparator3.Name = "swarmHorizontalSeparator3";
      swarmHorizontalSeparator3.Size = new System.Drawing.Size(412, 8);
      swarmHorizontalSeparator3.TabIndex = 11;
      // 
      // lblAuthorCompany
      // 
      lblAuthorCompany.Dock = System.Windows.Forms.DockStyle.Fill;
      lblAuthorCompany.Location = new System.Drawing.Point(10, 53);
      lblAuthorCompany.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblAuthorCompany.Name = "lblAuthorCompany";
      lblAuthorCompany.Size = new System.Drawing.Size(95, 20);
      lblAuthorCompany.TabIndex = 4;
      lblAuthorCompany.Text = "Company";
      lblAuthorCompany.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // txtAuthorCompany
      // 
      this.txtAuthorCompany.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtAuthorCompany.Location = new System.Drawing.Point(105, 53);
      this.txtAuthorCompany.Margin = new System.Windows.Forms.Padding(0);
      this.txtAuthorCompany.Name = "txtAuthorCompany";
      this.txtAuthorCompany.Size = new System.Drawing.Size(312, 20);
      this.txtAuthorCompany.TabIndex = 5;
      this.tooltip.SetToolTip(this.txtAuthorCompany, "Optional Company name");
      // 
      // lblAuthorWebsite
      // 
      lblAuthorWebsite.Dock = System.Windows.Forms.DockStyle.Fill;
      lblAuthorWebsite.Location = new System.Drawing.Point(10, 73);
      lblAuthorWebsite.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
      lblAuthorWebsite.Name = "lblAuthorWebsite";
      lblAuthorWebsite.Size = new System.Drawing.Size(95, 20);
      lblAuthorWebsite.TabIndex = 6;
      lblAuthorWebsite.Text = "Webspace";
      lblAuthorWebsite.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // tabPages
      // 
      this.tabPages.Controls.Add(this.tabProject);
      this.tabPages.Controls.Add(this.tabAuthor);
      this.tabPages.Controls.Add(this.tabAccess);
      this.tabPages.Dock = System.Windows.Forms.DockStyle.Fill;
      this.tabPages.Location = new System.Drawing.Point(3, 3);
      this.tabPages.Name = "tabPages";
      this.tabPages.SelectedIndex = 0;
      this.tabPages.Size = new System.Drawing.Size(436, 310);
      this.tabPages.TabIndex = 2;
      // 
      // tabProject
      // 
      this.tabProject.Controls.Add(tblFields);
      this.tabProject.Location = new System.Drawing.Point(4, 22);
      this.tabProject.Name = "tabProject";
      this.tabProject.Padding = new System.Windows.Forms.Padding(3);
      this.tabProject.Size = new System.Drawing.Size(428, 284);
      this.tabProject.TabIndex = 0;
      this.tabProject.Text = "Project";
      this.tabProject.UseVisualStyleBackColor = true;
      // 
      // tabAuthor
      // 
      this.tabAuthor.Controls.Add(tableLayoutPanel1);
      this.tabAuthor.Location = new System.Drawing.Point(4, 22);
      this.tabAuthor.Name = "tabAuthor";
      this.tabAuthor.Padding = new System.Windows.Forms.Padding(3);
      this.tabAuthor.Size = new System.Drawing.Size(428, 284);
      this.tabAuthor.TabIndex = 1;
      this.tabAuthor.Text = "Author";
      this.tabAuthor.UseVisualStyleBackColor = true;
      // 
      // tabAccess
      // 
      this.tabAccess.Location = new System.Drawing.Point(4, 22);
      this.tabAccess.Name = "tabAccess";
      this.tabAccess.Size = new System.Drawing.Size(428, 284);
      this.tabAccess.TabIndex = 2;
      this.tabAccess.Text = "Access";
      this.tabAccess.UseVisualStyleBackColor = true;
      // 
      // SwarmItemEditor
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(442, 348);
      this.Controls.Add(this.tabPages);
      this.Controls.Add(pnlButtons);
      this.MaximizeBox = false;
      this.MaximumSize = new System.Drawing.Size(2000, 375);
      this.MinimizeBox = false;
      this.MinimumSize = new System.Drawing.Size(375, 375);
      this.Name = "SwarmItemEditor";
      this.Padding = new System.Windows.Forms.Padding(3);
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
      this.Text = "Swarm Entry Editor";
      this.Load += new System.EventHandler(this.SwarmItemEditor_Load);
      pnlButtons.ResumeLayout(false);
      tblFields.ResumeLayout(false);
      tblFields.PerformLayout();
      tableLayoutPanel1.ResumeLayout(false);
      tableLayoutPanel1.PerformLayout();
      this.tabPages.ResumeLayout(false);
      this.tabProject.ResumeLayout(false);
      this.tabAuthor.ResumeLayout(false);
      this.ResumeLayout(false);
    }

    /// <summary>
    /// Container passed to the ToolTip constructor, so the tooltip is released in Dispose.
    /// </summary>
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.Button btnOK;
    private System.Windows.Forms.Button btnCancel;
    private System.Windows.Forms.TextBox txtProjectName;
    private System.Windows.Forms.TextBox txtDescription;
    private System.Windows.Forms.TextBox txtKeywords;
    private System.Windows.Forms.ToolTip tooltip;
    private System.Windows.Forms.TabControl tabPages;
    private System.Windows.Forms.TabPage tabProject;
    private System.Windows.Forms.TabPage tabAuthor;
    private System.Windows.Forms.TabPage tabAccess;
    private System.Windows.Forms.TextBox txtProjectVersion;
    private SwarmIconBrowser brsIcon;
    private System.Windows.Forms.TextBox txtAuthorFullName;
    private System.Windows.Forms.TextBox txtAuthorName;
    private System.Windows.Forms.TextBox txtAuthorCompany;
    private System.Windows.Forms.TextBox txtAuthorWebsite;
    private System.Windows.Forms.TextBox txtAuthorEmail;
    private System.Windows.Forms.TextBox txtAuthorAddress;
    #endregion
  }
}
