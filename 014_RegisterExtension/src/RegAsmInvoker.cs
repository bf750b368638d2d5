/*
 * Registers or unregisters .NET assemblies for COM interop from the command line. Main parses the
 * arguments into shared static lists and flags, and builds the list of directories used to resolve
 * dependencies. It then skips a fixed set of library file names and, for each remaining file that
 * exists, optionally redirects an obj-folder path to the bin folder. Finally it calls
 * RegistrationServices to register or unregister the file. Failures are written to the console and
 * never stop the loop.
 */
using System;
using System.Collections.Specialized;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Windows.Forms;


namespace RegisterExtension
{
    // This program registers/unregisters a .Net shell extension dll for COM interop, like RegAsm.
    // Just specify args of the .Net shell extension dll to be registered/unregistered.
    class RegAsmInvoker
    {
        // local variables
        private static StringCollection files = new StringCollection();
        /// <summary>
        /// Directories probed by MyResolveEventHandler, filled once by InitCodeBases without
        /// duplicates.
        /// </summary>
        private static StringCollection codeBases = new StringCollection();
        private static bool install;
        /// <summary>
        /// Set to true by ProcessArguments on every run; no argument turns it off.
        /// </summary>
        private static bool useCodeBase;
        private static bool noFixup;
        /// <summary>
        /// Lower-case bare file names skipped by Main; IsKnownFile compares against these exactly.
        /// </summary>
        private static StringCollection knownFiles = new StringCollection();

        private static void RegasmAssembly(string assembly)
        {
            try
            {
                // create an instance of the service to do the work.
                RegistrationServices objService = new RegistrationServices();

                Assembly assm = Assembly.LoadFrom(assembly);
                
                try
                {
                    // do this to trigger an exception if the assembly is not a valid .NET dll.
                    assm.GetCustomAttributes(true);
                }
                catch 
                {
                }

                // SetCodeBase makes the registration record the assembly's file location, so COM
                // can load it from its own folder rather than only from the global assembly cache.
                AssemblyRegistrationFlags flags = useCodeBase ? AssemblyRegistrationFlags.SetCodeBase : AssemblyRegistrationFlags.None;
                bool pass = objService.RegisterAssembly(assm, flags);

                if (pass == true)
                    Console.WriteLine("Assembly registered for COM Interop");
                else
                    Console.WriteLine("COM Interop registeration of assembly failed!");
            }
            catch (Exception ex)
            {
                // Load and registration errors are caught here, so one bad file does not stop Main
                // from processing the rest.
                Console.WriteLine("COM Interop registeration of assembly failed!" + ex.ToString());
            }
        }

        private static void UnRegasmAssembly(string assembly)
        {
            try
            {
                // create an instance of the service to do the work.
                RegistrationServices objService = new RegistrationServices();

                Assembly assm = Assembly.LoadFrom(assembly);
                bool pass = objService.UnregisterAssembly(assm);

                if (pass == true)
                    Console.WriteLine("Assembly unregistered from COM Interop");
                else
                    Console.WriteLine("COM Interop unregisteration of assembly failed!");
            }
            catch (Exception ex)
            {
                Console.WriteLine("COM Interop unregisteration of assembly failed!" + ex.ToString());
            }
        }

        private static Assembly MyResolveEventHandler(object sender, ResolveEventArgs e)
        {
            Assembly assm = null;

            String strName = e.Name;
            String[] tempSplitted = strName.Split(new char[] { ',' });
            String dllName = tempSplitted[0] + ".dll";
            String path;
            
            foreach (String theCodeBase in codeBases)
            {
                path = Path.Combine(theCodeBase, dllName);

                // A load failure in one directory is ignored so that the next code base is still
                // tried.
                try
                {
                    if (File.Exists(path))
                        assm = Assembly.LoadFrom(path);
                }
                catch
                {
                }

                if (assm != null)
                    return assm;
            }

            // Returning null leaves the original load failure to the runtime.
            return null;
        }

        private static string GetEZNSEInstallDir()
        {
            string dir = null;

            // A missing key leaves dir null, and InitCodeBases then adds nothing for it.
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(
                        @"SOFTWARE\LogicNPSoftware\EZNamespaceExtensions.Net"))
            {
                if (key != null)
                    dir = key.GetValue("InstallDir") as string;
            }

            return dir;
        }

        private static string GetEZSEInstallDir()
        {
            string dir = null;

            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(
                        @"SOFTWARE\LogicNPSoftware\EZShellExtensions.Net"))
            {
                if (key != null)
                    dir = key.GetValue("InstallDir") as string;
            }

            return dir;
        }

        /// <summary>
        /// Must run after ProcessArguments, because it reads the parsed file list. Each file's own
        /// folder is added first, then up to two install directories read from the current user's
        /// registry. The order matters because MyResolveEventHandler takes the first match.
        /// </summary>
        private static void InitCodeBases()
        {
            string parentDir;

            foreach (String file in files)
            {
                parentDir = Path.GetDirectoryName(file);

                if (! (codeBases.Contains(parentDir)))
                    codeBases.Add(parentDir);
            }

            // Sometimes the EZShellExtensions.Net.dll will have a dependency on EZNamespaceExtensions.Net.dll
            // so we add the install path of EZNamespaceExtensions.Net as a code base in this case.
            string instDir = GetEZNSEInstallDir();

            if (instDir != null)
            {
                if (! (codeBases.Contains(instDir)))
                    codeBases.Add(instDir);
            }

            // Sometimes the ThumbnailPreviewHost.Net.dll will have a dependency on EZShellExtensions.Net.dll
            // so we add the install path of EZShellExtensions.Net as a code base in this case.
            instDir = GetEZSEInstallDir();

            if (instDir != null)
            {
                if (!(codeBases.Contains(instDir)))
                    codeBases.Add(instDir);
            }
        }

        /// <summary>
        /// Flags are compared case-insensitively and may appear anywhere among the file names. If
        /// both -i and -u are given, the last one wins because each only sets the same flag. Any
        /// other non-empty argument is taken as a file.
        /// </summary>
        private static void ProcessArguments(string[] args)
        {
            useCodeBase = true;
            install = true;
            noFixup = false;

            foreach (String str in args)
            {
                if (str != null && str != String.Empty)
                {
                    string lowStr = str.ToLower();

                    if (lowStr == "-i")
                    {
                        install = true;
                    }
                    else if (lowStr == "-u")
                    {
                        install = false;
                    }
                    else if (lowStr == "-nofixup")
                    {
                        noFixup = true;
                    }
                    else // assume its a file
                    {
                        string parentDr = Path.GetDirectoryName(str);

                        // A bare name such as "ext.dll" is resolved against the folder of this
                        // executable, not the current directory.
                        if (parentDr == null || parentDr == String.Empty)
                        {
                            string xfilename = Path.Combine(Application.StartupPath, str);
                            files.Add(xfilename);
                        }
                        else
                        {
                            files.Add(str);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Redirects an intermediate build output to its bin copy. For "C:\proj\obj\Debug\ext.dll"
        /// the grandparent folder is "obj", so it first tries "C:\proj\bin\Debug\ext.dll". If that
        /// does not exist, it returns "C:\proj\bin\ext.dll" without checking.
        /// </summary>
        private static String FixupPath(String path)
        {
            string newPath = path;

            try
            {
                string fileName = Path.GetFileName(newPath);
                string fileDir = Path.GetDirectoryName(newPath);
                string fileDirName = Path.GetFileName(fileDir);
                fileDir = Path.GetDirectoryName(fileDir);
                string fDirName = Path.GetFileName(fileDir);

                // if the file dir is a "obj" directory then try to search for the file
                // in the corresponding build directory.
                if (fDirName.ToLower() == "obj")
                {
                    fileDir = Path.GetDirectoryName(fileDir);
                    newPath = Path.Combine(fileDir, "bin");
                    newPath = Path.Combine(newPath, fileDirName);
                    newPath = Path.Combine(newPath, fileName);

                    if (!File.Exists(newPath))
                    {
                        newPath = Path.Combine(fileDir, "bin");
                        newPath = Path.Combine(newPath, fileName);
                    }
                }
            }
            catch
            {
                newPath = path;
            }

            return newPath;
        }

        private static void InitKnownFiles()
        {
            knownFiles.Add("logicnp.eznamespaceextensions.dll");
            knownFiles.Add("logicnp.ezshellextensions.dll");
            knownFiles.Add("logicnp.ezshellextensions20.dll");
            knownFiles.Add("logicnp.propsheetextensionhelper.dll");
        }

        /// <summary>
        /// Only the file name is compared, so a listed library is skipped from any folder.
        /// </summary>
        private static bool IsKnownFile(String assembly)
        {
            string fileName = Path.GetFileName(assembly);
            return knownFiles.Contains(fileName.ToLower());
        }

        [STAThread]
        static void Main(string[] args)
        {
            try
            {
                // Hooked first, but it only has code bases to search once InitCodeBases has run.
                // Loads happen only later, in the registration loop.
                AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(MyResolveEventHandler);
                
                ProcessArguments(args);
                InitKnownFiles();
                InitCodeBases();

                // A 4-byte pointer means a 32-bit process. On 64-bit Windows this decides which
                // registry view the registration is written to.
                String dllSuffix = IntPtr.Size == 4 ? "32-bit" : "64-bit";

                Console.WriteLine("Running as : " + dllSuffix);

                if (files.Count == 0)
                {
                    Console.WriteLine("ERROR : No files specified in commandline");
                    return;
                }

                foreach (String afile in files)
                {
                    string file = afile;

                    Console.WriteLine("\nProcessing file : " + file);

                    // Known library files are skipped silently after the "Processing" line is
                    // printed.
                    if (IsKnownFile(file))
                    {
                        continue;
                    }

                    if (!File.Exists(file))
                    {
                        Console.WriteLine("ERROR : File not found");
                        continue;
                    }

                    // The existence check above uses the path as given; the fixup happens
                    // afterwards and may point to a different file.
                    if (!noFixup)
                        file = FixupPath(file);

                    if (install)
                        RegasmAssembly(file);
                    else
                        UnRegasmAssembly(file);
                }
            }
            catch (Exception ex)
            {
                // Catches anything thrown outside the per-file handlers, for example during
                // argument parsing or registry reads.
                Console.WriteLine("Exception occurred while running!\n" + ex.ToString());
            }
        }
    }
}
