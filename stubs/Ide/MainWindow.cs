// Part of the IDE stand-in: its main window. It registers and loads the add-in as the IDE's setup
// and start would, shows the session's source with the current line marked, the Debug command bar
// as a toolbar and a Tools menu with the add-ins' named commands.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using EnvDTE;
using Extensibility;
using Microsoft.Office.Core;

namespace Ide
{
    public class MainWindow : Form
    {
        public const string AddInKey = @"Software\Microsoft\VisualStudio\7.0\AddIns\vsedebug.Connect";
        readonly ListBox source = new ListBox { Dock = DockStyle.Fill, Font = new System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 10) };
        readonly ToolStrip toolbar = new ToolStrip { Dock = DockStyle.Top, LayoutStyle = ToolStripLayoutStyle.Flow };
        readonly MenuStrip menu = new MenuStrip { Dock = DockStyle.Top };
        readonly ToolStripMenuItem tools = new ToolStripMenuItem("Tools");
        readonly StatusStrip status = new StatusStrip();
        readonly CommandBar debugBar;
        readonly Session session;

        public readonly Dte Dte;
        public readonly _DTE Application;
        public readonly IDTExtensibility2 AddIn;

        /// <summary>Registers the add-in's folder, loads vsedebug.dll from it and connects the class whose ProgId is vsedebug.Connect.</summary>
        public MainWindow(string addInFolder, string sessionPath)
        {
            session = new Session(sessionPath);
            Dte = new Dte(this, session);
            Application = Forward.Of<_DTE>(Dte);
            Text = "IDE stand-in - " + Path.GetFileName(session.SourcePath);
            Size = new System.Drawing.Size(900, 600);
            KeyPreview = true;
            menu.Items.Add(tools);
            Controls.Add(source);
            Controls.Add(toolbar);
            Controls.Add(menu);
            Controls.Add(status);
            status.Items.Add("");

            debugBar = ((CommandBars)Dte.CommandBars)["Debug"];
            debugBar.Controls.Changed += delegate { ShowToolbar(); };
            AddButton("Go", Dte.Debugger.Go);
            AddButton("Step Over", Dte.Debugger.StepOver);
            AddButton("Step Into", Dte.Debugger.StepInto);
            AddButton("Step Out", Dte.Debugger.StepOut);
            AddButton("Stop", Dte.Debugger.Stop);
            Dte.Debugger.Moved += delegate { ShowSource(); };
            ShowSource();

            string folder = Path.GetFullPath(addInFolder).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(AddInKey).SetValue("SatelliteDLLPath", folder);
            Assembly.LoadFrom(folder + "vsedebug.dll");
            // The add-in is created by reflection from the assembly just loaded, not through COM
            // registration as Visual Studio does.
            AddIn = (IDTExtensibility2)Activator.CreateInstance(FindClass("vsedebug.Connect"));
            var addIn = new AddInObject { ProgID = "vsedebug.Connect", Object = AddIn };
            Array custom = new object[0];
            AddIn.OnConnection(Application, ext_ConnectMode.ext_cm_AfterStartup, Forward.Of<EnvDTE.AddIn>(addIn), ref custom);
            // The mode passed is AfterStartup, yet OnStartupComplete follows at once; Visual
            // Studio calls OnStartupComplete only for add-ins loaded at startup.
            AddIn.OnStartupComplete(ref custom);
            // Visual Studio calls OnBeginShutdown before OnDisconnection when it closes; here only
            // OnDisconnection is called.
            FormClosed += delegate { AddIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom); };
        }

        /// <summary>There is no COM: a class is found by its ProgId attribute or its full name, among the loaded assemblies and those beside the IDE.</summary>
        public static Type FindClass(string progId)
        {
            Func<Type, bool> fits = t => t.FullName == progId || t.GetCustomAttributes(typeof(ProgIdAttribute), false).Cast<ProgIdAttribute>().Any(a => a.Value == progId);
            Func<Type> find = () => AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic).SelectMany(a => { try { return a.GetTypes(); } catch (ReflectionTypeLoadException e) { return e.Types.Where(t => t != null).ToArray(); } }).FirstOrDefault(fits);
            Type found = find();
            if (found != null)
                return found;
            foreach (string dll in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll"))
                Assembly.LoadFrom(dll);
            return find();
        }

        void AddButton(string caption, Action<bool> action)
        {
            var button = (CommandBarButton)debugBar.Controls.Add(MsoControlType.msoControlButton, Type.Missing, Type.Missing, Type.Missing, true);
            button.Caption = caption;
            button.Click += delegate (CommandBarButton b, ref bool cancel) { action(false); };
        }

        /// <summary>The Debug command bar: a button pressed while its State is down.</summary>
        void ShowToolbar()
        {
            toolbar.Items.Clear();
            foreach (CommandBarButton button in debugBar.Controls)
            {
                CommandBarButton pressed = button;
                var item = new ToolStripButton(button.Caption) { Visible = button.Visible, Checked = button.State == MsoButtonState.msoButtonDown };
                item.Click += delegate { Run(pressed.Execute); };
                toolbar.Items.Add(item);
            }
        }

        void ShowSource()
        {
            Stop stop = Dte.Debugger.Current;
            source.Items.Clear();
            for (int i = 0; i < session.Source.Length; i++)
                source.Items.Add((stop != null && stop.Line == i + 1 ? "=> " : "   ") + (i + 1).ToString().PadLeft(4) + "  " + session.Source[i]);
            if (stop != null)
                source.SelectedIndex = stop.Line - 1;
            status.Items[0].Text = stop == null ? "Design mode" : "Break in " + stop.Function + " (" + stop.Language + "), line " + stop.Line;
        }

        public void AddCommand(string name, string text, IDTCommandTarget target)
        {
            tools.DropDownItems.Add(text, null, delegate
            {
                Run(() =>
                {
                    var commandStatus = vsCommandStatus.vsCommandStatusUnsupported;
                    object commandText = null, varIn = null, varOut = null;
                    bool handled = false;
                    target.QueryStatus(name, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, ref commandStatus, ref commandText);
                    if ((commandStatus & vsCommandStatus.vsCommandStatusEnabled) != 0)
                        target.Exec(name, vsCommandExecOption.vsCommandExecOptionDoDefault, ref varIn, ref varOut, ref handled);
                    status.Items[0].Text = name + (handled ? ": handled" : ": not handled");
                });
            });
        }

        /// <summary>An add-in's failure is reported, as the IDE would, and the IDE goes on.</summary>
        static void Run(Action action)
        {
            try
            {
                action();
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e);
            }
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            Action<bool> action = null;
            switch (keyData)
            {
                case Keys.F5: action = Dte.Debugger.Go; break;
                case Keys.F5 | Keys.Shift: action = Dte.Debugger.Stop; break;
                case Keys.F10: action = Dte.Debugger.StepOver; break;
                case Keys.F11: action = Dte.Debugger.StepInto; break;
                case Keys.F11 | Keys.Shift: action = Dte.Debugger.StepOut; break;
            }
            if (action == null)
                return base.ProcessCmdKey(ref msg, keyData);
            Run(() => action(false));
            return true;
        }

        [STAThread]
        static void Main(string[] args)
        {
            System.Windows.Forms.Application.Run(new MainWindow(args[0], args[1]));
        }
    }
}
