/*
 * Gives one entry point per payroll or master-data table. Each method creates a new reader object,
 * passes it this factory and the settings in faktoren, and returns that reader's list.
 */
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.DALTETEC
{
    public class FactoryDALTETEC
    {
        /// <summary>
        /// The list can come back empty even when rows were read, because the Krankenkassen reader
        /// writes rows to the database after each file and then starts a new list.
        /// </summary>
        public System.Collections.Generic.List<IDataDALTETEC> Get_Lohn_KrankenKassen(Faktoren faktoren) => new Krankenkassen().Get_Krankenkassen(this, faktoren);
        public System.Collections.Generic.List<IDataDALTETEC> Get_Lohn_LohnArten(Faktoren faktoren) => new LohnArten().Get_Lohnarten(this, faktoren);
        public System.Collections.Generic.List<IDataDALTETEC> Get_Lohn_LohnStatus(Faktoren faktoren) => new LohnStatus().Get_LohnStatus(this, faktoren);
        public System.Collections.Generic.List<IDataDALTETEC> Get_Lohn_LohnBewegungen(Faktoren faktoren) => new LohnBewegungen().Get_LohnBewegungen(this, faktoren);
        public System.Collections.Generic.List<IDataDALTETEC> Get_Lohn_LohnKontenn(Faktoren faktoren) => new LohnKonten().Get_Lohnkonten(this, faktoren);
        public System.Collections.Generic.List<IDataDALTETEC> Get_Mandantenstamm(Faktoren faktoren) => new MandantenStamm().Get_Mandantenstamm(this, faktoren);
        public System.Collections.Generic.List<IDataDALTETEC> Get_Personalstamm(Faktoren faktoren) => new PersonalStamm().Get_Personalstamm(this, faktoren);
    }
}
