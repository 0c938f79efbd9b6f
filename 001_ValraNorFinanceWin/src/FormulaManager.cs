/*
 * A modal dialog for editing a list of formula strings that it stores joined with '#'. ShowForm
 * loads the caller's formulas into the list box and builds the favorites drop-down from them.
 * Picking a favorite, or choosing one through the SelectFormula dialog, appends an entry and
 * selects it. Selecting an entry spreads its parameters into the five text boxes via
 * SelectParameter, and leaving any box writes them back into that entry.
 */
namespace ValraNor.Finance.Win
{
    using System;
    using System.Drawing;
    using System.Text;
    using System.Windows.Forms;

    public class FormulaManager : Form
    {
        private Button btnCancel;
        private GroupBox gbCurrent;
        private GroupBox gbParameter;
        private TextBox tbP4;
        private TextBox tbP3;
        private TextBox tbP2;
        private TextBox tbP1;
        private Button btnDelete;
        private Button btnOK;
        private Button btnMore;
        private TextBox tbP5;
        /// <summary>
        /// Raised around list changes made in code, such as a removal or an in-place replacement,
        /// so lbOverlayList_SelectedIndexChanged does not reload the text boxes during them.
        /// </summary>
        private bool DisableChangeEvent;
        private ListBox lbFormulaList;
        private ComboBox ddlFavoriteFormula;
        private System.ComponentModel.Container components;

        public FormulaManager()
        {
            this.InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.Resources.ResourceManager manager = new System.Resources.ResourceManager(typeof(FormulaManager));
            this.ddlFavoriteFormula = new System.Windows.Forms.ComboBox();
            this.btnCancel = new System.Windows.Forms.Button();
            this.gbCurrent = new System.Windows.Forms.GroupBox();
            this.lbFormulaList = new System.Windows.Forms.ListBox();
            this.gbParameter = new System.Windows.Forms.GroupBox();
            this.tbP5 = new System.Windows.Forms.TextBox();
            this.tbP4 = new System.Windows.Forms.TextBox();
            this.tbP3 = new System.Windows.Forms.TextBox();
            this.tbP2 = new System.Windows.Forms.TextBox();
            this.tbP1 = new System.Windows.Forms.TextBox();
            this.btnDelete = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnMore = new System.Windows.Forms.Button();
            this.gbCurrent.SuspendLayout();
            this.gbParameter.SuspendLayout();
            base.SuspendLayout();
            this.ddlFavoriteFormula.AccessibleDescription = manager.GetString("ddlFavoriteFormula.AccessibleDescription");
            this.ddlFavoriteFormula.AccessibleName = manager.GetString("ddlFavoriteFormula.AccessibleName");
            this.ddlFavoriteFormula.Anchor = (AnchorStyles) manager.GetObject("ddlFavoriteFormula.Anchor");
            this.ddlFavoriteFormula.BackgroundImage = (Image) manager.GetObject("ddlFavoriteFormula.BackgroundImage");
            this.ddlFavoriteFormula.DisplayMember = "CombineName";
            this.ddlFavoriteFormula.Dock = (DockStyle) manager.GetObject("ddlFavoriteFormula.Dock");
            this.ddlFavoriteFormula.DropDownStyle = ComboBoxStyle.DropDownList;
            this.ddlFavoriteFormula.Enabled = (bool) manager.GetObject("ddlFavoriteFormula.Enabled");
            this.ddlFavoriteFormula.Font = (Font) manager.GetObject("ddlFavoriteFormula.Font");
            this.ddlFavoriteFormula.ImeMode = (ImeMode) manager.GetObject("ddlFavoriteFormula.ImeMode");
            this.ddlFavoriteFormula.IntegralHeight = (bool) manager.GetObject("ddlFavoriteFormula.IntegralHeight");
            this.ddlFavoriteFormula.ItemHeight = (int) manager.GetObject("ddlFavoriteFormula.ItemHeight");
            this.ddlFavoriteFormula.Location = (Point) manager.GetObject("ddlFavoriteFormula.Location");
            this.ddlFavoriteFormula.MaxDropDownItems = (int) manager.GetObject("ddlFavoriteFormula.MaxDropDownItems");
            this.ddlFavoriteFormula.MaxLength = (int) manager.GetObject("ddlFavoriteFormula.MaxLength");
            this.ddlFavoriteFormula.Name = "ddlFavoriteFormula";
            this.ddlFavoriteFormula.RightToLeft = (RightToLeft) manager.GetObject("ddlFavoriteFormula.RightToLeft");
            this.ddlFavoriteFormula.Size = (Size) manager.GetObject("ddlFavoriteFormula.Size");
            this.ddlFavoriteFormula.TabIndex = (int) manager.GetObject("ddlFavoriteFormula.TabIndex");
            this.ddlFavoriteFormula.Text = manager.GetString("ddlFavoriteFormula.Text");
            this.ddlFavoriteFormula.Visible = (bool) manager.GetObject("ddlFavoriteFormula.Visible");
            this.ddlFavoriteFormula.SelectedIndexChanged += new EventHandler(this.ddlFavoriteFormula_SelectedIndexChanged);
            this.btnCancel.AccessibleDescription = manager.GetString("btnCancel.AccessibleDescription");
            this.btnCancel.AccessibleName = manager.GetString("btnCancel.AccessibleName");
            this.btnCancel.Anchor = (AnchorStyles) manager.GetObject("btnCancel.Anchor");
            this.btnCancel.BackgroundImage = (Image) manager.GetObject("btnCancel.BackgroundImage");
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Dock = (DockStyle) manager.GetObject("btnCancel.Dock");
            this.btnCancel.Enabled = (bool) manager.GetObject("btnCancel.Enabled");
            this.btnCancel.FlatStyle = (FlatStyle) manager.GetObject("btnCancel.FlatStyle");
            this.btnCancel.Font = (Font) manager.GetObject("btnCancel.Font");
            this.btnCancel.Image = (Image) manager.GetObject("btnCancel.Image");
            this.btnCancel.ImageAlign = (ContentAlignment) manager.GetObject("btnCancel.ImageAlign");
            this.btnCancel.ImageIndex = (int) manager.GetObject("btnCancel.ImageIndex");
            this.btnCancel.ImeMode = (ImeMode) manager.GetObject("btnCancel.ImeMode");
            this.btnCancel.Location = (Point) manager.GetObject("btnCancel.Location");
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.RightToLeft = (RightToLeft) manager.GetObject("btnCancel.RightToLeft");
            this.btnCancel.Size = (Size) manager.GetObject("btnCancel.Size");
            this.btnCancel.TabIndex = (int) manager.GetObject("btnCancel.TabIndex");
            this.btnCancel.Text = manager.GetString("btnCancel.Text");
            this.btnCancel.TextAlign = (ContentAlignment) manager.GetObject("btnCancel.TextAlign");
            this.btnCancel.Visible = (bool) manager.GetObject("btnCancel.Visible");
            this.gbCurrent.AccessibleDescription = manager.GetString("gbCurrent.AccessibleDescription");
            this.gbCurrent.AccessibleName = manager.GetString("gbCurrent.AccessibleName");
            this.gbCurrent.Anchor = (AnchorStyles) manager.GetObject("gbCurrent.Anchor");
            this.gbCurrent.BackgroundImage = (Image) manager.GetObject("gbCurrent.BackgroundImage");
            this.gbCurrent.Controls.Add(this.lbFormulaList);
            this.gbCurrent.Controls.Add(this.gbParameter);
            this.gbCurrent.Controls.Add(this.btnDelete);
            this.gbCurrent.Dock = (DockStyle) manager.GetObject("gbCurrent.Dock");
            this.gbCurrent.Enabled = (bool) manager.GetObject("gbCurrent.Enabled");
            this.gbCurrent.Font = (Font) manager.GetObject("gbCurrent.Font");
            this.gbCurrent.ImeMode = (ImeMode) manager.GetObject("gbCurrent.ImeMode");
            this.gbCurrent.Location = (Point) manager.GetObject("gbCurrent.Location");
            this.gbCurrent.Name = "gbCurrent";
            this.gbCurrent.RightToLeft = (RightToLeft) manager.GetObject("gbCurrent.RightToLeft");
            this.gbCurrent.Size = (Size) manager.GetObject("gbCurrent.Size");
            this.gbCurrent.TabIndex = (int) manager.GetObject("gbCurrent.TabIndex");
            this.gbCurrent.TabStop = false;
            this.gbCurrent.Text = manager.GetString("gbCurrent.Text");
            this.gbCurrent.Visible = (bool) manager.GetObject("gbCurrent.Visible");
            this.lbFormulaList.AccessibleDescription = manager.GetString("lbFormulaList.AccessibleDescription");
            this.lbFormulaList.AccessibleName = manager.GetString("lbFormulaList.AccessibleName");
            this.lbFormulaList.Anchor = (AnchorStyles) manager.GetObject("lbFormulaList.Anchor");
            this.lbFormulaList.BackgroundImage = (Image) manager.GetObject("lbFormulaList.BackgroundImage");
            this.lbFormulaList.ColumnWidth = (int) manager.GetObject("lbFormulaList.ColumnWidth");
            this.lbFormulaList.DisplayMember = "Description";
            this.lbFormulaList.Dock = (DockStyle) manager.GetObject("lbFormulaList.Dock");
            this.lbFormulaList.Enabled = (bool) manager.GetObject("lbFormulaList.Enabled");
            this.lbFormulaList.Font = (Font) manager.GetObject("lbFormulaList.Font");
            this.lbFormulaList.HorizontalExtent = (int) manager.GetObject("lbFormulaList.HorizontalExtent");
            this.lbFormulaList.HorizontalScrollbar = (bool) manager.GetObject("lbFormulaList.HorizontalScrollbar");
            this.lbFormulaList.ImeMode = (ImeMode) manager.GetObject("lbFormulaList.ImeMode");
            this.lbFormulaList.IntegralHeight = (bool) manager.GetObject("lbFormulaList.IntegralHeight");
            this.lbFormulaList.ItemHeight = (int) manager.GetObject("lbFormulaList.ItemHeight");
            this.lbFormulaList.Location = (Point) manager.GetObject("lbFormulaList.Location");
            this.lbFormulaList.Name = "lbFormulaList";
            this.lbFormulaList.RightToLeft = (RightToLeft) manager.GetObject("lbFormulaList.RightToLeft");
            this.lbFormulaList.ScrollAlwaysVisible = (bool) manager.GetObject("lbFormulaList.ScrollAlwaysVisible");
            this.lbFormulaList.Size = (Size) manager.GetObject("lbFormulaList.Size");
            this.lbFormulaList.TabIndex = (int) manager.GetObject("lbFormulaList.TabIndex");
            this.lbFormulaList.ValueMember = "Name";
            this.lbFormulaList.Visible = (bool) manager.GetObject("lbFormulaList.Visible");
            this.lbFormulaList.SelectedIndexChanged += new EventHandler(this.lbOverlayList_SelectedIndexChanged);
            this.gbParameter.AccessibleDescription = manager.GetString("gbParameter.AccessibleDescription");
            this.gbParameter.AccessibleName = manager.GetString("gbParameter.AccessibleName");
            this.gbParameter.Anchor = (AnchorStyles) manager.GetObject("gbParameter.Anchor");
            this.gbParameter.BackgroundImage = (Image) manager.GetObject("gbParameter.BackgroundImage");
            this.gbParameter.Controls.Add(this.tbP5);
            this.gbParameter.Controls.Add(this.tbP4);
            this.gbParameter.Controls.Add(this.tbP3);
            this.gbParameter.Controls.Add(this.tbP2);
            this.gbParameter.Controls.Add(this.tbP1);
            this.gbParameter.Dock = (DockStyle) manager.GetObject("gbParameter.Dock");
            this.gbParameter.Enabled = (bool) manager.GetObject("gbParameter.Enabled");
            this.gbParameter.Font = (Font) manager.GetObject("gbParameter.Font");
            this.gbParameter.ImeMode = (ImeMode) manager.GetObject("gbParameter.ImeMode");
            this.gbParameter.Location = (Point) manager.GetObject("gbParameter.Location");
            this.gbParameter.Name = "gbParameter";
            this.gbParameter.RightToLeft = (RightToLeft) manager.GetObject("gbParameter.RightToLeft");
            this.gbParameter.Size = (Size) manager.GetObject("gbParameter.Size");
            this.gbParameter.TabIndex = (int) manager.GetObject("gbParameter.TabIndex");
            this.gbParameter.TabStop = false;
            this.gbParameter.Text = manager.GetString("gbParameter.Text");
            this.gbParameter.Visible = (bool) manager.GetObject("gbParameter.Visible");
            this.tbP5.AccessibleDescription = manager.GetString("tbP5.AccessibleDescription");
            this.tbP5.AccessibleName = manager.GetString("tbP5.AccessibleName");
            this.tbP5.Anchor = (AnchorStyles) manager.GetObject("tbP5.Anchor");
            this.tbP5.AutoSize = (bool) manager.GetObject("tbP5.AutoSize");
            this.tbP5.BackgroundImage = (Image) manager.GetObject("tbP5.BackgroundImage");
            this.tbP5.Dock = (DockStyle) manager.GetObject("tbP5.Dock");
            this.tbP5.Enabled = (bool) manager.GetObject("tbP5.Enabled");
            this.tbP5.Font = (Font) manager.GetObject("tbP5.Font");
            this.tbP5.ImeMode = (ImeMode) manager.GetObject("tbP5.ImeMode");
            this.tbP5.Location = (Point) manager.GetObject("tbP5.Location");
            this.tbP5.MaxLength = (int) manager.GetObject("tbP5.MaxLength");
            this.tbP5.Multiline = (bool) manager.GetObject("tbP5.Multiline");
            this.tbP5.Name = "tbP5";
            this.tbP5.PasswordChar = (char) manager.GetObject("tbP5.PasswordChar");
            this.tbP5.RightToLeft = (RightToLeft) manager.GetObject("tbP5.RightToLeft");
            this.tbP5.ScrollBars = (ScrollBars) manager.GetObject("tbP5.ScrollBars");
            this.tbP5.Size = (Size) manager.GetObject("tbP5.Size");
            this.tbP5.TabIndex = (int) manager.GetObject("tbP5.TabIndex");
            this.tbP5.Text = manager.GetString("tbP5.Text");
            this.tbP5.TextAlign = (HorizontalAlignment) manager.GetObject("tbP5.TextAlign");
            this.tbP5.Visible = (bool) manager.GetObject("tbP5.Visible");
            this.tbP5.WordWrap = (bool) manager.GetObject("tbP5.WordWrap");
            this.tbP5.Leave += new EventHandler(this.tbP4_Leave);
            this.tbP4.AccessibleDescription = manager.GetString("tbP4.AccessibleDescription");
            this.tbP4.AccessibleName = manager.GetString("tbP4.AccessibleName");
            this.tbP4.Anchor = (AnchorStyles) manager.GetObject("tbP4.Anchor");
            this.tbP4.AutoSize = (bool) manager.GetObject("tbP4.AutoSize");
            this.tbP4.BackgroundImage = (Image) manager.GetObject("tbP4.BackgroundImage");
            this.tbP4.Dock = (DockStyle) manager.GetObject("tbP4.Dock");
            this.tbP4.Enabled = (bool) manager.GetObject("tbP4.Enabled");
            this.tbP4.Font = (Font) manager.GetObject("tbP4.Font");
            this.tbP4.ImeMode = (ImeMode) manager.GetObject("tbP4.ImeMode");
            this.tbP4.Location = (Point) manager.GetObject("tbP4.Location");
            this.tbP4.MaxLength = (int) manager.GetObject("tbP4.MaxLength");
            this.tbP4.Multiline = (bool) manager.GetObject("tbP4.Multiline");
            this.tbP4.Name = "tbP4";
            this.tbP4.PasswordChar = (char) manager.GetObject("tbP4.PasswordChar");
            this.tbP4.RightToLeft = (RightToLeft) manager.GetObject("tbP4.RightToLeft");
            this.tbP4.ScrollBars = (ScrollBars) manager.GetObject("tbP4.ScrollBars");
            this.tbP4.Size = (Size) manager.GetObject("tbP4.Size");
            this.tbP4.TabIndex = (int) manager.GetObject("tbP4.TabIndex");
            this.tbP4.Text = manager.GetString("tbP4.Text");
            this.tbP4.TextAlign = (HorizontalAlignment) manager.GetObject("tbP4.TextAlign");
            this.tbP4.Visible = (bool) manager.GetObject("tbP4.Visible");
            this.tbP4.WordWrap = (bool) manager.GetObject("tbP4.WordWrap");
            this.tbP4.Leave += new EventHandler(this.tbP4_Leave);
            this.tbP3.AccessibleDescription = manager.GetString("tbP3.AccessibleDescription");
            this.tbP3.AccessibleName = manager.GetString("tbP3.AccessibleName");
            this.tbP3.Anchor = (AnchorStyles) manager.GetObject("tbP3.Anchor");
            this.tbP3.AutoSize = (bool) manager.GetObject("tbP3.AutoSize");
            this.tbP3.BackgroundImage = (Image) manager.GetObject("tbP3.BackgroundImage");
            this.tbP3.Dock = (DockStyle) manager.GetObject("tbP3.Dock");
            this.tbP3.Enabled = (bool) manager.GetObject("tbP3.Enabled");
            this.tbP3.Font = (Font) manager.GetObject("tbP3.Font");
            this.tbP3.ImeMode = (ImeMode) manager.GetObject("tbP3.ImeMode");
            this.tbP3.Location = (Point) manager.GetObject("tbP3.Location");
            this.tbP3.MaxLength = (int) manager.GetObject("tbP3.MaxLength");
            this.tbP3.Multiline = (bool) manager.GetObject("tbP3.Multiline");
            this.tbP3.Name = "tbP3";
            this.tbP3.PasswordChar = (char) manager.GetObject("tbP3.PasswordChar");
            this.tbP3.RightToLeft = (RightToLeft) manager.GetObject("tbP3.RightToLeft");
            this.tbP3.ScrollBars = (ScrollBars) manager.GetObject("tbP3.ScrollBars");
            this.tbP3.Size = (Size) manager.GetObject("tbP3.Size");
            this.tbP3.TabIndex = (int) manager.GetObject("tbP3.TabIndex");
            this.tbP3.Text = manager.GetString("tbP3.Text");
            this.tbP3.TextAlign = (HorizontalAlignment) manager.GetObject("tbP3.TextAlign");
            this.tbP3.Visible = (bool) manager.GetObject("tbP3.Visible");
            this.tbP3.WordWrap = (bool) manager.GetObject("tbP3.WordWrap");
            this.tbP3.Leave += new EventHandler(this.tbP4_Leave);
            this.tbP2.AccessibleDescription = manager.GetString("tbP2.AccessibleDescription");
            this.tbP2.AccessibleName = manager.GetString("tbP2.AccessibleName");
            this.tbP2.Anchor = (AnchorStyles) manager.GetObject("tbP2.Anchor");
            this.tbP2.AutoSize = (bool) manager.GetObject("tbP2.AutoSize");
            this.tbP2.BackgroundImage = (Image) manager.GetObject("tbP2.BackgroundImage");
            this.tbP2.Dock = (DockStyle) manager.GetObject("tbP2.Dock");
            this.tbP2.Enabled = (bool) manager.GetObject("tbP2.Enabled");
            this.tbP2.Font = (Font) manager.GetObject("tbP2.Font");
            this.tbP2.ImeMode = (ImeMode) manager.GetObject("tbP2.ImeMode");
            this.tbP2.Location = (Point) manager.GetObject("tbP2.Location");
            this.tbP2.MaxLength = (int) manager.GetObject("tbP2.MaxLength");
            this.tbP2.Multiline = (bool) manager.GetObject("tbP2.Multiline");
            this.tbP2.Name = "tbP2";
            this.tbP2.PasswordChar = (char) manager.GetObject("tbP2.PasswordChar");
            this.tbP2.RightToLeft = (RightToLeft) manager.GetObject("tbP2.RightToLeft");
            this.tbP2.ScrollBars = (ScrollBars) manager.GetObject("tbP2.ScrollBars");
            this.tbP2.Size = (Size) manager.GetObject("tbP2.Size");
            this.tbP2.TabIndex = (int) manager.GetObject("tbP2.TabIndex");
            this.tbP2.Text = manager.GetString("tbP2.Text");
            this.tbP2.TextAlign = (HorizontalAlignment) manager.GetObject("tbP2.TextAlign");
            this.tbP2.Visible = (bool) manager.GetObject("tbP2.Visible");
            this.tbP2.WordWrap = (bool) manager.GetObject("tbP2.WordWrap");
            this.tbP2.Leave += new EventHandler(this.tbP4_Leave);
            this.tbP1.AccessibleDescription = manager.GetString("tbP1.AccessibleDescription");
            this.tbP1.AccessibleName = manager.GetString("tbP1.AccessibleName");
            this.tbP1.Anchor = (AnchorStyles) manager.GetObject("tbP1.Anchor");
            this.tbP1.AutoSize = (bool) manager.GetObject("tbP1.AutoSize");
            this.tbP1.BackgroundImage = (Image) manager.GetObject("tbP1.BackgroundImage");
            this.tbP1.Dock = (DockStyle) manager.GetObject("tbP1.Dock");
            this.tbP1.Enabled = (bool) manager.GetObject("tbP1.Enabled");
            this.tbP1.Font = (Font) manager.GetObject("tbP1.Font");
            this.tbP1.ImeMode = (ImeMode) manager.GetObject("tbP1.ImeMode");
            this.tbP1.Location = (Point) manager.GetObject("tbP1.Location");
            this.tbP1.MaxLength = (int) manager.GetObject("tbP1.MaxLength");
            this.tbP1.Multiline = (bool) manager.GetObject("tbP1.Multiline");
            this.tbP1.Name = "tbP1";
            this.tbP1.PasswordChar = (char) manager.GetObject("tbP1.PasswordChar");
            this.tbP1.RightToLeft = (RightToLeft) manager.GetObject("tbP1.RightToLeft");
            this.tbP1.ScrollBars = (ScrollBars) manager.GetObject("tbP1.ScrollBars");
            this.tbP1.Size = (Size) manager.GetObject("tbP1.Size");
            this.tbP1.TabIndex = (int) manager.GetObject("tbP1.TabIndex");
            this.tbP1.Text = manager.GetString("tbP1.Text");
            this.tbP1.TextAlign = (HorizontalAlignment) manager.GetObject("tbP1.TextAlign");
            this.tbP1.Visible = (bool) manager.GetObject("tbP1.Visible");
            this.tbP1.WordWrap = (bool) manager.GetObject("tbP1.WordWrap");
            this.tbP1.Leave += new EventHandler(this.tbP4_Leave);
            this.btnDelete.AccessibleDescription = manager.GetString("btnDelete.AccessibleDescription");
            this.btnDelete.AccessibleName = manager.GetString("btnDelete.AccessibleName");
            this.btnDelete.Anchor = (AnchorStyles) manager.GetObject("btnDelete.Anchor");
            this.btnDelete.BackgroundImage = (Image) manager.GetObject("btnDelete.BackgroundImage");
            this.btnDelete.Dock = (DockStyle) manager.GetObject("btnDelete.Dock");
            this.btnDelete.Enabled = (bool) manager.GetObject("btnDelete.Enabled");
            this.btnDelete.FlatStyle = (FlatStyle) manager.GetObject("btnDelete.FlatStyle");
            this.btnDelete.Font = (Font) manager.GetObject("btnDelete.Font");
            this.btnDelete.Image = (Image) manager.GetObject("btnDelete.Image");
            this.btnDelete.ImageAlign = (ContentAlignment) manager.GetObject("btnDelete.ImageAlign");
            this.btnDelete.ImageIndex = (int) manager.GetObject("btnDelete.ImageIndex");
            this.btnDelete.ImeMode = (ImeMode) manager.GetObject("btnDelete.ImeMode");
            this.btnDelete.Location = (Point) manager.GetObject("btnDelete.Location");
            this.btnDelete.Name = "btnDelete";
            this.btnDelete.RightToLeft = (RightToLeft) manager.GetObject("btnDelete.RightToLeft");
            this.btnDelete.Size = (Size) manager.GetObject("btnDelete.Size");
            this.btnDelete.TabIndex = (int) manager.GetObject("btnDelete.TabIndex");
            this.btnDelete.Text = manager.GetString("btnDelete.Text");
            this.btnDelete.TextAlign = (ContentAlignment) manager.GetObject("btnDelete.TextAlign");
            this.btnDelete.Visible = (bool) manager.GetObject("btnDelete.Visible");
            this.btnDelete.Click += new EventHandler(this.btnDelete_Click);
            this.btnOK.AccessibleDescription = manager.GetString("btnOK.AccessibleDescription");
            this.btnOK.AccessibleName = manager.GetString("btnOK.AccessibleName");
            this.btnOK.Anchor = (AnchorStyles) manager.GetObject("btnOK.Anchor");
            this.btnOK.BackgroundImage = (Image) manager.GetObject("btnOK.BackgroundImage");
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.Dock = (DockStyle) manager.GetObject("btnOK.Dock");
            this.btnOK.Enabled = (bool) manager.GetObject("btnOK.Enabled");
            this.btnOK.FlatStyle = (FlatStyle) manager.GetObject("btnOK.FlatStyle");
            this.btnOK.Font = (Font) manager.GetObject("btnOK.Font");
            this.btnOK.Image = (Image) manager.GetObject("btnOK.Image");
            this.btnOK.ImageAlign = (ContentAlignment) manager.GetObject("btnOK.ImageAlign");
            this.btnOK.ImageIndex = (int) manager.GetObject("btnOK.ImageIndex");
            this.btnOK.ImeMode = (ImeMode) manager.GetObject("btnOK.ImeMode");
            this.btnOK.Location = (Point) manager.GetObject("btnOK.Location");
            this.btnOK.Name = "btnOK";
            this.btnOK.RightToLeft = (RightToLeft) manager.GetObject("btnOK.RightToLeft");
            this.btnOK.Size = (Size) manager.GetObject("btnOK.Size");
            this.btnOK.TabIndex = (int) manager.GetObject("btnOK.TabIndex");
            this.btnOK.Text = manager.GetString("btnOK.Text");
            this.btnOK.TextAlign = (ContentAlignment) manager.GetObject("btnOK.TextAlign");
            this.btnOK.Visible = (bool) manager.GetObject("btnOK.Visible");
            this.btnMore.AccessibleDescription = manager.GetString("btnMore.AccessibleDescription");
            this.btnMore.AccessibleName = manager.GetString("btnMore.AccessibleName");
            this.btnMore.Anchor = (AnchorStyles) manager.GetObject("btnMore.Anchor");
            this.btnMore.BackgroundImage = (Image) manager.GetObject("btnMore.BackgroundImage");
            this.btnMore.Dock = (DockStyle) manager.GetObject("btnMore.Dock");
            this.btnMore.Enabled = (bool) manager.GetObject("btnMore.Enabled");
            this.btnMore.FlatStyle = (FlatStyle) manager.GetObject("btnMore.FlatStyle");
            this.btnMore.Font = (Font) manager.GetObject("btnMore.Font");
            this.btnMore.Image = (Image) manager.GetObject("btnMore.Image");
            this.btnMore.ImageAlign = (ContentAlignment) manager.GetObject("btnMore.ImageAlign");
            this.btnMore.ImageIndex = (int) manager.GetObject("btnMore.ImageIndex");
            this.btnMore.ImeMode = (ImeMode) manager.GetObject("btnMore.ImeMode");
            this.btnMore.Location = (Point) manager.GetObject("btnMore.Location");
            this.btnMore.Name = "btnMore";
            this.btnMore.RightToLeft = (RightToLeft) manager.GetObject("btnMore.RightToLeft");
            this.btnMore.Size = (Size) manager.GetObject("btnMore.Size");
            this.btnMore.TabIndex = (int) manager.GetObject("btnMore.TabIndex");
            this.btnMore.Text = manager.GetString("btnMore.Text");
            this.btnMore.TextAlign = (ContentAlignment) manager.GetObject("btnMore.TextAlign");
            this.btnMore.Visible = (bool) manager.GetObject("btnMore.Visible");
            this.btnMore.Click += new EventHandler(this.btnMore_Click);
            base.AcceptButton = this.btnOK;
            this.AccessibleDescription = manager.GetString("$this.AccessibleDescription");
            this.AccessibleName = manager.GetString("$this.AccessibleName");
            this.AutoScaleBaseSize = (Size) manager.GetObject("$this.AutoScaleBaseSize");
            this.AutoScroll = (bool) manager.GetObject("$this.AutoScroll");
            this.AutoScrollMargin = (Size) manager.GetObject("$this.AutoScrollMargin");
            this.AutoScrollMinSize = (Size) manager.GetObject("$this.AutoScrollMinSize");
            this.BackgroundImage = (Image) manager.GetObject("$this.BackgroundImage");
            base.CancelButton = this.btnCancel;
            this.ClientSize = (Size) manager.GetObject("$this.ClientSize");
            base.Controls.Add(this.btnMore);
            base.Controls.Add(this.ddlFavoriteFormula);
            base.Controls.Add(this.btnCancel);
            base.Controls.Add(this.gbCurrent);
            base.Controls.Add(this.btnOK);
            base.Enabled = (bool) manager.GetObject("$this.Enabled");
            this.Font = (Font) manager.GetObject("$this.Font");
            this.Icon = (Icon) manager.GetObject("$this.Icon");
            this.ImeMode = (ImeMode) manager.GetObject("$this.ImeMode");
            this.Location = (Point) manager.GetObject("$this.Location");
            this.MaximumSize = (Size) manager.GetObject("$this.MaximumSize");
            this.MinimumSize = (Size) manager.GetObject("$this.MinimumSize");
            this.Name = "FormulaManager";
            this.RightToLeft = (RightToLeft) manager.GetObject("$this.RightToLeft");
            this.StartPosition = (FormStartPosition) manager.GetObject("$this.StartPosition");
            this.Text = manager.GetString("$this.Text");
            this.Load += new EventHandler(this.FormulaManager_Load);
            this.gbCurrent.ResumeLayout(false);
            this.gbParameter.ResumeLayout(false);
            base.ResumeLayout(false);
        }

        /// <summary>
        /// Clamps Index into the list's range before selecting, so 5 with three items selects 2. On
        /// an empty list Index ends at -1 and the selection is left alone.
        /// </summary>
        private void SetSelectFormula(int Index)
        {
            if (Index < 0)
            {
                Index = 0;
            }
            if (Index >= this.lbFormulaList.Items.Count)
            {
                Index = this.lbFormulaList.Items.Count - 1;
            }
            if ((Index >= 0) && (Index < this.lbFormulaList.Items.Count))
            {
                this.lbFormulaList.SelectedIndex = Index;
            }
        }

        private void SelectFirstFormula()
        {
            this.SetSelectFormula(0);
        }

        private void SelectLastFormula()
        {
            this.SetSelectFormula(this.lbFormulaList.Items.Count - 1);
        }

        /// <summary>
        /// Items "A" and "B" read back as "A#B", and an empty list reads as "". The setter clears
        /// the list first, so null or "" leaves it empty.
        /// </summary>
        public string CurrentFormulas
        {
            get
            {
                string str = "";
                foreach (string str2 in this.lbFormulaList.Items)
                {
                    if (str != "")
                    {
                        str = str + "#";
                    }
                    str = str + str2;
                }
                return str;
            }
            set
            {
                this.lbFormulaList.Items.Clear();
                if ((value != "") && (value != null))
                {
                    foreach (string str in value.Split(new char[] { '#' }))
                    {
                        // Each add selects the newest entry; SelectFirstFormula afterwards moves
                        // the selection back to the top.
                        this.AddFormulas(str);
                    }
                    this.SelectFirstFormula();
                }
            }
        }

        private void DeleteFormulas()
        {
            int selectedIndex = this.lbFormulaList.SelectedIndex;
            if (selectedIndex >= 0)
            {
                // Keeps the selection handler from reloading the boxes while the item is being
                // removed.
                this.DisableChangeEvent = true;
                try
                {
                    this.lbFormulaList.Items.RemoveAt(selectedIndex);
                }
                finally
                {
                    this.DisableChangeEvent = false;
                }
                // Reselecting the same index selects the entry that moved up into the slot.
                // Deleting index 2 of three items clamps the selection to 1.
                this.SetSelectFormula(selectedIndex);
            }
        }

        private void AddFormulas(string Name)
        {
            this.lbFormulaList.Items.Add(Name);
            // Selecting the new entry raises SelectedIndexChanged, which loads its parameters into
            // the boxes.
            this.SelectLastFormula();
        }

        private void AddFormulas()
        {
            FormulaBase selectedItem = (FormulaBase) this.ddlFavoriteFormula.SelectedItem;
            if (selectedItem != null)
            {
                // The first four characters of FullName are dropped before the name is stored.
                this.AddFormulas(selectedItem.FullName.Substring(4));
            }
        }

        private void btnMore_Click(object sender, EventArgs e)
        {
            string name = new SelectFormula().ShowForm(null, false);
            // A null result from the dialog adds nothing.
            if (name != null)
            {
                this.AddFormulas(name);
            }
        }

        private void lbOverlayList_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!this.DisableChangeEvent)
            {
                string str;
                // The boxes are passed in P1 to P5 order; TextBoxToParam in tbP4_Leave must get
                // the same order.
                new SelectParameter().ParamToTextBox((string) this.lbFormulaList.SelectedItem, new TextBox[] { this.tbP1, this.tbP2, this.tbP3, this.tbP4, this.tbP5 }, out str);
            }
        }

        private void btnDelete_Click(object sender, EventArgs e)
        {
            this.DeleteFormulas();
        }

        /// <summary>
        /// Shared Leave handler for all five parameter boxes. It rebuilds the selected entry from
        /// the boxes, and an empty result leaves the entry unchanged.
        /// </summary>
        private void tbP4_Leave(object sender, EventArgs e)
        {
            string name = "";
            SelectParameter parameter = new SelectParameter();
            if (((string) this.lbFormulaList.SelectedItem) != "")
            {
                name = parameter.TextBoxToParam((string) this.lbFormulaList.SelectedItem, new TextBox[] { this.tbP1, this.tbP2, this.tbP3, this.tbP4, this.tbP5 });
            }
            if (name != "")
            {
                // Replacing the item in place would otherwise raise the selection handler and
                // overwrite the boxes being edited.
                this.DisableChangeEvent = true;
                try
                {
                    this.lbFormulaList.Items[this.lbFormulaList.SelectedIndex] = name;
                }
                finally
                {
                    this.DisableChangeEvent = false;
                }
            }
        }

        private void ddlFavoriteFormula_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Index 0 holds the prompt text. Resetting to 0 re-enters this handler, and the guard
            // then stops a second add.
            if (this.ddlFavoriteFormula.SelectedIndex > 0)
            {
                this.AddFormulas();
                this.ddlFavoriteFormula.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// Formulas whose names resolve to the same runtime type appear only once. The prompt
        /// string is a different type, so it never blocks an entry.
        /// </summary>
        private void AddFavorite(string[] Formulas)
        {
            this.ddlFavoriteFormula.Items.Clear();
            this.ddlFavoriteFormula.Items.Add("Select to add new formula");
            foreach (string str in Formulas)
            {
                FormulaBase formulaByName = FormulaBase.GetFormulaByName(str);
                bool exists = false;
                foreach (object obj2 in this.ddlFavoriteFormula.Items)
                {
                    if (obj2.GetType() == formulaByName.GetType())
                    {
                        exists = true;
                        break;
                    }
                }
                if (!exists)
                {
                    this.ddlFavoriteFormula.Items.Add(formulaByName);
                }
            }
            // Leaves the prompt showing; the event this raises does nothing at index 0.
            this.ddlFavoriteFormula.SelectedIndex = 0;
        }

        public DialogResult ShowForm(string[] Formulas)
        {
            // A null array keeps the current list and the existing favorites.
            if (Formulas != null)
            {
                this.CurrentFormulas = string.Join("#", Formulas);
                this.AddFavorite(Formulas);
            }
            return base.ShowDialog();
        }

        private void FormulaManager_Load(object sender, EventArgs e)
        {
        }

        public DialogResult ShowForm()
        {
            // Builds the default favorites and then passes null, so the list keeps whatever
            // CurrentFormulas already holds.
            this.AddFavorite(new string[] { "MA", "Native.EMA", "MACD" });
            return this.ShowForm(null);
        }
    }
}
