/*
 * Holds a company number, an area number and an error message, and copies itself shallowly through
 * Clone.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegAreaEmpresa : ICloneable
    {
        public int Empresa { get; set; }
        public int Area { get; set; }
        public string MsgError { get; set; }
        public TRegAreaEmpresa()
        {
            // Starts at zeros and an empty, non-null message.
            Empresa = 0;
            Area = 0;
            MsgError = "";
        }
        public object Clone()
        {
            // Shallow copy: both objects share one MsgError string, which cannot change.
            return MemberwiseClone();
        }
    }
}
