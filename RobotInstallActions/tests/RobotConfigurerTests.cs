/*
 * Tests that RobotConfigurer.Install turns the key=value lines of nms-robot-vars.cfg into a
 * controller section of robot.cfg, writes the spooler, hdb and installed.pkg files, logs success
 * into the source folder, and keeps an existing spooler.cfg. The constructor gives each test two
 * new random temp folders, and Dispose deletes both with everything inside.
 */
using System;
using System.Collections;
using System.Configuration.Install;
using System.IO;
using RobotInstallActions;
using Xunit;

// Install as the installer service runs it (see ../example): both folders end with a separator,
// and under Mono the backslashed names are plain file names in installDir.
public class RobotConfigurerTests : IDisposable
{
    /// <summary>
    /// The trailing "/" lets plain string concatenation such as sourceDir + "nms-robot-vars.cfg"
    /// form a path inside the folder.
    /// </summary>
    private readonly string sourceDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) + "/";
    private readonly string installDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) + "/";

    public RobotConfigurerTests()
    {
        Directory.CreateDirectory(sourceDir);
        Directory.CreateDirectory(installDir);
    }

    public void Dispose()
    {
        Directory.Delete(sourceDir, true);
        Directory.Delete(installDir, true);
    }

    /// <summary>
    /// Mirrors the example's install phase with an empty state table, but without a rollback on
    /// failure.
    /// </summary>
    private void Install()
    {
        RobotConfigurer configurer = new RobotConfigurer();
        configurer.Context = new InstallContext();
        configurer.Context.Parameters["sourceDir"] = sourceDir;
        configurer.Context.Parameters["installDir"] = installDir;
        configurer.Install(new Hashtable());
    }

    [Fact]
    public void WritesRobotCfgFromTheVarsFile()
    {
        // The lines end in CRLF and include one without '='; the expected output keeps the other
        // keys in file order, lowercased and indented three spaces.
        File.WriteAllText(sourceDir + "nms-robot-vars.cfg",
            "DOMAIN=Gallerel\r\nHUBIP=203.0.113.10\r\nHUB=dfwhub03\r\nnot a setting\r\nHUBPORT=48002\r\n");
        Install();

        string[] robot = File.ReadAllLines(installDir + "robot\\robot.cfg");
        Assert.Equal(new[] { "<controller>", "   domain = Gallerel", "   hubip = 203.0.113.10", "   hub = dfwhub03", "   hubport = 48002" },
            new ArraySegment<string>(robot, 0, 5));
        // Excluding '\r' checks that the CRLF endings are stripped, and excluding the text without
        // '=' checks that such lines are skipped.
        Assert.DoesNotContain(robot, line => line.Contains("~") || line.Contains("\r") || line.Contains("not a setting"));
        Assert.Contains("</controller>", robot);
        Assert.True(File.Exists(installDir + "robot\\spooler.cfg"));
        Assert.True(File.Exists(installDir + "probes\\service\\hdb\\hdb.cfg"));
        Assert.True(File.Exists(installDir + "robot\\pkg\\inst\\installed.pkg"));
        Assert.Contains("Robot File Installation Successful", File.ReadAllText(sourceDir + "nimbus_robot_log.txt"));
    }

    [Fact]
    public void WithoutTheVarsFileWritesNoRobotCfg()
    {
        Install();

        // Without the vars file only robot.cfg is skipped; the spooler, hdb and installed.pkg
        // files are still written.
        Assert.False(File.Exists(installDir + "robot\\robot.cfg"));
        Assert.Contains("<spooler>", File.ReadAllText(installDir + "robot\\spooler.cfg"));
        Assert.Contains("<hdb>", File.ReadAllText(installDir + "probes\\service\\hdb\\hdb.cfg"));
        string installed = File.ReadAllText(installDir + "robot\\pkg\\inst\\installed.pkg");
        Assert.Contains("<robot_update>", installed);
        // This test runs as a 64-bit process on a 64-bit system.
        Assert.Contains("<win64>", installed);
        Assert.Contains("<vs2008_redist_x64>", installed);
    }

    [Fact]
    public void LeavesAnExistingSpoolerCfg()
    {
        // The backslashed name is written straight into installDir, the same path Install would
        // write to; the exact content, down to its \n endings, must survive Install.
        File.WriteAllText(installDir + "robot\\spooler.cfg", "<spooler>\n   active = no\n</spooler>\n");
        Install();

        Assert.Equal("<spooler>\n   active = no\n</spooler>\n", File.ReadAllText(installDir + "robot\\spooler.cfg"));
    }
}
