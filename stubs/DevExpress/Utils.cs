// Stand-in for DevExpress.Utils (DevExpress WinForms, not served by NuGet): the appearance, format,
// tooltip and mouse types that Saldenabgleich uses, as plain classes over Windows Forms. Only the
// members that Saldenabgleich calls; a change to an appearance or format is reported to its owner,
// which applies it to the Windows Forms control.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.Utils
{
    public enum HorzAlignment { Default, Near, Center, Far }

    public enum FormatType { None, Numeric, DateTime, Custom }

    public class FormatInfo
    {
        private FormatType _formatType;
        private string _formatString = "";
        internal event Action Changed;

        public FormatType FormatType { get => _formatType; set { _formatType = value; Changed?.Invoke(); } }
        public string FormatString { get => _formatString; set { _formatString = value ?? ""; Changed?.Invoke(); } }
    }

    public class TextOptions
    {
        private HorzAlignment _hAlignment;
        internal event Action Changed;

        public HorzAlignment HAlignment { get => _hAlignment; set { _hAlignment = value; Changed?.Invoke(); } }

        internal DataGridViewContentAlignment ToContentAlignment(DataGridViewContentAlignment fallback)
        {
            switch (_hAlignment)
            {
                case HorzAlignment.Near: return DataGridViewContentAlignment.MiddleLeft;
                case HorzAlignment.Center: return DataGridViewContentAlignment.MiddleCenter;
                case HorzAlignment.Far: return DataGridViewContentAlignment.MiddleRight;
                default: return fallback;
            }
        }
    }

    public class AppearanceOptions
    {
        public bool UseBorderColor { get; set; }
        public bool UseFont { get; set; }
        public bool UseForeColor { get; set; }
    }

    public class AppearanceObject
    {
        private Color _backColor = Color.Empty;
        /// <summary>
        /// Only BackColor and TextOptions.HAlignment raise Changed in this stub, so a new
        /// ForeColor, BorderColor or Font is not passed on to the control, unlike DevExpress, which
        /// reports every appearance change.
        /// </summary>
        internal event Action Changed;

        public AppearanceObject()
        {
            TextOptions.Changed += () => Changed?.Invoke();
        }

        public Color BackColor { get => _backColor; set { _backColor = value; Changed?.Invoke(); } }
        public Color BorderColor { get; set; }
        public Color ForeColor { get; set; }
        public Font Font { get; set; }
        public TextOptions TextOptions { get; } = new TextOptions();
        public AppearanceOptions Options { get; } = new AppearanceOptions();
    }

    public class DXMouseEventArgs : MouseEventArgs
    {
        public DXMouseEventArgs(MouseButtons button, int clicks, int x, int y, int delta) : base(button, clicks, x, y, delta) { }
    }

    public class ToolTipItem
    {
        public string Text { get; set; }
    }

    public class ToolTipItemCollection : List<ToolTipItem>
    {
        internal event Action Changed;

        /// <summary>
        /// Only this overload reports the change; items added through the inherited List methods
        /// reach the tooltip only at the next call of this Add.
        /// </summary>
        public ToolTipItem Add(string text)
        {
            var item = new ToolTipItem { Text = text };
            base.Add(item);
            Changed?.Invoke();
            return item;
        }
    }

    public class SuperToolTip
    {
        public SuperToolTip()
        {
            Items.Changed += () => Changed?.Invoke();
        }

        internal event Action Changed;

        public bool FixedTooltipWidth { get; set; }
        public int MaxWidth { get; set; }
        public ToolTipItemCollection Items { get; } = new ToolTipItemCollection();

        internal string Text => string.Join(Environment.NewLine, Items.ConvertAll(i => i.Text));
    }
}
