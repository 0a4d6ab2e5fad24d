// Stand-in for DevExpress.XtraEditors (DevExpress WinForms, not served by NuGet): XtraForm,
// GroupControl, SimpleButton and the repository items (editor settings) that Saldenabgleich
// uses, as thin classes over Windows Forms. Only the members that Saldenabgleich calls.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;

namespace DevExpress.XtraEditors
{
    public class FormIconOptions
    {
        private readonly Form _form;
        private Image _image;

        internal FormIconOptions(Form form) { _form = form; }

        public Image Image
        {
            get => _image;
            set
            {
                _image = value;
                if (value is Bitmap bmp)
                    _form.Icon = Icon.FromHandle(bmp.GetHicon());
            }
        }

        public bool ShowIcon { get => _form.ShowIcon; set => _form.ShowIcon = value; }
    }

    public class XtraForm : Form
    {
        public XtraForm()
        {
            IconOptions = new FormIconOptions(this);
        }

        public FormIconOptions IconOptions { get; }
    }

    public class GroupControl : GroupBox, ISupportInitialize
    {
        /// <summary>
        /// The appearance settings are stored but never drawn on the GroupBox in this stub, unlike
        /// DevExpress, where they change how the group looks.
        /// </summary>
        public AppearanceObject Appearance { get; } = new AppearanceObject();

        public void BeginInit() { }
        public void EndInit() { }
    }

    public class SimpleButton : Button
    {
    }
}

namespace DevExpress.XtraEditors.Controls
{
    public enum ButtonPredefines { Glyph, Combo, DropDown, Ellipsis, Search, Clear }

    public enum TextEditStyles { Standard, DisableTextEditor, HideTextEditor }

    public class EditorButton
    {
        public EditorButton(ButtonPredefines kind) { Kind = kind; }

        public ButtonPredefines Kind { get; set; }
    }

    public class EditorButtonCollection : List<EditorButton>
    {
    }

    public class ComboBoxItemCollection : List<object>
    {
    }
}

namespace DevExpress.XtraEditors.Repository
{
    using DevExpress.XtraEditors.Controls;

    /// <summary>Settings of an editor that a bar item (or grid cell) shows.</summary>
    public class RepositoryItem : Component, ISupportInitialize
    {
        public string Name { get; set; }
        public bool AutoHeight { get; set; } = true;

        /// <summary>
        /// BeginInit and EndInit do nothing here, and no editor in this stub ever reads these
        /// settings, unlike DevExpress, where a repository item configures the in-place editor a
        /// bar item or grid cell shows.
        /// </summary>
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class RepositoryItemTextEdit : RepositoryItem
    {
        public bool ReadOnly { get; set; }
    }

    public class RepositoryItemComboBox : RepositoryItemTextEdit
    {
        public ComboBoxItemCollection Items { get; } = new ComboBoxItemCollection();
        public EditorButtonCollection Buttons { get; } = new EditorButtonCollection();
        public TextEditStyles TextEditStyle { get; set; }
    }

    public class RepositoryItemLookUpEdit : RepositoryItemTextEdit
    {
        public object DataSource { get; set; }
        public string DisplayMember { get; set; }
        public string ValueMember { get; set; }
        public bool ShowFooter { get; set; } = true;
    }

    public class RepositoryItemHypertextLabel : RepositoryItem
    {
    }

    public class RepositoryItemCollection : List<RepositoryItem>
    {
    }
}
