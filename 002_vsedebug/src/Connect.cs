/*
 * Registers the debugging add-in with the development environment and wires up its user interface.
 * On connection it gives the DTE and debugger objects to the shared VSEUtil state and loads
 * settings from a file in the directory named by the add-in's registry key. It then hosts four
 * tool-window controls through a user-control host and pairs each with a Debug toolbar button that
 * routes clicks back to that control. A Settings button opens a dialog whose accepted values are
 * copied into VSEUtil, applied to the four controls' timers and written back to the same settings
 * file. The named command is registered, reported as enabled and accepted by Exec, which does
 * nothing more.
 */
using System;
using Microsoft.Office.Core;
using EnvDTE;
using SynapticEffect.Forms;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Extensibility;

namespace vsedebug
{
	/// <summary>The object for implementing an Add-in.</summary>
	/// <seealso class='IDTExtensibility2' />
	[GuidAttribute("A0397BFF-5E4C-4419-9C4C-68BFD51AB452"), ProgId("vsedebug.Connect")]
    public class Connect : IDTExtensibility2 , IDTCommandTarget 
	{
        
        public Connect()
		{
		}

        /// <summary>
        /// Kept for the whole connection; OnConnection also hands it to VSEUtil, which the hosted
        /// controls read from their constructors.
        /// </summary>
        private EnvDTE._DTE applicationObject;
        private EnvDTE.AddIn addInInstance;
        /// <summary>
        /// The tool windows and their host controls come from CreateToolWindow's out parameters;
        /// each window is also stored in the matching control class's static ControlWindow.
        /// </summary>
        private EnvDTE.Window AutosWindow;
        private EnvDTE.Window LocalsWindow;
        private EnvDTE.Window WatchesWindow;
        private EnvDTE.Window ThisWindow;
        private VSUserControlHostLib.IVSUserControlHostCtl AutosControl;
        private VSUserControlHostLib.IVSUserControlHostCtl LocalsControl;
        private VSUserControlHostLib.IVSUserControlHostCtl WatchesControl;
        private VSUserControlHostLib.IVSUserControlHostCtl ThisControl;
        /// <summary>
        /// The same button objects are stored in each control class's static ControlWindowButton,
        /// which shows and toggles them.
        /// </summary>
        private Microsoft.Office.Core.CommandBarControl localsbutton;
        private Microsoft.Office.Core.CommandBarControl autosbutton;
        private Microsoft.Office.Core.CommandBarControl watchesbutton;
        private Microsoft.Office.Core.CommandBarControl thisbutton;
        private Microsoft.Office.Core.CommandBarControl settingsbutton;

        /// <summary>
        /// The dialog starts from the current VSEUtil values. Nothing is applied or saved when it
        /// reports ItemsPerDivision as -1.
        /// </summary>
        public void SettingsButton_Click(Microsoft.Office.Core.CommandBarButton button, ref bool handled)
        {
            VSEDebugSettings dialog = new VSEDebugSettings(VSEUtil.delaymode, VSEUtil.UpdateDelay, VSEUtil.ElementsPerDivision, VSEUtil.AutosLinesBefore, VSEUtil.AutosLinesAfter, VSEUtil.DisplayFont);
            dialog.ShowDialog();
            if (dialog.ItemsPerDivision != -1)
            {
                VSEUtil.delaymode = dialog.DMode;
                VSEUtil.UpdateDelay = dialog.DelayInMillsecs;
                VSEUtil.DisplayFont = dialog.DFont;
                // Each control class shares one static timer, so this changes the interval of all
                // four windows, whichever instance created them.
                VSELocals.SetIntervalNoRestart(VSEUtil.UpdateDelay);
                VSEAutos.SetIntervalNoRestart(VSEUtil.UpdateDelay);
                VSEWatches.SetIntervalNoRestart(VSEUtil.UpdateDelay);
                VSEThis.SetIntervalNoRestart(VSEUtil.UpdateDelay);
                VSEUtil.ElementsPerDivision = dialog.ItemsPerDivision;
                // The settings file sits in the directory named by SatelliteDLLPath, the same
                // place OnConnection reads it from; the path is built by plain concatenation, so
                // that value needs its trailing separator.
                Microsoft.Win32.RegistryKey rkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\VisualStudio\7.0\AddIns\vsedebug.Connect");
                string BaseDirectory = (string)rkey.GetValue("SatelliteDLLPath");
                rkey.Close();
                VSEUtil.WriteSettingsFile(BaseDirectory + "Settings.txt");
            }
        }

        /// <summary>
        /// Reads the settings, compiles the scripts, makes the four tool windows with a Debug
        /// toolbar button each (shown on the first Go) and the Settings button, and registers the
        /// add-in's command.
        /// </summary>
        public void OnConnection(object application, Extensibility.ext_ConnectMode connectMode, object addInInst, ref System.Array custom)
        {
            applicationObject = (EnvDTE._DTE)application;
            addInInstance = (EnvDTE.AddIn)addInInst;
            // Must come before CreateToolWindow, because the hosted controls' constructors read
            // VSEUtil.ApplicationObject to subscribe to debugger events.
            VSEUtil.ApplicationObject = applicationObject;
            VSEUtil.VSDebugger = applicationObject.Debugger;
            Microsoft.Win32.RegistryKey rkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\VisualStudio\7.0\AddIns\vsedebug.Connect");
            // Settings are loaded before any window is created, so controls built below see the
            // configured delays, line counts and font.
            VSEUtil.ReadSettingsFile((string)rkey.GetValue("SatelliteDLLPath") + "Settings.txt");
            rkey.Close();
            VSEDebugEvaluator.DebugScripts = new VSEDebugScript();

            CommandBar debugbar = ((CommandBars)applicationObject.CommandBars)["Debug"];
            // The returned object is the control instance the host created; its
            // CommandBarButtonClick becomes the button's click handler.
            VSELocals locals = (VSELocals)CreateToolWindow("VSE Locals", "{7C4D7A9B-1F0E-4B7A-9C62-0D5E3A1B2C41}", "vsedebug.VSELocals", out LocalsWindow, out LocalsControl);
            // ControlWindow is static and set only after the control exists, so the control's
            // constructor cannot use it; updates that test ControlWindow.Visible rely on it being
            // set here.
            VSELocals.ControlWindow = LocalsWindow;
            // Created hidden; the control makes it visible when the debugger enters run mode.
            VSELocals.ControlWindowButton = AddButton(debugbar, "VSE Locals", new _CommandBarButtonEvents_ClickEventHandler(locals.CommandBarButtonClick), false);
            localsbutton = VSELocals.ControlWindowButton;
            VSEAutos autos = (VSEAutos)CreateToolWindow("VSE Autos", "{7C4D7A9B-1F0E-4B7A-9C62-0D5E3A1B2C42}", "vsedebug.VSEAutos", out AutosWindow, out AutosControl);
            VSEAutos.ControlWindow = AutosWindow;
            VSEAutos.ControlWindowButton = AddButton(debugbar, "VSE Autos", new _CommandBarButtonEvents_ClickEventHandler(autos.CommandBarButtonClick), false);
            autosbutton = VSEAutos.ControlWindowButton;
            VSEWatches watches = (VSEWatches)CreateToolWindow("VSE Watches", "{7C4D7A9B-1F0E-4B7A-9C62-0D5E3A1B2C43}", "vsedebug.VSEWatches", out WatchesWindow, out WatchesControl);
            VSEWatches.ControlWindow = WatchesWindow;
            VSEWatches.ControlWindowButton = AddButton(debugbar, "VSE Watches", new _CommandBarButtonEvents_ClickEventHandler(watches.CommandBarButtonClick), false);
            watchesbutton = VSEWatches.ControlWindowButton;
            VSEThis thiswindow = (VSEThis)CreateToolWindow("VSE This", "{7C4D7A9B-1F0E-4B7A-9C62-0D5E3A1B2C44}", "vsedebug.VSEThis", out ThisWindow, out ThisControl);
            VSEThis.ControlWindow = ThisWindow;
            VSEThis.ControlWindowButton = AddButton(debugbar, "VSE This", new _CommandBarButtonEvents_ClickEventHandler(thiswindow.CommandBarButtonClick), false);
            thisbutton = VSEThis.ControlWindowButton;
            // Unlike the four window buttons, the Settings button is visible at once.
            settingsbutton = AddButton(debugbar, "VSE Settings", new _CommandBarButtonEvents_ClickEventHandler(SettingsButton_Click), true);

            object[] contextGUIDS = new object[] { };
            // The empty context array and the Supported plus Enabled status register the command
            // as always available; QueryStatus and Exec later match it by the full name built from
            // the ProgId and this command name.
            applicationObject.Commands.AddNamedCommand(addInInstance, "vsedebug", "vsedebug", "Executes the command for vsedebug", true, 59, ref contextGUIDS, (int)vsCommandStatus.vsCommandStatusSupported + (int)vsCommandStatus.vsCommandStatusEnabled);
        }

        /// <summary>A tool window holding the user-control host, which holds the add-in's control.</summary>
        private object CreateToolWindow(string caption, string guid, string classname, out EnvDTE.Window window, out VSUserControlHostLib.IVSUserControlHostCtl control)
        {
            object docobj = null;
            // docobj receives the user-control host, which is then asked to load the named class
            // from this add-in's own assembly file.
            window = applicationObject.Windows.CreateToolWindow(addInInstance, "VSUserControlHost.VSUserControlHostCtl", caption, guid, ref docobj);
            control = (VSUserControlHostLib.IVSUserControlHostCtl)docobj;
            return control.HostUserControl(System.Reflection.Assembly.GetExecutingAssembly().Location, classname);
        }

        private CommandBarButton AddButton(CommandBar bar, string caption, _CommandBarButtonEvents_ClickEventHandler click, bool visible)
        {
            // The final true makes the button temporary, so Office does not persist it and
            // OnConnection adds it again each session.
            CommandBarButton button = (CommandBarButton)bar.Controls.Add(MsoControlType.msoControlButton, System.Type.Missing, System.Type.Missing, System.Type.Missing, true);
            button.Caption = caption;
            button.Visible = visible;
            button.Click += click;
            return button;
        }

        public void OnDisconnection(Extensibility.ext_DisconnectMode disconnectMode, ref System.Array custom)
		{
		}

		public void OnAddInsUpdate(ref System.Array custom)
		{
		}

		public void OnStartupComplete(ref System.Array custom)
		{
		}

		public void OnBeginShutdown(ref System.Array custom)
		{
		}

		/// <summary>
		/// Only the add-in's own command, asked for status without text, is reported as supported
		/// and enabled; every other query leaves status as it came in.
		/// </summary>
		public void QueryStatus(string commandName, EnvDTE.vsCommandStatusTextWanted neededText, ref EnvDTE.vsCommandStatus status, ref object commandText)
		{
			if(neededText == EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone)
			{
				if(commandName == "vsedebug.Connect.vsedebug")
				{
					status = EnvDTE.vsCommandStatus.vsCommandStatusSupported|EnvDTE.vsCommandStatus.vsCommandStatusEnabled;
					return;
				}
			}
		}

		public void Exec(string commandName, EnvDTE.vsCommandExecOption executeOption, ref object varIn, ref object varOut, ref bool handled)
		{
			// The add-in's command with the default option is marked handled and does nothing
			// else; everything else is left unhandled.
			handled = false;
			if(executeOption == EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault)
			{
				if(commandName == "vsedebug.Connect.vsedebug")
				{
					handled = true;
					return;
				}
			}
		}
    }
}
