/*
 * Tests the Main window and TokenCacheHelper with xUnit: each test gets its own temporary folder,
 * removed by Dispose, and drives the form's controls found by name. ClickCreateFile runs the
 * private create-file handler on a pumped message loop and reports the message boxes it showed, so
 * the tests can then check which .bin3 files remain. Parallel runs are off because that helper
 * swaps the process-wide Console.Out and the thread's synchronization context.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Microsoft.Identity.Client;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Office365TokenGenerator.Tests
{
    // Run under Xvfb (DISPLAY set) and MONO_IOMAP=all: the code joins paths with "\".
    public class MainTests : IDisposable
    {
        private const string ClientId = "11111111-2222-3333-4444-555555555555";
        private const string TenantId = "aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee";
        /// <summary>
        /// xUnit creates a new class instance per test, so each test gets a fresh, uniquely named
        /// folder.
        /// </summary>
        private readonly string dir = Directory.CreateDirectory(
            Path.Combine(Path.GetTempPath(), "o365tg-" + Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose() => Directory.Delete(dir, true);

        /// <summary>
        /// Looks only at the form's direct controls and throws instead of returning null, so a
        /// renamed control fails the test with its name.
        /// </summary>
        private static Control Find(Form form, string name) =>
            form.Controls[name] ?? throw new InvalidOperationException("no control " + name);

        [Fact]
        public void Window_HasFieldsAndStartsAtParentOfWorkingFolder()
        {
            using (var form = new Main())
            {
                // The path box starts at the parent of the process's working directory and can't
                // be typed into.
                Assert.Equal(Path.GetDirectoryName(Directory.GetCurrentDirectory()), Find(form, "txtDirectoryPath").Text);
                Assert.True(((TextBox)Find(form, "txtDirectoryPath")).ReadOnly);
                Assert.Equal("Anwendungs-ID (Client):", Find(form, "lblClientID").Text);
                Assert.Equal("Verzeichnis-ID (Mandant):", Find(form, "lblTenantID").Text);
                Assert.Equal("Pfad zum Brivafen-Service:", Find(form, "lblDirectoryPath").Text);
                Assert.IsType<TextBox>(Find(form, "txtClientID"));
                Assert.IsType<TextBox>(Find(form, "txtTenantID"));
                Assert.Equal("OAuth2 Datei generieren", Find(form, "btnCreateFile").Text);
                // the placeholders from Main.resx
                Assert.Equal(16, ((Button)Find(form, "btnChooseFolder")).Image.Width);
                Assert.Equal(16, form.Icon.Width);
            }
        }

        [Fact]
        public void CreateFile_WithoutClientIdOrCache_EndsInCatchAndLeavesNoFile()
        {
            using (var form = new Main())
            {
                // The client ID is left empty on this first click.
                Find(form, "txtDirectoryPath").Text = dir;
                Find(form, "txtTenantID").Text = TenantId;
                var (output, boxes) = ClickCreateFile(form);
                Assert.Equal("", output);
                // A single closed box with this caption is the only visible result.
                Assert.Equal(new[] { "Brivafen Token Generator" }, boxes);
                Assert.Empty(Directory.GetFiles(dir, "*.bin3"));
                // with a client ID but no cache, the interactive sign-in cannot happen here
                Find(form, "txtClientID").Text = ClientId;
                (output, boxes) = ClickCreateFile(form);
                Assert.Equal("", output);
                Assert.Equal(new[] { "Brivafen Token Generator" }, boxes);
                Assert.Empty(Directory.GetFiles(dir, "*.bin3"));
            }
        }

        [Fact]
        public void CreateFile_WithValidCache_RenamesItToUserFileReplacingAnOlderOne()
        {
            // The generic MSOffice365.bin3 holds the valid cache, while a stale file already
            // carries the user's name.
            string cache = CacheJson.Make(ClientId, TenantId, "max@contoso.example");
            File.WriteAllText(Path.Combine(dir, "MSOffice365.bin3"), cache);
            File.WriteAllText(Path.Combine(dir, "max@contoso.example.bin3"), "older file");
            using (var form = new Main())
            {
                Find(form, "txtDirectoryPath").Text = dir;
                Find(form, "txtClientID").Text = ClientId;
                Find(form, "txtTenantID").Text = TenantId;
                var (output, boxes) = ClickCreateFile(form);
                Assert.Equal("", output);
                Assert.Equal(new[] { "Brivafen Token Generator" }, boxes);
                // Afterwards only the user-named file remains, holding the cache text unchanged,
                // so the generic file took the place of the old one.
                Assert.Equal(new[] { "max@contoso.example.bin3" }, Directory.GetFiles(dir).Select(Path.GetFileName));
                Assert.Equal(cache, File.ReadAllText(Path.Combine(dir, "max@contoso.example.bin3")));
            }
        }

        [Fact]
        public async Task TokenCacheHelper_ReadsAndWritesBackThePlainMsalV3File()
        {
            string file = Path.Combine(dir, "max@contoso.example.bin3");
            File.WriteAllText(file, CacheJson.Make(ClientId, TenantId, "max@contoso.example"));
            IPublicClientApplication app = PublicClientApplicationBuilder.Create(ClientId).WithTenantId(TenantId).Build();
            // Hooking the helper to UserTokenCache makes each cache access read the file first.
            new TokenCacheHelper { FullFileName = file }.EnableSerialization(app.UserTokenCache);
            // GetAccountsAsync loads the file through BeforeAccess; Single requires exactly one
            // account in it.
            IAccount account = (await app.GetAccountsAsync()).Single();
            Assert.Equal("max@contoso.example", account.Username);
            await app.RemoveAsync(account); // changes the cache, so AfterAccess writes the file again
            string written = File.ReadAllText(file);
            Assert.StartsWith("{", written);
            // The cache is written back as plain JSON that no longer names the removed user.
            Assert.DoesNotContain("max@contoso.example", written);
        }

        // Calls the button's handler on a WinForms message loop; a timer closes the message box it shows.
        // Returns what the handler's catch wrote to the console and the captions of the boxes closed.
        private static (string, List<string>) ClickCreateFile(Main form)
        {
            var console = new StringWriter();
            var boxes = new List<string>();
            TextWriter oldOut = Console.Out;
            SynchronizationContext oldContext = SynchronizationContext.Current;
            // A WinForms timer ticks on this thread every 100 ms, but only while messages are
            // pumped.
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                // Every open form except the main one is treated as a message box: its caption is
                // recorded and it is closed.
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f != form).ToList())
                {
                    boxes.Add(box.Text);
                    box.Close();
                }
            };
            try
            {
                Console.SetOut(console);
                // Lets awaits inside the handler resume on this thread through the message loop
                // pumped below.
                SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
                timer.Start();
                // The handler is private, so it is reached by reflection with the form as sender.
                typeof(Main).GetMethod("btnCreateFile_Click", BindingFlags.Instance | BindingFlags.NonPublic)
                    .Invoke(form, new object[] { form, EventArgs.Empty });
                DateTime until = DateTime.UtcNow.AddSeconds(60);
                // Pumps until the catch writes to the console, a box is closed, or 60 seconds
                // pass.
                while (console.ToString() == "" && boxes.Count == 0 && DateTime.UtcNow < until)
                {
                    Application.DoEvents();
                    Thread.Sleep(20);
                }
            }
            finally
            {
                // Restores the globals so later tests see the normal console and context.
                timer.Dispose();
                Console.SetOut(oldOut);
                SynchronizationContext.SetSynchronizationContext(oldContext);
            }
            return (console.ToString().Trim(), boxes);
        }
    }
}
