/*
 * Shows user-chosen watch expressions as a three-column tree (name, value, type) in a Visual
 * Studio tool window and refreshes them from the debugger. Debugger events drive the refresh. The
 * first run-mode event of a session arms the static timer. Break mode either arms the timer,
 * refreshes at once or stops it, depending on VSEUtil.delaymode. Design mode clears the tree.
 * Timer ticks are marshalled to the control's thread and end in UpdateVariables. UpdateVariables
 * matches the top-level nodes against WatchItems, using each node's Tag as a keep flag.
 */
#region Using directives

using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.Resources;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Office = Microsoft.Office.Core;
using EnvDTE;
using SynapticEffect.Forms;
#endregion


namespace vsedebug
{
	[Guid("48145e80-4e7f-4d87-977c-06fa65bcec59")]
	public class VSEWatches : System.Windows.Forms.UserControl
	{
		#region Declarations
		private SynapticEffect.Forms.TreeListView			VSETree;
		public static Office.CommandBarButton	ControlWindowButton;
		public static Window						ControlWindow;
		public static System.Threading.Timer		UpdateTimer;
		public static TimerCallback				TimerDelegate;

		/// <summary>
		/// The VSEUtil.ElementsPerDivision value the tree was last built with; it starts at 0, and
		/// any mismatch on a refresh discards the whole tree.
		/// </summary>
		private int								CurrentElementsPerDivision;
		DebuggerEvents							DebuggerEvents;
		/// <summary>
		/// Watch expression strings in the order added; StringCollection accepts duplicates, and
		/// duplicates end up sharing one node.
		/// </summary>
		StringCollection						WatchItems;
	


		private System.Windows.Forms.ContextMenu WatchesMenu;
		private System.Windows.Forms.MenuItem CollectDataMenuItem;
		private System.Windows.Forms.MenuItem AddWatch;
		private System.Windows.Forms.MenuItem RemoveWatch;

		/// <summary>
		/// True from design mode until the next run-mode event, so the timer, button and font setup
		/// in OnEnterRunMode happens once per session.
		/// </summary>
		bool DebuggerIsStarting;
		#endregion


		
		System.ComponentModel.Container components;

		public VSEWatches()
		{
			InitializeComponent();
			DebuggerEvents = VSEUtil.ApplicationObject.Events.DebuggerEvents;
			DebuggerEvents.OnEnterRunMode += new EnvDTE._dispDebuggerEvents_OnEnterRunModeEventHandler(OnEnterRunMode);
			DebuggerEvents.OnEnterBreakMode += new EnvDTE._dispDebuggerEvents_OnEnterBreakModeEventHandler(OnEnterBreakMode);
			DebuggerEvents.OnEnterDesignMode += new EnvDTE._dispDebuggerEvents_OnEnterDesignModeEventHandler(OnEnterDesignMode);
			TimerDelegate = new System.Threading.TimerCallback(OnTimerElapsed);
			// Both due time and period are infinite, so the timer stays stopped until one of the
			// StartTimer helpers changes it.
			UpdateTimer = new System.Threading.Timer(TimerDelegate, null, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
			// The add-in starts in design mode, so the first Go is a debugger start.
			DebuggerIsStarting = true;
			WatchItems = new StringCollection();
		}

		protected override void Dispose( bool disposing )
		{
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		private void InitializeComponent() 
		{
			SynapticEffect.Forms.ToggleColumnHeader toggleColumnHeader1 = new SynapticEffect.Forms.ToggleColumnHeader();
			SynapticEffect.Forms.ToggleColumnHeader toggleColumnHeader2 = new SynapticEffect.Forms.ToggleColumnHeader();
			SynapticEffect.Forms.ToggleColumnHeader toggleColumnHeader3 = new SynapticEffect.Forms.ToggleColumnHeader();
			this.VSETree = new SynapticEffect.Forms.TreeListView();
			this.WatchesMenu = new System.Windows.Forms.ContextMenu();
			this.CollectDataMenuItem = new System.Windows.Forms.MenuItem();
			this.AddWatch = new System.Windows.Forms.MenuItem();
			this.RemoveWatch = new System.Windows.Forms.MenuItem();
			this.SuspendLayout();
			// 
			// VSETree
			// 
			this.VSETree.BackColor = System.Drawing.SystemColors.Window;
			toggleColumnHeader1.Hovered = false;
			toggleColumnHeader1.Image = null;
			toggleColumnHeader1.Index = 0;
			toggleColumnHeader1.Pressed = false;
			toggleColumnHeader1.ScaleStyle = SynapticEffect.Forms.ColumnScaleStyle.Slide;
			toggleColumnHeader1.Selected = false;
			toggleColumnHeader1.Text = "Name";
			toggleColumnHeader1.TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
			toggleColumnHeader1.Visible = true;
			toggleColumnHeader1.Width = 200;
			toggleColumnHeader2.Hovered = false;
			toggleColumnHeader2.Image = null;
			toggleColumnHeader2.Index = 0;
			toggleColumnHeader2.Pressed = false;
			toggleColumnHeader2.ScaleStyle = SynapticEffect.Forms.ColumnScaleStyle.Slide;
			toggleColumnHeader2.Selected = false;
			toggleColumnHeader2.Text = "Value";
			toggleColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
			toggleColumnHeader2.Visible = true;
			toggleColumnHeader2.Width = 150;
			toggleColumnHeader3.Hovered = false;
			toggleColumnHeader3.Image = null;
			toggleColumnHeader3.Index = 0;
			toggleColumnHeader3.Pressed = false;
			toggleColumnHeader3.ScaleStyle = SynapticEffect.Forms.ColumnScaleStyle.Slide;
			toggleColumnHeader3.Selected = false;
			toggleColumnHeader3.Text = "Type";
			toggleColumnHeader3.TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
			toggleColumnHeader3.Visible = true;
			toggleColumnHeader3.Width = 150;
			this.VSETree.Columns.AddRange(new SynapticEffect.Forms.ToggleColumnHeader[] {
																							toggleColumnHeader1,
																							toggleColumnHeader2,
																							toggleColumnHeader3});
			this.VSETree.ColumnSortColor = System.Drawing.Color.Gainsboro;
			this.VSETree.ColumnTrackColor = System.Drawing.Color.WhiteSmoke;
			this.VSETree.ContextMenu = this.WatchesMenu;
			this.VSETree.Dock = System.Windows.Forms.DockStyle.Fill;
			this.VSETree.GridLineColor = System.Drawing.Color.WhiteSmoke;
			this.VSETree.GridLines = true;
			this.VSETree.HeaderMenu = null;
			this.VSETree.ItemHeight = 20;
			this.VSETree.ItemMenu = null;
			this.VSETree.LabelEdit = false;
			this.VSETree.Name = "VSETree";
			this.VSETree.RowSelectColor = System.Drawing.SystemColors.Highlight;
			this.VSETree.RowTrackColor = System.Drawing.Color.WhiteSmoke;
			this.VSETree.ShowLines = true;
			this.VSETree.Size = new System.Drawing.Size(150, 75);
			this.VSETree.SmallImageList = null;
			this.VSETree.StateImageList = null;
			this.VSETree.TabIndex = 0;
			this.VSETree.Text = "treeListView1";
			this.VSETree.KeyDown += new System.Windows.Forms.KeyEventHandler(this.VSETree_KeyDown);
			this.VSETree.Expand += new SynapticEffect.Forms.ExpandEventHandler(this.VSETree_Expand);
			this.VSETree.Scroll += new SynapticEffect.Forms.ScrollEventHandler(this.VSETree_Scroll);
			// 
			// WatchesMenu
			// 
			this.WatchesMenu.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						this.CollectDataMenuItem,
																						this.AddWatch,
																						this.RemoveWatch});
			this.WatchesMenu.Popup += new System.EventHandler(this.WatchMenu_Popup);
			// 
			// CollectDataMenuItem
			// 
			this.CollectDataMenuItem.Checked = true;
			this.CollectDataMenuItem.Index = 0;
			this.CollectDataMenuItem.Text = "Collect Info";
			this.CollectDataMenuItem.Click += new System.EventHandler(this.CollectDataMenuItem_Click);
			// 
			// AddWatch
			// 
			this.AddWatch.Index = 1;
			this.AddWatch.Text = "Add Watch...";
			this.AddWatch.Click += new System.EventHandler(this.AddWatch_Click);
			// 
			// RemoveWatch
			// 
			this.RemoveWatch.Index = 2;
			this.RemoveWatch.Text = "Remove Watch";
			this.RemoveWatch.Click += new System.EventHandler(this.RemoveWatch_Click);
			// 
			// VSEWatches
			// 
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.VSETree});
			this.Name = "VSEWatches";
			this.Size = new System.Drawing.Size(150, 75);
			this.ResumeLayout(false);

		}

		#endregion



		#region Update Watches
		public void UpdateVariables()
		{
			// Stopping first means each armed timer yields a single refresh; the early return
			// still leaves the timer stopped when the window is hidden or collection is off.
			StopTimer();
			if(!ControlWindow.Visible || !CollectDataMenuItem.Checked)
				return;

			if(CurrentElementsPerDivision != VSEUtil.ElementsPerDivision) // User changed pointers setting so clear tree
				VSETree.Nodes.Clear();

			TreeListNode		Node=null;
			bool				Found=false;

			// Every top-level node is marked stale; only nodes whose watch evaluates are set back
			// to true, and the rest are removed after the loop.
			foreach (TreeListNode TopLevel in VSETree.Nodes)
				TopLevel.Tag = false;
			
			foreach(string WatchItem in WatchItems)
			{
				Found=false;
				foreach (TreeListNode TopLevel in VSETree.Nodes)
				{
					// The first node with matching ExpressionText wins, so a repeated watch string
					// reuses the same node.
					if (TopLevel.ExpressionText == WatchItem)
					{
						Node = TopLevel;
						Found=true;
						break;
					}
				}
				if (!Found)
				{
					// A new node starts stale, so if its expression throws it is removed in this
					// same pass.
					Node = new TreeListNode(true);
					Node.Tag = false;
					VSETree.Nodes.Add(Node);

				}
			
				Expression exp;

				try
				{
					exp = VSEUtil.VSDebugger.GetExpression(WatchItem, false, -1);
				}
				catch
				{ 
					// A watch whose expression throws keeps its stale mark, so its node, old or
					// created this pass, is removed below.
					continue;
				}
				Node.Tag=true;

				VSEDebugEvaluator.Evaluate(exp.Name, exp.Type, WatchItem, null, Node, VSEDebugEvaluator.EvaluateAction.evaluate);
			}
			// After a removal, i is set to -1 and the loop's i++ restarts the scan at 0. For
			// example, with tags [true,false,false], index 1 is removed, the scan restarts, index
			// 1 is removed again, and [true] remains.
			for (int i=0; i<VSETree.Nodes.Count;i++)
				if (!(bool)VSETree.Nodes[i].Tag)
				{
					VSETree.Nodes.RemoveAt(i);
					i=-1;
				}

			CurrentElementsPerDivision = VSEUtil.ElementsPerDivision;
			VSETree.Refresh();
		}
		#endregion

		#region Event Handlers
		/// <summary>
		/// Runs on a thread-pool thread of the System.Threading.Timer, not the UI thread; it
		/// refreshes only while the debugger is in break mode, on the control's own thread.
		/// </summary>
		public void OnTimerElapsed(object sender)
		{
			// Ticks that arrive in run or design mode do nothing.
			if (VSEUtil.VSDebugger.CurrentMode == dbgDebugMode.dbgBreakMode)
			{
				// BeginInvoke queues the refresh and returns, so the timer thread never waits on
				// the UI.
				if (InvokeRequired)
					BeginInvoke(new MethodInvoker(UpdateVariables));
				else
					UpdateVariables();
			}
		}

		public void OnEnterBreakMode(dbgEventReason reason, ref dbgExecutionAction executionAction)
		{
			// In delay mode the timer fires after UpdateDelay milliseconds and then repeats every
			// UpdateDelay milliseconds until a refresh stops it.
			if (VSEUtil.delaymode == VSEUtil.DelayMode.delay)
				StartTimer(VSEUtil.UpdateDelay);

			else if (VSEUtil.delaymode == VSEUtil.DelayMode.none)
			{
				// With no delay, any pending timer is cancelled and the values are read right
				// away.
				StopTimer();
				UpdateVariables();
			}
			else
				StopTimer();
		}

		public void OnEnterDesignMode(dbgEventReason Reason)
		{
			VSETree.Nodes.Clear();
			StopTimer();
			DebuggerIsStarting=true;
		}
		

		public void OnEnterRunMode(dbgEventReason Reason)
		{
			if (DebuggerIsStarting)
			{
				// The first tick comes after 2000 ms, then every UpdateDelay ms; ticks during run
				// mode are ignored by OnTimerElapsed.
				StartTimerInitialDelay(VSEUtil.UpdateDelay, 2000);
				ControlWindowButton.Visible = true;
				DebuggerIsStarting = false;
				VSETree.Font = VSEUtil.DisplayFont;
			}
		}
		#endregion

		#region Control Events
		private void VSETree_Expand(object sender, SynapticEffect.Forms.CollapseExpandEventArgs e)
		{
			if(!CollectDataMenuItem.Checked)
				return;

			TreeListNode ParentNode = e.NodeChanged.ParentNode();

			// Top-level nodes pass a null parent, as UpdateVariables does when it first evaluates
			// them.
			if (e.NodeChanged.IsTopLevel)
				ParentNode = null;

			VSEDebugEvaluator.Evaluate(
				e.NodeChanged.ExpressionText, 
				e.NodeChanged.ExpressionType, 
				e.NodeChanged.Text,
				ParentNode, 
				e.NodeChanged, 
				VSEDebugEvaluator.EvaluateAction.expand);
		}

		private void VSETree_Scroll(object sender, System.EventArgs e)
		{
		}

		private void CollectDataMenuItem_Click(object sender, System.EventArgs e)
		{
			// Turning collection off leaves the tree as it is; turning it on rebuilds it from
			// scratch.
			CollectDataMenuItem.Checked = !CollectDataMenuItem.Checked;
			if (CollectDataMenuItem.Checked)
			{
				VSETree.Nodes.Clear();
				UpdateVariables();
			}
		}

		private void WatchMenu_Popup(object sender, System.EventArgs e)
		{
			// RemoveWatch_Click reads SelectedNodes[0], so the item is enabled only when something
			// is selected.
			if(VSETree.SelectedNodes.Count == 0)
				RemoveWatch.Enabled = false;
			else
				RemoveWatch.Enabled = true;

			this.AddWatch.Enabled = true;
		}

		private void AddWatch_Click(object sender, System.EventArgs e)
		{

			if (VSEUtil.VSDebugger.CurrentMode == dbgDebugMode.dbgDesignMode)
			{
				AddWatch.Enabled = RemoveWatch.Enabled=false;
				return;
			}

			AddWatch AddWatchDlg = new AddWatch();

			AddWatchDlg.ShowDialog(this);
			// An empty expression adds nothing, but the tree is still rebuilt.
			if(AddWatchDlg.ExpressionText != "")
				WatchItems.Add(AddWatchDlg.ExpressionText);
			
			VSETree.Nodes.Clear();
			UpdateVariables();
		}

		private void RemoveWatch_Click(object sender, System.EventArgs e)
		{
			if (VSEUtil.VSDebugger.CurrentMode == dbgDebugMode.dbgDesignMode)
			{
				AddWatch.Enabled = RemoveWatch.Enabled=false;
				return;
			}

			TreeListNode Node = VSETree.SelectedNodes[0];
			// The watch string is looked up by the node's Text, and StringCollection.Remove drops
			// only its first occurrence.
			WatchItems.Remove(Node.Text);
			VSETree.Nodes.Remove(Node);
			UpdateVariables();
		}

private void VSETree_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
{
	// F2 refreshes, F5 and Shift+F5 continue or stop the debugger, F10 steps over, and F11 and
	// Shift+F11 step into or out.
	switch(e.KeyCode)
	{
		case Keys.F2:
			UpdateVariables();
			e.Handled=true;
			break;

		case Keys.F5:
			if (!e.Shift)
				VSEUtil.VSDebugger.Go(false);
			else
				VSEUtil.VSDebugger.Stop(false);

			break;
		case Keys.F10:
			VSEUtil.VSDebugger.StepOver(false);
			break;

		case Keys.F11:
			if (!e.Shift)
				VSEUtil.VSDebugger.StepInto(false);
			else
				VSEUtil.VSDebugger.StepOut(false);
			break;
		}
		// Every key is marked handled here, including keys not listed above.
		e.Handled=true;
}
		#endregion
		
		#region Toolbar button

		public void CommandBarButtonClick(Microsoft.Office.Core.CommandBarButton button, ref bool handled)
		{
			// Refreshes are skipped while the window is hidden, so showing it refreshes at once.
			ControlWindow.Visible = !ControlWindow.Visible;
			if (ControlWindow.Visible)
			{
				UpdateVariables();
				ControlWindowButton.State = Office.MsoButtonState.msoButtonDown;
			}
			else 
				ControlWindowButton.State = Office.MsoButtonState.msoButtonUp;
		}
		#endregion

		#region Timer code
		/// <summary>
		/// These helpers map onto Timer.Change(dueTime, period); Timeout.Infinite as due time keeps
		/// the timer from firing.
		/// </summary>
		public static void StopTimer()
		{
			UpdateTimer.Change(Timeout.Infinite, Timeout.Infinite);
		}

		public static void StartTimer(int interval)
		{
			UpdateTimer.Change(interval, interval);
		}

		public static void StartTimerInitialDelay(int interval, int initialdelay)
		{
			UpdateTimer.Change(initialdelay, interval);
		}
		public static void SetIntervalNoRestart(int interval)
		{
			// An infinite due time keeps the timer stopped while storing the new period for a later
			// restart.
			UpdateTimer.Change(Timeout.Infinite, interval);
		}
		#endregion
	}

}
