/*
 * Calls the installer custom actions on a Session built from a plain property dictionary and a
 * StringWriter log. Each test sets properties, calls an action, then reads back the folders, the
 * log and the properties the action set. xUnit makes one instance per test, so each test gets its
 * own root under the temp folder, holding temp, conf, agent, boot and ssl. At the start, conf
 * holds four files whose text is their own name.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Deployment.WindowsInstaller;
using Xunit;

namespace CopyFiles.Tests
{
    /// <summary>
    /// Calls each custom action as the installer does, on folders of a test's own.
    /// </summary>
    public class CustomActionsTests
    {
        readonly string root = Path.Combine(Path.GetTempPath(), "customactions-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The session reads and writes through this dictionary, so properties set after
        /// construction are seen, and values such as VERIFYINPUTRESULT can be read back.
        /// </summary>
        readonly Dictionary<string, string> properties = new Dictionary<string, string>();
        readonly StringWriter log = new StringWriter();
        readonly Session session;

        public CustomActionsTests()
        {
            // The folders are made before PutConfigFiles, which writes into conf.
            foreach (string folder in new[] { "temp", "conf", "agent", "boot", "ssl" })
                Directory.CreateDirectory(Folder(folder));
            PutConfigFiles();
            session = new Session(properties, log);
        }

        /// <summary>
        /// Each file's text is its own name, so reading a moved file shows which source it came
        /// from.
        /// </summary>
        void PutConfigFiles()
        {
            foreach (string file in new[] { "config.json", "cafile.pem", "client.crt", "client.key" })
                File.WriteAllText(Path.Combine(Folder("conf"), file), file);
        }

        string Folder(string name)
        {
            return Path.Combine(root, name);
        }

        string Read(string folder, string file)
        {
            return File.ReadAllText(Path.Combine(Folder(folder), file));
        }

        ActionResult CopyFilesAction(string extra)
        {
            // Builds the semicolon-separated KEY=value list with the five folder keys first; extra
            // is appended after a trailing semicolon, so an empty extra leaves the list ending in
            // ';'.
            properties["CustomActionData"] = "TempFolder=" + Folder("temp") + ";CUSTOMCONFIGPATH=" + Folder("conf") + ";AGENT_COMMON_DIR=" + Folder("agent")
                + ";BOOTSTRAP_COMMON_DIR=" + Folder("boot") + ";SSL_DIR=" + Folder("ssl") + ";" + extra;
            return CustomActions.CopyFilesAction(session);
        }

        [Fact]
        public void CopyFilesActionMovesTheFilesAndWritesTheConfig()
        {
            // "grp_1, B-2" is written verbatim, comma and space included, and DISABLE-UPDATES=true
            // yields an empty disable_updates.cfg.
            Assert.Equal(ActionResult.Success, CopyFilesAction("DESIRED_GROUP=grp_1, B-2;CUSTOMATTRIBUTES=a,b;HTTPSPROXY=http://proxy:8080;DISABLE-UPDATES=true"));

            Assert.Equal("config.json", Read("agent", "config.json"));
            Assert.Equal("client.key", Read("ssl", "client.key"));
            // The conf files are moved rather than copied, so conf ends empty.
            Assert.Empty(Directory.GetFiles(Folder("conf")));
            Assert.Equal("{\"desired_group\": \"grp_1, B-2\"}", Read("boot", "desired_group.cfg"));
            Assert.Equal("{ \"attributes\": \"a,b\", \"version\": \"1.0.0\"}", Read("agent", "attributes.json"));
            Assert.Equal("{\"https\": \"http://proxy:8080\"}", Read("boot", "proxy.config"));
            Assert.Equal("", Read("boot", "disable_updates.cfg"));
        }

        [Fact]
        public void CopyFilesActionFailsOnAMissingFile()
        {
            // With one required file gone, the action fails, logs the file and folder, and stops
            // before writing proxy.config.
            File.Delete(Path.Combine(Folder("conf"), "client.key"));
            Assert.Equal(ActionResult.Failure, CopyFilesAction(""));
            Assert.Contains("client.key doesn't exist under " + Folder("conf") + ", stopping installation", log.ToString());
            Assert.False(File.Exists(Path.Combine(Folder("boot"), "proxy.config")));

            // With only SSL_DIR given, the action is expected to return Failure rather than throw.
            properties["CustomActionData"] = "SSL_DIR=" + Folder("ssl");
            Assert.Equal(ActionResult.Failure, CustomActions.CopyFilesAction(session));
        }

        [Fact]
        public void CopyFilesActionRules()
        {
            // A dot in the group means no desired_group.cfg, a quote empties the attributes, and a
            // 271-character proxy (one over 270) leaves proxy.config empty. DISABLE-UPDATES=yes
            // writes no disable_updates.cfg, the same as False below.
            Assert.Equal(ActionResult.Success, CopyFilesAction("DESIRED_GROUP=grp.1;CUSTOMATTRIBUTES=a\"b;HTTPSPROXY=" + new string('p', 271) + ";DISABLE-UPDATES=yes"));
            Assert.False(File.Exists(Path.Combine(Folder("boot"), "desired_group.cfg")));
            Assert.Equal("{ \"attributes\": \"\", \"version\": \"1.0.0\"}", Read("agent", "attributes.json"));
            Assert.Equal("", Read("boot", "proxy.config"));
            Assert.Contains("Failure: HTTPS proxy configuration must be 270 characters or less in length", log.ToString());
            Assert.False(File.Exists(Path.Combine(Folder("boot"), "disable_updates.cfg")));

            // Files already in place are left there; a value may hold '='.
            PutConfigFiles();
            // Exactly 270 characters is accepted and written whole; a pair splits at its first
            // '='.
            Assert.Equal(ActionResult.Success, CopyFilesAction("DESIRED_GROUP=a=b;HTTPSPROXY=" + new string('p', 270) + ";DISABLE-UPDATES=False"));
            Assert.Equal("{\"desired_group\": \"a=b\"}", Read("boot", "desired_group.cfg"));
            Assert.Equal("{\"https\": \"" + new string('p', 270) + "\"}", Read("boot", "proxy.config"));
            Assert.False(File.Exists(Path.Combine(Folder("boot"), "disable_updates.cfg")));
        }

        [Fact]
        public void AgentIdAndDesiredGroupAreBackedUpAndRestored()
        {
            // The backup and restore actions read these as plain properties, not from
            // CustomActionData.
            properties["TempFolder"] = Folder("temp");
            properties["BOOTSTRAP_COMMON_DIR"] = Folder("boot");
            File.WriteAllText(Path.Combine(Folder("boot"), "bootstrap.cfg"), "agent-id");
            File.WriteAllText(Path.Combine(Folder("boot"), "desired_group.cfg"), "group");
            Assert.Equal(ActionResult.Success, CustomActions.CopyAgentId(session));
            Assert.Equal(ActionResult.Success, CustomActions.CopyDesiredGroup(session));
            // With boot deleted, the restore can only take the files from the backup under temp.
            Directory.Delete(Folder("boot"), true);

            // None of these folders exist yet, and BOOTSTRAP_COMPONENT_DIR is expected to be
            // created.
            string company = Folder("company");
            properties["COMPANYDIR"] = company;
            properties["PROJECTLOCATION"] = Path.Combine(company, "project");
            properties["COMPONENTS_DIR"] = Path.Combine(company, "project", "components");
            properties["BOOTSTRAP_COMPONENT_DIR"] = Path.Combine(company, "project", "components", "bootstrap");
            properties["BOOTSTRAP_COMMON_DIR"] = Folder("boot");
            Assert.Equal(ActionResult.Success, CustomActions.RestoreAgentId(session));
            Assert.Equal(ActionResult.Success, CustomActions.RestoreDesiredGroup(session));

            Assert.Equal("agent-id", Read("boot", "bootstrap.cfg"));
            Assert.Equal("group", Read("boot", "desired_group.cfg"));
            Assert.True(Directory.Exists(properties["BOOTSTRAP_COMPONENT_DIR"]));
            // The restore empties the TORTELIO backup folder but leaves the folder itself, since
            // GetFiles would throw on a missing one.
            Assert.Empty(Directory.GetFiles(Path.Combine(Folder("temp"), "TORTELIO")));
        }

        [Fact]
        public void CleanActionsRemoveWhatTheyName()
        {
            string backup = Path.Combine(Folder("temp"), "TORTELIO");
            Directory.CreateDirectory(backup);
            File.WriteAllText(Path.Combine(backup, "desired_group.cfg"), "");
            File.WriteAllText(Path.Combine(backup, "bootstrap.cfg"), "");
            File.WriteAllText(Path.Combine(Folder("boot"), "disable_updates.cfg"), "");
            Directory.CreateDirectory(Path.Combine(Folder("agent"), "components", "old"));
            File.WriteAllText(Path.Combine(Folder("agent"), "components", "keep.txt"), "");
            properties["TempFolder"] = Folder("temp");
            properties["BOOTSTRAP_COMMON_DIR"] = Folder("boot");
            properties["CUSTOMCONFIGPATH"] = Folder("conf");
            properties["CustomActionData"] = "COMPONENTS_DIR=" + Path.Combine(Folder("agent"), "components");

            // Each clean removes only the file it names: after CleanDesiredGroupCfg, bootstrap.cfg
            // is still in the backup.
            Assert.Equal(ActionResult.Success, CustomActions.CleanDesiredGroupCfg(session));
            Assert.Equal(new[] { "bootstrap.cfg" }, Directory.GetFiles(backup).Select(Path.GetFileName));
            Assert.Equal(ActionResult.Success, CustomActions.CleanBootstrapCfg(session));
            Assert.Empty(Directory.GetFiles(backup));
            Assert.Equal(ActionResult.Success, CustomActions.CleanDisableUpdatesCfg(session));
            Assert.Empty(Directory.GetFiles(Folder("boot")));
            Assert.Equal(ActionResult.Success, CustomActions.CleanR7TempFolder(session));
            Assert.False(Directory.Exists(backup));

            // The choice is compared case-sensitively: "remote" leaves the four conf files, while
            // "REMOTE" deletes them.
            properties["CONFIGCHOICE"] = "remote";
            Assert.Equal(ActionResult.Success, CustomActions.CleanConfigFiles(session));
            Assert.Equal(4, Directory.GetFiles(Folder("conf")).Length);
            properties["CONFIGCHOICE"] = "REMOTE";
            Assert.Equal(ActionResult.Success, CustomActions.CleanConfigFiles(session));
            Assert.Empty(Directory.GetFiles(Folder("conf")));

            // Subfolders of COMPONENTS_DIR, taken from CustomActionData, are removed while loose
            // files stay; an empty CustomActionData makes the action fail.
            Assert.Equal(ActionResult.Success, CustomActions.CleanComponentsDirectory(session));
            Assert.Equal(new[] { "keep.txt" }, Directory.GetFileSystemEntries(Path.Combine(Folder("agent"), "components")).Select(Path.GetFileName));
            properties["CustomActionData"] = "";
            Assert.Equal(ActionResult.Failure, CustomActions.CleanComponentsDirectory(session));
        }

        [Fact]
        public void Checks()
        {
            properties["CONFIGCHOICE"] = "LOCAL";
            properties["CUSTOMCONFIGPATH"] = Folder("conf");
            Assert.Equal(ActionResult.Success, CustomActions.CheckLocalCertFiles(session));
            Assert.Equal(new[] { "", "Files found", "" }, new[] { properties["VERIFYINPUTRESULT"], properties["TESTRESULTUI"], properties["TESTERRORMSG"] });

            // Without cafile.pem, the message lists the files, the error names the folder and
            // TESTRESULTUI is cleared. Once a token is set, TESTRESULTUI asks to pair with it
            // instead.
            File.Delete(Path.Combine(Folder("conf"), "cafile.pem"));
            CustomActions.CheckLocalCertFiles(session);
            Assert.StartsWith("One or more of the following files were not found", properties["VERIFYINPUTRESULT"]);
            Assert.Equal("", properties["TESTRESULTUI"]);
            Assert.EndsWith("under: " + Folder("conf"), properties["TESTERRORMSG"]);

            properties["CUSTOMTOKEN"] = "token";
            CustomActions.CheckLocalCertFiles(session);
            Assert.Equal("Please choose (Pair using a token.)", properties["TESTRESULTUI"]);

            // REMOTE skips the file check and clears all three messages, even with cafile.pem
            // still missing.
            properties["CONFIGCHOICE"] = "REMOTE";
            CustomActions.CheckLocalCertFiles(session);
            Assert.Equal(new[] { "", "", "" }, new[] { properties["VERIFYINPUTRESULT"], properties["TESTRESULTUI"], properties["TESTERRORMSG"] });

            // With a custom token the config path is the temp folder, and a set one stays.
            properties.Remove("CUSTOMCONFIGPATH");
            properties["TempFolder"] = Folder("temp");
            properties["SourceDir"] = Folder("source");
            // CUSTOMTOKEN still holds "token" from the check above, which is why the first call
            // takes TempFolder.
            Assert.Equal(ActionResult.Success, CustomActions.SetCustomConfigPath(session));
            Assert.Equal(Folder("temp"), properties["CUSTOMCONFIGPATH"]);
            properties["CUSTOMTOKEN"] = "";
            CustomActions.SetCustomConfigPath(session);
            Assert.Equal(Folder("temp"), properties["CUSTOMCONFIGPATH"]);

            // The file is looked for at COMPONENTS_DIR\armor\common\Armor\ARMORFILE. While it is
            // missing, ARMOREXISTS stays unset rather than false; once the file exists, it is set
            // to "true".
            properties["COMPONENTS_DIR"] = Folder("agent");
            properties["ARMORFILE"] = "armor.exe";
            CustomActions.CheckArmorExists(session);
            Assert.False(properties.ContainsKey("ARMOREXISTS"));
            Directory.CreateDirectory(Path.Combine(Folder("agent"), "armor", "common", "Armor"));
            File.WriteAllText(Path.Combine(Folder("agent"), "armor", "common", "Armor", "armor.exe"), "");
            Assert.Equal(ActionResult.Success, CustomActions.CheckArmorExists(session));
            Assert.Equal("true", properties["ARMOREXISTS"]);
        }
    }
}
