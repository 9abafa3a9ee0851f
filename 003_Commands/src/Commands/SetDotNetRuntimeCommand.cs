/*
 * Command that reads and writes the per-user registry values that choose which .NET runtime, and
 * which .NET Core version, the application starts with next time. The current values are read from
 * a Global Options key under the root from GetBaseRegistryKey and mapped to list indices, falling
 * back to the first entry when a value is unrecognized. A GetOption loop then shows a Runtime list
 * and, in some cases, a version list. The first real change is written to the registry, the user
 * is told to restart, and the command returns. A local ShowMessage helper sends messages to a
 * message box or the command line depending on the run mode.
 */
#pragma warning disable 612

using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    public class SetDotNetRuntimeCommand : Command
    {
        const string RHINO_WINDOWS_REGISTRY_SVN_BRANCH = "trunk";
        const string DEFAULT_NETCORE_RUNTIME = "10";

        public override string EnglishName => LOC.COMMANDNAME("SetDotNetRuntime");

        /// <summary>
        /// Starts from the build's registry root and, when the fixed string test passes, appends a
        /// developer/release suffix and the branch constant; the result is used as a path under
        /// HKEY_CURRENT_USER.
        /// </summary>
        static string GetBaseRegistryKey()
        {
            string key = RhinoBuildConstants.RegistryRoot;
            if ("9.3.26326.06001".EndsWith("0"))
            {
                key += "-WIP-Developer";
                key += "-Release-";
                key += RHINO_WINDOWS_REGISTRY_SVN_BRANCH;
            }
            return key;
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            GetOption dialog = new GetOption();
            GetResult res = GetResult.Cancel;

            var runtimeOptions = new List<string>() { Localization.LocalizeCommandOptionValue("NETCore", 2394), Localization.LocalizeCommandOptionValue("NETFramework", 2395) };
            // The stored values parallel the labels above: an empty string selects .NET Core and
            // "netfx" selects .NET Framework, so index i in one list matches index i in the other.
            var runTimeValues = new List<string>() { string.Empty, "netfx" };
            // currently only 10 is available and supported
            var netCoreVersions = new List<string>() { Localization.LocalizeCommandOptionValue("v10",1432)};
            var netCoreValues = new List<string>() { DEFAULT_NETCORE_RUNTIME };

            var regKey = $"HKEY_CURRENT_USER\\{GetBaseRegistryKey()}\\Global Options";
            var regValue = "DotNetRuntime";
            var curRuntimeSetting = Registry.GetValue(regKey, regValue, null) as string ?? string.Empty;
            // A missing or non-string value reads as empty and maps to index 0; "NETFX" lowercases
            // to "netfx" and maps to 1; any other text gives -1, which sets needsDefaults and is
            // shown as index 0.
            int runtimeIndex = runTimeValues.IndexOf(curRuntimeSetting?.ToLowerInvariant());
            var needsDefaults = runtimeIndex == -1;
            if (runtimeIndex == -1)
                runtimeIndex = 0;

            var netCoreValueKey = "DotNetCoreVersion";
            var curNetCoreSetting = Registry.GetValue(regKey, netCoreValueKey, null) as string ?? string.Empty;
            // An empty version value means the default, which matches the write below.
            if (curNetCoreSetting == string.Empty)
                curNetCoreSetting = DEFAULT_NETCORE_RUNTIME;
            int netCoreVersionIndex = netCoreValues.IndexOf(curNetCoreSetting?.ToLowerInvariant());
            if (netCoreVersionIndex == -1)
                netCoreVersionIndex = 0;
            
            RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Currently running in {0}", 1843), RuntimeInformation.FrameworkDescription));
            dialog.SetCommandPrompt(Localization.LocalizeString("Select .NET Runtime", 2391));
            dialog.AcceptNothing(true);
            while (res != GetResult.Nothing)
            {
                dialog.ClearCommandOptions();
                var idxRuntimeList = dialog.AddOptionList(Localization.LocalizeCommandOptionName("Runtime", 2393), runtimeOptions, runtimeIndex);
                int idxCoreVersionList = -1;
                // With only one known version, the version list appears only when the stored
                // runtime value was unrecognized; otherwise idxCoreVersionList stays -1.
                if (netCoreVersions.Count > 1 || needsDefaults)
                {
                    idxCoreVersionList = dialog.AddOptionList(Localization.LocalizeCommandOptionName("NetCoreVersion", 1845), netCoreVersions, netCoreVersionIndex);
                }

                res = dialog.Get();
                switch (res)
                {
                    case GetResult.Cancel:
                        return Result.Cancel;
                    case GetResult.Option:
                        if (dialog.OptionIndex() == idxRuntimeList)
                        {
                            var option = dialog.Option();
                            if (option == null)
                                return Result.Failure;
                            int i = option.CurrentListOptionIndex;
                            if (i != runtimeIndex)
                            {
                                runtimeIndex = i;
                                // Only the first change is written; the command returns right
                                // away, so the other list cannot be changed in the same run.
                                Registry.SetValue(regKey, regValue, runTimeValues[runtimeIndex]);
                                ShowMessage(Localization.LocalizeString("Please restart Rhinoceros for the changes to take effect", 2392));
                                return Result.Success;
                            }
                        }
                        else if (dialog.OptionIndex() == idxCoreVersionList)
                        {
                            var option = dialog.Option();
                            if (option == null)
                                return Result.Failure;
                            int i = option.CurrentListOptionIndex;
                            if (i != netCoreVersionIndex)
                            {
                                netCoreVersionIndex = i;
                                var versionStr = netCoreValues[netCoreVersionIndex];
                                if (int.TryParse(versionStr, out var version))
                                {
                                    RegistryKey key1 = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\dotnet\Setup\InstalledVersions\x64\sharedfx\Microsoft.WindowsDesktop.App", false);
                                    bool found = false;
                                    // For version 10 this prefix is "10.0."; any installed Windows
                                    // Desktop runtime value name that starts with it counts as
                                    // present.
                                    string keyValueStarts = $"{version}.0.";
                                    if (key1 != null)
                                    {
                                        foreach (var keyValue in key1.GetValueNames())
                                        {
                                            if (keyValue.StartsWith(keyValueStarts))
                                            {
                                                found = true;
                                                break;
                                            }
                                        }
                                    }

                                    // A missing registry key leaves found false, so the change is
                                    // refused with an error and nothing is written.
                                    if (!found)
                                    {
                                        ShowMessage(Localization.LocalizeString("You do not have the selected version of the .NET runtime installed. Please install the .NET Windows Desktop runtime first.", 1844), Eto.Forms.MessageBoxType.Error);
                                        return Result.Failure;
                                    }
                                }
                                // Example: choosing v10 writes an empty string rather than "10".
                                if (versionStr == DEFAULT_NETCORE_RUNTIME)
                                    versionStr = string.Empty;
                                Registry.SetValue(regKey, netCoreValueKey, versionStr);
                                ShowMessage(Localization.LocalizeString("Please restart Rhinoceros for the changes to take effect", 2392));
                                return Result.Success;
                            }
                        }
                        break;
                }
            }
            return Result.Success;

            // Interactive runs show a message box on the main window with the given type, a
            // warning by default; scripted runs print the text to the command line instead.
            void ShowMessage(string msg, Eto.Forms.MessageBoxType type = Eto.Forms.MessageBoxType.Warning)
            {
                if (mode == RunMode.Interactive)
                {
                    Eto.Forms.MessageBox.Show(RhinoEtoApp.MainWindow, msg, type);
                    return;
                }
                RhinoApp.WriteLine(msg);
            }
        }
    }
}
