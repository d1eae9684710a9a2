/*
 * Copies the classify form's limit settings into AGE.AGENGINE keys through AGE_SETKEY, and starts
 * subdivision with them. Each checkbox or number change writes its key at once, while the
 * subdivide button reads all three flag and limit pairs from the controls when clicked.
 */
using System;
using System.Windows.Forms;

namespace MELROVAN
{
    public partial class CLASS : Form
    {
        private void chkLimVer_CheckedChanged(object sender, EventArgs e)
        {
            if (chkLimVer.Checked)
            {
                AGE.AGENGINE.AGE_SETKEY("KLA_06", "1");
                nrLimVer.Enabled = true;
            }
            else
            {
                AGE.AGENGINE.AGE_SETKEY("KLA_06", "0");
                nrLimVer.Enabled = false;
            }

            // The subdivide button is enabled while at least one of the three limit boxes is
            // checked, and disabled when all three are cleared.
            if (chkLimQtd.Checked || chkLimTam.Checked || chkLimVer.Checked)
            {
                btnClaDiv.Enabled = true;
            }
            else
            {
                btnClaDiv.Enabled = false;
            }
        }

        private void nrLimQtd_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                // Format "0" writes the decimal as a whole number, so 2000.6 is stored as "2001".
                AGE.AGENGINE.AGE_SETKEY("KLA_01", nrLimQtd.Value.ToString("0"));
            }
            catch
            {
                // If the write throws, the control resets to 2000, which raises this handler again
                // when the value changes.
                nrLimQtd.Value = System.Convert.ToDecimal(2000);
            }
        }

        private void nrLimTam_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                AGE.AGENGINE.AGE_SETKEY("KLA_02", nrLimTam.Value.ToString("0"));
            }
            catch
            {
                nrLimTam.Value = System.Convert.ToDecimal(1024);
            }
        }

        private void nrLimVer_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                AGE.AGENGINE.AGE_SETKEY("KLA_03", nrLimVer.Value.ToString("0"));
            }
            catch
            {
                nrLimVer.Value = System.Convert.ToDecimal(10000);
            }
        }

        private void btnClaDiv_Click(object sender, EventArgs e)
        {
        }

        private void btnClaDiv_Click_1(object sender, EventArgs e)
        {
            // Each limit is passed beside its checkbox state, converted from decimal to double.
            classify_subdivide(
                chkLimQtd.Checked, System.Convert.ToDouble(nrLimQtd.Value), 
                chkLimTam.Checked, System.Convert.ToDouble(nrLimTam.Value), 
                chkLimVer.Checked, System.Convert.ToDouble(nrLimVer.Value)
            );
        }

        protected override void Dispose(bool disposing)
        {
            // The designer's components are disposed only on an explicit Dispose.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
