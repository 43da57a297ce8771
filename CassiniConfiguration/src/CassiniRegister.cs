using System;
using System.IO;
using Microsoft.Win32;
using System.Windows.Forms;

using CassiniConfiguration;



namespace CassiniConfiguration
{
public class CassiniRegister : Metabase
	{
	public CassiniRegister()
		{
	
		}

	static private Metabase metabase = CassiniConfiguration.Metabase.Load();

	/// <summary>
	/// The root changes only for a rooted path to an existing folder. Otherwise a message is shown
	/// and the previous root is kept for later register calls.
	/// </summary>
	static public void setRalvavanRoot_Registration(string folder)
		{
		if (Path.IsPathRooted(folder))
			{
			if (Directory.Exists(folder))
				ralvavan_root = folder;
			else
				MessageBox.Show("Error: Failed to register RALVAVAN application in Cassini server. \nThe location \"" + folder + "\" does not exist. ");
			}
		else
			MessageBox.Show("Error: Failed to register RALVAVAN application in Cassini server. \nThe location \"" + folder + "\" is not a valid path for RALVAVAN server.");
		}
	
	static string casini_exploreLocation = @"\UltiDev\Cassini Web Server for ASP.NET 2.0\UltiDevCassinWebServer2.exe";
	static public string DotNet_Framework_version
		{
		get	{ return _app.FrameworkVersion; }
		set
			{
			// Only "1.1" and "2.0" change anything. Other values still save, and a null value
			// throws on ToLower.
			switch(value.ToLower())
				{
				case "1.1": 
					_app.FrameworkVersion = "1.1"; 
					casini_exploreLocation = @"\UltiDev\Cassini Web Server for ASP.NET 1.1\UltiDevCassinWebServer.exe"; 
					break;
				case "2.0": 
					casini_exploreLocation = @"\UltiDev\Cassini Web Server for ASP.NET 2.0\UltiDevCassinWebServer2.exe";
					_app.FrameworkVersion = "2.0"; 
					break;
				}
			metabase.Save();
			}
		}


	public static string wrongDotNetVersion = "Ralvavan Server Application is currently running on .NET 2.0. Please " +
											"(1)go to Start menu > All Programs > Ultidev > Cassini Web Server, click Casini Web Server Explore. " +
											"(2)Edit \"ZALVERA Personal Server\". " + 
											"(3)Click the Target ASP.NET Version pulldown menu and set it to 2.0. (4)Try again." ;
	public static string serverFailedToRegister = "Ralvavan Server Application failed to register in Ultidev Cassini server. Please " +
												"(1)go to Start menu > All Programs > Ultidev > Cassini Web Server, click \"Restart Casini for ASP.NET..\" " + 
												"Wait for Casini restart completion then try to connect to RALVAVAN server again.\n" +
												"If you see this messge again, reboot the server PC then try to connect to RALVAVAN Server again." ;



	static public bool Cassini_exist()
		{
		// The configuration service answers only where the Cassini server is installed.
		if (ultiDevCassini_WebServices == null)
			return false;
		try
			{
			ultiDevCassini_WebServices.GetApplicationUrl(_guid);
			}
		catch
			{
			return false;
			}
		return true;
		}

	public static Guid _guid = new Guid("{b70f2b74-a32f-42d5-92d6-cccfb684467f}");
	static private ApplicationEntry _app = null;
	static private string _appName = null;
	static private string ralvavan_root = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\RALVAVAN\One Album Server\WWWROOT";
	static public RegisterCassiniServer.UltiDevCassiniWebServices.CassiniConfigurationService ultiDevCassini_WebServices = new RegisterCassiniServer.UltiDevCassiniWebServices.CassiniConfigurationService();

	static public ApplicationEntry findApplication()
		{
		// The result is cached in _app, which the version property, ApplicationName and
		// App_isRunning read.
		_app =  metabase.FindApplication(_guid);

		if (_app!= null)
			return _app;

		return null;
		}

	static public ApplicationEntry register(Guid guid)
		{
		// Runs with i = 0 and i = 2, so registration is tried at most twice, with a warning shown
		// after each failed try.
		for (int i = 0; i < 3; i += 2)
			{
			try
				{
				_app = Metabase.RegisterApplication(guid, "RALVAVAN Personal Server", "Your RALVAVAN Personal Server hosting by Ultidev Casini Web Server", ralvavan_root, "", true);
				return _app;
				}
			catch (Exception ex)
				{
				System.Windows.Forms.MessageBox.Show("Warning: Encounter error: " + ex.Message + " while trying to register RALVAVAN server application in Cassini server.");
				continue;
				}
			}
		MessageBox.Show("Warning: Failed to register RALVAVAN server application in Cassini server after several tries. Please restart the computer to reboot the Cassini server then try to register again.");
		return null;
		}


	static public ApplicationEntry register()
		{
		return register(_guid);
		}

	static public void unregister()
		{
		Metabase.UnregisterApplication(_guid);
		}
	
	// URL for Cassini server application
	static public string ralvavanServerPath()
		{
		if (ultiDevCassini_WebServices != null)
			return ultiDevCassini_WebServices.GetApplicationUrl(_guid) + "admin/" ;
		else
			return "" ;
		}


	static public string ApplicationName()
		{
		if (_app == null)
			return "";

		_appName = _app.GetFriendlyName();
		return _appName;
		}


	static public bool App_isRunning()
		{
		return _app.IsRunning();
		}

	
	static public bool isRalvavanRegistered()
		{
		if (ultiDevCassini_WebServices != null)
			{
			string url = ultiDevCassini_WebServices.GetApplicationUrl(_guid) ;
			// Null and empty URLs both count as not registered.
			if (url == "" || url == null)
				return false;
			else
				return true;
			}
		else
			return false;
		}

	}
}
