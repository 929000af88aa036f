/*
 * Hosts a tool window that shows the debugged program's "this" object as a Name/Value/Type tree
 * and keeps it in step with the Visual Studio debugger. The constructor subscribes to the
 * debugger's run, break and design events, and one shared static thread-pool timer drives delayed
 * refreshes. UpdateVariables rebuilds the tree when the current frame's function or
 * VSEUtil.ElementsPerDivision has changed, and otherwise re-evaluates into the existing root node.
 * VSEUtil.ApplicationObject must be set before construction, and the static ControlWindow and
 * ControlWindowButton must be set before debugger events or button clicks arrive.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;
using SynapticEffect.Forms;
using EnvDTE;
using Microsoft.Office.Core;

namespace vsedebug
{
	public class VSEThis : System.Windows.Forms.UserControl
	{	
		public static CommandBarButton	ControlWindowButton;
		public static Window			ControlWindow;
		
		public static System.Threading.Timer			UpdateTimer;
		public static System.Threading.TimerCallback	TimerDelegate;
		
		/// <summary>
		/// ElementsPerDivision in effect at the last refresh, compared with the current setting to
		/// decide whether the tree is rebuilt.
		/// </summary>
		int	CurrentElementsPerDivision;
		
		private SynapticEffect.Forms.TreeListView VSETree;
		private EnvDTE.DebuggerEvents DebuggerEvents;

		/// <summary>
		/// Function name of the stack frame last shown; null forces the next UpdateVariables to
		/// rebuild the tree.
		/// </summary>
		private string StackFrameName;
		
		private MenuItem CollectDataMenuItem;
		private ContextMenu ThisMenu;

		/// <summary>
		/// True from construction or design mode until the next Go, so the start-up timer and font
		/// are applied once per debug session.
		/// </summary>
		bool DebuggerIsStarting;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public VSEThis()
		{
			InitializeComponent();
			DebuggerEvents = VSEUtil.ApplicationObject.Events.DebuggerEvents;
			DebuggerEvents.OnEnterRunMode += new EnvDTE._dispDebuggerEvents_OnEnterRunModeEventHandler(OnEnterRunMode);
			DebuggerEvents.OnEnterBreakMode += new EnvDTE._dispDebuggerEvents_OnEnterBreakModeEventHandler(OnEnterBreakMode);
			DebuggerEvents.OnEnterDesignMode += new EnvDTE._dispDebuggerEvents_OnEnterDesignModeEventHandler(OnEnterDesignMode);
			TimerDelegate = new System.Threading.TimerCallback(OnTimerElapsed);
			// Created stopped: an infinite due time and period mean no tick until a Start method
			// is called.
			UpdateTimer = new System.Threading.Timer(TimerDelegate, null, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
			// The add-in starts in design mode, so the first Go is a debugger start.
			DebuggerIsStarting = true;
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
					components.Dispose();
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
			SynapticEffect.Forms.ToggleColumnHeader nameColumnHeader = new SynapticEffect.Forms.ToggleColumnHeader();
			SynapticEffect.Forms.ToggleColumnHeader valueColumnHeader = new SynapticEffect.Forms.ToggleColumnHeader();
			SynapticEffect.Forms.ToggleColumnHeader typeColumnHeader = new SynapticEffect.Forms.ToggleColumnHeader();
			this.VSETree = new SynapticEffect.Forms.TreeListView();
			this.ThisMenu = new System.Windows.Forms.ContextMenu();
			this.CollectDataMenuItem = new System.Windows.Forms.MenuItem();
			this.SuspendLayout();
			// 
			// VSETree
			// 
			this.VSETree.AllowDrop = true;
			this.VSETree.BackColor = System.Drawing.SystemColors.Window;
			nameColumnHeader.Hovered = false;
			nameColumnHeader.Image = null;
			nameColumnHeader.Index = 0;
			nameColumnHeader.Pressed = false;
			nameColumnHeader.ScaleStyle = SynapticEffect.Forms.ColumnScaleStyle.Free;
			nameColumnHeader.Selected = false;
			nameColumnHeader.Text = "Name";
			nameColumnHeader.TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
			nameColumnHeader.Visible = true;
			nameColumnHeader.Width = 200;
			valueColumnHeader.Hovered = false;
			valueColumnHeader.Image = null;
			valueColumnHeader.Index = 0;
			valueColumnHeader.Pressed = false;
			valueColumnHeader.ScaleStyle = SynapticEffect.Forms.ColumnScaleStyle.Free;
			valueColumnHeader.Selected = false;
			valueColumnHeader.Text = "Value";
			valueColumnHeader.TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
			valueColumnHeader.Visible = true;
			valueColumnHeader.Width = 150;
			typeColumnHeader.Hovered = false;
			typeColumnHeader.Image = null;
			typeColumnHeader.Index = 0;
			typeColumnHeader.Pressed = false;
			typeColumnHeader.ScaleStyle = SynapticEffect.Forms.ColumnScaleStyle.Free;
			typeColumnHeader.Selected = false;
			typeColumnHeader.Text = "Type";
			typeColumnHeader.TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
			typeColumnHeader.Visible = true;
			typeColumnHeader.Width = 150;
			this.VSETree.Columns.AddRange(new SynapticEffect.Forms.ToggleColumnHeader[] {
																							nameColumnHeader,
																							valueColumnHeader,
																							typeColumnHeader});
			this.VSETree.ColumnSortColor = System.Drawing.Color.Gainsboro;
			this.VSETree.ColumnTrackColor = System.Drawing.Color.WhiteSmoke;
			this.VSETree.ContextMenu = this.ThisMenu;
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
			this.VSETree.Size = new System.Drawing.Size(150, 125);
			this.VSETree.SmallImageList = null;
			this.VSETree.StateImageList = null;
			this.VSETree.TabIndex = 0;
			this.VSETree.Text = "treeListView1";
			this.VSETree.KeyDown += new System.Windows.Forms.KeyEventHandler(this.VSETree_KeyDown);
			this.VSETree.Expand += new SynapticEffect.Forms.ExpandEventHandler(this.VSETree_Expand);
			this.VSETree.Scroll += new SynapticEffect.Forms.ScrollEventHandler(this.VSETree_Scroll);
			// 
			// ThisMenu
			// 
			this.ThisMenu.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					 this.CollectDataMenuItem});
			// 
			// CollectDataMenuItem
			// 
			this.CollectDataMenuItem.Checked = true;
			this.CollectDataMenuItem.Index = 0;
			this.CollectDataMenuItem.Text = "Collect Info";
			this.CollectDataMenuItem.Click += new System.EventHandler(this.CollectDataMenuItem_Click);
			// 
			// VSEThis
			// 
			this.Controls.Add(this.VSETree);
			this.Name = "VSEThis";
			this.Size = new System.Drawing.Size(150, 125);
			this.ResumeLayout(false);
		}

		#endregion
	
		public void UpdateVariables()
		{
			StopTimer();

			// Nothing is evaluated while the window is hidden or collection is switched off, and
			// the timer stays stopped.
			if(!(ControlWindow.Visible && CollectDataMenuItem.Checked))
			{
				return;
			}

			Expression ThisObj = GetThis();
			
			// The Stack is different or we changed settings, so we have to reconstruct the tree from scratch
			if( (StackFrameName != VSEUtil.VSDebugger.CurrentStackFrame.FunctionName) || (CurrentElementsPerDivision != VSEUtil.ElementsPerDivision ) )
			{
				// Rebuild path: the old tree is discarded and a new root is filled by evaluating
				// "this" with no parent node.
				VSETree.Nodes.Clear();

				TreeListNode tln = new TreeListNode(true);
				VSEDebugEvaluator.Evaluate(ThisObj.Name,ThisObj.Type,ThisObj.Name,null,tln,VSEDebugEvaluator.EvaluateAction.evaluate);
	
				VSETree.Nodes.Add(tln);
			}
			else
			{
				// Refresh path: relies on the root added by an earlier rebuild and re-evaluates
				// into it, so existing nodes are kept.
				TreeListNode tln = VSETree.Nodes[0];
				VSEDebugEvaluator.Evaluate(ThisObj.Name,ThisObj.Type,ThisObj.Name,null,tln,VSEDebugEvaluator.EvaluateAction.evaluate);
			}

			StackFrameName = VSEUtil.VSDebugger.CurrentStackFrame.FunctionName;
			CurrentElementsPerDivision = VSEUtil.ElementsPerDivision;
			
			VSETree.Refresh();
		}
		
		/// <summary>
		/// This runs on a thread-pool thread of System.Threading.Timer, and it only refreshes while
		/// the debugger is paused, on the control's own thread.
		/// </summary>
		public void OnTimerElapsed(object sender)
		{
			// The timer keeps ticking in run mode after a debug start; those ticks do nothing
			// until the debugger is paused.
			if(VSEUtil.VSDebugger.CurrentMode == dbgDebugMode.dbgBreakMode)
			{
				// BeginInvoke moves the refresh onto the thread that created the control without
				// blocking the timer thread.
				if(InvokeRequired)
					BeginInvoke(new MethodInvoker(UpdateVariables));
				else
					UpdateVariables();
			}
		}
		
		public void OnEnterBreakMode(dbgEventReason reason,ref dbgExecutionAction executionAction)
		{
			if(VSEUtil.delaymode == VSEUtil.DelayMode.delay)
			{
				// The first tick comes after UpdateDelay. UpdateVariables then stops the timer,
				// so each break gets one timed refresh.
				StartTimer(VSEUtil.UpdateDelay);
			}
			else if(VSEUtil.delaymode == VSEUtil.DelayMode.none)
			{
				StopTimer();
				UpdateVariables();
			}
			else // DelayMode.manualupdate
			{
				StopTimer();
			}
		}
		

		public void OnEnterDesignMode(dbgEventReason Reason)
		{
			VSETree.Nodes.Clear();
			StackFrameName = null;
			StopTimer();
			
			DebuggerIsStarting = true;
		}
		

		public void OnEnterRunMode(dbgEventReason Reason)
		{
			// This happens when we start the debugger (instead of stopping at a breakpoint)
			if(Reason == dbgEventReason.dbgEventReasonGo)
			{
				if(DebuggerIsStarting)
				{
					// First tick after 2000 ms, then every UpdateDelay ms; the ticks only refresh
					// once break mode is reached.
					StartTimerInitialDelay(VSEUtil.UpdateDelay,2000);
					VSETree.Font = VSEUtil.DisplayFont;
				}
				
				// Enable the button in the debugger toolbar
				ControlWindowButton.Visible = true;
				
				DebuggerIsStarting = false;
			}
		}
	
		
		private Expression GetThis()
		{
			return VSEUtil.VSDebugger.GetExpression("this", false, -1);
		}

		private void VSETree_Expand(object sender, SynapticEffect.Forms.CollapseExpandEventArgs e)
		{
			if(CollectDataMenuItem.Checked == false)
				return;

			TreeListNode ParentNode = e.NodeChanged.ParentNode();
			
			// A top-level node is evaluated with a null parent, matching how the root is built in
			// UpdateVariables.
			if(e.NodeChanged.IsTopLevel)
			{
				ParentNode = null;
			}					
			
			VSEDebugEvaluator.Evaluate(e.NodeChanged.ExpressionText,e.NodeChanged.ExpressionType,e.NodeChanged.Text,ParentNode,e.NodeChanged,VSEDebugEvaluator.EvaluateAction.expand);
		}

		private void VSETree_Scroll(object sender, System.EventArgs e)
		{

		}

		private void CollectDataMenuItem_Click(object sender, System.EventArgs e)
		{
			CollectDataMenuItem.Checked = !CollectDataMenuItem.Checked;
			
			if(CollectDataMenuItem.Checked == true)
			{
				VSETree.Nodes.Clear();
				// Clearing the frame name forces UpdateVariables to rebuild the tree instead of
				// reading Nodes[0] from the emptied list.
				StackFrameName = null;
				
				UpdateVariables();
			}
		}

		private void VSETree_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			switch(e.KeyCode)
			{
				case Keys.F2:
					UpdateVariables();
					e.Handled = true;
					break;
				case Keys.F5:
					if(e.Shift)
						VSEUtil.VSDebugger.Stop(false);
					else
						VSEUtil.VSDebugger.Go(false);
					break;
				case Keys.F10:
					VSEUtil.VSDebugger.StepOver(false);
					break;
				case Keys.F11:
					if(e.Shift)
						VSEUtil.VSDebugger.StepOut(false);
					else
						VSEUtil.VSDebugger.StepInto(false);
					break;
			}
			// Every key is marked handled, including keys not listed in the switch.
			e.Handled = true;
		}

		
		public void CommandBarButtonClick(CommandBarButton button, ref bool handled)
		{
			// Toggles the tool window; showing it refreshes at once and draws the toolbar button
			// pressed, hiding it draws the button raised.
			ControlWindow.Visible = !ControlWindow.Visible;
			if(ControlWindow.Visible == true)
			{
				UpdateVariables();
				
				ControlWindowButton.State = MsoButtonState.msoButtonDown;
			}
			else
			{
				ControlWindowButton.State = MsoButtonState.msoButtonUp;
			}			
		}

		
		public static void StopTimer()
		{
			// An infinite due time and period disable the timer without disposing it.
			UpdateTimer.Change(Timeout.Infinite,Timeout.Infinite);
		}
		
		public static void StartTimer(int interval)
		{
			// Change(due, period): first tick after interval ms, then repeats every interval ms
			// until stopped.
			UpdateTimer.Change(interval,interval);
		}
		
		public static void StartTimerInitialDelay(int interval,int initialdelay)
		{
			UpdateTimer.Change(initialdelay,interval);
		}
		
		public static void SetIntervalNoRestart(int interval)
		{
			// An infinite due time stores the new period but leaves the timer stopped until it is
			// started again.
			UpdateTimer.Change(Timeout.Infinite,interval);
		}
	}
}
