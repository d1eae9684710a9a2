/*
 * A fixed-size dialog where the user types the minimum and maximum of a legend range, with a unit
 * label shown beside the boxes. Callers set Minimum, Maximum and UnitOfMeasureLabel before showing
 * it, then read the values back after the OK or Cancel button sets the DialogResult. The values
 * are kept only as text in the boxes and are parsed again on every read. Without a control box,
 * the buttons are the way to close the dialog.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using RallaRia.UnitSystem;

namespace RallaRia.VALVIDEX.SpatialControls
{
	/// <summary>
	/// Dialog for entering the minimum and maximum of a legend range.
	/// </summary>
	public class LegendRangeEditor : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox _textBoxMinimum;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.TextBox _textBoxMaximum;
		private System.Windows.Forms.Label label3;
	    private System.Windows.Forms.Button _buttonOK;
	    private System.Windows.Forms.Button _buttonCancel;
        private System.Windows.Forms.Label _labelUnitOfMeasure;
		/// <summary>
		/// This stays null unless components are added to the container, which is why Dispose
		/// checks it first.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public LegendRangeEditor()
		{
			InitializeComponent();
        }

        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if ( components != null )
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        /// <summary>
        /// Any text that Double.Parse rejects, such as an empty box, letters or an out-of-range
        /// number, reads back as 0. This means a caller cannot tell a typed 0 from invalid input.
        /// </summary>
        public double Minimum
        {
            get
            {
                try
                {
                    return Double.Parse(_textBoxMinimum.Text);
                }
                catch
                {
                    return 0;
                }
            }
            set
            {
                // ToString and Double.Parse both use the current culture, so a value set here
                // parses back the same way.
                _textBoxMinimum.Text = value.ToString();
            }
        }

        public double Maximum
        {
            get
            {
                try
                {
                    return Double.Parse(_textBoxMaximum.Text);
                }
                catch
                {
                    return 0;
                }
            }
            set
            {
                _textBoxMaximum.Text = value.ToString();
            }
        }

        /// <summary>
        /// This property is write-only and changes only the text shown next to the maximum box.
        /// </summary>
        public string UnitOfMeasureLabel
        {
            set
            {
                _labelUnitOfMeasure.Text = value;
            }
        }

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.label1 = new System.Windows.Forms.Label();
            this._textBoxMinimum = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this._textBoxMaximum = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this._buttonOK = new System.Windows.Forms.Button();
            this._buttonCancel = new System.Windows.Forms.Button();
            this._labelUnitOfMeasure = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(8, 8);
            this.label1.Name = "label1";
            this.label1.TabIndex = 0;
            this.label1.Text = "Minimum:";
            // 
            // _textBoxMinimum
            // 
            this._textBoxMinimum.Location = new System.Drawing.Point(8, 32);
            this._textBoxMinimum.Name = "_textBoxMinimum";
            this._textBoxMinimum.TabIndex = 1;
            this._textBoxMinimum.Text = "";
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(136, 8);
            this.label2.Name = "label2";
            this.label2.TabIndex = 2;
            this.label2.Text = "Maximum:";
            // 
            // _textBoxMaximum
            // 
            this._textBoxMaximum.Location = new System.Drawing.Point(136, 32);
            this._textBoxMaximum.Name = "_textBoxMaximum";
            this._textBoxMaximum.TabIndex = 3;
            this._textBoxMaximum.Text = "";
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(120, 32);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(16, 23);
            this.label3.TabIndex = 4;
            this.label3.Text = "-";
            // 
            // _buttonOK
            // 
            this._buttonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this._buttonOK.Location = new System.Drawing.Point(176, 64);
            this._buttonOK.Name = "_buttonOK";
            this._buttonOK.TabIndex = 5;
            this._buttonOK.Text = "&OK";
            // 
            // _buttonCancel
            // 
            this._buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this._buttonCancel.Location = new System.Drawing.Point(256, 64);
            this._buttonCancel.Name = "_buttonCancel";
            this._buttonCancel.TabIndex = 6;
            this._buttonCancel.Text = "&Cancel";
            // 
            // _labelUnitOfMeasure
            // 
            this._labelUnitOfMeasure.Location = new System.Drawing.Point(248, 32);
            this._labelUnitOfMeasure.Name = "_labelUnitOfMeasure";
            this._labelUnitOfMeasure.Size = new System.Drawing.Size(80, 23);
            this._labelUnitOfMeasure.TabIndex = 7;
            this._labelUnitOfMeasure.Text = "uom";
            // 
            // LegendRangeEditor
            // 
            this.ClientSize = new System.Drawing.Size(336, 93);
            this.ControlBox = false;
            this.Controls.Add(this._labelUnitOfMeasure);
            this.Controls.Add(this._buttonCancel);
            this.Controls.Add(this._buttonOK);
            this.Controls.Add(this.label3);
            this.Controls.Add(this._textBoxMaximum);
            this.Controls.Add(this.label2);
            this.Controls.Add(this._textBoxMinimum);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Name = "LegendRangeEditor";
            this.Text = "Enter Minimum and Maximum for Legend";
            this.ResumeLayout(false);

        }
		#endregion
	}
}
