// Stand-in for the IDE's user-control host: the control a tool window holds, which creates a
// UserControl from an assembly and class name and fills itself with it.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace VSUserControlHostLib
{
    public interface IVSUserControlHostCtl
    {
        object HostUserControl(string Assembly, string Class);
    }

    [ProgId("VSUserControlHost.VSUserControlHostCtl")]
    public class VSUserControlHostCtl : UserControl, IVSUserControlHostCtl
    {
        /// <summary>An assembly already loaded from that path is used as it is, so its statics are shared.</summary>
        public object HostUserControl(string Assembly, string Class)
        {
            string path = Path.GetFullPath(Assembly);
            Assembly loaded = AppDomain.CurrentDomain.GetAssemblies()
                .FirstOrDefault(a => !a.IsDynamic && a.Location != "" && Path.GetFullPath(a.Location) == path)
                ?? System.Reflection.Assembly.LoadFrom(path);
            var control = (Control)loaded.CreateInstance(Class);
            control.Dock = DockStyle.Fill;
            Controls.Add(control);
            return control;
        }
    }
}
