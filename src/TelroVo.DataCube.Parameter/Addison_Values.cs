/*
 * Reads four path entries through AddDestinationManager and copies them into static fields of
 * Statics, where other code can read them after Get_Addison_Values has run.
 */
using System;
using Addison.Connect.ATools;
using System.Runtime.InteropServices;

namespace TelroVo.DataCube.Parameter
{
    public class Addison_Values
    {
        public void Get_Addison_Values()
        {
            AddDestinationManager _AddDestinationManager;
            _AddDestinationManager = new AddDestinationManager();
            // Each lookup is trimmed directly, so an entry the manager returns as null throws
            // NullReferenceException before any Statics field is assigned.
            string zmisdata = _AddDestinationManager["zmisdata"].Trim();
            string serverpath = _AddDestinationManager["serverpath"].Trim();
            string accesspath = _AddDestinationManager["accesspath"].Trim();
            string addisondatapath = _AddDestinationManager["datapath"].Trim();

            Statics._Addison_accesspath = accesspath;
            Statics._Addison_datapath = addisondatapath;
            Statics._Addison_serverpath = serverpath;
            Statics._Addison_zmisdata = zmisdata;
            // The datapath value is written twice, to _Addison_datapath and to Path_Addison_Data.
            Statics.Path_Addison_Data = addisondatapath;
        }

        public string DataPath { get; set; } = string.Empty;
        public string Server { get; set; } = string.Empty;
        public string ServerPath { get; set; } = string.Empty;
        public string AccessPath { get; set; } = string.Empty;

    } //Class
} //Namespace
