/*
 * Groups references to Windows Forms controls (check boxes, combo boxes, a tool strip combo box,
 * radio buttons, text boxes and a group box) as settable properties, so that one object can hand
 * the whole set of controls to other code. The class has no logic of its own, and its empty
 * constructor leaves every property null until the caller assigns each one.
 */
using System.Windows.Forms;

namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// Each property only stores a reference to a control. Reading a property that was never set
    /// returns null, so code that uses this object depends on the creator having assigned every
    /// control it touches.
    /// </summary>
    public class TemplateControls
    {
        /// <summary>
        /// The check boxes carry on/off options. Their state is read through Checked or CheckState
        /// on the assigned control, because this class keeps no copy of it.
        /// </summary>
        public System.Windows.Forms.CheckBox Chk_Auto_Mandant { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Debitoren { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Kreditoren { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Sachkonten { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Unterkonten { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_SslZkd { get; set; }
        public System.Windows.Forms.CheckBox Chk_BilanzGuv { get; set; }

        public System.Windows.Forms.CheckBox Chk_Auto_Kblatt_Debitoren { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Kblatt_Kreditoren { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Kblatt_Sachkonten { get; set; }


        public System.Windows.Forms.CheckBox Chk_Auto_Salden_Debitoren { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Salden_Kreditoren { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Salden_Sachkonten { get; set; }

        public System.Windows.Forms.CheckBox Chk_Auto_Op_Debitoren { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Op_Kreditoren { get; set; }

        public System.Windows.Forms.CheckBox Chk_Auto_Ausgez_Debitoren { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Ausgez_Kreditoren { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Kost1 { get; set; }
        public System.Windows.Forms.CheckBox Chk_Auto_Kost2 { get; set; }

        public System.Windows.Forms.CheckBox Chk_Kost1_Bewegungen { get; set; }
        public System.Windows.Forms.CheckBox Chk_Kost2_Bewegungen { get; set; }


        public System.Windows.Forms.CheckBox Chk_Auto_Kanzlei { get; set; }
        public System.Windows.Forms.CheckBox Chk_Tax_Elster { get; set; }


        //-------------------Lohn--------------------------------------------------
        public System.Windows.Forms.CheckBox Chk_Lohn_Personalstamm { get; set; }
        public System.Windows.Forms.CheckBox Chk_Lohn_Krankenkassen { get; set; }
        public System.Windows.Forms.CheckBox Chk_Lohn_Lohnarten { get; set; }
        public System.Windows.Forms.CheckBox Chk_Lohn_Lohnkonten { get; set; }
        public System.Windows.Forms.CheckBox Chk_Lohn_Lohnbewegungen { get; set; }
        public System.Windows.Forms.CheckBox Chk_Lohn_Lohnstatus { get; set; }

        /// <summary>
        /// Unlike the other selectors, this is a ToolStripComboBox, which derives from
        /// ToolStripItem and not from Control. Code that handles all of these properties as Control
        /// values cannot include it.
        /// </summary>
        public System.Windows.Forms.ToolStripComboBox Cbx_Sql_Aktualisieren { get; set; }

        public System.Windows.Forms.ComboBox Cbx_AktiveMandanten { get; set; }
        public System.Windows.Forms.ComboBox Cbx_Expandieren { get; set; }
        public System.Windows.Forms.ComboBox Cbx_Kostaufteilung { get; set; }

        //OptionButton Opt_Automatik_Mandanten_Auswahl und Opt_Automatik_Mandanten_Alle
        public System.Windows.Forms.RadioButton Opt_Automatik_Mandanten_Alle { get; set; }
        /// <summary>
        /// These two radio buttons are only mutually exclusive when both sit in the same container
        /// on the form. This class does not enforce that.
        /// </summary>
        public System.Windows.Forms.RadioButton Opt_Automatik_Mandanten_Auswahl { get; set; }

        // Textboxen
        public System.Windows.Forms.TextBox Txt_VorJahre_Fibu { get; set; }
        /// <summary>
        /// Text boxes expose their values only as strings through Text, so any numeric use must
        /// parse them and decide what to do with empty or invalid input.
        /// </summary>
        public System.Windows.Forms.TextBox Txt_AeltestesJahr_Fibu { get; set; }
        public System.Windows.Forms.TextBox Txt_VorJahre_Ausgezifferte { get; set; }
        public System.Windows.Forms.TextBox Txt_BuKrSaldenliste { get; set; }

        public System.Windows.Forms.TextBox Txt_JuengstesJahr_Lohn { get; set; }
        public System.Windows.Forms.TextBox Txt_VorJahre_Lohn { get; set; }

        /// <summary>
        /// Only the group box is held for this section, not the individual controls inside it.
        /// </summary>
        public System.Windows.Forms.GroupBox Grp_Lohnbewegungen { get; set; }


        // Constructor
        public TemplateControls()
        {

        }

    }
}
