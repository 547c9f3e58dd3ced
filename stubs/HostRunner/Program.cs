// Stand-in of the CAD host program: it does the host's part and no more (loads the plug-ins, opens the project, shows the main window, runs commands).
using System;
using Topomatic.ApplicationEnvironment;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Topomatic.ApplicationPlatform;
using Topomatic.ApplicationPlatform.Plugins;

namespace HostRunner
{
    internal static class Program
    {
        /// <summary>The plug-in assemblies the host loads from its own folder.</summary>
        private static readonly string[] PluginAssemblies = { "DalvaTec.dll", "BridgeSectionMenu.dll" };

        /// <summary>usage: HostRunner.exe project.json [Command ...]</summary>
        [STAThread]
        private static int Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // Like a host, an error in a window's event is reported and the program goes on.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
            Application.ThreadException += (s, e) => Console.Error.WriteLine("HostRunner: " + e.Exception);
            if (args.Length == 0)
            {
                Console.Error.WriteLine("usage: HostRunner.exe <project.json> [Command ...]");
                return 2;
            }

            // The host's resource folders (LookInFolders) hold the utility folder installed beside the plug-ins.
            var utility = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MirobexToolsUtility");
            if (Directory.Exists(utility))
                ProcessEnvironment.Current.Insert(0, EnvironmentModifier.Append, "LookInFolders", utility);

            var mainForm = new MainForm();
            var host = ApplicationHost.Start(mainForm);
            Project project;
            try
            {
                project = ProjectLoader.Load(Path.GetFullPath(args[0]));
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("HostRunner: cannot open the project " + args[0] + ": " + e.Message);
                return 1;
            }
            project.WindowOwner = mainForm;
            project.ModelWindowBuilder = ModelWindows.Fill;
            host.ActiveProject = project;

            var log = new List<string>();
            LoadPlugins(host, log);
            foreach (var line in log) Console.WriteLine(line);

            mainForm.Attach(host, project, log, args.Skip(1).ToArray());
            Application.Run(mainForm);
            return 0;
        }

        /// <summary>
        /// Loads each plug-in assembly, creates the PluginHostInitializators it holds, creates each
        /// type their list names and initializes it. A plug-in or module that fails is reported and
        /// skipped.
        /// </summary>
        private static void LoadPlugins(ApplicationHost host, List<string> log)
        {
            var folder = AppDomain.CurrentDomain.BaseDirectory;
            var factory = new PluginFactory(host);
            foreach (var file in PluginAssemblies)
            {
                var path = Path.Combine(folder, file);
                Assembly assembly;
                try
                {
                    assembly = Assembly.LoadFrom(path);
                }
                catch (Exception e)
                {
                    log.Add("plug-in " + file + ": not loaded (" + e.Message + ")");
                    continue;
                }

                Type[] types;
                try
                {
                    types = assembly.GetTypes();
                }
                catch (ReflectionTypeLoadException e)
                {
                    types = e.Types.Where(t => t != null).ToArray();
                    log.Add("plug-in " + file + ": some types failed to load (" + e.LoaderExceptions.FirstOrDefault()?.Message + ")");
                }

                var hosts = types.Where(IsPluginHost).ToList();
                if (hosts.Count == 0) log.Add("plug-in " + file + ": no PluginHostInitializator found");
                foreach (var hostType in hosts)
                {
                    Type[] moduleTypes;
                    try
                    {
                        var initializator = (PluginHostInitializator)Activator.CreateInstance(hostType);
                        moduleTypes = initializator.GetPluginTypes();
                    }
                    catch (Exception e)
                    {
                        log.Add("plug-in " + file + ": " + hostType.FullName + " failed to list its modules (" + Inner(e).Message + ")");
                        continue;
                    }
                    foreach (var moduleType in moduleTypes)
                    {
                        try
                        {
                            var module = Activator.CreateInstance(moduleType);
                            if (module is PluginInitializator initializator) initializator.Initialize(factory);
                            else host.Plugins.AddModule(module);
                            log.Add("plug-in " + file + ": module " + moduleType.FullName + " initialized");
                        }
                        catch (Exception e)
                        {
                            log.Add("plug-in " + file + ": module " + moduleType?.FullName + " failed (" + Inner(e).Message + ")");
                        }
                    }
                }
            }
        }

        /// <summary>A type that cannot be loaded here (it needs WPF, which Mono lacks) is no plug-in host.</summary>
        private static bool IsPluginHost(Type type)
        {
            try
            {
                return typeof(PluginHostInitializator).IsAssignableFrom(type) && !type.IsAbstract;
            }
            catch (TypeLoadException)
            {
                return false;
            }
        }

        internal static Exception Inner(Exception e)
        {
            while (e is TargetInvocationException && e.InnerException != null) e = e.InnerException;
            return e;
        }
    }
}
