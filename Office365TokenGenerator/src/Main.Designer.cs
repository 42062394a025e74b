namespace Office365TokenGenerator
{
    partial class Main
    {
        /// <summary>
        ///  Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        ///  Clean up any resources being used.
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
        ///  Required method for Designer support - do not modify
        ///  the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Main));
            lblClientID = new Label();
            lblTenantID = new Label();
            lblDirectoryPath = new Label();
            txtDirectoryPath = new TextBox();
            txtTenantID = new TextBox();
            txtClientID = new TextBox();
            btnCreateFile = new Button();
            btnChooseFolder = new Button();
            folderBrowserDialog1 = new FolderBrowserDialog();
            SuspendLayout();
            // 
            // lblClientID
            // 
            lblClientID.AutoSize = true;
            lblClientID.Location = new Point(12, 19);
            lblClientID.Name = "lblClientID";
            lblClientID.Size = new Size(138, 15);
            lblClientID.TabIndex = 0;
            lblClientID.Text = "Anwendungs-ID (Client):";
            // 
            // lblTenantID
            // 
            lblTenantID.AutoSize = true;
            lblTenantID.Location = new Point(12, 52);
            lblTenantID.Name = "lblTenantID";
            lblTenantID.Size = new Size(143, 15);
            lblTenantID.TabIndex = 1;
            lblTenantID.Text = "Verzeichnis-ID (Mandant):";
            // 
            // lblDirectoryPath
            // 
            lblDirectoryPath.AutoSize = true;
            lblDirectoryPath.Location = new Point(12, 89);
            lblDirectoryPath.Name = "lblDirectoryPath";
            lblDirectoryPath.Size = new Size(175, 15);
            lblDirectoryPath.TabIndex = 2;
            lblDirectoryPath.Text = "Pfad zum Brivafen-Service:";
            // 
            // txtDirectoryPath
            // 
            txtDirectoryPath.Location = new Point(192, 86);
            txtDirectoryPath.Name = "txtDirectoryPath";
            txtDirectoryPath.ReadOnly = true;
            txtDirectoryPath.Size = new Size(202, 23);
            txtDirectoryPath.TabIndex = 4;
            // 
            // txtTenantID
            // 
            txtTenantID.Location = new Point(192, 49);
            txtTenantID.Name = "txtTenantID";
            txtTenantID.Size = new Size(228, 23);
            txtTenantID.TabIndex = 5;
            // 
            // txtClientID
            // 
            txtClientID.Location = new Point(192, 16);
            txtClientID.Name = "txtClientID";
            txtClientID.Size = new Size(228, 23);
            txtClientID.TabIndex = 6;
            // 
            // btnCreateFile
            // 
            btnCreateFile.Location = new Point(441, 39);
            btnCreateFile.Name = "btnCreateFile";
            btnCreateFile.Size = new Size(112, 41);
            btnCreateFile.TabIndex = 8;
            btnCreateFile.Text = "OAuth2 Datei generieren";
            btnCreateFile.UseVisualStyleBackColor = true;
            btnCreateFile.Click += btnCreateFile_Click;
            // 
            // btnChooseFolder
            // 
            btnChooseFolder.Image = (Image)resources.GetObject("btnChooseFolder.Image");
            btnChooseFolder.Location = new Point(395, 86);
            btnChooseFolder.Name = "btnChooseFolder";
            btnChooseFolder.Size = new Size(23, 23);
            btnChooseFolder.TabIndex = 10;
            btnChooseFolder.UseVisualStyleBackColor = true;
            btnChooseFolder.Click += btnChooseFolder_Click;
            // 
            // Main
            // 
            ClientSize = new Size(565, 121);
            Controls.Add(btnChooseFolder);
            Controls.Add(btnCreateFile);
            Controls.Add(txtClientID);
            Controls.Add(txtTenantID);
            Controls.Add(txtDirectoryPath);
            Controls.Add(lblDirectoryPath);
            Controls.Add(lblTenantID);
            Controls.Add(lblClientID);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Icon = (Icon)resources.GetObject("$this.Icon");
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "Main";
            Text = "OAUTH2 zu Office365";
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion
        private Label lblClientID;
        private Label lblTenantID;
        private Label lblDirectoryPath;
        private TextBox txtDirectoryPath;
        private TextBox txtTenantID;
        private TextBox txtClientID;
        private Button btnCreateFile;
        private Button btnChooseFolder;
        private FolderBrowserDialog folderBrowserDialog1;
    }
}
