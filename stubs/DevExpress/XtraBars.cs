// Stand-in for DevExpress.XtraBars and DevExpress.XtraBars.Navigation (DevExpress WinForms, not
// served by NuGet): the bar manager with its bars and items, and the tab pane, as thin classes over
// Windows Forms (ToolStrip, TabControl). Only the members that 004 Saldenabgleich calls.
// BarManager.EndInit builds one ToolStrip per visible bar into the dock control of its side.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars
{
    public enum BarCanDockStyle { Floating, Left, Top, Right, Bottom, Standalone, All }

    public enum BarDockStyle { None, Left, Top, Right, Bottom, Standalone }

    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);

    public class ItemClickEventArgs : EventArgs
    {
        public ItemClickEventArgs(BarItem item) { Item = item; }

        public BarItem Item { get; }
    }

    public class BarItemImageOptions
    {
        public Image Image { get; set; }
        public Image LargeImage { get; set; }
    }

    public abstract class BarItem : Component
    {
        private bool _enabled = true;
        private string _caption = "";

        public string Name { get; set; }
        public int Id { get; set; }
        public string Caption { get => _caption; set { _caption = value; if (ToolItem != null && !(this is BarEditItem)) ToolItem.Text = value; } }
        public BarItemImageOptions ImageOptions { get; } = new BarItemImageOptions();

        public bool Enabled
        {
            get => _enabled;
            set { _enabled = value; if (ToolItem != null) ToolItem.Enabled = value; }
        }

        public event ItemClickEventHandler ItemClick;
        public event ItemClickEventHandler ItemDoubleClick;

        /// <summary>The Windows Forms item that shows this bar item, once the bar is built.</summary>
        internal ToolStripItem ToolItem { get; private set; }

        internal ToolStripItem BuildToolItem()
        {
            ToolItem = CreateToolItem();
            ToolItem.Name = Name;
            ToolItem.Enabled = _enabled;
            ToolItem.Click += (s, e) => ItemClick?.Invoke(this, new ItemClickEventArgs(this));
            ToolItem.DoubleClickEnabled = true;
            ToolItem.DoubleClick += (s, e) => ItemDoubleClick?.Invoke(this, new ItemClickEventArgs(this));
            return ToolItem;
        }

        protected abstract ToolStripItem CreateToolItem();
    }

    public class BarButtonItem : BarItem
    {
        protected override ToolStripItem CreateToolItem()
        {
            return new ToolStripButton(Caption, ImageOptions.Image) { DisplayStyle = ToolStripItemDisplayStyle.ImageAndText };
        }
    }

    public class BarStaticItem : BarItem
    {
        public int LeftIndent { get; set; }

        protected override ToolStripItem CreateToolItem()
        {
            return new ToolStripLabel(Caption) { Margin = new Padding(LeftIndent, 1, 0, 2) };
        }
    }

    /// <summary>A bar item that hosts an editor; its repository item (Edit) says which.</summary>
    public class BarEditItem : BarItem
    {
        private object _editValue;
        private SuperToolTip _superTip;
        private bool _updating;

        public RepositoryItem Edit { get; set; }
        public Size Size { get; set; }
        public event EventHandler EditValueChanged;

        public object EditValue
        {
            get => _editValue;
            set
            {
                if (Equals(_editValue, value))
                    return;
                _editValue = value;
                ShowEditValue();
                EditValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public SuperToolTip SuperTip
        {
            get => _superTip;
            set
            {
                _superTip = value;
                if (value != null)
                    value.Changed += ShowSuperTip;
                ShowSuperTip();
            }
        }

        private void ShowSuperTip()
        {
            if (ToolItem != null)
                ToolItem.ToolTipText = _superTip?.Text;
        }

        private void ShowEditValue()
        {
            if (ToolItem == null || _updating)
                return;
            _updating = true;
            if (ToolItem is ToolStripComboBox cbx && Edit is RepositoryItemComboBox combo)
            {
                cbx.Items.Clear();
                cbx.Items.AddRange(combo.Items.ToArray());
                cbx.SelectedItem = _editValue;
            }
            else
                ToolItem.Text = Convert.ToString(_editValue);
            _updating = false;
        }

        protected override ToolStripItem CreateToolItem()
        {
            int width = Size.Width > 0 ? Size.Width : 100;
            ToolStripItem item;
            if (Edit is RepositoryItemComboBox combo)
            {
                var cbx = new ToolStripComboBox { AutoSize = false, Width = width };
                if (combo.TextEditStyle != TextEditStyles.Standard)
                    cbx.DropDownStyle = ComboBoxStyle.DropDownList;
                // The items are read when the list opens, so Items.Add/Clear after the build show.
                cbx.DropDown += (s, e) => ShowEditValue();
                cbx.SelectedIndexChanged += (s, e) => { if (!_updating) EditValue = cbx.SelectedItem; };
                item = cbx;
            }
            else if (Edit is RepositoryItemTextEdit text)
            {
                var txt = new ToolStripTextBox { AutoSize = false, Size = new Size(width, 21), ReadOnly = text.ReadOnly };
                txt.TextChanged += (s, e) => { if (!_updating) EditValue = txt.Text; };
                item = txt;
            }
            else
            {
                item = new ToolStripLabel();
            }
            return item;
        }

        internal void AfterBuild()
        {
            ShowEditValue();
            ShowSuperTip();
        }
    }

    public class LinkPersistInfo
    {
        public LinkPersistInfo(BarItem item) : this(item, false) { }

        public LinkPersistInfo(BarItem item, bool beginGroup)
        {
            Item = item;
            BeginGroup = beginGroup;
        }

        public BarItem Item { get; }
        public bool BeginGroup { get; }
    }

    public class LinksInfo : List<LinkPersistInfo>
    {
    }

    public class BarOptions
    {
        public bool AllowQuickCustomization { get; set; } = true;
        public bool DrawDragBorder { get; set; } = true;
        public bool MultiLine { get; set; }
        public bool UseWholeRow { get; set; }
    }

    public class Bar
    {
        public string BarName { get; set; }
        public string Text { get; set; }
        public BarCanDockStyle CanDockStyle { get; set; }
        public int DockCol { get; set; }
        public int DockRow { get; set; }
        public BarDockStyle DockStyle { get; set; }
        public bool Visible { get; set; } = true;
        public LinksInfo LinksPersistInfo { get; } = new LinksInfo();
        public BarOptions OptionsBar { get; } = new BarOptions();

        internal ToolStrip BuildToolStrip()
        {
            var strip = new ToolStrip { Name = BarName, Text = Text, Dock = System.Windows.Forms.DockStyle.Fill, GripStyle = ToolStripGripStyle.Hidden, Font = Control.DefaultFont };
            foreach (var link in LinksPersistInfo)
            {
                if (link.BeginGroup && strip.Items.Count > 0)
                    strip.Items.Add(new ToolStripSeparator());
                strip.Items.Add(link.Item.BuildToolItem());
                (link.Item as BarEditItem)?.AfterBuild();
            }
            return strip;
        }
    }

    public class Bars : List<Bar>
    {
    }

    public class BarItems : List<BarItem>
    {
    }

    public class BarDockControl : Panel
    {
        public BarManager Manager { get; set; }
    }

    public class BarDockControls : List<BarDockControl>
    {
    }

    public class BarManager : Component, ISupportInitialize
    {
        public BarManager() { }

        public BarManager(IContainer container) : this()
        {
            container?.Add(this);
        }

        public Bars Bars { get; } = new Bars();
        public BarDockControls DockControls { get; } = new BarDockControls();
        public BarItems Items { get; } = new BarItems();
        public RepositoryItemCollection RepositoryItems { get; } = new RepositoryItemCollection();
        public Control Form { get; set; }
        public Bar MainMenu { get; set; }
        public Bar StatusBar { get; set; }
        public int MaxItemId { get; set; }

        public void BeginInit() { }

        public void EndInit()
        {
            foreach (var bar in Bars.Where(b => b.Visible))
            {
                var side = bar.DockStyle == BarDockStyle.Bottom ? DockStyle.Bottom : DockStyle.Top;
                var dock = DockControls.FirstOrDefault(d => d.Dock == side);
                if (dock != null)
                    dock.Controls.Add(bar.BuildToolStrip());
            }
        }
    }
}

namespace DevExpress.XtraBars.Navigation
{
    public class NavigationPageBase : TabPage
    {
        public string Caption { get => Text; set => Text = value; }
    }

    public class TabNavigationPage : NavigationPageBase
    {
    }

    public class TabPaneAppearance
    {
        public AppearanceObject Hovered { get; } = new AppearanceObject();
        public AppearanceObject Pressed { get; } = new AppearanceObject();
    }

    public class NavigationPageCollection
    {
        private readonly TabControl _owner;

        internal NavigationPageCollection(TabControl owner) { _owner = owner; }

        public void AddRange(NavigationPageBase[] pages)
        {
            foreach (var page in pages)
                if (!_owner.TabPages.Contains(page))
                    _owner.TabPages.Add(page);
        }

        public int Count => _owner.TabPages.Count;
        public NavigationPageBase this[int index] => (NavigationPageBase)_owner.TabPages[index];
    }

    public class TabPane : TabControl, ISupportInitialize
    {
        public TabPane()
        {
            Pages = new NavigationPageCollection(this);
        }

        public NavigationPageCollection Pages { get; }
        public TabPaneAppearance AppearanceButton { get; } = new TabPaneAppearance();
        public Size RegularSize { get; set; }

        public NavigationPageBase SelectedPage
        {
            get => SelectedTab as NavigationPageBase;
            set => SelectedTab = value;
        }

        public void BeginInit() { }
        public void EndInit() { }
    }
}
