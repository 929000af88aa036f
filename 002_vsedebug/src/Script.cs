/*
 * Compiles one JScript.NET source text in memory through VsaScriptHost and exposes two static
 * methods of its vsedebug.parser class to the evaluator. LoadScript must succeed before the other
 * calls do anything, because it fills the two MethodInfo fields. ScriptSupportsType and
 * EvaluateType return false or null while those fields are still null. Any exception from
 * compiling or from the script's own code becomes that same false or null result.
 */
using System;
using System.Data;
using Microsoft.Win32;
using System.Windows.Forms;
using System.Reflection;
using Scripting;

using EnvDTE;
using SynapticEffect.Forms;

namespace vsedebug
{
	public class Script
	{
		VsaScriptHost scripthost;
		Assembly builtassembly;
		
		MethodInfo IsSupportedTypeFunc;
		MethodInfo EvaluateTypeFunc;

		public Script()
		{
		}

		public Script(string lines)
		{
			// The bool result is not kept; after a failed load the MethodInfo fields stay unset,
			// so later calls return false or null.
			LoadScript(lines);
		}

		public bool LoadScript(string text)
		{
			scripthost = new VsaScriptHost("JScript.NET", "vsedebug://scripts/", "vsedebug");
			scripthost.scriptSrc = text;

			// The add-in's registry key supplies the install folder, whose value is joined to the
			// DLL names below without adding a separator.
			RegistryKey registry = Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\VisualStudio\7.0\AddIns\vsedebug.Connect");
			if (registry == null)
				return false;

			string vsedebugdllpath = (String)(registry.GetValue("SatelliteDLLPath"));
			registry.Close();

			scripthost.AddReference("mscorlib", "mscorlib.dll");
			scripthost.AddReference("EnvDTE", "envdte.dll");
			scripthost.AddReference("vsedebug", vsedebugdllpath + "vsedebug.dll");
			scripthost.AddReference("SynapticEffect.Forms", vsedebugdllpath + "SynapticEffect.Forms.dll");
			scripthost.AddReference("System.Windows.Forms", "System.Windows.Forms.dll");

			try
			{
				scripthost.Compile();
			}
			catch
			{
				return false;
			}

			builtassembly = scripthost.CompiledAssembly;

			Type parsertype;
			try
			{
				// The lookup ignores case and throws when the class is missing; both methods are
				// later invoked with a null target, so the script must declare them static.
				parsertype = builtassembly.GetType("vsedebug.parser", true, true);
			}
			catch
			{
				return false;
			}

			IsSupportedTypeFunc = parsertype.GetMethod("IsSupportedTypeFunc");
			if (IsSupportedTypeFunc == null)
			{
				return false;
			}

			EvaluateTypeFunc = parsertype.GetMethod("EvaluateType");
			if (EvaluateTypeFunc == null)
			{
				return false;
			}

			return true;
		}

		public bool ScriptSupportsType(string typename)
		{
			object[] args = new Object[]{typename};
			bool retbool = false;

			if (IsSupportedTypeFunc == null)
				return false;

			try
			{
				retbool = (bool)(IsSupportedTypeFunc.Invoke(null, args));
			}
			catch
			{
				retbool = false;
			}

			return retbool;
		}

		public TreeListNode EvaluateType(string currentexpression, string currenttype, string correctname, TreeListNode parentnode, TreeListNode currentnode, VSEDebugEvaluator.EvaluateAction action, Debugger debugger)
		{
			object[] args = new Object[] {currentexpression, currenttype, correctname, parentnode, currentnode, action, debugger};
			TreeListNode retnode = null;

			if (EvaluateTypeFunc == null)
				return null;

			try
			{
				retnode = (TreeListNode)(EvaluateTypeFunc.Invoke(null, args));
			}
			catch
			{
				retnode = null;
			}

			return retnode;
		}
	}
}
