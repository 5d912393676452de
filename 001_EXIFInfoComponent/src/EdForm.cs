/*
 * A fixed dialog offering the four units in a drop-down list; it opens on Meters or on a reader's
 * units, and SubjectDistanceUnits reads the choice back after OK.
 */
using System.Windows.Forms;

namespace EXIFInfoComponent
{
	/// <summary>
	/// Modal dialog that picks the units of the subject distance.
	/// </summary>
	public class EdForm : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label lblUnits;
		private System.Windows.Forms.ComboBox cboUnits;
		private System.Windows.Forms.Button btnOK;

		public EdForm()
		{
			InitializeComponent();
			cboUnits.SelectedItem = UnitTypes.Meters;
		}

		public EdForm(EXIFReader reader) : this()
		{
			// Overrides the Meters default set by the chained constructor.
			cboUnits.SelectedItem = reader.SubjectDistanceUnits;
		}

		public UnitTypes SubjectDistanceUnits
		{
			get
			{
				return (UnitTypes)cboUnits.SelectedItem;
			}
		}

		private void InitializeComponent()
		{
			this.lblUnits = new System.Windows.Forms.Label();
			this.cboUnits = new System.Windows.Forms.ComboBox();
			this.btnOK = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// lblUnits
			this.lblUnits.Location = new System.Drawing.Point(12, 15);
			this.lblUnits.Size = new System.Drawing.Size(130, 20);
			this.lblUnits.Text = "Subject distance units:";
			// cboUnits
			this.cboUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cboUnits.Items.AddRange(new object[] {
				UnitTypes.Inches, UnitTypes.Feet, UnitTypes.Millimeters, UnitTypes.Meters});
			this.cboUnits.Location = new System.Drawing.Point(145, 12);
			this.cboUnits.Size = new System.Drawing.Size(110, 21);
			// btnOK
			this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnOK.Location = new System.Drawing.Point(180, 45);
			this.btnOK.Text = "OK";
			// EdForm
			this.AcceptButton = this.btnOK;
			this.ClientSize = new System.Drawing.Size(270, 80);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
				this.lblUnits, this.cboUnits, this.btnOK});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Format EXIF Properties";
			this.ResumeLayout(false);
		}
	}
}
