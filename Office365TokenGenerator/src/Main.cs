/*
 * Main collects a client ID and tenant ID, builds an MSAL public client application and attaches a
 * TokenCacheHelper that is pointed at MSOffice365.bin3 in the chosen folder. It then gets a token
 * for the mail scopes, first silently from any cached account and otherwise through an interactive
 * sign-in. Afterwards it renames the cache file to the signed-in username with a .bin3 extension.
 * The folder comes from the read-only path box, which the constructor and the folder dialog fill.
 */
using Microsoft.Identity.Client;

namespace Office365TokenGenerator
{
    public partial class Main : Form
    {
        private string clientID = "";
        private string tenantID = "";
        private string userName = "";
        private string defaultFileName = "";
        
        public Main()
        {
            InitializeComponent();
            // The start folder is the parent of the working directory, so C:\App\bin gives C:\App.
            string theDir = System.IO.Directory.GetParent(System.IO.Directory.GetCurrentDirectory()).ToString();
            folderBrowserDialog1.SelectedPath = theDir;
            txtDirectoryPath.Text = theDir;
        }

        private async void btnCreateFile_Click(object sender, EventArgs e)
        {
            // For a path of C:\App this gives C:\App\MSOffice365.bin3, the temporary cache path
            // that the rename below moves from.
            defaultFileName = txtDirectoryPath.Text + "\\MSOffice365.bin3";

            try
            {

                // read client id from gui
                clientID = txtClientID.Text;
                // read Office365 tenant id from gui 
                tenantID = txtTenantID.Text;

                // create client application
                IPublicClientApplication app = PublicClientApplicationBuilder
                    .Create(clientID)
                    .WithTenantId(tenantID)
                   .WithDefaultRedirectUri()
                    .Build();

                // create cache file
                var helper = new TokenCacheHelper();
                // The path must be set before EnableSerialization, because the cache is bound to
                // the helper at that call.
                helper.FullFileName = defaultFileName;
                helper.EnableSerialization(app.UserTokenCache);

                // set permissions
                string[] scopes = { @"offline_access", @"email", @"https://outlook.office.com/IMAP.AccessAsUser.All", @"https://outlook.office.com/POP.AccessAsUser.All", @"https://outlook.office.com/SMTP.Send" };

                var accounts = await app.GetAccountsAsync();
                // With an empty cache this is null, and the silent call then fails into the
                // interactive branch.
                var firstAccount = accounts.FirstOrDefault();

                var newFile = defaultFileName;

                try
                {
                    // We check the cache for a valid access token
                    var authResult = await app.AcquireTokenSilent(scopes, firstAccount).ExecuteAsync();

                    userName = authResult.Account.Username;
                    newFile = txtDirectoryPath.Text + "\\" + userName + ".bin3";
                    System.IO.File.Delete(newFile);
                    System.IO.File.Move(defaultFileName, newFile);
                }
                catch (MsalUiRequiredException)
                {

                    // if there isnt valid token in cache we start an interactive session

                    var authResult = await app.AcquireTokenInteractive(scopes).ExecuteAsync();

                    userName = authResult.Account.Username;
                    newFile = txtDirectoryPath.Text + "\\" + userName + ".bin3";

                    // try to delete old token file
                    if (System.IO.File.Exists(newFile))
                    {
                        System.IO.File.Delete(newFile);
                    }

                    // Move throws if the target exists, so the old user file is removed first.
                    System.IO.File.Move(defaultFileName, newFile);
                }
                // deleting temporary cache file
                if (System.IO.File.Exists(defaultFileName))
                {
                    System.IO.File.Delete(defaultFileName);
                }

                MessageBox.Show("Die Token Datei wurde erstellt: " + newFile, "Brivafen Token Generator", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception exc) 
            {
                // Any failed sign-in or rename ends here and is shown to the user.
                MessageBox.Show(exc.Message, "Brivafen Token Generator", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            
        }
            

        private void btnChooseFolder_Click(object sender, EventArgs e)
        {
            // Only OK updates the path; a cancelled dialog keeps the previous folder.
            if (folderBrowserDialog1.ShowDialog() == DialogResult.OK)
            {
                txtDirectoryPath.Text = folderBrowserDialog1.SelectedPath;
            }
        }
    }
}
