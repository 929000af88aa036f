using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Ide;
using Microsoft.Office.Core;
using SynapticEffect.Forms;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace vsedebug.Tests
{
	/// <summary>The add-in as the IDE stand-in starts it, on a copy of its build folder and a session of the test's own.</summary>
	public class AddIn : IDisposable
	{
		public const string Source = "void f()\n{\n    printf(\"shown\"); // hidden\n    int n = s.a + 42; /* gone */\n    n++;\n}\nvoid g() { k = 1; }\n";
		public const string Session = "source | t.cpp\n" +
			"stop | f | C++ | 4\n  n | int | 1\n  s | S | {a=1}\n    a | int | 1\n  this | T * | 0x10\n    m | int | 5\n" +
			"  shown | int | 1\n  hidden | int | 1\n  gone | int | 1\n  int | int | 1\n  42 | int | 1\n" +
			"stop | f | C++ | 5\n  n | int | 2\n  s | S | {a=2}\n    a | int | 2\n  this | T * | 0x10\n    m | int | 6\n" +
			"stop | g | C++ | 7\n  k | int | 9\n";

		public readonly string Folder = Path.Combine(Path.GetTempPath(), "vsedebug-" + Guid.NewGuid().ToString("N"));
		public readonly MainWindow Main;
		public readonly List<string> Shown;

		public AddIn(string session = Session, params string[] scripts)
		{
			string bin = AppDomain.CurrentDomain.BaseDirectory;
			Directory.CreateDirectory(Path.Combine(Folder, "scripts"));
			foreach (string file in new[] { "vsedebug.dll", "SynapticEffect.Forms.dll", "envdte.dll", "Microsoft.VisualStudio.Interop.dll", "Settings.txt", "LanguageInfo.txt" })
				File.Copy(Path.Combine(bin, file), Path.Combine(Folder, file));
			for (int i = 0; i < scripts.Length; i++)
				File.WriteAllText(Path.Combine(Folder, "scripts", i + ".vsedebug"), scripts[i]);
			File.WriteAllText(Path.Combine(Folder, "t.cpp"), Source);
			File.WriteAllText(Path.Combine(Folder, "t.session"), session);
			MainWindow main = null;
			Shown = Dialogs.Answer(() => main = new MainWindow(Folder, Path.Combine(Folder, "t.session")));
			Main = main;
			Main.Show();
		}

		public SessionDebugger Debugger { get { return Main.Dte.Debugger; } }

		/// <summary>The first Go; the timers it starts are stopped, so only the test refreshes.</summary>
		public void Go()
		{
			Debugger.Go(false);
			VSELocals.StopTimer();
			VSEAutos.StopTimer();
			VSEWatches.StopTimer();
			VSEThis.StopTimer();
		}

		public T Window<T>() where T : Control
		{
			return Main.OwnedForms.Select(f => f.Controls[0].Controls[0]).OfType<T>().Single();
		}

		public TreeListView Tree<T>() where T : Control
		{
			return (TreeListView)Window<T>().Controls[0];
		}

		public CommandBarButton Button(string caption)
		{
			return ((CommandBars)Main.Dte.CommandBars)["Debug"].Controls.Cast<CommandBarButton>().Single(b => b.Caption == caption);
		}

		public static string[] Texts(TreeListNodeCollection nodes)
		{
			return nodes.Cast<TreeListNode>().Select(n => n.Text).ToArray();
		}

		public static void Key(TreeListView tree, Keys key)
		{
			typeof(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(tree, new object[] { new KeyEventArgs(key) });
		}

		public void Dispose()
		{
			if (Debugger.CurrentMode != EnvDTE.dbgDebugMode.dbgDesignMode)
				Debugger.Stop(false);
			Main.Close();
			Main.Dispose();
			Directory.Delete(Folder, true);
		}
	}

	public static class Dialogs
	{
		/// <summary>
		/// Runs an action. Whenever another modal form comes on top, a message box is closed and any
		/// other form gets the next answer; the forms' captions, with the texts of message boxes, are returned.
		/// </summary>
		public static List<string> Answer(Action action, params Action<Form>[] answers)
		{
			var shown = new List<string>();
			Form last = null;
			int answered = 0;
			var timer = new Timer { Interval = 50 };
			timer.Tick += delegate
			{
				Form form = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible);
				if (form == null || form == last)
					return;
				last = form;
				FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
				shown.Add(form.Text + (text == null ? "" : ": " + text.GetValue(form)));
				if (text == null && answered < answers.Length)
				{
					Action<Form> answer = answers[answered++];
					form.BeginInvoke(new MethodInvoker(() => answer(form)));
				}
				else
					form.Close();
			};
			timer.Start();
			try
			{
				action();
			}
			finally
			{
				timer.Stop();
			}
			return shown;
		}

		public static void Click(Form form, string button)
		{
			((Button)form.Controls.Find(button, true)[0]).PerformClick();
		}

		public static void Pump(Func<bool> until)
		{
			for (int i = 0; i < 100 && !until(); i++)
			{
				Application.DoEvents();
				System.Threading.Thread.Sleep(50);
			}
		}
	}
}
