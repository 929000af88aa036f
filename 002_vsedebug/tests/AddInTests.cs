using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Office.Core;
using SynapticEffect.Forms;
using Xunit;
using static vsedebug.Tests.AddIn;

namespace vsedebug.Tests
{
	public class AddInTests
	{
		static readonly string[] WindowButtons = { "VSE Locals", "VSE Autos", "VSE Watches", "VSE This" };

		[Fact]
		public void StartMakesTheWindowsAndButtonsAndReadsTheSettings()
		{
			using (var addIn = new AddIn())
			{
				Assert.Equal(WindowButtons, addIn.Main.OwnedForms.Select(f => f.Text));
				Assert.NotNull(addIn.Window<VSELocals>());
				Assert.NotNull(addIn.Window<VSEAutos>());
				Assert.NotNull(addIn.Window<VSEWatches>());
				Assert.NotNull(addIn.Window<VSEThis>());
				Assert.Equal("DejaVu Sans", VSEUtil.DisplayFont.Name);
				Assert.All(WindowButtons, caption => Assert.False(addIn.Button(caption).Visible));
				Assert.True(addIn.Button("VSE Settings").Visible);
				addIn.Go();
				Assert.All(WindowButtons, caption => Assert.True(addIn.Button(caption).Visible));
			}
		}

		[Fact]
		public void LocalsShowTheFrameButThisAndAStructExpands()
		{
			using (var addIn = new AddIn())
			{
				addIn.Go();
				addIn.Button("VSE Locals").Execute();
				TreeListView tree = addIn.Tree<VSELocals>();
				Assert.Equal(new[] { "n", "s", "shown", "hidden", "gone", "int", "42" }, Texts(tree.Nodes));
				TreeListNode s = tree.Nodes[1];
				Assert.Equal(new[] { "{a=1}", "S" }, s.SubItems);
				Assert.Equal(new[] { "DUMMY ITEM" }, Texts(s.Nodes));
				TreeListViewTests.Click(tree, 8, 1);
				Assert.Equal(new[] { "a" }, Texts(s.Nodes));
				Assert.Equal(new[] { "1", "int" }, s.Nodes[0].SubItems);

				addIn.Debugger.StepOver(false);
				Key(tree, Keys.F2);
				Assert.Same(s, tree.Nodes[1]);
				Assert.Equal("2", s.Nodes[0].SubItems[0]);
				addIn.Debugger.StepOver(false);
				Key(tree, Keys.F2);
				Assert.Equal(new[] { "k" }, Texts(tree.Nodes));
			}
		}

		[Fact]
		public void ThisShowsTheObjectAsATree()
		{
			using (var addIn = new AddIn())
			{
				addIn.Go();
				addIn.Button("VSE This").Execute();
				TreeListView tree = addIn.Tree<VSEThis>();
				Assert.Equal(new[] { "this" }, Texts(tree.Nodes));
				Assert.Equal(new[] { "0x10", "T *" }, tree.Nodes[0].SubItems);
				TreeListViewTests.Click(tree, 8, 0);
				Assert.Equal(new[] { "m" }, Texts(tree.Nodes[0].Nodes));
				Assert.Equal("5", tree.Nodes[0].Nodes[0].SubItems[0]);
			}
		}

		[Fact]
		public void AutosDropStringsCommentsReservedWordsAndNumbers()
		{
			using (var addIn = new AddIn())
			{
				addIn.Go();
				addIn.Button("VSE Autos").Execute();
				Assert.Equal(new[] { "n", "s", "s.a" }, Texts(addIn.Tree<VSEAutos>().Nodes));
			}
		}

		[Fact]
		public void WatchesAreAddedRefreshedAndRemoved()
		{
			using (var addIn = new AddIn())
			{
				addIn.Go();
				addIn.Button("VSE Watches").Execute();
				TreeListView tree = addIn.Tree<VSEWatches>();
				Menu.MenuItemCollection menu = tree.ContextMenu.MenuItems;
				var shown = Dialogs.Answer(() => menu[1].PerformClick(),
					f => Dialogs.Click(f, "bOk"),
					f => { f.Controls.Find("ExpressionTBE", true)[0].Text = "n"; Dialogs.Click(f, "bOk"); });
				Assert.Equal(": Please enter a valid identifier", shown[1]);
				Assert.Equal(new[] { "n" }, Texts(tree.Nodes));
				Dialogs.Answer(() => menu[1].PerformClick(), f => Dialogs.Click(f, "cCancel"));
				Assert.Equal(new[] { "n" }, Texts(tree.Nodes));
				Assert.Equal("1", tree.Nodes[0].SubItems[0]);

				addIn.Debugger.StepOver(false);
				Key(tree, Keys.F2);
				Assert.Equal("2", tree.Nodes[0].SubItems[0]);
				TreeListViewTests.Click(tree, 100, 0);
				menu[2].PerformClick();
				Assert.Empty(tree.Nodes);
			}
		}

		public const string VectorScript = "import System;\nimport EnvDTE;\nimport SynapticEffect.Forms;\n" +
			"namespace vsedebug {\npublic class parser {\n" +
			"public static bool IsSupportedTypeFunc(string type) { return type.StartsWith(\"std::vector\"); }\n" +
			"public static TreeListNode EvaluateType(string expression, string type, string name, TreeListNode parent, TreeListNode node, VSEDebugEvaluator.EvaluateAction action, Debugger debugger) {\n" +
			"node = VSEDebugEvaluator.SetupBasic(expression, type, name, TreeListNode.TreeListNodeType.Normal, parent, node, action);\n" +
			"if (node == null) return null;\n" +
			"int count = node.DataMembers.Count;\n" +
			"for (int i = 0; i < count; i++)\n" +
			"VSEDebugEvaluator.Divide(expression + \"[\" + i + \"]\", node.DataMembers.Item(i + 1).Type, \"[\" + i + \"]\", node, null, VSEDebugEvaluator.EvaluateAction.evaluate, i, i == count - 1);\n" +
			"VSEDebugEvaluator.CleanDivide(node, count);\nreturn node;\n}\n}\n}\n";

		[Fact]
		public void AScriptShowsTheTypeItClaimsInDivisionsAndAFailingScriptIsReported()
		{
			string session = "source | t.cpp\nstop | f | C++ | 4\n  v | std::vector<int> | [12]\n" +
				string.Concat(Enumerable.Range(0, 12).Select(i => "    [" + i + "] | int | " + i * 2 + "\n"));
			using (var addIn = new AddIn(session, VectorScript, "not a script"))
			{
				Assert.Contains(addIn.Shown, s => s.Contains("Error occured in file") && s.EndsWith("1.vsedebug"));
				addIn.Go();
				addIn.Button("VSE Locals").Execute();
				TreeListView tree = addIn.Tree<VSELocals>();
				TreeListNode v = tree.Nodes[0];
				Assert.Equal(new[] { "Elements 0 - 9", "Elements 10 - 19" }, Texts(v.Nodes));
				TreeListViewTests.Click(tree, 8, 0);
				TreeListViewTests.Click(tree, 24, 1);
				Assert.Equal(Enumerable.Range(0, 10).Select(i => "[" + i + "]"), Texts(v.Nodes[0].Nodes));
				Assert.Equal(new[] { "18", "int" }, v.Nodes[0].Nodes[9].SubItems);
				Assert.Equal(2, v.Nodes[1].Nodes.Count);
			}
		}

		[Fact]
		public void UpdatesFollowTheDelayModeCollectInfoAndDesignMode()
		{
			using (var addIn = new AddIn())
			{
				addIn.Go();
				addIn.Button("VSE Locals").Execute();
				TreeListView tree = addIn.Tree<VSELocals>();
				addIn.Debugger.StepOver(false);
				Assert.Equal("1", tree.Nodes[0].SubItems[0]);
				addIn.Debugger.Stop(false);
				Assert.Empty(tree.Nodes);

				VSEUtil.delaymode = VSEUtil.DelayMode.none;
				VSEAutos.ControlWindow.Visible = true;
				addIn.Go();
				Assert.Equal("1", tree.Nodes[0].SubItems[0]);
				Assert.Equal(3, addIn.Tree<VSEAutos>().Nodes.Count);

				VSEWatches.ControlWindow.Visible = VSEThis.ControlWindow.Visible = true;
				Dialogs.Answer(() => addIn.Tree<VSEWatches>().ContextMenu.MenuItems[1].PerformClick(),
					f => { f.Controls.Find("ExpressionTBE", true)[0].Text = "n"; Dialogs.Click(f, "bOk"); });
				System.Func<string> shown = () => string.Join(" ", new[] { tree, addIn.Tree<VSEAutos>(), addIn.Tree<VSEWatches>() }
					.Select(t => t.Nodes[0].SubItems[0])) + " " + addIn.Tree<VSEThis>().Nodes.Count;
				VSEUtil.delaymode = VSEUtil.DelayMode.delay;
				VSEUtil.UpdateDelay = 500;
				addIn.Debugger.StepOver(false);
				var waited = System.Diagnostics.Stopwatch.StartNew();
				Dialogs.Pump(() => waited.ElapsedMilliseconds > 250);
				Assert.Equal("1 1 1 0", shown());
				System.Threading.Thread.Sleep(500);
				Assert.Equal("1 1 1 0", shown());
				Dialogs.Pump(() => shown() == "2 2 2 1");
				Assert.Equal("2 2 2 1", shown());

				MenuItem collect = tree.ContextMenu.MenuItems[0];
				collect.PerformClick();
				addIn.Debugger.StepOver(false);
				Dialogs.Pump(() => false);
				Assert.Equal("n", tree.Nodes[0].Text);
				collect.PerformClick();
				Assert.Equal(new[] { "k" }, Texts(tree.Nodes));

				TreeListNode k = tree.Nodes[0];
				VSEUtil.ElementsPerDivision = 5;
				Key(tree, Keys.F2);
				Assert.NotSame(k, tree.Nodes[0]);
			}
		}

		[Fact]
		public void KeysInAWindowRefreshAndDriveTheDebugger()
		{
			using (var addIn = new AddIn())
			{
				addIn.Go();
				TreeListView tree = addIn.Tree<VSEAutos>();
				VSEAutos.ControlWindow.Visible = true;
				Key(tree, Keys.F2);
				Assert.Equal(3, tree.Nodes.Count);
				Key(tree, Keys.F10);
				Assert.Equal(5, addIn.Debugger.Current.Line);
				Key(tree, Keys.F11);
				Assert.Equal(7, addIn.Debugger.Current.Line);
				Key(tree, Keys.F11 | Keys.Shift);
				Assert.Null(addIn.Debugger.Current);
				Key(tree, Keys.F5);
				Assert.Equal(4, addIn.Debugger.Current.Line);
				Key(tree, Keys.F5 | Keys.Shift);
				Assert.Equal(EnvDTE.dbgDebugMode.dbgDesignMode, addIn.Debugger.CurrentMode);
			}
		}

		[Fact]
		public void AWindowsButtonShowsAndHidesIt()
		{
			using (var addIn = new AddIn())
			{
				addIn.Go();
				CommandBarButton button = addIn.Button("VSE This");
				button.Execute();
				Assert.True(VSEThis.ControlWindow.Visible);
				Assert.Equal(MsoButtonState.msoButtonDown, button.State);
				Assert.Single(addIn.Tree<VSEThis>().Nodes);
				button.Execute();
				Assert.False(VSEThis.ControlWindow.Visible);
				Assert.Equal(MsoButtonState.msoButtonUp, button.State);
			}
		}

		[Fact]
		public void SettingsOkAppliesAndSavesAndCancelChangesNothing()
		{
			using (var addIn = new AddIn())
			{
				string file = Path.Combine(addIn.Folder, "Settings.txt");
				string before = File.ReadAllText(file);
				Dialogs.Answer(() => addIn.Button("VSE Settings").Execute(), f => Dialogs.Click(f, "SettingsCancel"));
				Assert.Equal(before, File.ReadAllText(file));
				Assert.Equal(10, VSEUtil.ElementsPerDivision);

				Dialogs.Answer(() => addIn.Button("VSE Settings").Execute(), f =>
				{
					((RadioButton)f.Controls.Find("NoDelay", true)[0]).Checked = true;
					((NumericUpDown)f.Controls.Find("ItemsPerDivisionNode", true)[0]).Value = 20;
					Dialogs.Click(f, "SettingsOK");
				});
				Assert.Equal(VSEUtil.DelayMode.none, VSEUtil.delaymode);
				Assert.Equal(20, VSEUtil.ElementsPerDivision);
				Assert.Equal(new[] { "ItemsPerDivision=20", "DelayMode=0" }, File.ReadAllLines(file).Take(2));

				addIn.Go();
				var shown = Dialogs.Answer(() => addIn.Button("VSE Settings").Execute(),
					f => Dialogs.Click(f, "FontButton"),
					f => ((IButtonControl)f.AcceptButton).PerformClick(),
					f => Dialogs.Click(f, "SettingsCancel"));
				Assert.Contains(": Any font changes made will not manifest until the debugger is restarted.", shown);
			}
		}

		[Fact]
		public void TheAddInsCommandIsSupportedAndClaimed()
		{
			using (var addIn = new AddIn())
			{
				var tools = (ToolStripMenuItem)addIn.Main.Controls.OfType<MenuStrip>().Single().Items[0];
				tools.DropDownItems[0].PerformClick();
				Assert.Equal("vsedebug.Connect.vsedebug: handled", addIn.Main.Controls.OfType<StatusStrip>().Single().Items[0].Text);
			}
		}
	}
}
