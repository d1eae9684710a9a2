namespace NEX
{
    partial class NEX_FORM
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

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

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NEX_FORM));
            this.tree = new System.Windows.Forms.TreeView();
            this.btnExpSelected = new System.Windows.Forms.Button();
            this.btnExpManually = new System.Windows.Forms.Button();
            this.ckbSelectAll = new System.Windows.Forms.CheckBox();
            this.ckbExpandCollapseAll = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // tree
            // 
            this.tree.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tree.CheckBoxes = true;
            this.tree.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tree.Location = new System.Drawing.Point(13, 36);
            this.tree.Name = "tree";
            this.tree.Size = new System.Drawing.Size(470, 610);
            this.tree.TabIndex = 0;
            this.tree.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.tree_AfterCheck);
            this.tree.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.tree_AfterSelect);
            // 
            // btnExpSelected
            // 
            this.btnExpSelected.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnExpSelected.AutoSize = true;
            this.btnExpSelected.Enabled = false;
            this.btnExpSelected.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnExpSelected.Location = new System.Drawing.Point(13, 652);
            this.btnExpSelected.Name = "btnExpSelected";
            this.btnExpSelected.Size = new System.Drawing.Size(230, 66);
            this.btnExpSelected.TabIndex = 1;
            this.btnExpSelected.Text = "btnExpSelected";
            this.btnExpSelected.UseVisualStyleBackColor = true;
            this.btnExpSelected.Click += new System.EventHandler(this.btnExpSelected_Click);
            // 
            // btnExpManually
            // 
            this.btnExpManually.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnExpManually.AutoSize = true;
            this.btnExpManually.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnExpManually.Location = new System.Drawing.Point(253, 653);
            this.btnExpManually.Name = "btnExpManually";
            this.btnExpManually.Size = new System.Drawing.Size(230, 65);
            this.btnExpManually.TabIndex = 1;
            this.btnExpManually.Text = "btnExpManually";
            this.btnExpManually.UseVisualStyleBackColor = true;
            this.btnExpManually.Click += new System.EventHandler(this.btnExpManually_Click);
            // 
            // ckbSelectAll
            // 
            this.ckbSelectAll.AutoSize = true;
            this.ckbSelectAll.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.ckbSelectAll.Location = new System.Drawing.Point(13, 9);
            this.ckbSelectAll.Name = "ckbSelectAll";
            this.ckbSelectAll.Size = new System.Drawing.Size(110, 22);
            this.ckbSelectAll.TabIndex = 2;
            this.ckbSelectAll.Text = "ckbSelectAll";
            this.ckbSelectAll.UseVisualStyleBackColor = true;
            this.ckbSelectAll.CheckedChanged += new System.EventHandler(this.ckbSelectAll_CheckedChanged);
            // 
            // ckbExpandCollapseAll
            // 
            this.ckbExpandCollapseAll.AutoSize = true;
            this.ckbExpandCollapseAll.Checked = true;
            this.ckbExpandCollapseAll.CheckState = System.Windows.Forms.CheckState.Checked;
            this.ckbExpandCollapseAll.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.ckbExpandCollapseAll.Location = new System.Drawing.Point(233, 9);
            this.ckbExpandCollapseAll.Name = "ckbExpandCollapseAll";
            this.ckbExpandCollapseAll.Size = new System.Drawing.Size(176, 22);
            this.ckbExpandCollapseAll.TabIndex = 2;
            this.ckbExpandCollapseAll.Text = "ckbExpandCollapseAll";
            this.ckbExpandCollapseAll.UseVisualStyleBackColor = true;
            this.ckbExpandCollapseAll.CheckedChanged += new System.EventHandler(this.ckbExpandCollapseAll_CheckedChanged);
            // 
            // NEX_FORM
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(120F, 120F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoSize = true;
            this.ClientSize = new System.Drawing.Size(495, 724);
            this.Controls.Add(this.ckbExpandCollapseAll);
            this.Controls.Add(this.ckbSelectAll);
            this.Controls.Add(this.btnExpManually);
            this.Controls.Add(this.btnExpSelected);
            this.Controls.Add(this.tree);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "NEX_FORM";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Form1";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.NEX_FORM_FormClosing);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TreeView tree;
        private System.Windows.Forms.Button btnExpSelected;
        private System.Windows.Forms.Button btnExpManually;
        private System.Windows.Forms.CheckBox ckbSelectAll;
        private System.Windows.Forms.CheckBox ckbExpandCollapseAll;
    }
}
