/*
 * Starts the configurator: it checks the library files, builds the tray context, applies
 * command-line switches to it, and then runs the message loop unless a switch or a missing service
 * stops it. Switches are matched after trimming and lowercasing, in a fixed order, so a later
 * switch overrides an earlier one that touches the same setting.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Ralrevio.Zeus.Security;

namespace ZeusConfigurator
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            // When the check fails, DLLCheck has already shown its dialog, and the program ends
            // without creating the context.
            if (DLLCheck.CheckDLL())
            {
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);

                // Building the context may already start the service and show error dialogs before
                // any switch is read.
                var context = new ConfiguratorContext();
                // A false result from the /d switch ends the program after deactivation, without
                // entering the message loop.
                if (!ProcesCommandLine(context, args))
                    return;

                if (!context.ServerNotFound)
                {
                    Application.Run(context);
                }
            }
        }

        /// <summary>
        /// Returns false only when /d is present. Example: with "/t /p", /t calls
        /// SetTestServer(true), then /p calls SetTestServer(false), which is the value left.
        /// </summary>
        private static bool ProcesCommandLine(ConfiguratorContext context, string[] args)
        {
            bool run = true;

            if (args.Where(a => a.Trim().ToLower() == "/t").Any())
                context.SetTestServer(true);

            if (args.Where(a => a.Trim().ToLower() == "/p").Any())
                context.SetTestServer(false);

            if (args.Where(a => a.Trim().ToLower() == "/d").Any())
            {
                context.DeactivateAllLicenses();
                run = false;
            }

            // /adiscovery wins when both discovery switches are given.
            if (args.Where(a => a.Trim().ToLower() == "/adiscovery").Any())
                context.SetDiscovery(true);
            else if (args.Where(a => a.Trim().ToLower() == "/ddiscovery").Any())
                context.SetDiscovery(false);

            if (args.Where(a => a.Trim().ToLower() == "/proxy").Any())
            {
                // Parametre proxy
                int i = args.ToList().FindIndex(a => a.Trim().ToLower() == "/proxy") + 1;
                // The value is the argument right after /proxy, used untrimmed. If none follows or
                // it starts with "/", an empty string is passed, so {"/proxy", "/m"} sets "" and
                // still opens the licenses window.
                if (args.Length > i && !args[i].StartsWith("/"))
                    context.SetProxyManual(args[i]);
                else
                    context.SetProxyManual("");
            }

            if (args.Where(a => a.Trim().ToLower() == "/i").Any())
                context.SetProxyInstall();

            // Opens the licenses window before Application.Run, and it becomes interactive once
            // the loop starts.
            if (args.Where(a => a.Trim().ToLower() == "/m").Any())
                context.ShowLicenses();

            return run;
        }

        /// <summary>
        /// Returns the cached embedded assembly with the requested full name, or null so normal
        /// resolution failure follows.
        /// </summary>
        static System.Reflection.Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            return EmbeddedAssembly.Get(args.Name);
        }
    }

}
