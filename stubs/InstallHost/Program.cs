// Example host: does Windows Installer's part for installer classes, which Mono's installutil
// can't (it leaves Context unset, and Mono's Installer base methods never call the OnBefore and
// OnAfter methods).
//
//   InstallHost.exe <assembly> [/u] [/KEY=VALUE ...]
//
// It creates each RunInstaller(true) installer of the assembly, sets its Context from the
// /KEY=VALUE arguments and calls OnBeforeInstall, Install, OnAfterInstall and Commit (Rollback
// when Install throws), or with /u OnBeforeUninstall, Uninstall and OnAfterUninstall.

using System;
using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;
using System.Reflection;

namespace InstallHost
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            try
            {
                Run(args);
                return 0;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                return 1;
            }
        }

        public static void Run(string[] args)
        {
            Assembly assembly = Assembly.LoadFrom(args[0]);
            // Mono's InstallContext would keep the slash in each key and lower-case the values, so
            // the parameters are put in here: "/KEY=VALUE" as KEY, and "/KEY" alone as "true".
            InstallContext context = new InstallContext();
            for (int i = 1; i < args.Length; i++)
            {
                string[] parameter = args[i].TrimStart('/').Split(new char[] { '=' }, 2);
                context.Parameters[parameter[0]] = parameter.Length == 2 ? parameter[1] : "true";
            }
            bool uninstall = context.Parameters.ContainsKey("u");

            foreach (Type type in assembly.GetTypes())
            {
                RunInstallerAttribute runInstaller = (RunInstallerAttribute)Attribute.GetCustomAttribute(type, typeof(RunInstallerAttribute));
                if (runInstaller == null || !runInstaller.RunInstaller || !typeof(Installer).IsAssignableFrom(type))
                    continue;

                Installer installer = (Installer)Activator.CreateInstance(type);
                installer.Context = context;
                IDictionary state = new Hashtable();
                if (uninstall)
                {
                    Call(installer, "OnBeforeUninstall", state);
                    installer.Uninstall(state);
                    Call(installer, "OnAfterUninstall", state);
                }
                else
                {
                    Call(installer, "OnBeforeInstall", state);
                    try
                    {
                        installer.Install(state);
                    }
                    catch
                    {
                        installer.Rollback(state);
                        throw;
                    }
                    Call(installer, "OnAfterInstall", state);
                    installer.Commit(state);
                }
            }
        }

        // The OnBefore and OnAfter methods are protected; what they throw is thrown on as it is.
        private static void Call(Installer installer, string method, IDictionary state)
        {
            try
            {
                typeof(Installer).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(installer, new object[] { state });
            }
            catch (TargetInvocationException ex)
            {
                throw ex.InnerException;
            }
        }
    }
}
