/*
 * Checks NwbcConfiguration against XML files in a per-test temporary folder. User values are set,
 * saved and reread, while values from the admin file stay read-only, and unset ids give typed
 * defaults. The user and admin file paths shown as settings are applied through CfgUtil at the
 * next start, including an admin file given as an HTTP URL. PropertyChanged fires only for a value
 * set from another process. Tests that change CfgUtil's paths reset them in finally, since CfgUtil
 * is static.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;
using dramevel.nw.nwbc.config;
using Xunit;

namespace NwbcConfig.Tests
{
    public class ConfigurationTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "nwbccfg-" + Guid.NewGuid().ToString("N"));

        public ConfigurationTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        [Fact]
        public void UserValuesAreSetSavedAndReadBackWhileAdminValuesStayFixed()
        {
            // The user file lies in a subfolder that does not exist yet, so Save must create it.
            string user = Path.Combine(_dir, "user", "NwbcConfiguration.xml");
            string admin = Path.Combine(_dir, "admin.xml");
            // The admin file fixes THEME and gives the images whitelist as a single string
            // separated by '; '.
            File.WriteAllText(admin, "<Configuration><Property id='THEME'>Quartz</Property>" +
                                     "<Property id='chromeWhitelistImages'>a.com; b.com</Property></Configuration>");

            var config = new NwbcConfiguration(user, admin);
            Assert.True(config.SetSinglePropertyValue(CfgEnums.SHOW_T_CODES_ON_NAVI, true));
            Assert.True(config.SetSinglePropertyValue(CfgEnums.BROWSER_TYPE, BrowserType.CHROME_BROWSER));
            // Setting a value that the admin file fixes fails and returns false.
            Assert.False(config.SetSinglePropertyValue(CfgProps.THEME, "Dark"));
            // If the user file cannot be written, the error text becomes the assertion's message.
            Assert.True(config.IsConfigFileAccessible(out string error), error);
            config.Save();

            var reread = new NwbcConfiguration(user, admin);
            Assert.True((bool)reread.GetSinglePropertyValue(CfgEnums.SHOW_T_CODES_ON_NAVI));
            Assert.Equal(BrowserType.CHROME_BROWSER, (BrowserType)reread.GetSingleProperty(CfgEnums.BROWSER_TYPE).Value);
            // The admin value is read back and flagged read-only, and the check below shows it is
            // not written into the user file.
            Assert.Equal("Quartz", reread.GetSinglePropertyValue(CfgProps.THEME, true));
            Assert.True(reread.GetSingleProperty(CfgProps.THEME).IsReadOnly);
            // The stored string is split at ';' and trimmed into a two-element array.
            Assert.Equal(new[] { "a.com", "b.com" }, reread.GetChromiumSettingsValue<string[]>(CfgEnums.chromeWhitelistImages));
            Assert.DoesNotContain(XDocument.Load(user).Root.Elements(), e => (string)e.Attribute("id") == "THEME");
        }

        [Fact]
        public void UnsetValuesHaveTheTypedDefaultsOfTheirIds()
        {
            var config = new NwbcConfiguration(Path.Combine(_dir, "none.xml"), null);
            // Without being set, MU_NWBCMENU_VIEWMENU reads as true and
            // ConnectionHomepageForgetUserName as false.
            Assert.True((bool)config.GetSinglePropertyValue(CfgMenuUsageEnum.MU_NWBCMENU_VIEWMENU, false));
            Assert.False((bool)config.GetSinglePropertyValue(CfgEnums.ConnectionHomepageForgetUserName, false));
            Assert.Null(config.GetSinglePropertyValue(CfgProps.LAST_SELECTED_SYSTEM_ID));
            // An id with no value gives null, through the nullable generic overload as well.
            Assert.Null(config.GetSinglePropertyValue<int?>(CfgEnums.ADMIN_DEFINED_IDLE_TIMEOUT));
            Assert.Equal(CertificateErrorMode.UseHandler, config.GetChromiumSettingsValue<CertificateErrorMode>(CfgEnums.CertificateErrorMode));
            // ValueId gives an enum setting as its integer value.
            Assert.Equal((int)NwbcClientLanguage.ADAPTIVE, config.GetSingleProperty(CfgEnums.NWBC_ADV_CLIENT_LANGUAGE).ValueId);
        }

        [Fact]
        public void TheSettingsPageShowsTheFilesInUseAndAChangedUserFolderIsOpenedAtTheNextStart()
        {
            string admin = Path.Combine(_dir, "admin.xml");
            File.WriteAllText(admin, "<Configuration />");
            var config = new NwbcConfiguration(Path.Combine(_dir, "NwbcConfiguration.xml"), admin);
            // USER_CONFIG_FILE_PATH reports the folder of the user file, while
            // ADMIN_CONFIG_FILE_PATH reports the full admin path.
            Assert.Equal(_dir, config.GetSinglePropertyValue(CfgEnums.USER_CONFIG_FILE_PATH));
            Assert.Equal(admin, config.GetSinglePropertyValue(CfgEnums.ADMIN_CONFIG_FILE_PATH));

            string folder = Path.Combine(_dir, "other");
            // After Save, CfgUtil returns the new folder with the fixed file name
            // NwbcConfiguration.xml, and the admin path is unchanged.
            config.SetSinglePropertyValue(CfgEnums.USER_CONFIG_FILE_PATH, folder);
            try
            {
                config.Save();
                Assert.Equal(Path.Combine(folder, "NwbcConfiguration.xml"), CfgUtil.GetUserConfigFilePath());
                Assert.Equal(admin, CfgUtil.GetAdminConfigFilePath());
            }
            finally
            {
                CfgUtil.SetConfigFilePaths(null, null);
            }
        }

        [Fact]
        public void AnAdminFileEnteredAsAUrlIsReadAtTheNextStartAndOneThatCannotBeReadIsLeftOut()
        {
            // Binding port 0 finds a free loopback port for the server.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            string root = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            var server = new HttpListener();
            server.Prefixes.Add(root);
            server.Start();
            Task.Run(() =>
            {
                while (server.IsListening)
                {
                    HttpListenerContext context = server.GetContext();
                    byte[] body = Encoding.UTF8.GetBytes("<Configuration><Property id='THEME'>Quartz</Property></Configuration>");
                    // Only /admin.xml exists; any other path gets 404, which is how 'gone.xml'
                    // fails.
                    if (context.Request.Url.AbsolutePath == "/admin.xml") context.Response.OutputStream.Write(body, 0, body.Length);
                    else context.Response.StatusCode = 404;
                    context.Response.Close();
                }
            });
            try
            {
                var config = new NwbcConfiguration(Path.Combine(_dir, "NwbcConfiguration.xml"), null);
                // A URL is accepted as the admin path, and once saved it is read over HTTP by the
                // next configuration.
                config.SetSinglePropertyValue(CfgEnums.ADMIN_CONFIG_FILE_PATH, root + "admin.xml");
                config.Save();

                var next = new NwbcConfiguration(CfgUtil.GetUserConfigFilePath(), CfgUtil.GetAdminConfigFilePath());
                Assert.Equal("Quartz", next.GetSinglePropertyValue(CfgProps.THEME, true));
                Assert.Equal(root + "admin.xml", next.GetSinglePropertyValue(CfgEnums.ADMIN_CONFIG_FILE_PATH));
                // An admin URL answering 404 is left out, so no admin THEME is present and the
                // value is null.
                Assert.Null(new NwbcConfiguration(CfgUtil.GetUserConfigFilePath(), root + "gone.xml").GetSinglePropertyValue(CfgProps.THEME));
            }
            finally
            {
                CfgUtil.SetConfigFilePaths(null, null);
                // Closing the listener makes GetContext throw in the server task, which ends it.
                server.Close();
            }
        }

        [Fact]
        public void ChangesAreReportedOnlyWhenAsked()
        {
            var config = new NwbcConfiguration(Path.Combine(_dir, "none.xml"), null);
            CfgProperty changed = null;
            config.PropertyChanged += p => changed = p;

            // An ordinary set raises no PropertyChanged.
            config.SetSinglePropertyValue(CfgEnums.STATUS_BAR_VISIBLE, false);
            Assert.Null(changed);
            // A value set from another process arrives as a string, is converted to bool, and
            // raises PropertyChanged.
            config.SetSinglePropValueFromOtherProcess(CfgEnums.STATUS_BAR_VISIBLE, "true");
            Assert.Equal(CfgEnums.STATUS_BAR_VISIBLE, changed?.PropertyId);
            Assert.True((bool)config.GetSinglePropertyValue(CfgEnums.STATUS_BAR_VISIBLE));
        }
    }
}
