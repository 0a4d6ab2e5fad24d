// Stand-in for DevExpress.XtraBars and DevExpress.XtraBars.Navigation (DevExpress WinForms, not
// served by NuGet): the bar manager with its bars and items, and the tab pane, as thin classes over
// Windows Forms (a FlowLayoutPanel of buttons, labels, text and combo boxes; TabControl). Only the
// members that Saldenabgleich calls. BarManager.EndInit builds one panel per visible bar into
// the dock control of its side.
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
        /// <summary>
        /// Once the bar is built, a new caption goes to the control's text, except for an edit
        /// item, whose control text holds its value.
        /// </summary>
        public string Caption { get => _caption; set { _caption = value; if (Ctl != null && !(this is BarEditItem)) Ctl.Text = value; } }
        public BarItemImageOptions ImageOptions { get; } = new BarItemImageOptions();

        public bool Enabled
        {
            get => _enabled;
            set { _enabled = value; if (Ctl != null) Ctl.Enabled = value; }
        }

        public event ItemClickEventHandler ItemClick;
        public event ItemClickEventHandler ItemDoubleClick;

        /// <summary>The Windows Forms control that shows this bar item, once the bar is built.</summary>
        internal Control Ctl { get; private set; }

        internal Control BuildControl()
        {
            Ctl = CreateControl();
            Ctl.Name = Name;
            Ctl.Enabled = _enabled;
            Ctl.Click += (s, e) => ItemClick?.Invoke(this, new ItemClickEventArgs(this));
            Ctl.DoubleClick += (s, e) => ItemDoubleClick?.Invoke(this, new ItemClickEventArgs(this));
            return Ctl;
        }

        protected abstract Control CreateControl();
    }

    public class BarButtonItem : BarItem
    {
        protected override Control CreateControl()
        {
            var button = new Button { Text = Caption, Image = ImageOptions.Image, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, FlatStyle = FlatStyle.Flat, TextImageRelation = TextImageRelation.ImageBeforeText };
            button.FlatAppearance.BorderSize = 0;
            return button;
        }
    }

    public class BarStaticItem : BarItem
    {
        public int LeftIndent { get; set; }

        protected override Control CreateControl()
        {
            return new Label { Text = Caption, AutoSize = true, Margin = new Padding(LeftIndent, 7, 3, 0) };
        }
    }

    /// <summary>A bar item that hosts an editor; its repository item (Edit) says which.</summary>
    public class BarEditItem : BarItem
    {
        private static readonly ToolTip Tips = new ToolTip();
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
            if (Ctl != null)
                Tips.SetToolTip(Ctl, _superTip?.Text);
        }

        private void ShowEditValue()
        {
            if (Ctl == null || _updating)
                return;
            _updating = true;
            if (Ctl is ComboBox cbx && Edit is RepositoryItemComboBox combo)
            {
                cbx.Items.Clear();
                cbx.Items.AddRange(combo.Items.ToArray());
                cbx.SelectedItem = _editValue;
            }
            else
                Ctl.Text = Convert.ToString(_editValue);
            _updating = false;
        }

        protected override Control CreateControl()
        {
            int width = Size.Width > 0 ? Size.Width : 100;
            if (Edit is RepositoryItemComboBox combo)
            {
                var cbx = new ComboBox { Width = width };
                if (combo.TextEditStyle != TextEditStyles.Standard)
                    cbx.DropDownStyle = ComboBoxStyle.DropDownList;
                // The items are read when the list opens, so Items.Add/Clear after the build show.
                cbx.DropDown += (s, e) => ShowEditValue();
                cbx.SelectedIndexChanged += (s, e) => { if (!_updating) EditValue = cbx.SelectedItem; };
                return cbx;
            }
            if (Edit is RepositoryItemTextEdit text)
            {
                var txt = new TextBox { Width = width, ReadOnly = text.ReadOnly };
                txt.TextChanged += (s, e) => { if (!_updating) EditValue = txt.Text; };
                return txt;
            }
            // Any repository item other than a combo box or text edit gets an empty, zero-width
            // label here, so that editor does not show, unlike DevExpress, which draws it.
            return new Label { AutoSize = false, Width = 0 };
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

        internal FlowLayoutPanel BuildPanel()
        {
            var panel = new FlowLayoutPanel { Name = BarName, Text = Text, Dock = System.Windows.Forms.DockStyle.Fill, WrapContents = OptionsBar.MultiLine };
            foreach (var link in LinksPersistInfo)
            {
                var ctl = link.Item.BuildControl();
                // BeginGroup shows as 12 extra pixels of left margin, not as the separator line
                // DevExpress draws; on a bar's first control it adds nothing.
                if (link.BeginGroup && panel.Controls.Count > 0)
                    ctl.Margin = new Padding(ctl.Margin.Left + 12, ctl.Margin.Top, ctl.Margin.Right, ctl.Margin.Bottom);
                panel.Controls.Add(ctl);
                (link.Item as BarEditItem)?.AfterBuild();
            }
            return panel;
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

        /// <summary>
        /// Does nothing here; the bars are built once in EndInit, so items or links added
        /// afterwards are not shown, while DevExpress shows them.
        /// </summary>
        public void BeginInit() { }

        public void EndInit()
        {
            foreach (var bar in Bars.Where(b => b.Visible))
            {
                // A bar docked Bottom goes to the bottom dock control and every other dock style,
                // Left and Right included, to the top one; a bar whose side has no dock control is
                // left out.
                var side = bar.DockStyle == BarDockStyle.Bottom ? DockStyle.Bottom : DockStyle.Top;
                var dock = DockControls.FirstOrDefault(d => d.Dock == side);
                if (dock == null)
                    continue;
                var panel = bar.BuildPanel();
                dock.Controls.Add(panel);
                // A multi-line bar wraps its items; the rows it needs beyond the dock control's
                // height are added to the form, and the form's other controls move down.
                panel.PerformLayout();
                // For a dock control 26 high whose lowest item reaches 52 with its bottom margin,
                // mehr is 26, so the dock control and the form each grow by 26.
                int mehr = panel.Controls.Cast<Control>().Select(c => c.Bottom + c.Margin.Bottom).DefaultIfEmpty(0).Max() - dock.Height;
                if (mehr <= 0 || Form == null)
                    continue;
                dock.Height += mehr;
                Form.Height += mehr;
                foreach (Control c in Form.Controls)
                    if (c.Dock == DockStyle.None && side == DockStyle.Top)
                        c.Top += mehr;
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
