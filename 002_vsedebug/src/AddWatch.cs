/*
 * Collects one watch expression in a modal dialog. OK copies non-empty text into ExpressionText
 * and closes, and Cancel closes with ExpressionText set to an empty string. Enter triggers OK and
 * Escape triggers Cancel, because they are the AcceptButton and CancelButton.
 */
namespace vsedebug
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Windows.Forms;

	public class AddWatch : System.Windows.Forms.Form
	{
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Button bOk;
		private System.Windows.Forms.Button cCancel;
        private System.Windows.Forms.TextBox ExpressionTBE;
        private System.ComponentModel.Container components = null;
        public string ExpressionText;
        public AddWatch()
		{
			InitializeComponent();
		}

        protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		private void InitializeComponent()
		{
            this.bOk = new System.Windows.Forms.Button();
            this.cCancel = new System.Windows.Forms.Button();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.label1 = new System.Windows.Forms.Label();
            this.ExpressionTBE = new System.Windows.Forms.TextBox();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // bOk
            // 
            this.bOk.Location = new System.Drawing.Point(320, 16);
            this.bOk.Name = "bOk";
            this.bOk.Size = new System.Drawing.Size(88, 32);
            this.bOk.TabIndex = 1;
            this.bOk.Text = "OK";
            this.bOk.Click += new System.EventHandler(this.bOk_Click);
            // 
            // cCancel
            // 
            this.cCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cCancel.Location = new System.Drawing.Point(320, 56);
            this.cCancel.Name = "cCancel";
            this.cCancel.Size = new System.Drawing.Size(88, 32);
            this.cCancel.TabIndex = 2;
            this.cCancel.Text = "Cancel";
            this.cCancel.Click += new System.EventHandler(this.cCancel_Click);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.AddRange(new System.Windows.Forms.Control[] {
                                                                                    this.label1,
                                                                                    this.ExpressionTBE});
            this.groupBox1.Location = new System.Drawing.Point(16, 8);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(296, 168);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Watch Information";
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(16, 24);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(264, 96);
            this.label1.TabIndex = 1;
            this.label1.Text = "Please enter the expression to be evaluated.  The expression can be any supported" +
                " or unsupported type, but must include the whole type, not a subitem of it.  For" +
                " instance, if items is a vector, \"items\" is valid but \"items[0]\" is not.";
            // 
            // ExpressionTBE
            // 
            this.ExpressionTBE.Location = new System.Drawing.Point(16, 128);
            this.ExpressionTBE.Name = "ExpressionTBE";
            this.ExpressionTBE.Size = new System.Drawing.Size(264, 22);
            this.ExpressionTBE.TabIndex = 0;
            this.ExpressionTBE.Text = "";
            // 
            // AddWatch
            // 
            this.AcceptButton = this.bOk;
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.CancelButton = this.cCancel;
            this.ClientSize = new System.Drawing.Size(422, 188);
            this.Controls.AddRange(new System.Windows.Forms.Control[] {
                                                                          this.groupBox1,
                                                                          this.cCancel,
                                                                          this.bOk});
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AddWatch";
            this.Text = "Add Watch";
            this.groupBox1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        private void bOk_Click(object sender, System.EventArgs e)
		{
            // Empty input shows a message and leaves the dialog open, so OK never stores an empty
            // expression.
            if (ExpressionTBE.Text == "")
            {
                MessageBox.Show(this, "Please enter a valid identifier");
                return;
            }
            ExpressionText = ExpressionTBE.Text;
			this.Close();
        }

        private void cCancel_Click(object sender, System.EventArgs e)
        {
            // An empty string is what the caller sees after Cancel or Escape.
            ExpressionText = "";
            this.Close();
        }
    }
}
