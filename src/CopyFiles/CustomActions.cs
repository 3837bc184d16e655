/*
 * Windows Installer custom actions that place agent certificate and configuration files, keep some
 * bootstrap settings across a reinstall, and clean up afterwards. CopyFilesAction reads its inputs
 * from CustomActionData, moves the four certificate files into the agent and SSL folders, and
 * writes desired_group.cfg, attributes.json, proxy.config and disable_updates.cfg from validated
 * values. The Copy, Restore and Clean actions share a temp backup folder and a bootstrap folder,
 * both named by session properties. CheckLocalCertFiles reports its result to the installer
 * through session properties rather than through its return value. The remaining actions set a
 * default config path, check for a file, or delete folders.
 */
using Microsoft.Deployment.WindowsInstaller;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace CopyFiles
{
    /// <summary>
    /// Installer custom actions. The TORTELIO folder under TempFolder is the shared backup area:
    /// CopyAgentId and CopyDesiredGroup fill it, RestoreAgentId and RestoreDesiredGroup read from
    /// it, and the Clean* actions empty it. So the restores must be scheduled after the copies and
    /// before CleanR7TempFolder, or the backups are lost.
    /// </summary>
    public class CustomActions
    {
        private const string MissingFilesMsgPrefix = "One or more of the following files were not found: config.json, cafile.pem, client.crt, client.key. Make sure you locate these files ";

        /// <summary>
        /// The four files a pairing needs. CopyFilesAction moves them, and CheckLocalCertFiles
        /// requires every one of them to exist under CUSTOMCONFIGPATH.
        /// </summary>
        private static readonly string[] RequiredCertFiles = { "config.json", "cafile.pem", "client.crt", "client.key" };
        /// <summary>
        /// The four certificate files plus attributes.json and proxy.config, six names in all.
        /// CleanConfigFiles deletes whichever of them exist in CUSTOMCONFIGPATH.
        /// </summary>
        private static readonly string[] ConfigFiles = RequiredCertFiles.Concat(new[] { "attributes.json", "proxy.config" }).ToArray();

        /// <summary>
        /// Reads everything from CustomActionData, so that data must be set up for it. The five
        /// path keys read by indexer below must all be present, or the lookup throws and the catch
        /// returns Failure. The sections run in order, and an exception in any of them stops the
        /// rest, while files already moved or written stay in place.
        /// </summary>
        [CustomAction]
        public static ActionResult CopyFilesAction(Session session)
        {
            try
            {
                session.Log("Begin CopyFilesAction");

                string proxyConfigFileName = "proxy.config";
                string updateFileName = "disable_updates.cfg"; // checked by Bootstrap, keep in sync
                string customAttributesFileName = "attributes.json";
                string desiredGroupCfgFileName = "desired_group.cfg"; // checked by Bootstrap, keep in sync

                string customActionData = session.CustomActionData.ToString();
                session.Log("Custom Action Data: " + customActionData);

                Dictionary<string, string> parameters = ReadParameters(customActionData);
                foreach (var param in parameters)
                {
                    session.Log(param.Key + " = " + param.Value);
                }

                string tempPath = parameters["TempFolder"];
                string customConfigPath = parameters["CUSTOMCONFIGPATH"];
                string commonAgentPath = parameters["AGENT_COMMON_DIR"];
                string commonBootstrapPath = parameters["BOOTSTRAP_COMMON_DIR"];
                string sslDirPath = parameters["SSL_DIR"];

                // Anchored at both ends, so the whole value must consist of letters, digits,
                // commas, hyphens, underscores, equals signs and spaces. For example,
                // "env=prod,site_a" passes and "env:prod" fails. A ';' can never reach it, since
                // ReadParameters already splits on that character.
                string regexPattern = @"(^[a-zA-Z0-9,\-_\= ]+$)";
                var customValuesRegex = new Regex(regexPattern);

                session.Log("TEMP path: " + tempPath);
                session.Log("Source files path: " + customConfigPath);

                // Copy the required cert files
                foreach (var fileName in RequiredCertFiles)
                {
                    string sourceFile = Path.Combine(customConfigPath, fileName);

                    // the config.json file needs to go under the common agent folder, but doesn't show up as a sub-folder in the agent_dir
                    // remaining files need to go under the common agent ssl folder
                    string destinationFile = fileName.Contains("config.json")
                        ? Path.Combine(commonAgentPath, fileName)
                        : Path.Combine(sslDirPath, fileName);

                    // The source is checked before the destination, so a missing source fails the
                    // whole action even when the destination already holds the file. The sections
                    // after this loop then do not run.
                    if (!File.Exists(sourceFile))
                    {
                        session.Log(fileName + " doesn't exist under " + customConfigPath + ", stopping installation");
                        return ActionResult.Failure;
                    }

                    // An existing destination is never overwritten, and in that case the source
                    // stays where it is. File.Move removes the source, so after a successful move
                    // the file is gone from CUSTOMCONFIGPATH.
                    if (!File.Exists(destinationFile))
                    {
                        session.Log("Moved file: " + fileName + " from: " + sourceFile + " to destination: " + destinationFile);
                        File.Move(sourceFile, destinationFile);
                    }
                    else
                    {
                        session.Log("Skipped moving file: " + fileName + " from: " + sourceFile + " to destination: " + destinationFile + " , it already exists.");
                    }
                }

                // Desired group handling
                session.Log("Begin desired_group handling");
                // TryGetValue leaves desiredGroup null when the key is absent, and IsNullOrEmpty
                // below treats that the same as an empty value.
                parameters.TryGetValue("DESIRED_GROUP", out string desiredGroup);
                string regexValidationMessage = "The desired_group field can only contain upper and lower case letters (A-Z, a-z), numbers (0-9), underscores (_), dashes (-), equal signs (=), and commas (,).";

                if (!string.IsNullOrEmpty(desiredGroup))
                {
                    // A value that fails the check writes nothing, so any desired_group.cfg
                    // already in the bootstrap folder stays as it is.
                    if (!customValuesRegex.IsMatch(desiredGroup))
                    {
                        session.Log("Failed regex check for desired_group field value " + "\"" + desiredGroup + "\"" + " (error message: " + regexValidationMessage + "). Skipping configuration file creation.");
                    }
                    else
                    {
                        string destinationFilePath = Path.Combine(commonBootstrapPath, desiredGroupCfgFileName);
                        string configFileContent = "";
                        session.Log("Writing user specified desired_group to desired_group.cfg file: " + desiredGroup);
                        // The value goes between quotes without escaping, and the regex check
                        // above keeps quotes and backslashes out of it. For example, env=prod
                        // gives {"desired_group": "env=prod"}.
                        configFileContent = "{" + "\"desired_group\": " + "\"" + desiredGroup + "\"" + "}";
                        File.WriteAllText(destinationFilePath, configFileContent);
                    }
                }
                else
                {
                    session.Log("Desired_group was not passed in or is empty, skipping config creation");
                }
                session.Log("End desired_group handling");

                // Custom attributes handling
                session.Log("Begin CustomAttributesAction handling");
                parameters.TryGetValue("CUSTOMATTRIBUTES", out string customAttributes);
                regexValidationMessage = "The attributes field can only contain upper and lower case letters (A-Z, a-z), numbers (0-9), underscores (_), dashes (-), equal signs (=), and commas (,).";

                // An invalid value is cleared rather than failing the action, so it falls into the
                // empty-attributes branch below.
                if (!string.IsNullOrEmpty(customAttributes) && !customValuesRegex.IsMatch(customAttributes))
                {
                    session.Log("Failure for CustomAttributes field value " + "\"" + customAttributes + "\". Error message: " + regexValidationMessage);
                    customAttributes = "";
                }

                // attributes.json goes to the common agent folder, while desired_group.cfg,
                // proxy.config and disable_updates.cfg go to the bootstrap folder.
                string filePath = Path.Combine(commonAgentPath, customAttributesFileName);
                string version = "1.0.0";

                string fileData = "";
                if (string.IsNullOrEmpty(customAttributes))
                {
                    session.Log("Creating empty attributes.json file since no attributes were specified.");
                    fileData = "{ \"attributes\": \"\"" + ", \"version\": " + "\"" + version + "\"" + "}";
                }
                else
                {
                    session.Log("Writing user specified attributes to attributes.json file: " + customAttributes);
                    fileData = "{ \"attributes\": " + "\"" + customAttributes + "\"" + ", \"version\": " + "\"" + version + "\"" + "}";
                }
                // attributes.json is written in every case that reaches here and replaces any
                // earlier file. With no valid attributes it holds an empty attributes string and
                // version 1.0.0.
                File.WriteAllText(filePath, fileData);
                session.Log("End CustomAttributesAction handling");

                // Custom proxy handling
                session.Log("Begin HttpsProxyAction handling");
                parameters.TryGetValue("HTTPSPROXY", out string httpsProxyString);
                string fileContents = "";
                string proxyFilePath = Path.Combine(commonBootstrapPath, proxyConfigFileName);

                if (string.IsNullOrEmpty(httpsProxyString))
                {
                    session.Log("No user specified HTTPS proxy configuration was provided");
                }
                else
                {
                    // The limit is 270 characters. A 270-character value is written, while a
                    // 271-character one is logged as a failure and leaves fileContents empty. The
                    // action still continues in both cases.
                    if (httpsProxyString.Length > 270)
                    {
                        session.Log("Failure: HTTPS proxy configuration must be {0} characters or less in length", 270);
                    }
                    else
                    {
                        session.Log("Writing user specified HTTPS proxy configuration to proxy.config file: " + httpsProxyString);
                        fileContents = "{\"https\": " + "\"" + httpsProxyString + "\"}";
                    }
                }
                // proxy.config is always written. A missing, empty or too long value therefore
                // leaves it as an empty file and replaces any earlier proxy setting.
                File.WriteAllText(proxyFilePath, fileContents);
                session.Log("End HttpsProxyAction handling");

                // Auto updates disable handling
                session.Log("Begin disable auto updates handling");
                parameters.TryGetValue("DISABLE-UPDATES", out string disableValue);
                if (!string.IsNullOrEmpty(disableValue))
                {
                    // ToLower makes the check case-insensitive, so "TRUE" and "False" are
                    // accepted. Any other value writes nothing.
                    if (disableValue.ToLower() != "true" && disableValue.ToLower() != "false")
                    {
                        session.Log("The DISABLE-UPDATES argument value \"" + disableValue + "\" is invalid. Value must be 'true' or 'false' (case insensitive). Skipping configuration file creation.");
                    }
                    else
                    {
                        // Only "true" creates the marker file. "false" leaves any existing
                        // disable_updates.cfg alone; CleanDisableUpdatesCfg is what removes it.
                        if (disableValue.ToLower() == "true")
                        {
                            session.Log("The DISABLE-UPDATES argument value is \"" + disableValue + "\". Creating empty \"" + updateFileName + "\" file for Bootstrap to determine whether it should ignore commands to update the agent (and other components).");
                            // The file is written empty, because its presence alone carries the
                            // setting. A file already there is overwritten with empty text.
                            File.WriteAllText(Path.Combine(commonBootstrapPath, updateFileName), "");
                        }
                        else
                        {
                            session.Log("The DISABLE-UPDATES argument value is \"" + disableValue + "\", skipping configuration file creation.");
                        }
                    }
                }
                else
                {
                    session.Log("DISABLE-UPDATES was not passed in or is empty. Skipping configuration file creation");
                }
                session.Log("End disable auto updates handling");
                session.Log("End CopyFilesAction");
            }
            catch (Exception ex)
            {
                // Only the message is logged, not the stack trace. Any work done by earlier
                // sections is left in place.
                session.Log("Failure: " + ex.Message);
                return ActionResult.Failure;
            }
            return ActionResult.Success;
        }

        /// <summary>
        /// Parses "key=value;key=value" text. A pair is split at its first '=', so a value may
        /// itself contain '='; a pair without '=' is dropped. A repeated key keeps its last value.
        /// Null or empty input gives an empty dictionary, and then the indexer reads in
        /// CopyFilesAction throw KeyNotFoundException, which the catch turns into Failure.
        /// </summary>
        static Dictionary<string, string> ReadParameters(string customActionData)
        {
            Dictionary<string, string> parameters = new Dictionary<string, string>();
            if (!string.IsNullOrEmpty(customActionData))
            {
                foreach (var pair in customActionData.Split(';'))
                {
                    // Keys and values are trimmed, so " A = b " is stored as A and b. A pair such
                    // as "=x" is stored under the empty key.
                    var keyValue = pair.Split(new[] { '=' }, 2);
                    if (keyValue.Length == 2)
                    {
                        var key = keyValue[0].Trim();
                        var value = keyValue[1].Trim();
                        parameters[key] = value;
                    }
                }
            }
            return parameters;
        }

        /// <summary>
        /// Backs up fileName from BOOTSTRAP_COMMON_DIR into the TORTELIO temp folder. If the source
        /// is missing, this is still Success, and the backup ends up absent.
        /// </summary>
        private static ActionResult CopyInstallConfigFile(Session session, string fileName, string operationName)
        {
            try
            {
                session.Log("Begin " + operationName);

                // The backup goes to a TORTELIO subfolder of the TempFolder property, the same
                // path that the Restore and Clean actions build.
                string tempFolder = Path.Combine(session["TempFolder"], "TORTELIO");
                string tempFilePath = Path.Combine(tempFolder, fileName);
                string configDir = session["BOOTSTRAP_COMMON_DIR"];
                string filePath = Path.Combine(configDir, fileName);

                // Create temp directory if it doesn't exist
                if (!Directory.Exists(tempFolder))
                {
                    session.Log("Creating directory: " + tempFolder);
                    Directory.CreateDirectory(tempFolder);
                }

                // Delete existing file if present
                if (File.Exists(tempFilePath))
                {
                    session.Log("Deleting existing file: " + tempFilePath);
                    File.Delete(tempFilePath);
                }

                // Copy file to temp directory if it exists
                if (File.Exists(filePath))
                {
                    session.Log("Copying file from " + filePath + " to " + tempFilePath);
                    // Copying without overwrite works here because the target was deleted just
                    // above.
                    File.Copy(filePath, tempFilePath);
                }
                else
                {
                    session.Log("Target file not found: " + filePath);
                }

                return ActionResult.Success;
            }
            catch (Exception ex)
            {
                session.Log("Error in " + operationName + ": " + ex.Message);
                return ActionResult.Failure;
            }
        }

        /// <summary>
        /// Deletes one file by full path, and an absent file still gives Success. Callers build the
        /// path, so the same helper serves both the temp backups and the bootstrap folder.
        /// </summary>
        private static ActionResult CleanInstallConfigFile(Session session, string filePath, string operationName)
        {
            try
            {
                session.Log("Begin " + operationName);

                if (File.Exists(filePath))
                {
                    session.Log("Deleting file: " + filePath);
                    File.Delete(filePath);
                }

                return ActionResult.Success;
            }
            catch (Exception ex)
            {
                session.Log("Error in " + operationName + ": " + ex.Message);
                return ActionResult.Failure;
            }
        }

        /// <summary>
        /// Backs up bootstrap.cfg from the bootstrap folder so that RestoreAgentId can put it back
        /// later.
        /// </summary>
        [CustomAction]
        public static ActionResult CopyAgentId(Session session)
        {
            return CopyInstallConfigFile(session, "bootstrap.cfg", "CopyAgentId");
        }

        /// <summary>
        /// Backs up desired_group.cfg so that RestoreDesiredGroup can put it back later.
        /// </summary>
        [CustomAction]
        public static ActionResult CopyDesiredGroup(Session session)
        {
            return CopyInstallConfigFile(session, "desired_group.cfg", "CopyDesiredGroup");
        }

        /// <summary>
        /// Removes the desired_group.cfg backup from the temp folder, not the live copy in the
        /// bootstrap folder.
        /// </summary>
        [CustomAction]
        public static ActionResult CleanDesiredGroupCfg(Session session)
        {
            string tempFolder = Path.Combine(session["TempFolder"], "TORTELIO");
            string filePath = Path.Combine(tempFolder, "desired_group.cfg");
            return CleanInstallConfigFile(session, filePath, "CleanDesiredGroupCfg");
        }

        /// <summary>
        /// Unlike the other Clean actions, this deletes the live disable_updates.cfg in
        /// BOOTSTRAP_COMMON_DIR, undoing the marker that CopyFilesAction writes for
        /// DISABLE-UPDATES=true.
        /// </summary>
        [CustomAction]
        public static ActionResult CleanDisableUpdatesCfg(Session session)
        {
            string configDir = session["BOOTSTRAP_COMMON_DIR"];
            string filePath = Path.Combine(configDir, "disable_updates.cfg");
            return CleanInstallConfigFile(session, filePath, "CleanDisableUpdatesCfg");
        }

        /// <summary>
        /// Removes the bootstrap.cfg backup from the temp folder. The copy in BOOTSTRAP_COMMON_DIR
        /// is kept.
        /// </summary>
        [CustomAction]
        public static ActionResult CleanBootstrapCfg(Session session)
        {
            string tempFolder = Path.Combine(session["TempFolder"], "TORTELIO");
            string filePath = Path.Combine(tempFolder, "bootstrap.cfg");
            return CleanInstallConfigFile(session, filePath, "CleanBootstrapCfg");
        }

        [CustomAction]
        public static ActionResult RestoreDesiredGroup(Session session)
        {
            try
            {
                session.Log("Begin RestoreDesiredGroup");

                string tempFilePath = Path.Combine(session["TempFolder"], "TORTELIO", "desired_group.cfg");
                string commonPath = session["BOOTSTRAP_COMMON_DIR"];
                // The live file wins: the backup is restored only when no desired_group.cfg is in
                // the bootstrap folder, so one just written by CopyFilesAction is kept. In that
                // case the unused backup stays in the temp folder for a Clean action.
                string targetFilePath = Path.Combine(commonPath, "desired_group.cfg");

                // Copy the file back to CommonAppDataFolder if it doesn't exist
                if (!File.Exists(targetFilePath))
                {
                    if (File.Exists(tempFilePath))
                    {
                        session.Log("Restoring desired_group.cfg from " + tempFilePath + " to " + targetFilePath);
                        // Overwrite is false because the target was just found absent. The backup
                        // is deleted only after the copy succeeds, since an exception in Copy
                        // skips the Delete.
                        File.Copy(tempFilePath, targetFilePath, false);
                        File.Delete(tempFilePath);
                    }
                    else
                    {
                        session.Log("Source file not found: " + tempFilePath);
                    }
                }
                else
                {
                    session.Log("Target file already exists: " + targetFilePath + ". No restore needed.");
                }

                return ActionResult.Success;
            }
            catch (Exception ex)
            {
                session.Log("Error in RestoreDesiredGroup: " + ex.Message);
                return ActionResult.Failure;
            }
        }

        [CustomAction]
        public static ActionResult CleanConfigFiles(Session session)
        {
            try
            {
                string customConfigPath = session["CUSTOMCONFIGPATH"];
                string configChoice = session["CONFIGCHOICE"];

                // The comparison is ordinal and case-sensitive, so only exactly "REMOTE" deletes
                // files. Any other choice, including "remote", returns Success without touching
                // anything.
                if (configChoice.Equals("REMOTE", StringComparison.Ordinal))
                {
                    foreach (var file in ConfigFiles)
                    {
                        string fileLocation = Path.Combine(customConfigPath, file);
                        if (File.Exists(fileLocation))
                        {
                            File.Delete(fileLocation);
                            session.Log("Deleted file: " + fileLocation);
                        }
                    }
                }
                return ActionResult.Success;
            }
            catch (Exception ex)
            {
                session.Log("Error in CleanConfigFiles: " + ex.Message);
                return ActionResult.Failure;
            }
        }

        [CustomAction]
        public static ActionResult CleanR7TempFolder(Session session)
        {
            try
            {
                // The recursive delete removes all backups and anything else in the folder. An
                // absent folder gives Success.
                string tempPath = Path.Combine(session["TempFolder"], "TORTELIO");

                if (Directory.Exists(tempPath))
                {
                    session.Log("Deleting directory: " + tempPath);
                    Directory.Delete(tempPath, true);
                }

                return ActionResult.Success;
            }
            catch (Exception ex)
            {
                session.Log("Error in CleanR7TempFolder: " + ex.Message);
                return ActionResult.Failure;
            }
        }

        [CustomAction]
        public static ActionResult CheckArmorExists(Session session)
        {
            try
            {
                // The path is COMPONENTS_DIR, then armor\common\Armor, then the ARMORFILE
                // property, joined by Path.Combine.
                string armorDir = Path.Combine(session["COMPONENTS_DIR"], @"armor\common\Armor", session["ARMORFILE"]);

                // Only ever sets ARMOREXISTS to "true". When the file is absent, the property
                // keeps whatever value it had before.
                if (File.Exists(armorDir))
                    session["ARMOREXISTS"] = "true";

                return ActionResult.Success;
            }
            catch (Exception ex)
            {
                session.Log("Error in CheckArmorExists: " + ex.Message);
                return ActionResult.Failure;
            }
        }

        [CustomAction]
        public static ActionResult CleanComponentsDirectory(Session session)
        {
            try
            {
                session.Log("Begin CleanComponentsDirectory");

                // Unlike the other actions here, this reads COMPONENTS_DIR from CustomActionData
                // rather than from a session property.
                string componentsDir = session.CustomActionData["COMPONENTS_DIR"];
                if (string.IsNullOrEmpty(componentsDir))
                {
                    session.Log("COMPONENTS_DIR property not provided in CustomActionData.");
                    return ActionResult.Failure;
                }

                // A missing directory counts as already clean and gives Success, while an empty
                // value above gives Failure.
                if (!Directory.Exists(componentsDir))
                {
                    session.Log("Components directory does not exist: " + componentsDir);
                    return ActionResult.Success;
                }

                session.Log("Components dir is: " + componentsDir);

                // Only subdirectories are removed, each recursively. Files lying directly in
                // COMPONENTS_DIR remain.
                foreach (var dir in Directory.GetDirectories(componentsDir))
                {
                    Directory.Delete(dir, true);
                }

                return ActionResult.Success;
            }
            catch (Exception ex)
            {
                session.Log("Error in CleanComponentsDirectory: " + ex.Message);
                return ActionResult.Failure;
            }
        }

        [CustomAction]
        public static ActionResult SetCustomConfigPath(Session session)
        {
            try
            {
                // A path that is already set is kept, so this only fills in a default. It affects
                // only the actions that read CUSTOMCONFIGPATH after it runs.
                if (string.IsNullOrEmpty(session["CUSTOMCONFIGPATH"]))
                    // if not a custom token set CUSTOMCONFIGPATH from sourceDir if a custom token set CUSTOMCONFIGPATH from tempFolder
                    session["CUSTOMCONFIGPATH"] = String.IsNullOrEmpty(session["CUSTOMTOKEN"]) ? session["SourceDir"] : session["TempFolder"];

                return ActionResult.Success;
            }
            catch (Exception ex)
            {
                // The whole exception, including its stack trace, is logged here, unlike the
                // message-only logs of the other actions.
                session.Log($"ERROR in SetCustomConfigPath: {ex}");
                return ActionResult.Failure;
            }
        }

        [CustomAction]
        public static ActionResult CheckLocalCertFiles(Session session)
        {
            // Always returns Success. The outcome is passed only through the three properties
            // written by SetSessionResults.
            var source = session["CUSTOMCONFIGPATH"];
            string configChoice = session["CONFIGCHOICE"];
            bool isUiInstall = string.IsNullOrEmpty(session["UI_INSTALL"]);
            bool emptyCustomTokenProp = string.IsNullOrEmpty(session["CUSTOMTOKEN"]);

            // Any choice other than exactly "LOCAL" clears all three result properties.
            if (configChoice != "LOCAL")
            {
                SetSessionResults(session, "", "", "");
                return ActionResult.Success;
            }

            if (emptyCustomTokenProp)
            {
                // All four files must exist. A single missing file, for example client.key, takes
                // the error branch.
                if (RequiredCertFiles.All(file => File.Exists(Path.Combine(source, file))))
                {
                    SetSessionResults(session, "", "Files found", "");
                }
                else
                {
                    // The flag picks both the message text and which property receives it:
                    // VERIFYINPUTRESULT when the flag is set, otherwise TESTRESULTUI. TESTERRORMSG
                    // gets the message in both branches.
                    string testErrorMsg = isUiInstall
                        ? "One or more of the following files were not found: config.json, cafile.pem, client.crt, client.key. Make sure you locate these files under: " + source
                        : "UI One or more of the following files were not found: config.json, cafile.pem, client.crt, client.key. Make sure you locate these files in the same directory as the installer.";

                    if (isUiInstall)
                        SetSessionResults(session, testErrorMsg, "", testErrorMsg);
                    else
                        SetSessionResults(session, "", testErrorMsg, testErrorMsg);
                }
            }
            else
            {
                // With a token set, the local files are not checked at all, and the same prompt
                // goes to both VERIFYINPUTRESULT and TESTRESULTUI.
                SetSessionResults(session, "Please choose (Pair using a token.)", "Please choose (Pair using a token.)", "");
            }
            return ActionResult.Success;
        }

        /// <summary>
        /// Writes all three properties on every call, so an empty argument clears a result left by
        /// an earlier check.
        /// </summary>
        private static void SetSessionResults(Session session, string verifyInputResult, string testResultUi, string testErrorMsg)
        {
            session["VERIFYINPUTRESULT"] = verifyInputResult;
            session["TESTRESULTUI"] = testResultUi;
            session["TESTERRORMSG"] = testErrorMsg;
        }

        [CustomAction]
        public static ActionResult RestoreAgentId(Session session)
        {
            try
            {
                string tempFilePath = Path.Combine(session["TempFolder"], "TORTELIO", "bootstrap.cfg");
                string commonPath = session["BOOTSTRAP_COMMON_DIR"];
                string filePath = Path.Combine(commonPath, "bootstrap.cfg");
                // Each of these five properties must be non-empty, because
                // Directory.CreateDirectory throws on an empty path and the catch then returns
                // Failure before the restore. CreateDirectory also builds any missing parent
                // folders.
                string[] dirs = new string[] { session["COMPANYDIR"], session["PROJECTLOCATION"], session["COMPONENTS_DIR"], session["BOOTSTRAP_COMPONENT_DIR"], session["BOOTSTRAP_COMMON_DIR"] };

                // create the ProgramData/Uptane directory if it doesn't exist in the case TORTELIO becomes the first company dir
                foreach (var dir in dirs)
                {
                    if (!Directory.Exists(dir))
                        Directory.CreateDirectory(dir);
                }

                // copy the file back to the bootstrap dir - must be ProgramData/Uptane -> CommonAppDataFolder not ProgramData/<custom_company_name>
                if (File.Exists(tempFilePath))
                {
                    // Overwrite is true, so unlike RestoreDesiredGroup, the backup replaces a
                    // bootstrap.cfg already in place. With no backup, the existing file is left
                    // alone and the action still succeeds.
                    File.Copy(tempFilePath, filePath, true);
                    File.Delete(tempFilePath);
                }

                return ActionResult.Success;
            }
            catch (Exception ex)
            {
                session.Log("Error in RestoreAgentId: " + ex.Message);
                return ActionResult.Failure;
            }
        }

    }
}
