using System;
using Microsoft.Win32;

namespace Ralvavan.Config
{
    /// <summary>
    /// Summary description for RegistryUtility.
    /// </summary>
    public class Registry
    {
        // read any setting from current user part of the Registry
        public static RegistryKey key = null;
        // read any setting from current user part of the Registry
        public static  string GetValue(string keyPath, string valueName)
        {
            // Same contract as Registry2.GetValue: "" on missing value or on any error.
            string value = "";
            try
            {
                // This is a separate static key field from the one in Registry2.
                key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath);

                if ((key != null) && (key.GetValue(valueName) != null))
                {
                    	value = (string)key.GetValue(valueName); 
                }
            }
            catch (Exception ex)
            {
               ex.Message.ToString();
            }
            finally
            {
                if(key != null)
                {
                    key.Close();
                }
            }
            return value;
        }
        // write any setting from current user part of the Registry
        public static void SetValue(string sKeyName, string sName, string sValue)
        {
            // If both the open and the create fail, RK stays null and nothing is closed.
            RegistryKey RK = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKeyName, true);
            try
            {
                if (RK == null)
                {
                    RK = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKeyName);
                }
                RK.SetValue(sName, sValue);
                RK.Close();
            }
            catch(Exception ex)
            {
                ex.Message.ToString();
            }
            finally
            {
                if (RK != null) RK.Close();
            }
        }
        // functions to actually access any value.
        public static string serverLocation
        {
            get
            {
                // Reads only the top-level key and ignores the per-type subkeys that Registry2
                // uses.
                return Registry.GetValue(@"Software\Ralvavan\PCSecretary", 
                    "ServerLocation");
            }
            set{Registry.SetValue(@"Software\Ralvavan\PCSecretary", "ServerLocation", value);}
        }
        public static string noteLocation
        {
            get
            {
                return Registry.GetValue(@"Software\Ralvavan\PCSecretary", 
                    "NoteLocation");
            }
            set{Registry.SetValue(@"Software\Ralvavan\PCSecretary", "NoteLocation", value);}

        }
        public static string clientLocation
        {
            get
            {
                return Registry.GetValue(@"Software\Ralvavan\PCSecretary", 
                    "ClientLocation");
            }
            set{Registry.SetValue(@"Software\Ralvavan\PCSecretary", "ClientLocation", value);}

        }
        public Registry()
        {
        }
    }
    public class XML
    {
         /// <summary>
         /// Returns the inner XML of the first childNodeName found inside the first parentNodeName
         /// element of RalvaVanConfig.xml. Returns "" if the file is missing, either node is absent,
         /// or reading fails.
         /// </summary>
         public static string GetValue(string parentNodeName, string childNodeName)
        {
            System.Xml.XmlTextReader xrd = null;
            string retStrin = "";
            try
            {
                //Se obtiene la ruta del archivo XML y se le agrega el nombre
                string rutaAccesoRemoto = Registry.GetValue("Software\\Ralvavan\\PCSecretary", "ClientLocation");
                // Plain concatenation, so ClientLocation must end with a path separator. For
                // example, "C:\Data\" gives "C:\Data\RalvaVanConfig.xml".
                string nombreArchivoXML = rutaAccesoRemoto + "RalvaVanConfig.xml";

                //Abrimos el archivo .XML
                xrd = new System.Xml.XmlTextReader(nombreArchivoXML);
                // No resolver is set, so external DTDs and entities are not fetched while reading.
                xrd.XmlResolver = null;
                // Goes by element name only. A matching name in an end tag or a nested element
                // also stops the scan.
                xrd.MoveToContent();
                //Moviendonos en el archivo buscamos el Nombre del Nodo Padre donde vamos a buscar
                while (!xrd.Name.Equals(parentNodeName) && !xrd.EOF)
                    xrd.Read();

                //Moviendonos en el Nodo Padre buscamos el Hijo donde vamos a buscar
                //paramatros con este nombre

                while ((!xrd.Name.Equals(childNodeName)) && (!(xrd.Name.Equals(parentNodeName) && xrd.NodeType == System.Xml.XmlNodeType.EndElement)) && (!xrd.EOF))
                    xrd.Read();

                //obtenemos el inerXml
                if (xrd.Name.Equals(childNodeName))
                    retStrin = xrd.ReadInnerXml();
            }
            catch (Exception ex)
            {
                ex.Message.ToString();
            }
            finally
            { if (xrd != null) xrd.Close(); } //Cerramos el objeto xmlReader
            return retStrin;
        }
    }
}
