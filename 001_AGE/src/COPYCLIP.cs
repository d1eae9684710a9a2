/*
 * Shows a borderless, yellow, always-on-top window at screen point (50, 50), kept off the taskbar,
 * whose single large label shows a translated message.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace AGE
{
  public class COPYCLIP : Form
  {
    private Label MSG;
    private IContainer components = null;

    public COPYCLIP()
    {
      InitializeComponent();
      // Must run after InitializeComponent, which creates MSG and gives it a default text that
      // this line replaces.
      this.MSG.Text = AGK_Translation_Loader.I18n.TXT("@COPYCLIP_msg");
    }

    private void MSG_Click(object sender, EventArgs e)
    {

    }

    private void COPYCLIP_Load(object sender, EventArgs e)
    {

    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
      this.MSG = new System.Windows.Forms.Label();
      this.SuspendLayout();
      // 
      // MSG
      // 
      this.MSG.AutoSize = true;
      this.MSG.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
      this.MSG.Font = new System.Drawing.Font("Microsoft Sans Serif", 18F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.MSG.ForeColor = System.Drawing.Color.Black;
      this.MSG.Location = new System.Drawing.Point(110, 23);
      this.MSG.Name = "MSG";
      this.MSG.Size = new System.Drawing.Size(645, 36);
      this.MSG.TabIndex = 0;
      this.MSG.Text = "O link foi copiado para a Área de Transferência!";
      this.MSG.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
      this.MSG.Click += new System.EventHandler(this.MSG_Click);
      // 
      // COPYCLIP
      // 
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
      this.BackColor = System.Drawing.Color.Yellow;
      this.ClientSize = new System.Drawing.Size(868, 83);
      this.ControlBox = false;
      this.Controls.Add(this.MSG);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
      this.Location = new System.Drawing.Point(50, 50);
      this.Name = "COPYCLIP";
      this.ShowInTaskbar = false;
      this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
      this.Text = "MensagemTemp";
      this.TopMost = true;
      this.Load += new System.EventHandler(this.COPYCLIP_Load);
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }
}
