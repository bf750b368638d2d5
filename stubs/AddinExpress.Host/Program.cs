// Example host for the Add-in Express stand-in (Add-in Express and Outlook are not served here): does what Outlook does
// for an Add-in Express add-in. It creates a stand-in Outlook, creates the add-in module named by its ProgId from the
// add-in assembly, connects it (AddinInitialize, ribbon, forms managers, Outlook events, AddinStartupComplete) and waits
// until Enter is pressed or stdin closes; then the module is shut down and disconnected.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using AddinExpress.MSO;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Outlook;

namespace AddinExpress.Host
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            string folder = Path.GetDirectoryName(typeof(Program).Assembly.Location);
            string assemblyPath = Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(folder, "RallaVikDMF.dll"));
            string progId = args.Length > 1 ? args[1] : "RallaVik.DMF.Outlook.AddinModule";

            var outlook = new ApplicationClass();
            var module = CreateModule(Assembly.LoadFrom(assemblyPath), progId);
            var comAddIn = new COMAddInClass(progId, module, outlook);
            comAddIn.Connect = true;
            Console.WriteLine($"Connected {progId} ({module.GetType().FullName}) to a stand-in Outlook. Press Enter to shut down.");

            Console.ReadLine();
            Array custom = new object[0];
            module.OnBeginShutdown(ref custom);
            comAddIn.Connect = false;
            return 0;
        }

        /// <summary>As COM does for the ProgId: the module class whose ProgId attribute (or full name) is progId.</summary>
        private static ADXAddinModule CreateModule(Assembly assembly, string progId)
        {
            Type[] types;
            try
            {
                types = assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException ex)
            {
                types = ex.Types.Where(t => t != null).ToArray();
            }
            var type = types.FirstOrDefault(t => typeof(ADXAddinModule).IsAssignableFrom(t) && ADXAddinModule.GetProgId(t) == progId)
                ?? throw new ArgumentException($"No add-in module with ProgId {progId} in {assembly.Location}");
            return (ADXAddinModule)Activator.CreateInstance(type);
        }
    }
}
