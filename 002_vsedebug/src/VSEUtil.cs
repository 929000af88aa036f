/*
 * Holds the add-in's shared state as static fields: the DTE and debugger handles, the display
 * settings and the font. Settings are saved and loaded as eight "key=value" lines in a fixed
 * order. Helpers round integers to a multiple, build the text used to reach a tree node's members,
 * and compare debugger expression trees down to a given depth.
 */
using System;
using System.Drawing;
using System.IO;
using SynapticEffect.Forms;
using EnvDTE;

namespace vsedebug
{
	public class VSEUtil
	{
		public static _DTE ApplicationObject;
		public static Debugger VSDebugger;
		
		public static int ElementsPerDivision	=	10;
		public static int UpdateDelay			=	275;
		
		/// <summary>
		/// Default mode refreshes only on request (F2, the menu item or showing the window).
		/// </summary>
		public static DelayMode delaymode	=	DelayMode.manualupdate;

		public static int AutosLinesBefore	=	1;
		public static int AutosLinesAfter	=	0;
	
		public static Font DisplayFont = null;
		
		/// <summary>
		/// Stored in the settings file as its integer value, so member order sets the file values:
		/// none=0, manualupdate=1, delay=2.
		/// </summary>
		public enum DelayMode
		{
			none,
			manualupdate,
			delay,
		}

		public VSEUtil()
		{
		}

		[System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
		public static extern int SendMessage(IntPtr hWnd, uint Msg, int wParam, int lParam);
		
		/// <summary>
		/// Reads eight lines in exactly the order WriteSettingsFile writes them; keys are ignored
		/// and only the text after the first '=' is used. A file with fewer lines makes ReadLine
		/// return null and the following Split call throw.
		/// </summary>
		public static void ReadSettingsFile(string filepath) 
		{
			string line;
			string[] splitstring;
			StreamReader sr = new StreamReader(filepath);
			      
			line = sr.ReadLine();
			// A split count of 2 keeps any later '=' inside the value.
			splitstring = line.Split(new char[]{'='},2);
			ElementsPerDivision = Convert.ToInt32(splitstring[1]);
			      
			line = sr.ReadLine();
			splitstring = line.Split(new char[]{'='},2);
			delaymode = (DelayMode)(Convert.ToInt32(splitstring[1]));

			line = sr.ReadLine();
			splitstring = line.Split(new char[]{'='},2);
			UpdateDelay = Convert.ToInt32(splitstring[1]);

			line = sr.ReadLine();
			splitstring = line.Split(new char[]{'='},2);
			AutosLinesBefore = Convert.ToInt32(splitstring[1]);

			line = sr.ReadLine();
			splitstring = line.Split(new char[]{'='},2);
			AutosLinesAfter = Convert.ToInt32(splitstring[1]);
			
			line = sr.ReadLine();
			splitstring = line.Split(new char[]{'='},2);
			string fontfam = splitstring[1];
			
			line = sr.ReadLine();
			splitstring = line.Split(new char[]{'='},2);
			float fontsize = (float)Convert.ToDouble(splitstring[1]);

			line = sr.ReadLine();
			splitstring = line.Split(new char[]{'='},2);
			FontStyle style = (FontStyle)Convert.ToInt32(splitstring[1]);

			sr.Close();

			DisplayFont = new Font(fontfam,fontsize,style);
		}

		
		public static void WriteSettingsFile(string filepath) 
		{
			StreamWriter sw = new StreamWriter(filepath,false);
		
			sw.WriteLine("ItemsPerDivision=" + ElementsPerDivision.ToString());
			sw.WriteLine("DelayMode=" + ((int)delaymode).ToString());
			sw.WriteLine("UpdateDelay=" + UpdateDelay.ToString());
			sw.WriteLine("AutosLinesBefore=" + AutosLinesBefore.ToString());
			sw.WriteLine("AutosLinesAfter=" + AutosLinesAfter.ToString());
			
			// DisplayFont starts null, so it must be assigned (ReadSettingsFile does so) before
			// this is called.
			sw.WriteLine("FontFamily=" + DisplayFont.FontFamily.Name);
			sw.WriteLine("FontSize=" + DisplayFont.Size.ToString());
			sw.WriteLine("FontStyle=" + ((int)DisplayFont.Style).ToString());

			sw.Close();
		}


		/// <summary>
		/// Integer division truncates, then one more multiple is added: RoundUp(23,10) gives 30,
		/// and an exact multiple also moves up, so RoundUp(20,10) gives 30. A zero nearestmult
		/// throws DivideByZeroException.
		/// </summary>
		public static int RoundUp(int val,int nearestmult)
		{
			int mult = (val/nearestmult)+1;
			return mult*nearestmult;
		}
		public static int RoundDown(int val,int nearestmult)
		{
			// Truncates toward zero: RoundDown(23,10) gives 20 and RoundDown(-23,10) gives -20.
			int mult = (val/nearestmult);
			return mult*nearestmult;
		}
		
		/// <summary>
		/// Appends the member separator for the node's children: an array type returns the path
		/// unchanged, a pointer type or "this" adds "-&gt;", and any other type adds ".", so "obj"
		/// becomes "obj.".
		/// </summary>
		public static string GenerateVariablePath(TreeListNode currentnode)
		{
			string CurrentPath = currentnode.ExpressionText;
			
			if(currentnode.Type.IndexOf("[") != -1)
				return CurrentPath;
			
			if(currentnode.Type.EndsWith("*") || currentnode.Name == "this")
				CurrentPath += "->";
			else
				CurrentPath += ".";
			
			return CurrentPath;
		}


		// Goes <levels> deep and returns true if both expressions are the same there
		public static bool ExpressionsAreEqual(Expressions exp1,Expressions exp2,int levels)
		{
			if(levels == 0)
			{
				return true;
			}

			if(exp1 == null || exp2 == null)
			{
				return false;
			}


			if(exp1.Count != exp2.Count)
			{
				return false;
			}
			
			
			// EnvDTE collections are indexed from 1; each item is compared with the same depth,
			// since the Expression overload decrements it.
			for(int i=1;i<=exp1.Count;i++)
			{
				if(ExpressionsAreEqual(exp1.Item(i),exp2.Item(i),levels) == false)
				{
					return false;
				}
			}
			
			return true;
		}
		
		public static bool ExpressionsAreEqual(Expression exp1,Expression exp2,int levels)
		{
			// Depth 0 counts as equal even for null inputs. With levels 1 the two expressions' own
			// Name, Type, Value and member counts are compared, and their members return true at
			// depth 0.
			if(levels == 0)
			{
				return true;
			}

			if(exp1 == null || exp2 == null)
			{
				return false;
			}

			if( (exp1.Name != exp2.Name) || (exp1.Type != exp2.Type) || (exp1.Value != exp2.Value) )
			{
				return false;
			}
			
			if(exp1.DataMembers.Count != exp2.DataMembers.Count)
			{
				return false;
			}
			

			for(int i=1;i<=exp1.DataMembers.Count;i++)
			{
				if(ExpressionsAreEqual(exp1.DataMembers.Item(i),exp2.DataMembers.Item(i),levels-1) == false)
				{
					return false;
				}
			}

			return true;
		}

	}
}
