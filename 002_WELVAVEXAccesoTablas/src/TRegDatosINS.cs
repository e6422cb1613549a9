/*
 * Holds one employee's line for Poliza in year Ano and month Mes. It carries salary, days, hours
 * and occupation code, the organisational location, and personal data: identity number and type,
 * names, birth and hire dates, working-day type, contact details, marital status and sex. Every
 * string starts empty and both dates start at the same fixed early value.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegDatosINS
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Poliza { get; set; }
        /// <summary>
        /// Ano and Mes both start at 0, which lies outside the 1–12 month range. Building a
        /// DateTime from a new record's Ano and Mes therefore throws ArgumentOutOfRangeException
        /// until both are set.
        /// </summary>
        public int Ano { get; set; }
        public int Mes { get; set; }
        public decimal Salario { get; set; }
        public int Dias { get; set; }
        public int Horas { get; set; }
        public string CodOcupacion { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string Ubicacion { get; set; }
        public int Area { get; set; }
        public int Depto { get; set; }
        public int Seccion { get; set; }
        public int Oficina { get; set; }
        public string Semana { get; set; }
        public string NomCompleto { get; set; }
        public string Cedula { get; set; }
        public string NumAsegurado { get; set; }
        public string Nombre { get; set; }
        public string Apellido1 { get; set; }
        public string Apellido2 { get; set; }
        /// <summary>
        /// tipocedula is an int code and Cedula is the identity text itself. They are set
        /// independently, and nothing here keeps them consistent.
        /// </summary>
        public int tipocedula { get; set; }
        public string pais { get; set; }
        public DateTime fec_nacimiento { get; set; }
        public DateTime fec_ingreso { get; set; }
        public decimal SalarioBase { get; set; }
        /// <summary>
        /// TipoJornada (int) and TipoJornadaS (string) are separate fields. The constructor sets
        /// only TipoJornadaS, so TipoJornada keeps the int default of 0.
        /// </summary>
        public int TipoJornada { get; set; }
        public string TipoJornadaS { get; set; }
        public string email { get; set; }
        public string telefono1 { get; set; }
        public int Est_Civil { get; set; }
        public string sexo { get; set; }
        public string MsgError { get; set; }

        public TRegDatosINS()
        {
            Empresa = 0;
            Empleado = 0;
            Poliza = 0;
            Ano = 0;
            Mes = 0;
            Salario = 0;
            Dias = 0;
            Horas = 0;
            CodOcupacion = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            Ubicacion = "";
            Area = 0;
            Depto = 0;
            Seccion = 0;
            Oficina = 0;
            Semana = "";
            NomCompleto = "";
            Cedula = "";
            NumAsegurado = "";
            Nombre = "";
            Apellido1 = "";
            Apellido2 = "";
            tipocedula = 0;
            pais = "";
            fec_nacimiento = new DateTime(1900, 1, 1);
            fec_ingreso = new DateTime(1900, 1, 1);
            SalarioBase = 0;
            TipoJornadaS = "";
            email = "";
            telefono1 = "";
            Est_Civil = 0;
            MsgError = "";
            sexo = "";
        }
    }
}
