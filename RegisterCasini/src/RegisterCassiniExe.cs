using System;
using System.IO;
using Microsoft.Win32;
using FinalTest;

namespace CassiniConfiguration {
    /// <summary>
    /// Entry point: registers or unregisters the web folder with Cassini, then writes the admin
    /// address to HKCU Software\Ralvavan\PCSecretary\ServerLocation.
    /// </summary>
    public class RegisterCassiniExe {

        [System.STAThread]
        static void Main(string[] args) {

            bool cassiniExist = false;
            cassiniExist = CassiniRegister.Cassini_exist();
            string ralvavanRootLocation = "";

            // Any exception, including a missing registry key returning null from OpenSubKey, ends
            // the process with exit code 1.
            try {

                if (cassiniExist == true) {
                    if (args.Length > 0) {      // Register Ralvavan Root Folder Location
                        // A rooted path is accepted only if the directory exists; otherwise the
                        // folder stays unset and the unregistered check below decides.
                        if (System.IO.Path.IsPathRooted(args[0]) == true) {
                            if (System.IO.Directory.Exists(args[0])) {
                                ralvavanRootLocation = args[0];
                            }
                        } else if (args[0].ToLower() == "unregister") {
                            // After unregistering, the hosted address stays the server location.
                            CassiniRegister.unregister();
                            RegistryKey key1 = Registry.CurrentUser.OpenSubKey("Software\\Ralvavan\\PCSecretary", true);
                            key1.SetValue("ServerLocation", "http://photos.example/admin/");
                            return;
                        }
                    }
                    if (ralvavanRootLocation != "") {
                        CassiniRegister.setRalvavanRoot_Registration(args[0]);
                        CassiniRegister.register();
                    } else if (CassiniRegister.isRalvavanRegistered() == false) {
                        CassiniRegister.register();
                        CassiniRegister.isRalvavanRegistered();
                    }

                    RegistryKey key2 = Registry.CurrentUser.OpenSubKey("Software\\Ralvavan\\PCSecretary", true);
                    // not after a registration that failed on both tries
                    if (CassiniRegister.isRalvavanRegistered())
                        key2.SetValue("ServerLocation", CassiniRegister.ralvavanServerPath());
                } else {
                    RegistryKey key3 = Registry.CurrentUser.OpenSubKey("Software\\Ralvavan\\PCSecretary", true);
                    key3.SetValue("ServerLocation", "http://localhost/admin/");
                }
            } catch {
                Environment.ExitCode = 1;
            }
        }
    }
}
