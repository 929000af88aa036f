/*
 * Finds every *.vsedebug file in the scripts folder under the add-in's registered install path,
 * compiles each into a Script when constructed, and answers which script handles a given type
 * name. Files that fail to load are reported in a message box and left out of the list.
 */
using System;
using System.Data;
using System.IO;
using System.Collections;
using Microsoft.Win32;
using System.Windows.Forms;
using Scripting;

using EnvDTE;

namespace vsedebug
{
	public class VSEDebugScript
	{
		private ArrayList Scripts;

		public VSEDebugScript()
		{
			Scripts = new ArrayList();

			LoadAllScripts();
		}

		private bool LoadAllScripts()
		{
			RegistryKey registry = Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\VisualStudio\7.0\AddIns\vsedebug.Connect");
			if (registry == null)
				return false;

			string scriptpath = (String)(registry.GetValue("SatelliteDLLPath"));
			registry.Close();
			// A trailing backslash is added when missing so the scripts subfolder joins correctly.
			if (!scriptpath.EndsWith(@"\"))
				scriptpath = scriptpath + @"\";
			scriptpath = scriptpath + @"scripts\";

			if (!Directory.Exists(scriptpath))
				return false;

			DirectoryInfo directory = new DirectoryInfo(scriptpath);
			FileInfo[] files = directory.GetFiles("*.vsedebug");
			Script newscript;
			foreach (FileInfo file in files)
			{
				newscript = BuildScriptInfo(file.FullName);
				if (newscript != null)
					Scripts.Add(newscript);
			}

			return true;
		}

		private Script BuildScriptInfo(string filename)
		{
			string readertext;

			StreamReader filestream = new StreamReader( filename );
			readertext = filestream.ReadToEnd();
			filestream.Close();
			
			Script newscript = new Script();
			if (newscript.LoadScript(readertext))
			{
				return newscript;
			}
			else
			{
				MessageBox.Show("Error occured in file: " + filename);
				return null;
			}
		}

		public Script GetTypeScript( string typename )
		{
			// Returns the first script, in load order, whose IsSupportedTypeFunc returns true;
			// later scripts claiming the same type are never asked.
			foreach (Script s in Scripts)
			{
				if (s.ScriptSupportsType( typename ))
					return s;
			}
			return null;
		}
	}
}
