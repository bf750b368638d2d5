// Stand-in for the Add-in Express command-bar components and keyboard shortcuts (Add-in Express, not served here):
// a context menu with its buttons and a keyboard shortcut. Office's side (clicking a button, pressing the keys) is
// the public Execute methods.
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;

namespace AddinExpress.MSO
{
    public delegate void ADXClick_EventHandler(object sender);
    public delegate void ADXAction_EventHandler(object sender);

    public enum ADXMsoButtonStyle
    {
        msoButtonAutomatic = 0,
        msoButtonIcon = 1,
        msoButtonCaption = 2,
        msoButtonIconAndCaption = 3
    }

    public class ADXCommandBarControls : Collection<ADXCommandBarButton>
    {
    }

    public class ADXContextMenu : Component
    {
        public ADXContextMenu() { }
        public ADXContextMenu(IContainer container) => container?.Add(this);

        public string CommandBarName { get; set; }
        public string CommandBarTag { get; set; }
        public ADXOfficeHostApp SupportedApp { get; set; }
        public ADXOfficeHostApp SupportedApps { get; set; }
        public int UpdateCounter { get; set; }
        public ADXCommandBarControls Controls { get; } = new ADXCommandBarControls();
    }

    public class ADXCommandBarButton : Component
    {
        public ADXCommandBarButton() { }
        public ADXCommandBarButton(IContainer container) => container?.Add(this);

        public string Caption { get; set; }
        public string ControlTag { get; set; }
        public int FaceID { get; set; }
        public Color ImageTransparentColor { get; set; }
        public ADXMsoButtonStyle Style { get; set; }
        public bool Temporary { get; set; }
        public int UpdateCounter { get; set; }
        public bool Visible { get; set; } = true;
        public bool Enabled { get; set; } = true;

        public event ADXClick_EventHandler Click;

        /// <summary>Office clicks the button.</summary>
        public void Execute()
        {
            if (Enabled)
                Click?.Invoke(this);
        }
    }

    public class ADXKeyboardShortcut : Component
    {
        public ADXKeyboardShortcut() { }
        public ADXKeyboardShortcut(IContainer container) => container?.Add(this);

        public string ShortcutText { get; set; }
        public bool Enabled { get; set; } = true;
        public ADXOfficeHostApp SupportedApps { get; set; }

        public event ADXAction_EventHandler Action;

        /// <summary>The user presses the keys: an enabled shortcut runs its Action.</summary>
        public void Execute()
        {
            if (Enabled)
                Action?.Invoke(this);
        }
    }
}
