// Stands in for the Windows installer service, which runs RobotConfigurer as the agent package's
// custom action and calls each phase on its own:
//   install <sourceDir> <installDir> | commit | rollback | uninstall
using System;
using System.Collections;
using System.Configuration.Install;
using RobotInstallActions;

static class Program
{
    static int Main(string[] args)
    {
        // A missing phase becomes the empty string, which falls through to the usage message and
        // exit code 2.
        string phase = args.Length > 0 ? args[0] : "";
        RobotConfigurer configurer = new RobotConfigurer();
        try
        {
            switch (phase)
            {
                case "install":
                    configurer.Context = new InstallContext();
                    // Indexing args[1] and args[2] throws when either folder is missing; the outer
                    // catch reports that as a failure with exit code 1.
                    configurer.Context.Parameters["sourceDir"] = args[1];
                    configurer.Context.Parameters["installDir"] = args[2];
                    // Install and the Rollback below share this one table, so a rollback after a
                    // failed install sees whatever Install had recorded in it.
                    Hashtable state = new Hashtable();
                    try
                    {
                        configurer.Install(state);
                    }
                    catch
                    {
                        configurer.Rollback(state);
                        // Rethrowing after the rollback lets the outer catch print the original
                        // exception and return 1.
                        throw;
                    }
                    break;
                case "commit":
                    // Each separate phase gets a fresh, empty table, so nothing recorded by an
                    // earlier install run carries over.
                    configurer.Commit(new Hashtable());
                    break;
                case "rollback":
                    configurer.Rollback(new Hashtable());
                    break;
                case "uninstall":
                    configurer.Uninstall(new Hashtable());
                    break;
                default:
                    Console.Error.WriteLine("usage: install <sourceDir> <installDir> | commit | rollback | uninstall");
                    return 2;
            }
        }
        catch (Exception e)
        {
            Console.Error.WriteLine(phase + " failed: " + e);
            return 1;
        }
        Console.WriteLine(phase + " done");
        return 0;
    }
}
