/*
 * Resolves a script file's path for a wizard definition directory, checking the deployment share
 * above it, then the MDT install's distribution templates, then the directory itself; an empty
 * string means not found. The install directory comes from the registry and is cached in static
 * fields.
 */
using System;
using Microsoft.Win32;
using System.IO;

namespace MDTWizardStudio
{
	/// <summary>
	/// Internal class Utility
	/// </summary>
	class Utility
	{
		/// <summary>
		/// Set after the first lookup, even when the key is missing, so the registry is read at
		/// most once per process.
		/// </summary>
		private static bool initialized = false;
		private static string mdtInstallDir;
		
		private Utility()
		{
		}

		/// <summary>
		/// MDT Installation directory
		/// </summary>
		internal static string InstallDir
		{
			get 
			{
				if (initialized == false)
				{
					RegistryKey regKey = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Deployment 4"); 
					if (regKey != null) 
					{
						mdtInstallDir = regKey.GetValue("Install_Dir","").ToString();
						regKey.Close();
					}
					else 
					{ 
						mdtInstallDir = string.Empty; 
					} 
				
					initialized = true;
				}
			
				return mdtInstallDir;
			}
		}

		/// <summary>
		/// Locate file in MDT
		/// </summary>
		internal static string FindFile(string definitionDirectory, string fileName)
		{
			// Check for inside a Deployment Share

			string installRootDir;
			// The parent counts as a share root only if it holds Control\Version.xml, e.g.
			// C:\Share\Wizards gives C:\Share.
			if (File.Exists(Directory.GetParent(definitionDirectory).FullName + @"\Control\Version.xml"))
			{
				installRootDir = Directory.GetParent(definitionDirectory).FullName;
			}
			else
			{
				installRootDir = string.Empty;
			}
			
			if (installRootDir.Length > 0 && File.Exists(installRootDir + @"\Scripts\" + fileName))
			{
				return installRootDir + @"\Scripts\" + fileName;
			}

			// No separator is inserted, so the joined path is well formed only when Install_Dir
			// ends with a backslash.
			if (InstallDir.Length > 0 && File.Exists(InstallDir + @"Templates\Distribution\Scripts\" + fileName))
			{
				return InstallDir + @"Templates\Distribution\Scripts\" + fileName;
			}

			// If not found, try the definition directory

			if (File.Exists(definitionDirectory + @"\" + fileName))
			{
				return definitionDirectory + @"\" + fileName;
			}

			return "";
		}
	}
}
