using System;
using System.Windows.Forms;

namespace LanteLin
{
    public class Browser : Form
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        internal string cod = string.Empty;
        internal string url = string.Empty;

        public Browser()
        {
            InitializeComponent();
            webBrowser.DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(webBrowser_DocumentCompleted);
            Text = Program._app + " " + AGK_Translation_Loader.I18n.TXT("@OPC_APPNAME");
        }

        private void Browser_Load(object sender, EventArgs e)
        {
            webBrowser.Navigate(url);
        }

        private void webBrowser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            if (e.Url.GetLeftPart(UriPartial.Path) == "https://app-staging.vergetech.dev/login")
            {
                var queryParameters = ParseFragment(e.Url.Query + e.Url.Fragment, new[] { '&', '?', '#' });
                if (queryParameters.ContainsKey("code"))
                {
                    cod = queryParameters["code"];
                }
                Hide();
            }
        }
        private System.Collections.Generic.Dictionary<string, string> ParseFragment(string queryString, char[] delimeters)
        {
            var units = queryString.Split(delimeters, StringSplitOptions.RemoveEmptyEntries);
            System.Collections.Generic.Dictionary<string, string> parameters = new System.Collections.Generic.Dictionary<string, string>();
            foreach (var part in units)
            {
                var pValues = part.Split('=');
                parameters.Add(pValues[0], pValues[1]);
            }
            return parameters;
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Browser));
            this.webBrowser = new System.Windows.Forms.WebBrowser();
            this.SuspendLayout();
            // 
            // webBrowser
            // 
            this.webBrowser.Dock = System.Windows.Forms.DockStyle.Fill;
            this.webBrowser.Location = new System.Drawing.Point(0, 0);
            this.webBrowser.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser.Name = "webBrowser";
            this.webBrowser.Size = new System.Drawing.Size(1315, 742);
            this.webBrowser.TabIndex = 0;
            // 
            // Browser
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1315, 742);
            this.Controls.Add(this.webBrowser);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "Browser";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Browser";
            this.TopMost = true;
            this.Load += Browser_Load;
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.WebBrowser webBrowser;
    }
}
