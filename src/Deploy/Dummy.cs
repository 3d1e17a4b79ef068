/*
 * Runs a hidden startup form that acts as a deployer: on load it first runs the shell commands
 * listed in appSettings, then fetches the framework files and starts Launcher.exe. If the "Client"
 * setting holds exactly one value, files come from the deploy web service into the per-user
 * AppData folder; otherwise they are copied from the FM_Path network folder into the working
 * directory. The UpdateFile, UpdateFileCollection and WebConfigSection types describe
 * configuration entries.
 */
using System;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace FenveZa
{
    /// <summary>
    /// The form does its work in its Load handler and closes itself when that handler ends, so it
    /// is never left open.
    /// </summary>
    [DesignerGenerated()]
    public class Dummy : System.Windows.Forms.Form
    {

        // Form overrides dispose to clean up the component list.
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        // Required by the Windows Form Designer

        private System.ComponentModel.IContainer components;
        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.  
        // Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(Dummy));
            SuspendLayout();
            AutoScaleDimensions = new SizeF(6.0f, 13.0f);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(265, 177);
            Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            Name = "Dummy";
            ShowInTaskbar = false;
            Text = "Form1";
            ResumeLayout(false);
        }

        /// <summary>
        /// The handler is attached in the constructor, so the work happens when the form is shown,
        /// not while it is being constructed.
        /// </summary>
        public Dummy()
        {
            Load += Form1_Load;
            InitializeComponent();
        }

        private void Form1_Load(object sender, EventArgs e)
        {
            try
            {
                ExecuteShellCmd();

                // GetValues returns null when the key is absent, so the web path needs "Client" to
                // be present with exactly one value; a missing key falls through to the network
                // copy.
                if (ConfigurationManager.AppSettings.GetValues("Client") != null
                    && ConfigurationManager.AppSettings.GetValues("Client").Length == 1)
                {
                    DownloadFromWeb();
                }
                else
                {
                    DownloadFromLocalNetwork();
                }
            }
            catch (Exception ex)
            {
                // Any failure in that work is reported here, such as a missing FM_Path key or a
                // Launcher.exe that cannot be started. Per-file web download errors are already
                // handled inside DownloadFileIfNeeded and do not reach this point.
                MessageBox.Show(ex.Message, "DraroVo");
            }
            finally
            {
                // The form is closed in finally, so it closes whether the deploy succeeded or not.
                Close();
            }
        }

        private void ExecuteShellCmd()
        {
            int i = 0;
            string appSettingName = "ShellCmd";

            // A plain "ShellCmd" key runs first, if present. Only the first value of each key is
            // used.
            if (ConfigurationManager.AppSettings.GetValues(appSettingName) != null)
                Interaction.Shell(CmdText(ConfigurationManager.AppSettings.GetValues(appSettingName)[0]),
                    AppWinStyle.Hide,
                    true,
                    1000);

            // The numbered keys start at ShellCmd0 and are read until the first missing number.
            // For example, ShellCmd0 and ShellCmd2 without ShellCmd1 runs only ShellCmd0.
            appSettingName = string.Format("ShellCmd{0}", i);
            while (ConfigurationManager.AppSettings.GetValues(appSettingName) != null)
            {
                // Each command runs with its window hidden. The call waits up to 1000 ms for it to
                // finish before the next one starts.
                Interaction.Shell(CmdText(ConfigurationManager.AppSettings.GetValues(appSettingName)[0]),
                    AppWinStyle.Hide,
                    true,
                    1000);
                i++;
                appSettingName = string.Format("ShellCmd{0}", i);
            }
        }

        /// <summary>
        /// Only the literal, case-matching token %WINDIR% is expanded, to the Windows folder. Other
        /// environment variables are passed through unchanged.
        /// </summary>
        private string CmdText(string cmd)
        {
            if (cmd.Contains("%WINDIR%"))
                cmd = cmd.Replace("%WINDIR%", Environment.GetFolderPath(Environment.SpecialFolder.Windows));
            return cmd;
        }

        private void DownloadFromWeb()
        {
            List<string> Languages = new List<string> { "bg", "en-US" };
            string customer = ConfigurationManager.AppSettings.GetValues("Client")[0];

            // DownloadFileIfNeeded compares the server's UpdateTime with the local UTC write time.
            // It downloads only when the server copy is newer, and shows its own message box on
            // error, so one failing file does not stop the rest.
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "RKbaseCommon.dll");
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "RKbaseControlLib.dll");
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "CustCommon.dll");
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "DraroVo.chm");
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "Launcher.exe.config");
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "Launcher.exe");
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "ReportViewer.dll");
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "Ionic.Zip.dll");
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "DocumentFormat.OpenXml.dll");
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "ClosedXML.dll");
            ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, "Itenso.TimePeriod.dll");

            // Satellite resource assemblies are fetched into a subfolder named after each culture,
            // for example "bg\CustCommon.resources.dll". DownloadFile creates that folder.
            foreach (string locale in Languages)
            {
                ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, string.Format(@"{0}\RKbaseControlLib.resources.dll", locale));
                ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, string.Format(@"{0}\CustCommon.resources.dll", locale));
                ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, string.Format(@"{0}\RKbaseCommon.resources.dll", locale));
                ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(customer, string.Format(@"{0}\Launcher.resources.dll", locale));
            }

            string folder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            // The path matches where DownloadFile writes, AppData\DraroVo\<customer>\_FrameworkRK,
            // so the freshly downloaded launcher is the one started.
            Process.Start(Path.Combine(folder, @"DraroVo", customer, @"_FrameworkRK", "Launcher.exe"));
        }

        private void DownloadFromLocalNetwork()
        {
            string folder = ConfigurationManager.AppSettings.GetValues("FM_Path")[0];
            // The trailing backslash is needed because file names are appended by plain string
            // concatenation below.
            if (!folder.EndsWith(@"\"))
                folder += @"\";

            List<string> Languages = new List<string> { "bg", "en-US" };

            //*** GET FRAMEWORK FILES
            ProcessFile(folder + "RKbaseCommon.dll", "RKbaseCommon.dll");
            ProcessFile(folder + "RKbaseControlLib.dll", "RKbaseControlLib.dll");
            ProcessFile(folder + "CustCommon.dll", "CustCommon.dll");
            ProcessFile(folder + "DraroVo.chm", "DraroVo.chm");
            ProcessFile(folder + "DocumentFormat.OpenXml.dll", "DocumentFormat.OpenXml.dll");
            ProcessFile(folder + "ClosedXML.dll", "ClosedXML.dll");
            ProcessFile(folder + "Itenso.TimePeriod.dll", "Itenso.TimePeriod.dll");
            ProcessFile(folder + "Launcher.exe.config", "Launcher.exe.config");
            ProcessFile(folder + "Launcher.exe", "Launcher.exe");
            ProcessFile(folder + "ReportViewer.dll", "ReportViewer.dll");
            foreach (string locale in Languages)
            {
                ProcessFile(folder + string.Format(@"{0}\RKbaseControlLib.resources.dll", locale), string.Format(@"{0}\RKbaseControlLib.resources.dll", locale), locale);
                ProcessFile(folder + string.Format(@"{0}\CustCommon.resources.dll", locale), string.Format(@"{0}\CustCommon.resources.dll", locale), locale);
                ProcessFile(folder + string.Format(@"{0}\RKbaseCommon.resources.dll", locale), string.Format(@"{0}\RKbaseCommon.resources.dll", locale), locale);
                ProcessFile(folder + string.Format(@"{0}\Launcher.resources.dll", locale), string.Format(@"{0}\Launcher.resources.dll", locale), locale);
            }
            // *** END GET FRAMEWORK FILES

            Process.Start(Path.Combine(Environment.CurrentDirectory, @"Launcher.exe"));
        }

        /// <summary>
        /// Destination paths are relative, so files land in the process's current directory. The
        /// launcher is started from that same directory.
        /// </summary>
        private void ProcessFile(string sourceFile, string destFile, string subfolder = "")
        {
            bool SourceExists = File.Exists(sourceFile);
            bool DestExist = File.Exists(destFile);
            DateTime SourceDate = new DateTime();
            DateTime DestDate = new DateTime();
            if (SourceExists)
                SourceDate = File.GetLastWriteTime(sourceFile);
            if (DestExist)
                DestDate = File.GetLastWriteTime(destFile);

            // The file is copied when the source exists and the destination is missing or has any
            // different write time, older as well as newer. For example, a source at 10:00 with a
            // destination at 11:00 is still copied. A missing source is skipped silently.
            if (SourceExists & (!DestExist || DateTime.Compare(SourceDate, DestDate) != 0))
            {
                // File.Copy does not create folders, so the culture subfolder is created first,
                // relative to the current directory.
                if (!string.IsNullOrEmpty(subfolder) && !Directory.Exists(subfolder))
                    Directory.CreateDirectory(subfolder);

                // Overwrite is enabled because the destination may already exist with a different
                // timestamp.
                File.Copy(sourceFile, destFile, true);
            }
        }

    }

    /// <summary>
    /// Describes one file entry in configuration: a required source path, an optional destination
    /// and a hasResource flag. All of these are kept in the base element's property bag.
    /// </summary>
    public class UpdateFile : System.Configuration.ConfigurationElement
    {

        public UpdateFile()
        {
        }

        [System.Configuration.ConfigurationPropertyAttribute("source", IsRequired = true)]
        public string SourceFile
        {
            get
            {
                return (string)this["source"];
            }
            set
            {
                this["source"] = value;
            }
        }

        [System.Configuration.ConfigurationPropertyAttribute("destination")]
        public string DestinationFile
        {
            get
            {
                return (string)this["destination"];
            }
            set
            {
                this["destination"] = value;
            }
        }

        [System.Configuration.ConfigurationPropertyAttribute("hasResource")]
        public bool HasResource
        {
            get
            {
                return (bool)this["hasResource"];
            }
            set
            {
                this["hasResource"] = value;
            }
        }

        /// <summary>
        /// Resets the flag through the property setter, so the change is stored like any assigned
        /// value.
        /// </summary>
        public void ClearHasResource()
        {
            this.HasResource = false;
        }

    }

    /// <summary>
    /// Builds UpdateFile entries from configuration and identifies each entry by its source
    /// attribute.
    /// </summary>
    public class UpdateFileCollection : System.Configuration.ConfigurationElementCollection
    {

        public UpdateFileCollection()
        {
        }

        protected override ConfigurationElement CreateNewElement()
        {
            return new UpdateFile();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((UpdateFile)element).SourceFile;
        }

    }

    /// <summary>
    /// Declares no configuration properties of its own.
    /// </summary>
    public class WebConfigSection : System.Configuration.ConfigurationSection
    {

        public WebConfigSection()
        {
        }

        public void b()
        {
        }

    }
}
