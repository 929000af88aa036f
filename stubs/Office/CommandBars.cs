// Stand-in for Microsoft.Office.Core's command bars as the IDE gives them to an add-in: named bars
// holding buttons with a caption, a visibility, an up/down state and a Click event. The IDE draws
// them and listens to Changed.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Core
{
    public enum MsoButtonState { msoButtonUp = 0, msoButtonDown = -1 }

    public enum MsoControlType { msoControlButton = 1 }

    public delegate void _CommandBarButtonEvents_ClickEventHandler(CommandBarButton Ctrl, ref bool CancelDefault);

    public class CommandBars
    {
        readonly Dictionary<string, CommandBar> bars = new Dictionary<string, CommandBar>();

        public CommandBar this[object index]
        {
            get
            {
                string name = (string)index;
                if (!bars.ContainsKey(name))
                    bars[name] = new CommandBar(name);
                return bars[name];
            }
        }
    }

    public class CommandBar
    {
        public CommandBar(string name)
        {
            Name = name;
            Controls = new CommandBarControls();
        }

        public string Name { get; private set; }
        public CommandBarControls Controls { get; private set; }
    }

    public class CommandBarControls : IEnumerable
    {
        readonly List<CommandBarControl> controls = new List<CommandBarControl>();

        /// <summary>Raised with the control added, or with null when a control changed.</summary>
        public event Action<CommandBarControl> Changed;

        public int Count { get { return controls.Count; } }

        public CommandBarControl Add(object Type, object Id, object Parameter, object Before, object Temporary)
        {
            var button = new CommandBarButton();
            button.Changed += delegate { if (Changed != null) Changed(null); };
            controls.Add(button);
            if (Changed != null)
                Changed(button);
            return button;
        }

        public IEnumerator GetEnumerator()
        {
            return controls.GetEnumerator();
        }
    }

    public class CommandBarControl
    {
        string caption = "";
        bool visible = true;

        public event EventHandler Changed;

        public string Caption { get { return caption; } set { caption = value; OnChanged(); } }
        public bool Visible { get { return visible; } set { visible = value; OnChanged(); } }

        protected void OnChanged()
        {
            if (Changed != null)
                Changed(this, EventArgs.Empty);
        }
    }

    public class CommandBarButton : CommandBarControl
    {
        MsoButtonState state;

        public event _CommandBarButtonEvents_ClickEventHandler Click;

        public MsoButtonState State { get { return state; } set { state = value; OnChanged(); } }

        /// <summary>What the IDE calls when the button is pressed.</summary>
        public void Execute()
        {
            bool cancel = false;
            if (Click != null)
                Click(this, ref cancel);
        }
    }
}
