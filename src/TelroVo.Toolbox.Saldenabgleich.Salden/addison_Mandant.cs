/*
 * Loads the clients and then the fiscal years of one client from an AddBOManager into lists held
 * on a Manager. MandantenauswahlErstellen fills two parallel lists in the same order: display
 * strings on the manager instance and Addison_Mandant objects on a static list of Manager.
 * WirtschaftsjahreHolen takes the client number from Faktoren. It opens that client's fibu project
 * and has Wirtschaftsjahre_auslesen rebuild Liste_wirtschaftsjahre. Afterwards it appends one
 * "begin - end" short-date string per year to Liste_wirtschaftsjahreString, which is not cleared
 * here.
 */
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization.Formatters;
using Microsoft.Win32;
using System.Windows.Forms;

using addisonbasics;
using afibu;



namespace TelroVo.Toolbox.Saldenabgleich.Salden
{
    public class Addison_Mandant
    {
        public long Nummer_Mandant { get; set; }
        public string Bezeichnung_Mandant { get; set; }

        #region Für Form_Mandant_Auswahl

        public void MandantenauswahlErstellen(Manager manager,AddBOManager addBOManager)
        {

            foreach (IAddMandant addmandant in addBOManager.GetMandanten)
            {

                Addison_Mandant addison_mandant = new Addison_Mandant();

                string bezeichnung = addmandant.m_Kurzname;

                // The short name is preferred, and the full name is used only when the short name
                // is null or empty.
                if (string.IsNullOrEmpty(bezeichnung))
                {
                    bezeichnung = addmandant.m_Name;
                }

                // Display entry, e.g. client 10 with short name "ABC" gives "10 | ABC".
                manager.ListMandantenauswahl.Add(String.Format("{0} | {1}", addmandant.m_MandantenNr, bezeichnung));

                addison_mandant.Nummer_Mandant = Convert.ToInt64(addmandant.m_MandantenNr);
                addison_mandant.Bezeichnung_Mandant = bezeichnung;

                Manager.List_Mandantenauswahl_Search.Add(addison_mandant);

            }

        }

        #endregion

        #region Wirtschaftsjahre Form Faktoren

        public void WirtschaftsjahreHolen(Manager manager, AddBOManager addBOManager,Faktoren faktoren)
        {

            int MandantenNr_AddMandant = 0;

            // Convert.ToInt32 throws OverflowException if the long number lies outside the int
            // range.
            MandantenNr_AddMandant = Convert.ToInt32(faktoren.Mandant_Nummer);
                
           // A number of 0 or below, such as an unset Mandant_Nummer, counts as no client
           // selected.
           if(MandantenNr_AddMandant > 0)
           {

                IAddMandant addMandant = addBOManager[MandantenNr_AddMandant];

                if (addMandant.GetFibuProject != null)
                {
                    AddFibuProjectImp AddFibuProjektTool = new AddFibuProjectImp();
                    // The project tool is bound to the client number before its indexer is used to
                    // read fiscal years.
                    AddFibuProjektTool.AttachMandantenNr(MandantenNr_AddMandant);

                    Wirtschaftsjahre_auslesen(manager,addMandant, AddFibuProjektTool);

                    if (manager.Liste_wirtschaftsjahre.Count > 0)
                    {
                        foreach (RwFibuWJ WJ in manager.Liste_wirtschaftsjahre)
                        {
                            manager.Liste_wirtschaftsjahreString.Add(WJ.m_Beginn.ToShortDateString() + " - " + WJ.m_Ende.ToShortDateString());
                        }
                    }

                }
           }else
           {
               MessageBox.Show("Kein Mandant ausgewählt");
           }

        }

        //Methode Wirtschaftsjahre_auslesen

        private void Wirtschaftsjahre_auslesen(Manager manager, IAddMandant addMandant, AddFibuProjectImp fibuprojekt)
        {

            RwFibuWJ fibuWirtschaftsjahr;
            int NrWirtschaftsjahr = 0;

            // The indexer returns null past the last fiscal year, and the code relies on this to
            // find the count.
            fibuWirtschaftsjahr = fibuprojekt[NrWirtschaftsjahr];

            // A new list replaces any earlier result, so repeated calls do not accumulate years.
            manager.Liste_wirtschaftsjahre = new List<RwFibuWJ>();

            // Probes upward until the first null. If indices 0 to 2 exist, the loop stops at 3. If
            // index 0 is already null, the loop is skipped and the list stays empty.
            while (fibuWirtschaftsjahr != null)
            {
                ++NrWirtschaftsjahr;
                fibuWirtschaftsjahr = fibuprojekt[NrWirtschaftsjahr];
            }

            // Steps back to the last valid index, e.g. 3 becomes 2, or -1 when none exist so the
            // following loop does not run.
            --NrWirtschaftsjahr;

            // Adds years from the highest index down, so the list holds indices 2, 1, 0 in that
            // order.
            for (; NrWirtschaftsjahr >= 0; --NrWirtschaftsjahr)
            {
                fibuWirtschaftsjahr = fibuprojekt[NrWirtschaftsjahr];
                manager.Liste_wirtschaftsjahre.Add(fibuWirtschaftsjahr);
            }

        }

        #endregion

    }
}
