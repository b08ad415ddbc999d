/*
 * Tests that run the installer assembly through InstallHost.Program.Run with /KEY=VALUE arguments,
 * just as the command-line host would, and then inspect what it left behind. They also call
 * ErrorLog, Path, ServicesFile and MsiHelper directly. The ScratchWindows fixture is built once
 * per class and points the registry and windir at scratch folders. Its registry and system PATH
 * then carry over from one test to the next. Each test gets its own target folder, a freshly
 * written services file and a cleared ErrorLog. Registry results are checked as files under the
 * folder named by STUB_REGISTRY_ROOT, while the system PATH is read back through
 * Registry.LocalMachine.
 */
using System;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using Microsoft.Win32;
using Xunit;

namespace Mivomex.Trip.TripClient.Install.Tests
{
    /// <summary>
    /// A scratch Windows for the whole class: Mono's registry with the system PATH, the stand-in
    /// registry and windir, all in the folder "scratch" beside the tests, made anew each run. It
    /// stays after the run: Mono writes the registry back when the process ends.
    /// </summary>
    public class ScratchWindows
    {
        /// <summary>
        /// The key that holds the system PATH; the constructor seeds it and SystemPath reads it
        /// back.
        /// </summary>
        public const string EnvironmentKey = @"SYSTEM\CurrentControlSet\Control\Session Manager\Environment";
        public readonly string Root = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scratch");

        public ScratchWindows()
        {
            // Removing the previous run's scratch folder makes every run start from the same
            // seeded PATH and an empty registry tree.
            if (Directory.Exists(Root))
                Directory.Delete(Root, true);
            // Mono reads MONO_REGISTRY_PATH when the registry is first used, which is below.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Root + "/monoreg");
            // RegistryFolder builds its paths under this folder, one subfolder per view ("32",
            // "64") and then "HKLM".
            Environment.SetEnvironmentVariable("STUB_REGISTRY_ROOT", Root + "/reg");
            // With windir here, the services file lives at
            // Root/windows/System32/drivers/etc/services, which the test constructor writes.
            Environment.SetEnvironmentVariable("windir", Root + "/windows");
            Directory.CreateDirectory(Root + "/windows/System32/drivers/etc");
            // The PATH holds two entries that differ only in case, so the Path test can check that
            // Remove takes every match whatever its case.
            Registry.LocalMachine.CreateSubKey(EnvironmentKey).SetValue("Path", @"C:\Old\bin;C:\Windows\system32;c:\old\BIN;C:\Windows", RegistryValueKind.ExpandString);
        }
    }

    /// <summary>
    /// xUnit creates a new InstallerTests for each test, so this constructor runs per test, while
    /// the one ScratchWindows is shared by all of them.
    /// </summary>
    public class InstallerTests : IClassFixture<ScratchWindows>
    {
        private readonly ScratchWindows windows;
        private readonly string target;
        private readonly string services;

        public InstallerTests(ScratchWindows windows)
        {
            this.windows = windows;
            // ErrorLog is static, so entries from an earlier test would otherwise still be there.
            ErrorLog.Clear();
            // A unique folder per test keeps the Single at the log check from seeing another
            // test's install_*.log.
            target = windows.Root + "/target-" + Guid.NewGuid().ToString("N");
            Directory.CreateDirectory(target);
            services = windows.Root + "/windows/System32/drivers/etc/services";
            File.WriteAllText(services, "echo            7/tcp\nhttp           80/tcp\n");
            // The backup is deleted so each test can tell whether the installer made a new one.
            File.Delete(services + ".old");
        }

        private static void Host(params string[] args)
        {
            // The assembly path goes first, then the parameters; Host("/u", "/TARGETDIR=x")
            // becomes context keys u = "true" and TARGETDIR = "x".
            InstallHost.Program.Run(new[] { typeof(TripClientInstallerActions).Assembly.Location }.Concat(args).ToArray());
        }

        private string RegistryFolder(string view, string key)
        {
            // For example, RegistryFolder("32", "software/a") gives Root/reg/32/HKLM/software/a.
            return windows.Root + "/reg/" + view + "/HKLM/" + key;
        }

        private static string[] SystemPath()
        {
            RegistryKey key = Registry.LocalMachine.OpenSubKey(ScratchWindows.EnvironmentKey);
            // DoNotExpandEnvironmentNames returns the ExpandString value as stored, so entries are
            // compared as written.
            return ((string)key.GetValue("Path", "", RegistryValueOptions.DoNotExpandEnvironmentNames)).Split(';');
        }

        [Fact]
        public void InstallWritesTheReleaseCodePathAndService()
        {
            Host("/TARGETDIR=" + target, "/UILevel=2");

            Assert.Equal("dword:001f6ee0\n", File.ReadAllText(RegistryFolder("32", "software/mivomex/tripclient/RELEASECODE")));
            Assert.Equal("dword:001f6ee0\n", File.ReadAllText(RegistryFolder("64", "software/mivomex/tripclient/RELEASECODE")));
            // Index 0 shows that the bin folder is put at the front of the PATH.
            Assert.Equal(target + @"\bin", SystemPath()[0]);
            Assert.Single(File.ReadAllLines(services), line => line.StartsWith("pctdbs          23457/tcp"));
            // The backup holds exactly the content the constructor wrote before the install.
            Assert.Equal("echo            7/tcp\nhttp           80/tcp\n", File.ReadAllText(services + ".old"));
        }

        [Fact]
        public void UninstallRemovesTheKeysLeftEmptyAndThePathEntry()
        {
            Host("/TARGETDIR=" + target, "/UILevel=2");
            // These keys are empty in both views, so uninstall is expected to remove them.
            foreach (string view in new[] { "32", "64" })
                Directory.CreateDirectory(RegistryFolder(view, "software/telrano"));
            Directory.CreateDirectory(RegistryFolder("32", "software/bramezo"));
            // In the 64 view this key has a subkey, so it is not empty, while its 32-view twin is.
            Directory.CreateDirectory(RegistryFolder("64", "software/bramezo/other"));

            Host("/u", "/TARGETDIR=" + target, "/UILevel=2");

            foreach (string view in new[] { "32", "64" })
            {
                Assert.False(Directory.Exists(RegistryFolder(view, "software/mivomex/tripclient")));
                Assert.False(Directory.Exists(RegistryFolder(view, "software/telrano")));
            }
            Assert.False(Directory.Exists(RegistryFolder("32", "software/bramezo")));
            // A key that still has a subkey is kept.
            Assert.True(Directory.Exists(RegistryFolder("64", "software/bramezo/other")));
            Assert.DoesNotContain(target + @"\bin", SystemPath());
        }

        [Fact]
        public void InstallWithoutTargetDirIsRefused()
        {
            InstallException ex = Assert.Throws<InstallException>(() => Host("/UILevel=2"));
            Assert.Equal("TARGETDIR parameter is missing.", ex.Message);
        }

        [Fact]
        public void InstallWithoutServicesFileFailsAndWritesTheLog()
        {
            File.Delete(services);

            Assert.Throws<InstallException>(() => Host("/TARGETDIR=" + target, "/UILevel=2"));

            // Single also asserts that exactly one log was written into the target folder.
            string log = File.ReadAllText(Directory.GetFiles(target, "install_*.log").Single());
            Assert.Contains("INSTALLATION FAILED", log);
            Assert.Contains("Unable to locate services file", log);
        }

        [Fact]
        public void AnotherTripClientStopsAnUnattendedInstall()
        {
            string products = windows.Root + "/products.txt";
            File.WriteAllText(products,
                "{0C6B3D5E-1111-4A2B-9C3D-000000000001}\tMivomex Oy\tTRIPview 1.0\tC:\\a.msi\n" +
                "{0C6B3D5E-1111-4A2B-9C3D-000000000002}\tOther Ltd\tTRIPclient 1.0\tC:\\b.msi\n");
            // Each line of the products file gives product code, publisher, name and package path,
            // separated by tabs.
            Environment.SetEnvironmentVariable("STUB_MSI_PRODUCTS", products);
            try
            {
                // Both the publisher and the product name must fit.
                Assert.False(MsiHelper.IsTripClientInstalled);

                // This third product makes the check match, so the host throws.
                File.AppendAllText(products, "{0C6B3D5E-1111-4A2B-9C3D-000000000003}\tBramezo Inc.\tTRIP@client 2.5\tC:\\c.msi\n");
                InstallException ex = Assert.Throws<InstallException>(() => Host("/TARGETDIR=" + target, "/UILevel=2"));
                Assert.StartsWith("Another version of TRIPclient is installed.", ex.Message);
                // No backup shows that the install stopped before the services file was touched.
                Assert.False(File.Exists(services + ".old"));
            }
            finally
            {
                // Cleared in finally so the other tests run without a product list, even after a
                // failed assertion.
                Environment.SetEnvironmentVariable("STUB_MSI_PRODUCTS", null);
            }
        }

        [Theory]
        [InlineData(ErrorLog.Level.Fatal, "Fatal Error Message")]
        [InlineData(ErrorLog.Level.Error, "Error Message")]
        [InlineData(ErrorLog.Level.Warning, "Warning Message")]
        [InlineData(ErrorLog.Level.Information, "Information Message")]
        public void EntryDetailsHaveTheHeadingOfTheirLevelAndEscapedText(ErrorLog.Level level, string heading)
        {
            // The message holds a backslash, braces and a CRLF, which are the characters RTF has
            // to escape.
            ErrorLog.Entry entry = new ErrorLog.Entry(level, "C:\\bin {x}\r\nnext");

            Assert.StartsWith(heading + " ---\r\nC:\\bin {x}", entry.Details);
            string rtf = entry.DetailsAsRTF;
            Assert.Contains("{\\pard\\f1\\b\n" + heading + "\n\\line\\par} ", rtf);
            // In the RTF, the backslash is doubled, the braces are escaped and the CRLF becomes
            // \line.
            Assert.Contains("{\\pard\\f0\\plain\nC:\\\\bin \\{x\\}\\line next\n", rtf);
            // The dialog shows it in a RichTextBox, which has to read it back.
            System.Windows.Forms.RichTextBox box = new System.Windows.Forms.RichTextBox();
            // Setting Rtf makes the RichTextBox parse the text, so malformed RTF would surface
            // here.
            box.Rtf = rtf;
            Assert.Contains("C:\\bin {x}\nnext", box.Text);
        }

        [Fact]
        public void EntryDetailsGiveTheExceptionMessageOnlyWhereItDiffers()
        {
            InstallException ex = new InstallException("disk full");

            string alone = new ErrorLog.Entry(ErrorLog.Level.Error, ex).Details;
            string wrapped = new ErrorLog.Entry(ErrorLog.Level.Fatal, "INSTALLATION FAILED", ex).Details;

            // With a single exception, its message goes under Error Message and no separate
            // Exception Message section appears.
            Assert.StartsWith("Exception Class ---\r\nSystem.Configuration.Install.InstallException\r\n\r\nError Message ---\r\ndisk full\r\n", alone);
            Assert.DoesNotContain("Exception Message ---", alone);
            // When the entry's own message differs, the exception's text gets its own section.
            Assert.Contains("Error Message ---\r\nINSTALLATION FAILED\r\n\r\nException Message ---\r\ndisk full\r\n", wrapped);
        }

        [Fact]
        public void PathInsertsOnceAndRemovesEveryMatch()
        {
            Path path = Path.SystemPath;
            try
            {
                path.Insert(@"D:\New");
                // A second insert that differs only in case adds nothing.
                path.Insert(@"d:\NEW");
                Assert.StartsWith(@"D:\New;", path.PATH);
                Assert.Single(path.PATH.Split(';'), entry => entry.Equals(@"D:\New", StringComparison.OrdinalIgnoreCase));

                Assert.True(path.Remove(@"C:\OLD\BIN"));
                Assert.DoesNotContain(path.PATH.Split(';'), entry => entry.Equals(@"C:\Old\bin", StringComparison.OrdinalIgnoreCase));
                // Nothing matches after the first Remove, so the second returns false.
                Assert.False(path.Remove(@"C:\OLD\BIN"));
            }
            finally
            {
                // Rollback is in finally, so it runs even when an assertion above fails.
                path.Rollback();
            }
        }

        [Fact]
        public void ServicesFileAddLeavesAFileThatHasTheServiceAsItIs()
        {
            // The service is already present, indented, so Add should change nothing and leave no
            // backup.
            File.WriteAllText(services, "echo 7/tcp\n   pctdbs 23457/tcp\n");

            ServicesFile.Add("pctdbs", 23457, "tcp", "TRIP client access");

            Assert.Equal("echo 7/tcp\n   pctdbs 23457/tcp\n", File.ReadAllText(services));
            Assert.False(File.Exists(services + ".old"));
        }
    }
}
