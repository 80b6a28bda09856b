/*
 * Acts as a Visual Studio project-template wizard that shows a UserInputForm, seeded with the
 * destination directory, before the project is generated, and turns the answers into template
 * replacement tokens. RunStarted does all the work: on OK it copies each non-null form value into
 * replacementsDictionary under its token, and on any other dialog result it fills the same tokens
 * with empty strings. Both paths fix $TargetType$ to Remote and $DebugMode$ to RemoteGDB. The
 * other IWizard callbacks do nothing, and every template item is accepted.
 */
using EnvDTE;
using Microsoft.VisualStudio.TemplateWizard;
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace VSBridgeProjectWizard
{
    public class RemoteBuildWizard : IWizard
    {
        /// <summary>
        /// Created anew on each RunStarted call and disposed there once its values are copied out.
        /// </summary>
        UserInputForm inputForm = null;
        string customMessage;
        /// <summary>
        /// Entries added here are what the template's $...$ tokens resolve to, so this must finish
        /// before any project file is produced; Dictionary.Add throws if a key already exists,
        /// which lands in the catch below.
        /// </summary>
        public void RunStarted(object automationObject, Dictionary<string, string> replacementsDictionary, WizardRunKind runKind, object[] customParams)
        {
            try
            {
                inputForm = new UserInputForm();
                // The indexer throws KeyNotFoundException if the template engine did not supply
                // this key; that exception is also caught below.
                inputForm.WindowsSrcDir = replacementsDictionary["$destinationdirectory$"];
                inputForm.DestinationDirectory = replacementsDictionary["$destinationdirectory$"];
                // Only OK counts as acceptance; Cancel or closing the window takes the else
                // branch.
                if (inputForm.ShowDialog() == DialogResult.OK)
                {
                    // Null values are skipped, so an accepted dialog can leave a token with no
                    // entry, unlike the else branch where every token gets one.
                    if (inputForm.BuildType != null)
                    {
                        replacementsDictionary.Add("$BuildType$", inputForm.BuildType);
                    }
                    if (inputForm.DestinationDirectory != null)
                        replacementsDictionary["$destinationdirectory$"] = inputForm.DestinationDirectory;
                    if (inputForm.BuildDir != null)
                    {
                        replacementsDictionary.Add("$BuildDir$", inputForm.BuildDir);
                    }
                    if (inputForm.UnixSrcDir != null)
                    {
                        replacementsDictionary.Add("$UnixSrcDir$", inputForm.UnixSrcDir);
                    }
                    if (inputForm.ShareMode != null)
                    {
                        replacementsDictionary.Add("$ShareMode$", inputForm.ShareMode);
                    }
                    if (inputForm.BuildRule != null)
                    {
                        // The form's rule properties feed tokens ending in Cmd, so BuildRule
                        // becomes $BuildCmd$.
                        replacementsDictionary.Add("$BuildCmd$", inputForm.BuildRule);
                    }
                    if (inputForm.RebuildRule != null)
                    {
                        replacementsDictionary.Add("$RebuildCmd$", inputForm.RebuildRule);
                    }
                    if (inputForm.CleanRule != null)
                    {
                        replacementsDictionary.Add("$CleanCmd$", inputForm.CleanRule);
                    }
                    if (inputForm.CompileCommand != null)
                    {
                        replacementsDictionary.Add("$CompileCmd$", inputForm.CompileCommand);
                    }
                    if (inputForm.OutputPath != null)
                    {
                        replacementsDictionary.Add("$OutputPath$", inputForm.OutputPath);
                    }
                    if (inputForm.OutputFile != null)
                    {
                        replacementsDictionary.Add("$OutputFile$", inputForm.OutputFile);
                    }
                    if (inputForm.LinkCommand != null)
                    {
                        replacementsDictionary.Add("$LinkCmd$", inputForm.LinkCommand);
                    }
                    string wizardRemoteTarget = "";
                    // Both parts are needed: UserName "dev" and HostName "box1" give "dev@box1",
                    // while either being null leaves the empty string, which is still added.
                    if (inputForm.HostName != null && inputForm.UserName != null)
                    {
                        wizardRemoteTarget = inputForm.UserName + "@" + inputForm.HostName;
                    }
                    replacementsDictionary.Add("$WizardRemoteTarget$", wizardRemoteTarget);
                    if (inputForm.Password != null)
                    {
                        replacementsDictionary.Add("$WizardTargetPWD$", inputForm.Password);
                    }
                    // Fixed value, identical in both branches.
                    replacementsDictionary.Add("$TargetType$", "Remote");                    
                    if (inputForm.Command != null)
                    {
                        replacementsDictionary.Add("$Command$", inputForm.Command);
                    }
                    if (inputForm.CommandArgs != null)
                    {
                        replacementsDictionary.Add("$CommandArgs$", inputForm.CommandArgs);
                    }
                    if (inputForm.WorkingDir != null)
                    {
                        replacementsDictionary.Add("$WorkingDir$", inputForm.WorkingDir);
                    }
                    replacementsDictionary.Add("$DebugMode$", "RemoteGDB");
                    // Seeded from the destination directory before the dialog, so this is present
                    // unless the form set it to null.
                    if (inputForm.WindowsSrcDir != null)
                    {
                        replacementsDictionary.Add("$WindowsSrcDir$", inputForm.WindowsSrcDir);
                    }
                }
                else
                {
                    // Fills every token with an empty string so a cancelled wizard still gives
                    // each token a value; only $TargetType$ and $DebugMode$ keep their fixed
                    // values.
                    replacementsDictionary.Add("$BuildType$", "");                    
                    replacementsDictionary.Add("$BuildDir$", "");
                    replacementsDictionary.Add("$UnixSrcDir$", "");                    
                    replacementsDictionary.Add("$ShareMode$", "");
                    replacementsDictionary.Add("$BuildCmd$", "");
                    replacementsDictionary.Add("$RebuildCmd$", "");
                    replacementsDictionary.Add("$CleanCmd$", "");
                    replacementsDictionary.Add("$CompileCmd$", "");
                    replacementsDictionary.Add("$OutputPath$", "");
                    replacementsDictionary.Add("$OutputFile$", "");
                    replacementsDictionary.Add("$LinkCmd$", "");
                    replacementsDictionary.Add("$WizardRemoteTarget$", "");
                    replacementsDictionary.Add("$WizardTargetPWD$", "");
                    replacementsDictionary.Add("$TargetType$", "Remote");                    
                    replacementsDictionary.Add("$Command$", "");
                    replacementsDictionary.Add("$CommandArgs$", "");
                    replacementsDictionary.Add("$WorkingDir$", "");                    
                    replacementsDictionary.Add("$DebugMode$", "RemoteGDB");
                    replacementsDictionary.Add("$WindowsSrcDir$", "");
                }
                // The modal form is done with once its values are read.
                inputForm.Dispose();

            }
            catch (Exception ex)
            {
                // Shows the full exception text and returns normally, so entries added before the
                // failure remain in the dictionary.
                MessageBox.Show(ex.ToString());
            }
        }

        /// <summary>
        /// No work is done after generation; all configuration happens through replacements in
        /// RunStarted.
        /// </summary>
        public void ProjectFinishedGenerating(Project project)
        {

        }

        public void ProjectItemFinishedGenerating(ProjectItem projectItem)
        {

        }

        public bool ShouldAddProjectItem(string filePath)
        {
            // Returning true keeps every item the template defines.
            return true;
        }

        public void BeforeOpeningFile(ProjectItem projectItem)
        {
        }

        /// <summary>
        /// Nothing to finalise here, because the form is already disposed inside RunStarted.
        /// </summary>
        public void RunFinished()
        {
        }
    }
}
