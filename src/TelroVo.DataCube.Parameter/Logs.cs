/*
 * A plain data holder for one run: run text, duration text, start and end times.
 */
using System;

namespace TelroVo.DataCube.Parameter
{
    public class Logs
    {
        public string ApplicationRun { get; set; }
        public string Dauer { get; set; }
        public DateTime End { get; set; }
        public DateTime Start { get; set; }
    }
}
