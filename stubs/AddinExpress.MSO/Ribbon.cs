// Stand-in for the Add-in Express ribbon components (Add-in Express, not served here): tabs, groups, buttons, menus,
// drop-downs, commands and context menus, the IRibbonControl / IRibbonUI Office hands to callbacks, and the ribbon
// XML the module gives Office. Office's side (a click, opening a dynamic menu, picking a drop-down item, asking a
// property) is the public Click / Open / Select / GetProperty methods.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Xml.Linq;

namespace AddinExpress.MSO
{
    public interface IRibbonControl
    {
        object Context { get; }
        string Id { get; }
        string Tag { get; }
    }

    public interface IRibbonUI
    {
        void Invalidate();
        void InvalidateControl(string ControlID);
        void InvalidateControlMso(string ControlID);
    }

    /// <summary>No ribbon is drawn here, so there is nothing to redraw.</summary>
    internal sealed class ADXRibbonUI : IRibbonUI
    {
        public void Invalidate() { }
        public void InvalidateControl(string ControlID) { }
        public void InvalidateControlMso(string ControlID) { }
    }

    /// <summary>The clicked control, as Add-in Express and Office callbacks both see it.</summary>
    internal sealed class RibbonControl : IRibbonControl, Microsoft.Office.Core.IRibbonControl
    {
        public RibbonControl(string id, object context, string tag)
        {
            Id = id;
            Context = context;
            Tag = tag;
        }

        public object Context { get; }
        public string Id { get; }
        public string Tag { get; }
    }

    public delegate void ADXRibbonOnAction_EventHandler(object sender, IRibbonControl control, bool pressed);
    public delegate void ADXRibbonOnActionSelected_EventHandler(object sender, IRibbonControl control, string selectedId, int selectedIndex);
    public delegate void ADXRibbonCreateMenu_EventHandler(object sender, ADXRibbonCreateMenuEventArgs e);
    public delegate void ADXRibbonPropertyChanging_EventHandler(object sender, ADXRibbonPropertyChangingEventArgs e);

    [Flags]
    public enum ADXRibbons : long
    {
        None = 0,
        msrOutlookMailRead = 1L << 12,
        msrOutlookMailCompose = 1L << 13,
        msrOutlookMeetingRequestSend = 1L << 17,
        msrOutlookExplorer = 1L << 24
    }

    public enum ADXRibbonXControlSize
    {
        ADXRibbonXControlSizeRegular = 0,
        Regular = 0,
        Large = 1
    }

    public enum ADXRibbonControlPropertyType
    {
        Caption,
        Enabled,
        Visible,
        Pressed,
        ScreenTip,
        SuperTip
    }

    public class ADXRibbonPropertyChangingEventArgs : EventArgs
    {
        public ADXRibbonPropertyChangingEventArgs(ADXRibbonControlPropertyType propertyType, object context, object value)
        {
            PropertyType = propertyType;
            Context = context;
            Value = value;
        }

        public ADXRibbonControlPropertyType PropertyType { get; }
        public object Context { get; }
        public object Value { get; set; }
    }

    public class ADXRibbonControls : Collection<ADXRibbonComponent>
    {
    }

    /// <summary>What every ribbon component holds.</summary>
    public abstract class ADXRibbonComponent : Component
    {
        protected ADXRibbonComponent()
        {
        }

        protected ADXRibbonComponent(IContainer container) => container?.Add(this);

        public string Id { get; set; }
        public string IdMso { get; set; }
        public string Caption { get; set; }
        public string Description { get; set; }
        public string ScreenTip { get; set; }
        public string SuperTip { get; set; }
        public string ImageMso { get; set; }
        public Color ImageTransparentColor { get; set; }
        public ADXRibbons Ribbons { get; set; }
        public ADXRibbonXControlSize Size { get; set; }
        public string InsertAfterIdMso { get; set; }
        public bool Shared { get; set; }
        public bool AutoScale { get; set; }
        public string Context { get; set; }
        public bool Visible { get; set; } = true;
        public bool Enabled { get; set; } = true;
        public object Tag2 { get; set; }
        public ADXRibbonControls Controls { get; } = new ADXRibbonControls();

        public event ADXRibbonPropertyChanging_EventHandler PropertyChanging;

        /// <summary>Office asks a property of the control for a context (a getVisible / getEnabled callback).</summary>
        public object GetProperty(ADXRibbonControlPropertyType propertyType, object context)
        {
            object value = propertyType == ADXRibbonControlPropertyType.Visible ? Visible
                : propertyType == ADXRibbonControlPropertyType.Enabled ? (object)Enabled : Caption;
            var e = new ADXRibbonPropertyChangingEventArgs(propertyType, context, value);
            PropertyChanging?.Invoke(this, e);
            return e.Value;
        }

        internal IRibbonControl ToControl(object context) => new RibbonControl(Id ?? IdMso, context, Id);

        internal abstract string XmlName { get; }
    }

    public class ADXRibbonTab : ADXRibbonComponent
    {
        public ADXRibbonTab() { }
        public ADXRibbonTab(IContainer container) : base(container) { }
        internal override string XmlName => "tab";
    }

    public class ADXRibbonGroup : ADXRibbonComponent
    {
        public ADXRibbonGroup() { }
        public ADXRibbonGroup(IContainer container) : base(container) { }
        internal override string XmlName => "group";
    }

    public class ADXRibbonButton : ADXRibbonComponent
    {
        public ADXRibbonButton() { }
        public ADXRibbonButton(IContainer container) : base(container) { }

        public bool ToggleButton { get; set; }
        public bool Pressed { get; set; }

        public event ADXRibbonOnAction_EventHandler OnClick;

        /// <summary>Office clicks the button; context is the window or selection it was clicked in.</summary>
        public void Click(object context = null)
        {
            if (!Enabled)
                return;
            if (ToggleButton)
                Pressed = !Pressed;
            OnClick?.Invoke(this, ToControl(context), Pressed);
        }

        internal override string XmlName => ToggleButton ? "toggleButton" : "button";
    }

    public class ADXRibbonCreateMenuEventArgs : EventArgs
    {
        public List<ADXRibbonComponent> Controls { get; } = new List<ADXRibbonComponent>();
        public void Clear() => Controls.Clear();
        public void AddControl(ADXRibbonComponent control) => Controls.Add(control);
        public bool Contains(string id) => Controls.Any(c => c.Id == id);
    }

    public class ADXRibbonMenu : ADXRibbonComponent
    {
        public ADXRibbonMenu() { }
        public ADXRibbonMenu(IContainer container) : base(container) { }

        public bool Dynamic { get; set; }

        public event ADXRibbonCreateMenu_EventHandler OnCreate;

        /// <summary>Office opens the menu: a dynamic menu is built now, by its OnCreate handlers.</summary>
        public IList<ADXRibbonComponent> Open()
        {
            if (!Dynamic)
                return Controls;
            var e = new ADXRibbonCreateMenuEventArgs();
            e.Controls.AddRange(Controls);
            OnCreate?.Invoke(this, e);
            Controls.Clear();
            foreach (var control in e.Controls)
                Controls.Add(control);
            return Controls;
        }

        internal override string XmlName => Dynamic ? "dynamicMenu" : "menu";
    }

    public class ADXRibbonItem : ADXRibbonComponent
    {
        public ADXRibbonItem() { }
        public ADXRibbonItem(IContainer container) : base(container) { }
        internal override string XmlName => "item";
    }

    public class ADXRibbonItems : Collection<ADXRibbonItem>
    {
    }

    public class ADXRibbonCustomDropDown : ADXRibbonComponent
    {
        public ADXRibbonCustomDropDown() { }
        public ADXRibbonCustomDropDown(IContainer container) : base(container) { }

        public ADXRibbonItems Items { get; } = new ADXRibbonItems();

        public event ADXRibbonOnActionSelected_EventHandler OnAction;

        /// <summary>Office picks an item of the drop-down.</summary>
        public void Select(int selectedIndex, object context = null) =>
            OnAction?.Invoke(this, ToControl(context), Items[selectedIndex].Id, selectedIndex);

        internal override string XmlName => "dropDown";
    }

    public class ADXRibbonDropDown : ADXRibbonCustomDropDown
    {
        public ADXRibbonDropDown() { }
        public ADXRibbonDropDown(IContainer container) : base(container) { }
    }

    /// <summary>Repurposes a built-in Office command (IdMso).</summary>
    public class ADXRibbonCommand : ADXRibbonComponent
    {
        public ADXRibbonCommand() { }
        public ADXRibbonCommand(IContainer container) : base(container) { }
        internal override string XmlName => "command";
    }

    public class ADXRibbonContextMenu : ADXRibbonComponent
    {
        public ADXRibbonContextMenu() { }
        public ADXRibbonContextMenu(IContainer container) : base(container) { }

        public List<string> ContextMenuNames { get; } = new List<string>();
        internal override string XmlName => "contextMenu";
    }

    /// <summary>The customUI XML Office reads: commands, tabs (with their groups and controls) and context menus.</summary>
    internal static class RibbonXmlBuilder
    {
        private static readonly XNamespace Ns = "http://schemas.microsoft.com/office/2009/07/customui";

        public static string Build(IEnumerable<ADXRibbonComponent> components)
        {
            var all = components.ToList();
            var root = new XElement(Ns + "customUI",
                new XElement(Ns + "commands", all.OfType<ADXRibbonCommand>().Select(Element)),
                new XElement(Ns + "ribbon", new XElement(Ns + "tabs", all.OfType<ADXRibbonTab>().Select(Element))),
                new XElement(Ns + "contextMenus", all.OfType<ADXRibbonContextMenu>().SelectMany(m =>
                    m.ContextMenuNames.Select(name => new XElement(Ns + "contextMenu", new XAttribute("idMso", name),
                        m.Controls.Select(Element))))));
            return root.ToString();
        }

        private static XElement Element(ADXRibbonComponent c)
        {
            var e = new XElement(Ns + c.XmlName);
            if (!string.IsNullOrEmpty(c.IdMso))
                e.SetAttributeValue("idMso", c.IdMso);
            else
                e.SetAttributeValue("id", c.Id);
            if (c is ADXRibbonCommand)
            {
                e.SetAttributeValue("onAction", "OnAction_Callback");
                e.SetAttributeValue("getEnabled", "getEnabled_Callback");
                return e;
            }
            e.SetAttributeValue("label", c.Caption);
            e.SetAttributeValue("insertAfterMso", c.InsertAfterIdMso);
            e.SetAttributeValue("imageMso", c.ImageMso);
            e.SetAttributeValue("visible", c.Visible ? "true" : "false");
            e.SetAttributeValue("enabled", c.Enabled ? "true" : "false");
            if (c is ADXRibbonButton)
                e.SetAttributeValue("onAction", "OnClick_Callback");
            e.Add(c.Controls.Select(Element));
            return e;
        }
    }
}
