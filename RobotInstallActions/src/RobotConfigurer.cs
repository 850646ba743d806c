/*
 * Runs as an installer action that configures a robot install after its files are in place.
 * Install reads the sourceDir and installDir parameters and stores installDir in the machine-level
 * NIMROOT variable. It then writes default spooler and hdb configs where they are missing and
 * writes installed.pkg. Only when a vars file sits in sourceDir does it build robot.cfg: it writes
 * a tagged skeleton, fills the tags from that file and drops any tag left unfilled. Helpers write
 * progress to the shared log writer, so it must be open before they run; Commit, Rollback and
 * Uninstall read the install path back from NIMROOT.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.ComponentModel;
using System.Diagnostics;
using System.Configuration.Install;

namespace RobotInstallActions
{
    [RunInstaller(true)]
	public partial class RobotConfigurer: Installer
	{
		#region Private variable declarations
		/// <summary>
		/// Container created by InitializeComponent in the designer part and released in Dispose.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		/// <summary>
		/// Shared log writer. Install opens it in sourceDir and Uninstall opens log.txt in the
		/// current directory; the helper methods that write to it assume one of these has already
		/// opened it.
		/// </summary>
		private StreamWriter log;
		/// <summary>
		/// Starts true and is cleared by Install when the vars file is missing; Commit checks it
		/// before running the install switch.
		/// </summary>
		private Boolean autostart =true;
		/// <summary>
		/// Both directories are joined to file names with no separator, so they are expected to end
		/// with a backslash: installDir C:\R\ gives C:\R\robot\robot.cfg, while C:\R would give
		/// C:\Rrobot\robot.cfg.
		/// </summary>
		private String sourceDir;
		private String installDir;
		#endregion

		public RobotConfigurer()
		{
			// Builds the components container declared in the designer part.
			InitializeComponent();
		}

		/// <summary>
		/// The finalizer does no work; the container is released through Dispose instead.
		/// </summary>
		~RobotConfigurer()
		{}

        public override void Install(System.Collections.IDictionary stateSaver)
        {
            // Lets the base installer run its own Install step before any file is written here.
            base.Install(stateSaver);

            // Parameters returns null for a key that was not passed, and ToString on null throws
            // before the log is opened, so both parameters are required.
            sourceDir = this.Context.Parameters["sourceDir"].ToString();
            installDir = this.Context.Parameters["installDir"].ToString();
            // The log file sits in the source folder, and StreamWriter replaces any log left by an
            // earlier run.
            log = new StreamWriter(sourceDir + "nimbus_robot_log.txt");
            try
            {
                //sets the install directory as an env variable
                log.WriteLine("Setting NIMROOT to: " + installDir);
                // A machine-level variable lives in the system environment and needs
                // administrative rights to set. Commit, Rollback and Uninstall read the install
                // path back from it.
                Environment.SetEnvironmentVariable("NIMROOT", installDir, EnvironmentVariableTarget.Machine);
                log.WriteLine("Installation Directory:" + installDir);

                // The vars file decides the whole robot.cfg step: without it, robot.cfg is not
                // written here and Commit does not run the install switch.
                if (!File.Exists(sourceDir + "nms-robot-vars.cfg"))
                {
                    log.WriteLine("File \"nms-robot-vars.cfg\" was not found in " + sourceDir + ". Installation will proceed without autostarting robot.");
                    autostart = false;
                }

                //write robot.cfg based on input from wizard control
                writeProbeCfgs();
                // Runs whether or not the vars file exists, like writeProbeCfgs above; only
                // writeRobotCfg depends on autostart.
                writeInstalledPkg();
                if (autostart)
                {
                    writeRobotCfg();
                }

            }

            catch (Exception e)
            {
                // The failure is logged with its type, message and stack trace, and the log is
                // closed before the exception is passed on, so the installer sees Install fail and
                // rolls back.
                log.WriteLine("Problem Encountered: (" + e.GetType() + ")" + e.Message + " calling Rollback.");
                log.WriteLine(e.StackTrace);
                log.Close();

                throw e;
            }
            

            // Reached only when no step threw; on the failure path the catch has already closed
            // the log.
            log.WriteLine("Robot File Installation Successful");
            log.Close();
        }
        #region Write robot.cfg
        /*
         * method: writeRobotCfg
         * This method reads nms-robot-vars.cfg, writes a skeleton robot.cfg
         * and replaces all of the ~TAGS with their corresponding values. finally, any 
         * unused tags are removed from the cfg before robot install is configured.
         */
        private void writeRobotCfg()
        {
            // robot.cfg goes into the robot folder under installDir, which must already exist for
            // the writer to open it.
            String robotCfgPath = installDir + "robot\\robot.cfg";
            // The vars file is read whole and split on '\n' before the skeleton is written. In a
            // CRLF file each line keeps a trailing '\r', which replaceInFile removes with TrimEnd.
            StreamReader replaceValues = new StreamReader(sourceDir + "nms-robot-vars.cfg");
            String fileText = replaceValues.ReadToEnd();
            replaceValues.Close();
            String[] lines = fileText.Split('\n');

            //writes the basic skeleton of the robot.cfg using the ~TAGS
            try
            {
                // Each line pairs a setting name with a ~TAG placeholder in the form "name =
                // ~TAG"; trimRobotVars relies on that exact spacing to drop placeholders left
                // unfilled. The writer replaces any existing robot.cfg.
                StreamWriter w = new StreamWriter(robotCfgPath);
                w.WriteLine("<controller>");
                w.WriteLine("domain = ~DOMAIN");
                w.WriteLine("robotip = ~ROBOTIP");
                w.WriteLine("robotname = ~ROBOTNAME");
                w.WriteLine("robotip_alias = ~ROBOTIP_ALIAS");
                w.WriteLine("controller_port = ~CONTROLLER_PORT");
                w.WriteLine("spooler_port = ~SPOOLER_PORT");
                w.WriteLine("hubip = ~HUBIP");
                w.WriteLine("hub_dns_name = ~HUB_DNS_NAME");
                w.WriteLine("hubdomain = ~HUBDOMAIN");
                w.WriteLine("first_probe_port = ~FIRST_PROBE_PORT");
                w.WriteLine("hub = ~HUB");
                w.WriteLine("hubrobotname = ~HUBROBOTNAME");
                w.WriteLine("hubport = ~HUBPORT");
                // The access lines hold fixed values rather than tags, so neither the replacement
                // nor the trim step touches them.
                w.WriteLine("access_0 = 0");
                w.WriteLine("access_1 = 1");
                w.WriteLine("access_2 = 2");
                w.WriteLine("access_3 = 3");
                w.WriteLine("access_4 = 4");
                w.WriteLine("secondary_domain = ~SECONDARY_DOMAIN");
                w.WriteLine("secondary_hub = ~SECONDARY_HUB");
                w.WriteLine("secondary_hubrobotname = ~SECONDARY_HUBROBOTNAME");
                w.WriteLine("secondary_hubip = ~SECONDARY_HUBIP");
                w.WriteLine("secondary_hubport = ~SECONDARY_HUBPORT");
                w.WriteLine("secondary_hub_dns_name = ~SECONDARY_HUB_DNS_NAME");
                w.WriteLine("secondary_robotip_alias = ~SECONDARY_ROBOTIP_ALIAS");
                w.WriteLine("robot_mode = ~ROBOT_MODE");
                w.WriteLine("os_user1 = ~OS_USER1");
                w.WriteLine("os_user2 = ~OS_USER2");
                w.WriteLine("set_qos_source = ~SET_QOS_SOURCE");
                w.WriteLine("system_uptime_qos = ~SYSTEM_UPTIME_QOS");
                w.WriteLine("autoremove = ~AUTOREMOVE");
                w.WriteLine("default_priority_level = ~DEFAULT_PRIORITY_LEVEL");
                w.WriteLine("proxy_mode = ~PROXY_MODE");
                w.WriteLine("proxy_log = ~PROXY_LOG");
                w.WriteLine("hub_update_interval = ~HUB_UPDATE_INTERVAL");
                w.WriteLine("loglevel = ~LOGLEVEL");
                w.WriteLine("logsize = ~LOGSIZE");
                w.WriteLine("logfile = ~LOGFILE");
                w.WriteLine("config_lock_timeout = ~CONFIG_LOCK_TIMEOUT");
                w.WriteLine("port_alive_check = ~PORT_ALIVE_CHECK");
                w.WriteLine("port_alive_include_local = ~PORT_ALIVE_INCLUDE_LOCAL");
                w.WriteLine("startup_timeout = ~STARTUP_TIMEOUT");
                w.WriteLine("suspend_on_loopback_only = ~SUSPEND_ON_LOOPBACK_ONLY");
                w.WriteLine("temporary_hub_broadcast = ~TEMPORARY_HUB_BROADCAST");
                w.WriteLine("do_not_broadcast = ~DO_NOT_BROADCAST");
                w.WriteLine("unmanaged_security = ~UNMANAGED_SECURITY");
                w.WriteLine("send_alive = ~SEND_ALIVE");
                w.WriteLine("alarm_level_comfail_restart = ~ALARM_LEVEL_COMFAIL_RESTART");
                w.WriteLine("alarm_level_dispatch_error = ~ALARM_LEVEL_DISPATCH_ERROR");
                w.WriteLine("alarm_level_max_restarts = ~ALARM_LEVEL_MAX_RESTARTS");
                w.WriteLine("alarm_level_start_error = ~ALARM_LEVEL_START_ERROR");
                w.WriteLine("alarm_level_suspended = ~ALARM_LEVEL_SUSPENDED");
                w.WriteLine("alarm_level_timed_not_finished = ~ALARM_LEVEL_TIMED_NOT_FINISHED");
                w.WriteLine("alarm_level_timed_error_return = ~ALARM_LEVEL_TIMED_ERROR_RETURN");
                w.WriteLine("alarm_level_unregister = ~ALARM_LEVEL_UNREGISTER");
                w.WriteLine("alarm_level_request_error = ~ALARM_LEVEL_REQUEST_ERROR");
                w.WriteLine("alarm_level_postinstall = ~ALARM_LEVEL_POSTINSTALL");
                w.WriteLine("audit = ~AUDIT");
                w.WriteLine("audit_max_config_size = ~AUDIT_MAX_CONFIG_SIZE");
                w.WriteLine("audit_checkpoint_count = ~AUDIT_CHECKPOINT_COUNT");
                w.WriteLine("alarm_timeout = ~ALARM_TIMEOUT");
                w.WriteLine("wait_after_unregister = ~WAIT_AFTER_UNREGISTER");
                w.WriteLine("tz_offset = ~TZ_OFFSET");
                w.WriteLine("config_locking = ~CONFIG_LOCKING");
                w.WriteLine("capture_output = ~CAPTURE_OUTPUT");
                w.WriteLine("default_fail_window = ~DEFAULT_FAIL_WINDOW");
                w.WriteLine("max_restarts = ~MAX_RESTARTS");
                w.WriteLine("</controller>");

                w.Close();
            }
            catch (FileLoadException)
            {
                // Only a FileLoadException is rethrown with the path added; other IO errors from
                // the writer propagate unchanged.
                throw new FileLoadException("Could not load: " + robotCfgPath);
            }
            //calls the replaceInFile method to substitute the ~TAGS with the corresponding values in nms-robot-vars.cfg
            log.WriteLine("Defining robot.cfg...");
            // Replacement must finish before the trim, because trimRobotVars removes every line
            // that still holds a ~TAG.
            replaceInFile(robotCfgPath, lines);
            trimRobotVars(robotCfgPath);
        }

        /*
         * method: replaceInFile
         * This method reads a text file into a single string an iterates through
         * each key:value from the input string[]. it replaces any instance of the key with the corresponding value
         * input: string filePath: path to intput text file
         *        string[] replaceText: string array of Tag/Value pairs
         */
        public void replaceInFile(string filePath, string[] replaceText)
        {
            // The file is only read here, whole; all replacements are made in memory and the file
            // is rewritten once at the end.
            StreamReader reader = null;
            try
            {
                reader = new StreamReader(filePath);
            }
            catch (FileNotFoundException)
            {
                throw new FileNotFoundException("Could not find robot.cfg at: " + filePath);
            }
            catch (FileLoadException)
            {
                throw new FileLoadException("Could not load robot.cfg at: " + filePath);
            }

            String fileContent = reader.ReadToEnd();
            reader.Close();
            for (int i = 0; i < replaceText.Length; i++)
            {
                log.WriteLine(i + ":" + replaceText[i]);
                String key = "";
                String value = "";
                try
                {
                    // The key is the text before the first '=' and the value is the text between
                    // the first and second '=', so "A=b=c" yields value "b". Leading spaces are
                    // kept, since only TrimEnd is applied.
                    key = replaceText[i].Split('=')[0];
                    value = replaceText[i].Split('=')[1];
                    key = key.TrimEnd();
                    value = value.TrimEnd();

                    fileContent = Regex.Replace(fileContent, "~" + key + @"\b", value);
                    log.WriteLine("Key: " + key + " Value:" + value);
                }
                catch (IndexOutOfRangeException)
                {
                    // A line with no '=' makes the [1] index throw. An empty line, such as the
                    // piece after a final newline, is logged as empty; a line holding only '\r' or
                    // other text without '=' is logged as badly formatted. Both kinds are skipped.
                    if (String.IsNullOrEmpty(replaceText[i]))
                    {
                        log.WriteLine("Empty Line Encountered while parsing values from " + filePath + ". Skipping...");
                    }
                    else
                    {
                        log.WriteLine("Encountered foreign character or inproperly formatted line. Skipping...");
                    }
                }
            }

            try
            {
                // Writes the replaced text back over the same file in one call.
                StreamWriter writer = new StreamWriter(filePath);
                writer.Write(fileContent);
                writer.Close();
            }
            catch (FileNotFoundException)
            {
                throw new FileNotFoundException("Could not write robot.cfg at: " + filePath);
            }
            catch (FileLoadException)
            {
                throw new FileLoadException("Could not load robot.cfg for writing at: " + filePath);
            }
        }

        /*
         * method: trimRobotVars
         * This method iterates through the robot.cfg and removes any of the
         * tags that were not defined in the vars file. 
         * input: string filePath - path to robot.cfg
         */
        public void trimRobotVars(string filePath)
        {
            // Reads the file filled in by replaceInFile; opening errors are rethrown with the path
            // added, as there.
            StreamReader reader = null;
            try
            {
                reader = new StreamReader(filePath);
            }
            catch (FileNotFoundException)
            {
                throw new FileNotFoundException("Could not find robot.cfg at: " + filePath);
            }
            catch (FileLoadException)
            {
                throw new FileLoadException("Could not load robot.cfg at: " + filePath);
            }

            String fileContent = reader.ReadToEnd();
            // Splitting on '\n' leaves an empty last piece, because the file ends with a newline;
            // that piece is written back below as a three-space line.
            String[] lines = fileContent.Split('\n');
            reader.Close();

            try
            {
                StreamWriter writer = new StreamWriter(filePath);
                Match match;

                foreach (String line in lines)
                {
                    match = Regex.Match(line, @"\w+\s=\s~\w+", RegexOptions.IgnoreCase);
                    if (match.Success)
                    {
                        log.WriteLine("Var: " + line + " removed from config");
                    }
                    else if (line.Contains("<"))
                    {
                        // Lines containing '<', the section tags, are written flush left; every
                        // other line is trimmed and indented by three spaces.
                        writer.WriteLine(line.Trim());
                    }
                    else
                    {
                        writer.WriteLine("   " + line.Trim());
                    }
                }
                writer.Close();
            }
            catch (FileNotFoundException)
            {
                throw new FileNotFoundException("Could not write robot.cfg at: " + filePath);
            }
            catch (FileLoadException)
            {
                throw new FileLoadException("Could not load robot.cfg for writing at: " + filePath);
            }
        }

        #endregion
        #region Write probe/spooler cfgs
        /*
         * method: writeProbeCfgs
         * For pre-installed probes, the build is not installed in the same way
         * as deployed probes, and there is no corrosponding config file. This method checks if the spooler and hdb configs are
         * in their expected location and writes them if they are not found.
         */
        public void writeProbeCfgs()
        {
            try
            {
                // Each default config is written only when its target file is missing, so an
                // existing spooler.cfg or hdb.cfg is never replaced.
                if (!File.Exists(installDir + "robot\\spooler.cfg"))
                {
                    // The config is first written into robot\changes, which must already exist,
                    // and then copied to its live location. File.Copy does not overwrite, which
                    // holds here because the target was just found to be absent.
                    StreamWriter sw = new StreamWriter(installDir + "robot\\changes\\spooler.cfg");
                    sw.WriteLine("<spooler>");
                sw.WriteLine("   active = yes");
                sw.WriteLine("   type = daemon");
                sw.WriteLine("   command = spooler.exe");
                sw.WriteLine("   config = spooler.cfg");
                sw.WriteLine("   logfile = spooler.log");
                sw.WriteLine("   workdir = robot");
                sw.WriteLine("   description = Robot Message Spooler");
                sw.WriteLine("   group = Infrastructure");
                    sw.WriteLine("</spooler>");

                    sw.Close();
                    
                    File.Copy(installDir + "robot\\changes\\spooler.cfg", installDir + "robot\\spooler.cfg");
                    log.WriteLine("Wrote spooler.cfg to " + installDir + "robot\\changes");
                }
                if (!File.Exists(installDir + "probes\\service\\hdb\\hdb.cfg"))
                {
                    StreamWriter sw = new StreamWriter(installDir + "robot\\changes\\hdb.cfg");
                    sw.WriteLine("<hdb>");
                    sw.WriteLine("   active = yes");
                    sw.WriteLine("   type = daemon");
                    sw.WriteLine("   command = hdb.exe");
                    sw.WriteLine("   config = hdb.cfg");
                    sw.WriteLine("   logfile = hdb.log");
                    sw.WriteLine("   workdir = probes/service/hdb");
                    sw.WriteLine("   description = Robot Database Server");
                    sw.WriteLine("   group = Infrastructure");
                    sw.WriteLine("</hdb>");

                    sw.Close();

                    // hdb.cfg follows the same pattern, with its copy landing in
                    // probes\service\hdb, which must already exist.
                    File.Copy(installDir + "robot\\changes\\hdb.cfg", installDir + "probes\\service\\hdb\\hdb.cfg");
                    log.WriteLine("Wrote hdb.cfg to " + installDir + "robot\\changes");
                }
            }
            catch (Exception e)
            {
                // Passes every exception on to Install, whose handler logs it.
                throw e;
            }
        }
        #endregion
        #region Write installed.pkg
        private void writeInstalledPkg()
        {
            // Install time is whole seconds since the Unix epoch, truncated, so 1500 ms gives 1.
            // The log line calls CurrentTimeMillis again, so the value it records can be slightly
            // later.
            long seconds = CurrentTimeMillis() / 1000;
            log.WriteLine("Current Time of Installation: " + CurrentTimeMillis());
            log.WriteLine("System Architecture: " + getSystemArchitecture());

            try
            {
                // The writer replaces any existing installed.pkg and needs robot\pkg\inst to
                // exist.
                StreamWriter sw = new StreamWriter(installDir + "robot\\pkg\\inst\\installed.pkg");
                sw.WriteLine("<robot_update>");
                sw.WriteLine("      version = 5.32");
                // getSystemArchitecture returns "32" or "64", so this opens a <win32> or <win64>
                // section that the closing line below matches.
                sw.WriteLine("    <win" + getSystemArchitecture() + ">");
                sw.WriteLine("      update = controller, spooler, hdb");
                sw.WriteLine("      install_date = " + seconds);
                sw.WriteLine("      <files>");
                sw.WriteLine("         <controller.exe>");
                sw.WriteLine("            dir = robot");
                sw.WriteLine("            check = yes");
                sw.WriteLine("         </controller.exe>");
                sw.WriteLine("         <spooler.exe>");
                sw.WriteLine("    \t  dir = robot");
                sw.WriteLine("\t          check = yes");
                sw.WriteLine("         </spooler.exe>");
                sw.WriteLine("         <hdb.exe>");
                sw.WriteLine("\t          dir = probes/service/hdb");
                sw.WriteLine("\t          check = yes");
                sw.WriteLine("         </hdb.exe>");
                sw.WriteLine("       </files>");
                sw.WriteLine("     </win" + getSystemArchitecture() + ">");
                sw.WriteLine("</robot_update>");

                // The redistributable entry is appended after </robot_update> as a second
                // top-level section through the same writer, which is closed only afterwards.
                addVsRedistributable(sw, seconds);
                sw.Close();
                log.WriteLine("Wrote installed.pkg to " + installDir + "robot\\changes");
            }
            catch (FileNotFoundException)
            {
                // A FileNotFoundException is reported as a FileLoadException naming the package
                // path; DirectoryNotFoundException does not derive from it and propagates
                // unchanged.
                throw new FileLoadException("Could not load " + installDir + "robot\\pkg\\inst\\installed.pkg");
            }
        }

        private String getSystemArchitecture()
        {
            // The result is "32" or "64" and is used to build section and file names such as
            // vcredist_x64.exe.
            String architectureType = "32";
            // The bit level of Windows itself, whether this process runs as 32-bit or 64-bit.
            if (Environment.Is64BitOperatingSystem)
            {
                architectureType = "64";
            }
            return architectureType;
        }
        #endregion
        #region Utility Methods
        #region Nimbus Controls
        //######### Nimbus Controls
        private void nmsControl(String control)
        {
            try
            {
                ProcessStartInfo info = new ProcessStartInfo();
                // Runs the bin executable under installDir with a dash-prefixed switch, so control
                // "stop" gives argument "-stop", and blocks until it exits.
                info.FileName = installDir + "bin\\nimbus.exe";
                info.Arguments = "-" + control;
                Process p = Process.Start(info);
                p.WaitForExit();
            }
            catch (Exception e)
            {
                // Commit lets this exception propagate, while Uninstall swallows it.
                throw e;
            }
        }
        #endregion
        #region Visual C++ 2008 Redist
        /*
         * method: addVsRedistributable
         * This method writes the component for Visual C++ 2008 SP1 Redist to the installed.pkg
         */
        private void addVsRedistributable(StreamWriter stream, long seconds)
        {
            // Every name in the entry carries the architecture: on 64-bit Windows the section is
            // <vs2008_redist_x64> and the post-install command runs vcredist_x64.exe /q.
            String arch = getSystemArchitecture();
            stream.WriteLine("<vs2008_redist_x"+arch+">");
            stream.WriteLine("   name = vs2008_redist_x"+arch);
            stream.WriteLine("   description = Visual Studio 2008 redistributables for x"+arch);
            stream.WriteLine("   version = 1.00");
            stream.WriteLine("   build = 1");
            stream.WriteLine("   date = 28.03.2008");
            stream.WriteLine("   author = Dalvivex Development");
            stream.WriteLine("   copyright = Dalvivex Corp. 1998-2008");
            stream.WriteLine("   <win"+arch+">");
            stream.WriteLine("      name = vs2008_redist_x"+arch);
            stream.WriteLine("      OS = win32");
            stream.WriteLine("      OStype = windows");
            stream.WriteLine("      update =");
            stream.WriteLine("      post-install = vs2008sp1_redist\\vcredist_x"+arch+".exe /q");
            // Uses the same install_date seconds as the robot_update section, so both entries
            // share one timestamp.
            stream.WriteLine("      install_date = " + seconds);
            stream.WriteLine("      <files>");
            stream.WriteLine("         <vcredist_x"+arch+".exe>");
            stream.WriteLine("            type = binary");
            stream.WriteLine("            access = 0755");
            stream.WriteLine("            dir = vs2008sp1_redist");
            stream.WriteLine("            check = yes");
            stream.WriteLine("         </vcredist_x"+arch+".exe>");
            stream.WriteLine("      </files>");
            stream.WriteLine("   </win"+arch+">");
            stream.WriteLine("</vs2008_redist_x"+arch+">");

        }


        /*
         * method: runVsRedist2008
         * This method launches the Visual C++ 2008 Redist package
         */
        private void runVsRedist2008()
        {
            log.WriteLine("Installing Visual C++ Redistributable 2008...");
            try
            {
                ProcessStartInfo info = new ProcessStartInfo();
                // Launches the redistributable from installDir with /q and waits for it to exit;
                // any failure is logged in full before being rethrown.
                info.FileName = installDir + "vs2008sp1_redist\\vcredist_x" + getSystemArchitecture() + ".exe";
                info.Arguments = "/q";
                log.WriteLine("Launching " + info.FileName);
                Process p = Process.Start(info);
                p.WaitForExit();
            }
            catch (Exception e)
            {
                log.WriteLine(e.ToString());
                throw e;
            }
            log.WriteLine("Finished installing Visual C++ Redistributable 2008...");
        }
        #endregion
        #region Misc
        private long CurrentTimeMillis()
        {
            // Returns the milliseconds elapsed since the Unix epoch in UTC; the cast drops the
            // fractional part.
            DateTime origCal = new System.DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            return (long)(DateTime.UtcNow - origCal).TotalMilliseconds;
        }
        #endregion
        #endregion

        #region Overrides
        public override void Commit(System.Collections.IDictionary savedState)
        {
            base.Commit(savedState);

            if (autostart)
            {
                // Takes the install path from the machine variable that Install wrote rather than
                // from the field. The install switch then blocks until it finishes, and any error
                // propagates out of Commit.
                installDir = Environment.GetEnvironmentVariable("NIMROOT", EnvironmentVariableTarget.Machine);
                nmsControl("install");
            }
        }

        public override void Rollback(System.Collections.IDictionary savedState)
        {
            base.Rollback(savedState);
            
            try
            {
                // Rollback relies only on the machine variable. If Install failed before setting
                // it, the value is null or empty and nothing is deleted.
                installDir = Environment.GetEnvironmentVariable("NIMROOT", EnvironmentVariableTarget.Machine);

                if (!String.IsNullOrEmpty(installDir))
                {
                    // Each Delete is recursive and runs only for a folder that exists. The empty
                    // catch below keeps Rollback itself from failing.
                    if (Directory.Exists(installDir + "\\bin")) Directory.Delete(installDir + "\\bin", true);
                    if (Directory.Exists(installDir + "\\probes")) Directory.Delete(installDir + "\\probes", true);
                    if (Directory.Exists(installDir + "\\robot")) Directory.Delete(installDir + "\\robot", true);
                    if (Directory.Exists(installDir + "\\archive")) Directory.Delete(installDir + "\\archive", true);
                }

            }
            catch (Exception ) 
            {
            }


        }

        public override void Uninstall(System.Collections.IDictionary savedState)
        {
            base.Uninstall(savedState);

            try
            {
                sourceDir = "";
                // Uninstall gives the log field a writer of its own in the current directory
                // instead of using the source folder.
                log = new StreamWriter("log.txt");
                installDir = Environment.GetEnvironmentVariable("NIMROOT", EnvironmentVariableTarget.Machine);

                // Stops the robot before removing it. A failure in either call lands in the empty
                // catch, so Uninstall itself does not fail.
                nmsControl("stop");
                nmsControl("remove");
            }
            catch (Exception ) {}
            finally
            {
                // Closes whatever writer the field holds; the check skips the close when no writer
                // was ever assigned.
                if (log != null) log.Close();
            }
        }
        #endregion
        #region Destructor
        protected override void Dispose(bool disposing)
        {
            // Releases the container only on explicit disposal, never on the finalizer path, and
            // then lets the base installer dispose.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion
	}
}
