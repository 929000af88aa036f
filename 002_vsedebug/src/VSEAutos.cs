/*
 * Fills a tree with the variables named near the current source line while the debugger is in
 * break mode. Debugger events drive it. Go starts a shared timer. Entering break mode starts a
 * delayed update, updates at once, or only records the caret, depending on the configured mode.
 * Design mode clears the tree. An update takes a band of lines around the caret, strips string
 * literals and comments, and splits the rest into tokens using per-language delimiter sets loaded
 * from LanguageInfo.txt. It asks the debugger to evaluate each token and then brings the tree's
 * nodes into line with the results. Timer ticks arrive on a pool thread and are passed to the
 * control's thread before the tree is touched.
 */
using System;
using System.Drawing;
using SynapticEffect.Forms;
using System.Windows.Forms;
using EnvDTE;
using System.Collections;
using System.IO;
using System.Collections.Specialized;
using System.ComponentModel;

namespace vsedebug
{
	/// <summary>
	/// Tool-window control that shows the autos tree.
	/// </summary>
	public class VSEAutos : System.Windows.Forms.UserControl
	{
        // TimerCallback to update the variables
        public static System.Threading.Timer UpdateTimer;
        /// <summary>
        /// Static like UpdateTimer, so the last instance constructed owns the callback that the
        /// static Start and Stop methods drive.
        /// </summary>
        public static System.Threading.TimerCallback TimerDelegate;
        private SynapticEffect.Forms.TreeListView VSETree;
        private EnvDTE.DebuggerEvents DebuggerEvents;
        public static Microsoft.Office.Core.CommandBarButton ControlWindowButton;
        public static Window ControlWindow;
        private System.Windows.Forms.ContextMenu AutosMenu;
        private System.Windows.Forms.MenuItem CollectDataMenuItem;
        private int CurrentElementsPerDivision;
        /// <summary>
        /// Tokens already taken in the current GetAutos pass; StringDictionary keys ignore case, so
        /// Foo and foo count as one.
        /// </summary>
        private StringDictionary CurrentAutosHashTable;
        /// <summary>
        /// One LanguageParseInfo per block of LanguageInfo.txt, matched against the current stack
        /// frame's language name.
        /// </summary>
        private ArrayList Languages;
        /// <summary>
        /// Fallback for when the active window has no text selection, such as a tool window having
        /// focus.
        /// </summary>
        private EnvDTE.EditPoint LastEditPoint;
        private bool DebuggerIsStarting;
        public VSEAutos()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
			// Reads VSEUtil.ApplicationObject, so the add-in must have set it before hosting this
			// control.
			DebuggerEvents = VSEUtil.ApplicationObject.Events.DebuggerEvents;
			DebuggerEvents.OnEnterRunMode += new EnvDTE._dispDebuggerEvents_OnEnterRunModeEventHandler(OnEnterRunMode);
			DebuggerEvents.OnEnterBreakMode += new EnvDTE._dispDebuggerEvents_OnEnterBreakModeEventHandler(OnEnterBreakMode);
			DebuggerEvents.OnEnterDesignMode += new EnvDTE._dispDebuggerEvents_OnEnterDesignModeEventHandler(OnEnterDesignMode);
			TimerDelegate = new System.Threading.TimerCallback(OnTimerElapsed);
			// Created disabled; nothing ticks until a Start method changes it.
			UpdateTimer = new System.Threading.Timer(TimerDelegate, null, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
			// The add-in starts in design mode, so the first Go is a debugger start.
			DebuggerIsStarting = true;
			Languages = new ArrayList();
			CurrentAutosHashTable = new StringDictionary();
			// Reads LanguageInfo.txt from the registry-configured directory during construction,
			// so a missing file or key makes construction fail.
			LoadLanguageInfo();
		}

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

		#region Windows Form Designer generated code
		private System.ComponentModel.Container components = null;
		private void InitializeComponent()
		{
            SynapticEffect.Forms.ToggleColumnHeader toggleColumnHeader1 = new SynapticEffect.Forms.ToggleColumnHeader();
            SynapticEffect.Forms.ToggleColumnHeader toggleColumnHeader2 = new SynapticEffect.Forms.ToggleColumnHeader();
            SynapticEffect.Forms.ToggleColumnHeader toggleColumnHeader3 = new SynapticEffect.Forms.ToggleColumnHeader();
            this.VSETree = new SynapticEffect.Forms.TreeListView();
            this.AutosMenu = new System.Windows.Forms.ContextMenu();
            this.CollectDataMenuItem = new System.Windows.Forms.MenuItem();
            this.SuspendLayout();
            // 
            // VSETree
            // 
            this.VSETree.BackColor = System.Drawing.SystemColors.Window;
            toggleColumnHeader1.Hovered = false;
            toggleColumnHeader1.Image = null;
            toggleColumnHeader1.Index = 0;
            toggleColumnHeader1.Pressed = false;
            toggleColumnHeader1.ScaleStyle = SynapticEffect.Forms.ColumnScaleStyle.Spring;
            toggleColumnHeader1.Selected = false;
            toggleColumnHeader1.Text = "Name";
            toggleColumnHeader1.TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
            toggleColumnHeader1.Visible = true;
            toggleColumnHeader1.Width = 200;
            toggleColumnHeader2.Hovered = false;
            toggleColumnHeader2.Image = null;
            toggleColumnHeader2.Index = 0;
            toggleColumnHeader2.Pressed = false;
            toggleColumnHeader2.ScaleStyle = SynapticEffect.Forms.ColumnScaleStyle.Spring;
            toggleColumnHeader2.Selected = false;
            toggleColumnHeader2.Text = "Value";
            toggleColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
            toggleColumnHeader2.Visible = true;
            toggleColumnHeader2.Width = 150;
            toggleColumnHeader3.Hovered = false;
            toggleColumnHeader3.Image = null;
            toggleColumnHeader3.Index = 0;
            toggleColumnHeader3.Pressed = false;
            toggleColumnHeader3.ScaleStyle = SynapticEffect.Forms.ColumnScaleStyle.Spring;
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
            this.VSETree.ContextMenu = this.AutosMenu;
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
            // AutosMenu
            // 
            this.AutosMenu.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
                                                                                      this.CollectDataMenuItem});
            // 
            // CollectDataMenuItem
            // 
            this.CollectDataMenuItem.Checked = true;
            this.CollectDataMenuItem.Index = 0;
            this.CollectDataMenuItem.Text = "Collect Info";
            this.CollectDataMenuItem.Click += new System.EventHandler(this.CollectDataMenuItem_Click);
            // 
            // VSEAutos
            // 
            this.Controls.AddRange(new System.Windows.Forms.Control[] {
                                                                          this.VSETree});
            this.Name = "VSEAutos";
            this.Size = new System.Drawing.Size(150, 125);
            this.ResumeLayout(false);

        }
		#endregion

        public void UpdateVariables()
        {
            // Each time the timer fires off on a worker thread:
            // We will disable the timer to prevent further expansion from occurring
            // and update the entire tree.

            StopTimer();
            // A null result means no edit point or no matching language, and the update ends with
            // the tree untouched.
            StringCollection AutosElements = GetAutos();
            if (AutosElements == null || !ControlWindow.Visible || !CollectDataMenuItem.Checked)
            {
                return;
            }
            TreeListNode CurrTLN = null;
            EnvDTE.Expression e;
            bool found = false;
            // Update the old expression in the tree
            // then see which new elements are there that didn't show up before
            // and add those.
            foreach (TreeListNode t in VSETree.Nodes)
            {
                // Tag works as a seen flag: every node starts unseen, matched or new nodes are set
                // to true, and unseen ones are removed below.
                t.Tag = false;
            }
            foreach (string s in AutosElements)
            {
                found = false;
                try{
                   // Tokens the debugger cannot evaluate are skipped.
                   e = VSEUtil.VSDebugger.GetExpression(s, false, -1);
                }
                catch
                {
                    continue;
                }
                // Keeps valid values whose name differs from their type string and whose type
                // contains no parenthesis.
                if ((e.IsValidValue) && (e.Name != e.Type) && e.Type.IndexOf("(") == -1)
                {
                    // Nodes are matched by ExpressionText, so an existing variable is evaluated
                    // again in place and keeps its node.
                    foreach (TreeListNode tln in VSETree.Nodes)
                    {
                        if (tln.ExpressionText == e.Name)
                        {
                            CurrTLN = tln;
                            found = true;
                            break;
                        }
                    }
                    if (!found)
                    {
                        CurrTLN = new TreeListNode(true);
                        VSETree.Nodes.Add(CurrTLN);
                    }
                    CurrTLN.Tag = true;
                    // Top-level evaluation passes no parent node.
                    VSEDebugEvaluator.Evaluate(e.Name, e.Type, e.Name, null, CurrTLN, VSEDebugEvaluator.EvaluateAction.evaluate);
                }
            }
            for (int i = 0; i < VSETree.Nodes.Count; i++)
            {

                // Removal shifts the later nodes down, so i is reset to -1 and the loop increment
                // restarts the scan at 0; for example, removing the node at index 2 makes the next
                // check index 0.
                if (!(bool)VSETree.Nodes[i].Tag)
                {
                    VSETree.Nodes.RemoveAt(i);
                    i = -1;
                }

            }
            // One repaint after all changes, instead of one per node.
            VSETree.Refresh();
        
        }
        /// <summary>
        /// Runs on a thread-pool thread and refreshes on the control's own thread. Outside break
        /// mode the tick does nothing and the timer keeps running.
        /// </summary>
        public void OnTimerElapsed(Object sender)
        {
            dbgDebugMode currmode = VSEUtil.VSDebugger.CurrentMode;
            if (currmode == dbgDebugMode.dbgBreakMode)
            {
                if (InvokeRequired)
                    BeginInvoke(new MethodInvoker(UpdateVariables));
                else
                    this.UpdateVariables();
            }
        }
        public void OnEnterBreakMode(dbgEventReason reason, ref dbgExecutionAction executionAction)
        {
            // Delay mode fires the first update after UpdateDelay. No Delay (none) updates
            // synchronously. Any other mode only records the caret for later use.
            if (VSEUtil.delaymode == VSEUtil.DelayMode.delay)
            {
                // One timer tick after UpdateDelay runs UpdateVariables, which stops the timer, so
                // each break gets one delayed update.
                StartTimer(VSEUtil.UpdateDelay);
                SetEditPoint();
            }
            else if (VSEUtil.delaymode == VSEUtil.DelayMode.none)
            {
                StopTimer() ;
                UpdateVariables();
            }
            else  // dont break at all
            {
                StopTimer();
                SetEditPoint();
            }
        }

        /// <summary>
        /// Setting DebuggerIsStarting here makes the next Go apply the 2000 ms first delay and the
        /// display font again.
        /// </summary>
        public void OnEnterDesignMode(dbgEventReason Reason)
        {
            VSETree.Nodes.Clear() ; // clear off the window while we're running
            StopTimer(); // disable the timer while we're in design mode
            DebuggerIsStarting = true ; // set up the conditions so that the next time we break, we'll restart the timer with the initial delay.
        }

        public void OnEnterRunMode(dbgEventReason Reason)
        {
            if (Reason == dbgEventReason.dbgEventReasonGo)
            {
                if (DebuggerIsStarting)
                {
                    // First tick after 2000 ms, then every UpdateDelay; ticks outside break mode
                    // do nothing.
                    StartTimerInitialDelay(VSEUtil.UpdateDelay, 2000) ;
                    VSETree.Font = VSEUtil.DisplayFont;
                }
                // Runs on every Go, so the Debug toolbar button created hidden by the add-in
                // appears from the first run onward.
                ControlWindowButton.Visible = true;
                DebuggerIsStarting = false;
            }
        }

        private StringCollection GetAutos()
        {
            // Also refreshes LastEditPoint, so a later call without a text window reuses this
            // caret.
            EnvDTE.EditPoint ep = SetEditPoint();
            if (ep == null)
                return null;
            // The stack frame's language string must equal a LanguageName line from
            // LanguageInfo.txt exactly.
            string lang = this.GetLanguageString();
            string EvalLines = this.GetEvalLines(ep);
            LanguageParseInfo lpf = null;
            foreach (LanguageParseInfo l in Languages)
            {
                if (l.LanguageName == lang)
                {
                    lpf = l;
                    break;
                }
            }
            // for some reason we cant find the delimiter set
            if (lpf == null)
                return null;

            // EvalLines has all the text in the configured region of lines
            // that straddle the currently executing statement
            CurrentAutosHashTable.Clear();

            // Each pass removes an opening quote through the next quote and rescans from the
            // start; for example f("ab", n) becomes f(, n). An unmatched quote ends the loop and
            // leaves the rest as it is.
            int loc1 = 0;
            int loc2 = -1;
            while ((loc1 = EvalLines.IndexOf("\"")) != -1)
            {
                loc2 = EvalLines.IndexOf("\"", loc1 + 1);
                if (loc2 == -1)
                    break;
                EvalLines = EvalLines.Remove(loc1, loc2 - loc1 + 1) ;
                loc1 = 0;
                loc2 = -1;
            }
            // Remove c style comments
            // Remove c++ style comments
            loc1 = 0;
            loc2 = -1;
            // Block comments are cut starting at the opening marker; without a later closing
            // marker the loop stops.
            while ((loc1 = EvalLines.IndexOf("/*")) != -1)
            {
                loc2 = EvalLines.IndexOf("*/", loc1 + 1);
                if (loc2 == -1)
                    break;
                EvalLines = EvalLines.Remove(loc1, loc2 - loc1 + 1);
                loc1 = 0;
                loc2 = -1;
            }
            loc1 = 0;
            loc2 = -1;
            // Removes a line comment up to but not including its newline, so line breaks survive;
            // for example a; // x followed by a newline leaves a; and the newline. A line comment
            // with no newline after it stops the loop and stays in.
            while ((loc1 = EvalLines.IndexOf("//")) != -1)
            {
                loc2 = EvalLines.IndexOf("\n", loc1 + 1);
                if (loc2 == -1)
                    break;
                EvalLines = EvalLines.Remove(loc1, loc2 - loc1);
                loc1 = 0;
                loc2 = -1;
            }

            StringCollection Tokens = new StringCollection();
            // The full delimiter set breaks text into single identifiers.
            Tokens.AddRange(EvalLines.Split(lpf.Delimiters.ToCharArray()));
            // This set leaves the member access operators out, so a compound expression such as
            // a.b stays one token next to the single ones.
            string[] TokensWOStruct = EvalLines.Split(lpf.DelimitersWOMemberAccess.ToCharArray());
            loc1 = 0;
            bool AccessFound = false;
            foreach (string s in TokensWOStruct)
            {
                loc1 = 0;
                AccessFound = false;
                while ((loc1 = s.IndexOfAny(lpf.Delimiters.ToCharArray(), loc1)) != -1)
                {
                    // Loop over the memberaccess to see if we find what we
                    // have here
                    foreach (string memberaccess in lpf.MemberAccessOperators)
                    {
                        try
                        {
                            if (s.IndexOf(memberaccess, loc1, memberaccess.Length) != -1)
                            {
                                AccessFound = true;
                                break;
                            }
                        }
                        catch
                        {
                        }
                    }
                    if (!AccessFound)
                        s.Remove(loc1, 1);
                    loc1++;
                }
            }

            // Both splits go into one collection, so the filter below sees single names and
            // compound expressions alike.
            Tokens.AddRange(TokensWOStruct);
            StringCollection Tokens2 = new StringCollection();
            // Keeps non-empty tokens that are not reserved words, not already taken in this pass
            // and do not start with a dot.
            foreach (string s in Tokens)
            {
                // remove everything that is a reserved word 
                //  or contains a delimiter betwen it..
                if ((s != "") && (s != null) &&
                    (!lpf.ReservedWords.ContainsKey(s)) &&
                    (!CurrentAutosHashTable.ContainsKey(s)) &&
                    (s[0] != '.'))
                {
                    try
                    {
                        // A first character that parses as an integer means a numeric literal,
                        // which is dropped; any token whose first character fails to parse is kept
                        // in the catch.
                        int ind = System.Convert.ToInt32(s[0].ToString());
                    }
                    catch
                    {
                        Tokens2.Add(s);
                        // Recording the token here makes any repeat later in the same pass fail
                        // the ContainsKey test.
                        CurrentAutosHashTable.Add(s, s);
                    }
                }
            }
            return Tokens2;

        }
        private EditPoint SetEditPoint()
        {
            TextSelection ts = null;
            EditPoint ep=null;
            TextPoint tp=null;
            try{
                // Any failure in the cast or the calls falls back to the previous edit point,
                // which is null before the first success.
                ts = (TextSelection)VSEUtil.ApplicationObject.ActiveWindow.Selection;
                tp = ts.ActivePoint;
                ep = tp.CreateEditPoint();
            } catch
            {
                ep = LastEditPoint;
            }
            LastEditPoint = ep;
            return ep;

        }
        private string GetLanguageString()
        {
            return VSEUtil.VSDebugger.CurrentStackFrame.Language;
        }
        private string GetEvalLines(EditPoint ep)
        {
            int textstart, textend;
            int line = ep.Line;

            if (line <= VSEUtil.AutosLinesBefore)
                textstart = 1;
            else
                textstart = ep.Line - VSEUtil.AutosLinesBefore;
            // The end point of the caret's document gives its last line number for clamping.
            EditPoint epEnd = ep.Parent.EndPoint.CreateEditPoint();
            if (line + VSEUtil.AutosLinesAfter + 1 > epEnd.Line)
                textend = epEnd.Line;
            else
                textend = line + VSEUtil.AutosLinesAfter + 1;
            return ep.GetLines(textstart, textend);
        }

        /// <summary>
        /// Unchecking Collect Info stops expansion as well as timed updates.
        /// </summary>
        private void VSETree_Expand(object sender, SynapticEffect.Forms.CollapseExpandEventArgs e)
        {
            if (!CollectDataMenuItem.Checked)
                return;

            TreeListNode tln = e.NodeChanged.ParentNode();
            // Top-level nodes are evaluated with no parent, as in UpdateVariables.
            if (e.NodeChanged.IsTopLevel)
                tln = null;
            VSEDebugEvaluator.Evaluate(e.NodeChanged.ExpressionText, e.NodeChanged.ExpressionType, e.NodeChanged.Text, tln, e.NodeChanged, VSEDebugEvaluator.EvaluateAction.expand);
        }

        private void VSETree_Scroll(object sender, System.EventArgs e)
        {
        }

        /// <summary>
        /// Turning collection back on rebuilds the tree from empty instead of updating old nodes.
        /// </summary>
        private void CollectDataMenuItem_Click(object sender, System.EventArgs e)
        {
            CollectDataMenuItem.Checked = !CollectDataMenuItem.Checked;
            if (CollectDataMenuItem.Checked)
            {
                VSETree.Nodes.Clear();
                UpdateVariables();
            }
        }

        /// <summary>
        /// Gives the tree the debugger keys: F2 refreshes, F5 goes, Shift+F5 stops, F10 steps over,
        /// F11 steps into, and Shift+F11 steps out.
        /// </summary>
        private void VSETree_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            switch (e.KeyCode)
            {
                case Keys.F2:
                    UpdateVariables();
                    e.Handled = true;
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
                    break ;
                                        

            }
            // Every key is marked handled, including keys that have no case above.
            e.Handled = true;
        }

        /// <summary>
        /// The button's pressed state mirrors the window's visibility, and showing the window
        /// refreshes it at once.
        /// </summary>
        public void CommandBarButtonClick(Microsoft.Office.Core.CommandBarButton button, ref bool handled)
        {
            ControlWindow.Visible = !ControlWindow.Visible;
            if (ControlWindow.Visible)
            {
                UpdateVariables();
                ControlWindowButton.State = Microsoft.Office.Core.MsoButtonState.msoButtonDown;
            }
            else
            {
                ControlWindowButton.State = Microsoft.Office.Core.MsoButtonState.msoButtonUp;
            }
        }

        private void LoadLanguageInfo()
        {

            // The same registry value used for Settings.txt gives the directory of
            // LanguageInfo.txt.
            Microsoft.Win32.RegistryKey rkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\VisualStudio\7.0\AddIns\vsedebug.Connect");
            string BaseDirectory = (string)rkey.GetValue("SatelliteDLLPath");
            rkey.Close();
            string line = null;
            string LanguageName = null;
            string ReservedWords = null;
            string Delimiters = null;
            string DelimitersWOMemberAccess = null;
            string MemberAccessOperators = null;

            // Each block in the file is a language name line, a delimiters line, a
            // delimiters-without-member-access line, an operators line, then reserved word lines
            // ending with a line reading 00.
            using (StreamReader file = new StreamReader(BaseDirectory + "LanguageInfo.txt"))
            while (true)
            {
                LanguageName = file.ReadLine();
                if (LanguageName == null)
                    break;
                Delimiters = file.ReadLine();
                DelimitersWOMemberAccess = file.ReadLine();
                MemberAccessOperators = file.ReadLine();
                // Reset per block so one language's reserved words do not carry over to the next.
                ReservedWords = null;
                while ((line = file.ReadLine()) != null)
                {
                    if (line == "00")
                        break;
                    // Reserved word lines are joined as read; ReadLine has already removed their
                    // line breaks.
                    ReservedWords += line;
                }
                Languages.Add(new LanguageParseInfo(LanguageName, ReservedWords, Delimiters, DelimitersWOMemberAccess, MemberAccessOperators));
                // Reaching end of file inside the reserved words still stores that language before
                // the loop ends.
                if (line == null)
                    break;
            }
        }

        /// <summary>
        /// An infinite due time and period disable the timer until a Start method changes it.
        /// </summary>
        public static void StopTimer()
        {
            UpdateTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite) ;
        }
        public static void StartTimer(int interval)
        {
            // The first tick comes after one interval.
            UpdateTimer.Change(interval, interval);
        }
        public static void StartTimerInitialDelay(int interval, int initialdelay)
        {
            UpdateTimer.Change(initialdelay, interval);
        }
        /// <summary>
        /// An infinite due time leaves the timer stopped; the new interval is only used once a
        /// Start method next sets the timer.
        /// </summary>
        public static void SetIntervalNoRestart(int interval)
        {
            UpdateTimer.Change(System.Threading.Timeout.Infinite, interval) ;
        }

        /// <summary>
        /// Parsed token rules for one language, built from one block of LanguageInfo.txt.
        /// </summary>
        private class LanguageParseInfo
        {
            public LanguageParseInfo(string languagename, string reservedwords, string delimiters, string delimiterswomemberaccess, string memberaccess)
            {
                ReservedWords = new System.Collections.Specialized.StringDictionary();
                MemberAccessOperators = new System.Collections.Specialized.StringCollection();
                LoadParseInfo(languagename, reservedwords, delimiters, delimiterswomemberaccess, memberaccess);
            }
            public void LoadParseInfo(string languagename, string reservedwords, string delimiters, string delimiterswomemberaccess, string memberaccess)
            {
                // Words are split on space, newline and NUL, and empty pieces are skipped; a
                // repeated word would make StringDictionary.Add throw.
                string[] sa = reservedwords.Split(new char[]{' ', '\n', '\0'});
                foreach( string s in sa)
                {
                    if (s != "")
                        ReservedWords.Add(s, s);
                }
                // Both sets always include the control characters, both quote marks and backslash,
                // ahead of the language's own delimiters.
                Delimiters = "\a\b\f\n";
                Delimiters += "\r\t\v'\"\\" + delimiters;
                DelimitersWOMemberAccess = "\a\b\f\n";
                DelimitersWOMemberAccess += "\r\t\v'\"\\" + delimiterswomemberaccess;
                // Operators are split the same way as reserved words; each one is tested where a
                // delimiter occurs inside a compound token.
                sa = memberaccess.Split(new char[] { ' ', '\n', '\0' });
                foreach (string s in sa)
                {
                    if ( s != "")
                        MemberAccessOperators.Add(s);
                }
                LanguageName = languagename;
            }
            public StringDictionary ReservedWords;
            public string Delimiters = null;
            public string DelimitersWOMemberAccess = null;
            public StringCollection MemberAccessOperators = null;
            public string LanguageName = null;
        };
    }
}
