/*
 * User control that shows the current stack frame's local variables as a name, value and type
 * tree, with the nodes filled by VSEDebugEvaluator. Debugger events drive it. The first run mode
 * after design mode arms a shared timer. Break mode refreshes at once, arms the timer or waits for
 * F2, depending on VSEUtil.delaymode. Design mode clears the tree. Timer ticks arrive off the UI
 * thread and are marshalled to the control's thread. A context menu item switches data collection
 * on and off.
 */
using System;
using System.Windows.Forms;

using Microsoft.Office.Core;

using SynapticEffect.Forms;

namespace vsedebug
{
	public class VSELocals : System.Windows.Forms.UserControl
	{
		/// <summary>
		/// These fields are static, so every instance shares them, and each constructor replaces
		/// UpdateTimer and TimerDelegate.
		/// </summary>
		public static CommandBarButton ControlWindowButton=null;
		public static EnvDTE.Window ControlWindow=null;
		public static System.Threading.Timer UpdateTimer;
		public static System.Threading.TimerCallback TimerDelegate;
		/// <summary>
		/// This is compared with VSEUtil.ElementsPerDivision so that changing that setting forces a
		/// full rebuild.
		/// </summary>
		private int CurrentElementsPerDivision=0;
		private SynapticEffect.Forms.TreeListView VSETree;
		private System.ComponentModel.Container components = null;
		private EnvDTE.DebuggerEvents DebuggerEvents=null;

		String StackFrameName;
		private System.Windows.Forms.ContextMenu LocalsMenu;
		private System.Windows.Forms.MenuItem CollectDataMenuItem;
		private bool DebuggerIsStarting=false;

		public VSELocals()
		{
			InitializeComponent();
			DebuggerEvents = VSEUtil.ApplicationObject.Events.DebuggerEvents;
			DebuggerEvents.OnEnterRunMode += new EnvDTE._dispDebuggerEvents_OnEnterRunModeEventHandler(OnEnterRunMode);
			DebuggerEvents.OnEnterBreakMode += new EnvDTE._dispDebuggerEvents_OnEnterBreakModeEventHandler(OnEnterBreakMode);
			DebuggerEvents.OnEnterDesignMode += new EnvDTE._dispDebuggerEvents_OnEnterDesignModeEventHandler(OnEnterDesignMode);
			TimerDelegate = new System.Threading.TimerCallback(OnTimerElapsed);
			// Infinite due time and period keep the callback from running until a Start method
			// changes them.
			UpdateTimer = new System.Threading.Timer(TimerDelegate, null, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
			// The add-in starts in design mode, so the first Go is a debugger start.
			DebuggerIsStarting = true;
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			SynapticEffect.Forms.ToggleColumnHeader toggleColumnHeader1 = new SynapticEffect.Forms.ToggleColumnHeader();
			SynapticEffect.Forms.ToggleColumnHeader toggleColumnHeader2 = new SynapticEffect.Forms.ToggleColumnHeader();
			SynapticEffect.Forms.ToggleColumnHeader toggleColumnHeader3 = new SynapticEffect.Forms.ToggleColumnHeader();
			this.VSETree = new SynapticEffect.Forms.TreeListView();
			this.LocalsMenu = new System.Windows.Forms.ContextMenu();
			this.CollectDataMenuItem = new System.Windows.Forms.MenuItem();
			this.SuspendLayout();
			// 
			// VSETree
			// 
			this.VSETree.AllowDrop = true;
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
			this.VSETree.ContextMenu = this.LocalsMenu;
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
			// LocalsMenu
			// 
			this.LocalsMenu.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					   this.CollectDataMenuItem});
			// 
			// CollectDataMenuItem
			// 
			this.CollectDataMenuItem.Checked = true;
			this.CollectDataMenuItem.Index = 0;
			this.CollectDataMenuItem.Text = "Collect Info";
			this.CollectDataMenuItem.Click += new System.EventHandler(this.CollectDataMenuItem_Click);
			// 
			// VSELocals
			// 
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.VSETree});
			this.Name = "VSELocals";
			this.Size = new System.Drawing.Size(150, 75);
			this.ResumeLayout(false);

		}
		#endregion

		public void UpdateVariables()
		{
			// Stopping first makes the periodic timer act once: a tick that reaches here ends
			// further ticks until an event re-arms the timer.
			StopTimer();
			if(!ControlWindow.Visible||!CollectDataMenuItem.Checked)
				return;

			EnvDTE.Expressions TempExp=GetLocals();
			string TempStackFrameName=null;
			
			try
			{
				TempStackFrameName=VSEUtil.VSDebugger.CurrentStackFrame.FunctionName;
			}
			catch{}

			// The tree is rebuilt on a new frame, after a clear (which nulls StackFrameName) or
			// after ElementsPerDivision changes. Otherwise the existing nodes are re-evaluated in
			// place.
			if(StackFrameName==null||StackFrameName!=TempStackFrameName||CurrentElementsPerDivision!=VSEUtil.ElementsPerDivision)
			{
				VSETree.Nodes.Clear();

				for(int i=1;i<=TempExp.Count;i++)
				{
					if(TempExp.Item(i).Name!="this")
					{
						TreeListNode basenode=new TreeListNode(true);
						VSEDebugEvaluator.Evaluate(TempExp.Item(i).Name,TempExp.Item(i).Type,TempExp.Item(i).Name,null,basenode,VSEDebugEvaluator.EvaluateAction.evaluate);
						VSETree.Nodes.Add(basenode);
					}
				}
			}
			else
			{
				// nodeindex counts only locals not named this, so the Nth node matches the Nth
				// shown local. The frame must therefore list the same locals in the same order as
				// when the tree was built.
				int nodeindex=0;
				for(int i=1;i<=TempExp.Count;i++)
				{
					if(TempExp.Item(i).Name!="this")
					{
						TreeListNode basenode=VSETree.Nodes[nodeindex];
						nodeindex++;
						VSEDebugEvaluator.Evaluate(TempExp.Item(i).Name,TempExp.Item(i).Type,TempExp.Item(i).Name,null,basenode,VSEDebugEvaluator.EvaluateAction.evaluate);
					}
				}
			}

			try
			{
				StackFrameName=VSEUtil.VSDebugger.CurrentStackFrame.FunctionName;
			}
			catch{}

			CurrentElementsPerDivision=VSEUtil.ElementsPerDivision;

			VSETree.Refresh();
		}


		/// <summary>
		/// Runs on a System.Threading.Timer thread-pool thread, and refreshes only in break mode, on
		/// the control's own thread.
		/// </summary>
		public void OnTimerElapsed(object sender)
		{
			if(VSEUtil.VSDebugger.CurrentMode==EnvDTE.dbgDebugMode.dbgBreakMode)
			{
				// BeginInvoke queues the update on the control's thread without waiting, because
				// this callback runs on a thread-pool thread.
				if(InvokeRequired)
					BeginInvoke(new MethodInvoker(UpdateVariables));
				else
					UpdateVariables();
			}
		}


		public void OnEnterBreakMode(EnvDTE.dbgEventReason reason, ref EnvDTE.dbgExecutionAction executionAction)
		{
			// In delay mode each break restarts the countdown, so rapid stepping refreshes only
			// UpdateDelay ms after it pauses. Manual mode just stops the timer, leaving refresh to
			// F2 or the toolbar button.
			if(VSEUtil.delaymode==VSEUtil.DelayMode.delay)
				StartTimer(VSEUtil.UpdateDelay);
			else if(VSEUtil.delaymode==VSEUtil.DelayMode.none)
			{
				StopTimer();
				UpdateVariables();
			}
			else
				StopTimer();
		}

		public void OnEnterDesignMode(EnvDTE.dbgEventReason Reason)
		{
			// Nulling StackFrameName makes the next update rebuild the tree, and the flag makes
			// the next run mode count as a fresh start.
			VSETree.Nodes.Clear();
			StackFrameName=null;
			StopTimer();
			DebuggerIsStarting=true;
		}

		public void OnEnterRunMode(EnvDTE.dbgEventReason Reason)
		{
			// The first tick comes after 2000 ms and the next ones every UpdateDelay ms, but ticks
			// outside break mode do nothing. The font from the settings takes effect only here.
			if(DebuggerIsStarting)
			{
				StartTimerInitialDelay(VSEUtil.UpdateDelay,2000);
				ControlWindowButton.Visible=true;
				DebuggerIsStarting=false;
				VSETree.Font=VSEUtil.DisplayFont;
			}
		}

		private EnvDTE.Expressions GetLocals()
		{
			return VSEUtil.VSDebugger.CurrentStackFrame.Locals;
		}

		private void VSETree_Expand(object sender, SynapticEffect.Forms.CollapseExpandEventArgs e)
		{
			if(!CollectDataMenuItem.Checked)
				return;

			TreeListNode parentnode=e.NodeChanged.ParentNode();
			if(e.NodeChanged.IsTopLevel)
				parentnode=null;
			VSEDebugEvaluator.Evaluate(e.NodeChanged.ExpressionText,e.NodeChanged.ExpressionType,e.NodeChanged.Text,parentnode,e.NodeChanged,VSEDebugEvaluator.EvaluateAction.expand);
	
		}

		private void VSETree_Scroll(object sender, System.EventArgs e)
		{

		}


		private void CollectDataMenuItem_Click(object sender, System.EventArgs e)
		{
			// Turning collection back on discards the tree and rebuilds it at once; turning it off
			// leaves the last values shown.
			CollectDataMenuItem.Checked=!CollectDataMenuItem.Checked;
			if(CollectDataMenuItem.Checked)
			{
				VSETree.Nodes.Clear();
				StackFrameName=null;
				UpdateVariables();
			}
		}
		#region Keyboard Command Handling

		private void VSETree_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			switch(e.KeyCode)
			{
				// F2 is the manual update key named in the settings dialog. The other keys forward
				// the usual debugger commands while the tree has focus.
				case Keys.F2:UpdateVariables();e.Handled=true;break;
				case Keys.F5:if(!e.Shift)
							 {
								VSEUtil.VSDebugger.Go(false);
							 }
							 else
							{
									VSEUtil.VSDebugger.Stop(false);
							}
							 break;

				case Keys.F10:VSEUtil.VSDebugger.StepOver(false);break;

				case Keys.F11:if(!e.Shift)
							  {
								  VSEUtil.VSDebugger.StepInto(false);
							  }
							  else
							  {
								  VSEUtil.VSDebugger.StepOut(false);
							  }
							  break;
			}
			e.Handled=true;
		}
		#endregion Keyboard Command Handling

		#region Docking handling

		public void CommandBarButtonClick(CommandBarButton button, ref bool handled)
		{
			// Updates are skipped while the window is hidden, so showing it triggers a refresh.
			ControlWindow.Visible = !(ControlWindow.Visible);
			if(ControlWindow.Visible)
			{
				UpdateVariables();
				ControlWindowButton.State=MsoButtonState.msoButtonDown;
			}
			else
				ControlWindowButton.State=MsoButtonState.msoButtonUp;
		}

		#endregion

		#region Timer handling

		public static void StopTimer()
		{
			// No due time and no period.
			UpdateTimer.Change(System.Threading.Timeout.Infinite,System.Threading.Timeout.Infinite);
		}

		public static void StartTimer(int interval)
		{
			// The first tick comes after one interval.
			UpdateTimer.Change(interval,interval);
		}

		public static void StartTimerInitialDelay(int interval,int initialdelay)
		{
			UpdateTimer.Change(initialdelay,interval);
		}

		public static void SetIntervalNoRestart(int interval)
		{
			// An Infinite due time keeps the timer from firing, so this records the period without
			// starting it.
			UpdateTimer.Change(System.Threading.Timeout.Infinite,interval);
		}

		#endregion

	}
}
