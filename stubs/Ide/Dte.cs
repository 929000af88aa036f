// Part of the IDE stand-in: plain classes behind the IDE's automation interfaces (EnvDTE), each
// with only the members the add-in calls; Forward hands them on as the interfaces.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using EnvDTE;
using Microsoft.Office.Core;

namespace Ide
{
    public class Dte
    {
        public Dte(MainWindow main, Session session)
        {
            Debugger = new SessionDebugger(session);
            Events = new DteEvents { DebuggerEvents = Debugger.Events };
            CommandBars = new CommandBars();
            Windows = new ToolWindows(main);
            Commands = new NamedCommands(main);
            ActiveWindow = new SourceWindow(Debugger, session);
        }

        public SessionDebugger Debugger { get; private set; }
        public DteEvents Events { get; private set; }
        public object CommandBars { get; private set; }
        public ToolWindows Windows { get; private set; }
        public NamedCommands Commands { get; private set; }
        public SourceWindow ActiveWindow { get; private set; }
    }

    public class DteEvents
    {
        public SessionDebuggerEvents DebuggerEvents { get; set; }
    }

    public class SessionDebuggerEvents
    {
        public event _dispDebuggerEvents_OnEnterRunModeEventHandler OnEnterRunMode;
        public event _dispDebuggerEvents_OnEnterBreakModeEventHandler OnEnterBreakMode;
        public event _dispDebuggerEvents_OnEnterDesignModeEventHandler OnEnterDesignMode;

        public void RaiseRunMode(dbgEventReason reason)
        {
            if (OnEnterRunMode != null) OnEnterRunMode(reason);
        }

        public void RaiseBreakMode(dbgEventReason reason)
        {
            dbgExecutionAction action = dbgExecutionAction.dbgExecutionActionDefault;
            // Whatever action a handler writes back is dropped here, whereas Visual Studio carries
            // out the dbgExecutionAction a break-mode handler sets, such as resuming on
            // dbgExecutionActionGo.
            if (OnEnterBreakMode != null) OnEnterBreakMode(reason, ref action);
        }

        public void RaiseDesignMode(dbgEventReason reason)
        {
            if (OnEnterDesignMode != null) OnEnterDesignMode(reason);
        }
    }

    /// <summary>Walks the session's stops: Go and the steps move to the next one, past the last the program ends.</summary>
    public class SessionDebugger
    {
        readonly Session session;
        int stop = -1;

        public SessionDebugger(Session session)
        {
            this.session = session;
            Events = new SessionDebuggerEvents();
            CurrentMode = dbgDebugMode.dbgDesignMode;
        }

        public event EventHandler Moved;
        public SessionDebuggerEvents Events { get; private set; }
        public dbgDebugMode CurrentMode { get; private set; }
        public Stop Current { get { return stop < 0 ? null : session.Stops[stop]; } }

        public SessionStackFrame CurrentStackFrame
        {
            get { return Current == null ? null : new SessionStackFrame(Current); }
        }

        public SessionExpression GetExpression(string ExpressionText, bool UseAutoExpandRules, int Timeout)
        {
            // UseAutoExpandRules and Timeout are ignored and nothing is evaluated: unlike Visual
            // Studio's expression evaluator, only the recorded variables' names and members
            // resolve, so any other expression gives the not-found value.
            return SessionExpression.Find(Current == null ? new List<Variable>() : Current.Variables, ExpressionText);
        }

        public void Go(bool WaitForBreakOrEnd) { Next(dbgEventReason.dbgEventReasonGo, dbgEventReason.dbgEventReasonBreakpoint); }
        /// <summary>
        /// In Visual Studio, step over, into and out differ in how they treat calls; here all three
        /// just move to the next recorded stop, as Go does, and WaitForBreakOrEnd is ignored.
        /// </summary>
        public void StepOver(bool WaitForBreakOrEnd) { Next(dbgEventReason.dbgEventReasonStep, dbgEventReason.dbgEventReasonStep); }
        public void StepInto(bool WaitForBreakOrEnd) { Next(dbgEventReason.dbgEventReasonStep, dbgEventReason.dbgEventReasonStep); }
        public void StepOut(bool WaitForBreakOrEnd) { Next(dbgEventReason.dbgEventReasonStep, dbgEventReason.dbgEventReasonStep); }

        public void Stop(bool WaitForDesignMode)
        {
            if (CurrentMode != dbgDebugMode.dbgDesignMode)
                End(dbgEventReason.dbgEventReasonStopDebugging);
        }

        void Next(dbgEventReason run, dbgEventReason pause)
        {
            CurrentMode = dbgDebugMode.dbgRunMode;
            Events.RaiseRunMode(run);
            if (++stop >= session.Stops.Count)
            {
                End(dbgEventReason.dbgEventReasonEndProgram);
                return;
            }
            CurrentMode = dbgDebugMode.dbgBreakMode;
            if (Moved != null) Moved(this, EventArgs.Empty);
            Events.RaiseBreakMode(pause);
        }

        void End(dbgEventReason reason)
        {
            stop = -1;
            CurrentMode = dbgDebugMode.dbgDesignMode;
            if (Moved != null) Moved(this, EventArgs.Empty);
            Events.RaiseDesignMode(reason);
        }
    }

    public class SessionStackFrame
    {
        public SessionStackFrame(Stop stop)
        {
            FunctionName = stop.Function;
            Language = stop.Language;
            Locals = new SessionExpressions(stop.Variables.Select(v => new SessionExpression(v.Name, v)));
        }

        public string FunctionName { get; private set; }
        public string Language { get; private set; }
        public SessionExpressions Locals { get; private set; }
    }

    public class SessionExpression
    {
        readonly Variable variable;

        public SessionExpression(string name, Variable variable)
        {
            Name = name;
            this.variable = variable;
        }

        /// <summary>
        /// A name, then members after '.' or '->' and elements as [n]; "this" is a local like any
        /// other, and a name that is no local is looked for among its members.
        /// </summary>
        public static SessionExpression Find(List<Variable> variables, string text)
        {
            Variable found = null, self = variables.FirstOrDefault(v => v.Name == "this");
            if (self != null)
                variables = variables.Concat(self.Members).ToList();
            foreach (string part in Regex.Replace(text.Trim(), @"->|\[", m => m.Value == "[" ? ".[" : ".").Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries))
            {
                found = variables.FirstOrDefault(v => v.Name == part.Trim());
                if (found == null)
                    break;
                variables = found.Members;
            }
            return new SessionExpression(text, found);
        }

        public string Name { get; private set; }
        public bool IsValidValue { get { return variable != null; } }
        public string Type { get { return variable == null ? "" : variable.Type; } }
        public string Value { get { return variable == null ? "error: symbol \"" + Name + "\" not found" : variable.Value; } }

        public SessionExpressions DataMembers
        {
            get { return new SessionExpressions(variable == null ? new SessionExpression[0] : variable.Members.Select(m => new SessionExpression(m.Name, m))); }
        }
    }

    public class SessionExpressions : IEnumerable
    {
        readonly List<SessionExpression> items;

        public SessionExpressions(IEnumerable<SessionExpression> items)
        {
            this.items = items.ToList();
        }

        public int Count { get { return items.Count; } }

        public SessionExpression Item(object index)
        {
            return items[Convert.ToInt32(index) - 1];
        }

        public IEnumerator GetEnumerator()
        {
            return items.Select(i => Forward.Of<Expression>(i)).GetEnumerator();
        }
    }

    public class ToolWindows
    {
        readonly MainWindow main;

        public ToolWindows(MainWindow main)
        {
            this.main = main;
        }

        /// <summary>A tool window owned by the main window, holding the control whose ProgId (or full name) is given.</summary>
        public ToolWindow CreateToolWindow(AddIn AddInInst, string ProgID, string Caption, string GuidPosition, ref object DocObj)
        {
            // The control is created by reflection through FindClass, not as a registered COM
            // control as in Visual Studio, and AddInInst and GuidPosition are ignored.
            var control = (Control)Activator.CreateInstance(MainWindow.FindClass(ProgID));
            var form = new Form { Text = Caption, Owner = main, FormBorderStyle = FormBorderStyle.SizableToolWindow, ShowInTaskbar = false, Size = new System.Drawing.Size(520, 260) };
            control.Dock = DockStyle.Fill;
            form.Controls.Add(control);
            form.FormClosing += (sender, e) => { if (e.CloseReason == CloseReason.UserClosing) { e.Cancel = true; form.Hide(); } };
            DocObj = control;
            return new ToolWindow(form);
        }
    }

    public class ToolWindow
    {
        public ToolWindow(Form form)
        {
            Form = form;
        }

        public Form Form { get; private set; }
        public string Caption { get { return Form.Text; } }
        public bool Visible { get { return Form.Visible; } set { Form.Visible = value; } }
    }

    /// <summary>The source editor: its selection is the caret on the current line.</summary>
    public class SourceWindow
    {
        readonly SessionDebugger debugger;
        readonly Session session;

        public SourceWindow(SessionDebugger debugger, Session session)
        {
            this.debugger = debugger;
            this.session = session;
        }

        public string Caption { get { return session.SourcePath; } }

        public object Selection
        {
            get { return Forward.Of<TextSelection>(new Caret(new SourcePoint(session, debugger.Current == null ? 1 : debugger.Current.Line))); }
        }
    }

    public class Caret
    {
        public Caret(SourcePoint point)
        {
            ActivePoint = point;
        }

        public SourcePoint ActivePoint { get; private set; }
    }

    public class SourcePoint
    {
        readonly Session session;

        public SourcePoint(Session session, int line)
        {
            this.session = session;
            Line = line;
        }

        public int Line { get; private set; }
        public SourcePoint CreateEditPoint() { return new SourcePoint(session, Line); }
        public SourceDocument Parent { get { return new SourceDocument(session); } }

        /// <summary>The lines from Start up to ExclusiveEnd, joined by newlines.</summary>
        public string GetLines(int Start, int ExclusiveEnd)
        {
            return string.Join("\n", session.Source.Skip(Start - 1).Take(ExclusiveEnd - Start));
        }
    }

    public class SourceDocument
    {
        readonly Session session;

        public SourceDocument(Session session)
        {
            this.session = session;
        }

        public SourcePoint EndPoint { get { return new SourcePoint(session, session.Source.Length); } }
    }

    /// <summary>Named commands: each is a Tools menu item run through the add-in's QueryStatus and Exec.</summary>
    public class NamedCommands
    {
        readonly MainWindow main;

        public NamedCommands(MainWindow main)
        {
            this.main = main;
        }

        public NamedCommand AddNamedCommand(AddIn AddInInstance, string Name, string ButtonText, string Tooltip, bool MSOButton, int Bitmap, ref object[] ContextUIGUIDs, int vsCommandDisabledFlagsValue)
        {
            var command = new NamedCommand { Name = AddInInstance.ProgID + "." + Name };
            // Visual Studio only registers the command until an add-in places it with AddControl;
            // here it goes straight onto the Tools menu, and Tooltip, Bitmap, ContextUIGUIDs and
            // the disabled flags are ignored.
            main.AddCommand(command.Name, ButtonText, AddInInstance.Object as IDTCommandTarget);
            return command;
        }
    }

    public class NamedCommand
    {
        public string Name { get; set; }
    }

    public class AddInObject
    {
        public string ProgID { get; set; }
        public object Object { get; set; }
    }
}
