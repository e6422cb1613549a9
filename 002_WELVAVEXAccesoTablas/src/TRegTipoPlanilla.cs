/*
 * A mutable record whose read-only properties Desde, Hasta, Llave and Nombre are computed on every
 * read. They follow the settable members at once, so changing Ano, Mes, AnoHasta, MesHasta,
 * TipoColilla or the dates changes them on the next read. Llave is built from Desde and Hasta, and
 * Nombre picks its text according to TipoColilla. The constructor sets most settable members, but
 * Empleado, TipoColilla, FechaDesde and FechaHasta keep their type defaults.
 */
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    public class TRegTipoPlanilla
    {
        /// <summary>
        /// Joins Desde and Hasta with "@". On a new instance every year and month is 0, so Llave
        /// reads "000@000".
        /// </summary>
        public string Llave
        {
            get
            {
                return Desde + "@" + Hasta;
            }
        }
        public int Empleado { get; set; }
        public int NumNomina {get;set;}
        public string Nombre
        {
            get
            {
                // Nombre has three cases. Aguinaldo joins the Rutinas.GetMesNombre text for Mes
                // and MesHasta with Ano and AnoHasta. AdelantoCesantia shows Fecha_Ejecucion. Any
                // other value shows NumNomina and the dates FechaDesde to FechaHasta in dd/MM/yyyy
                // form.
                if (TipoColilla == ETipoColilla.Aguinaldo)
                    return "Desde: "+ Rutinas.GetMesNombre(Mes)+" "+ Ano.ToString()+" al "+Rutinas.GetMesNombre(MesHasta)+" "+ AnoHasta.ToString() ;
                else
                   if (TipoColilla == ETipoColilla.AdelantoCesantia)
                        return "Fecha Ejecucion: " + string.Format("{0:dd/MM/yyyy}", Fecha_Ejecucion);
                    
                    else
                        return "Nómina: "+NumNomina.ToString()+" Del: "+ string.Format("{0:dd/MM/yyyy}",FechaDesde)+" al "+ string.Format("{0:dd/MM/yyyy}", FechaHasta) ;
            }
        }
        public int TipoPlanilla { get; set; }
        public int Mes {get;set;}
        public int Ano {get;set;}
        /// <summary>
        /// The year is written without padding and the month with two digits, so Mes 3 becomes "03"
        /// and Mes 12 stays "12" after the year digits. Text order matches time order only while
        /// years have the same number of digits.
        /// </summary>
        public string Desde 
        {
            get
            {
                return  Ano.ToString() + string.Format("{0:00}", Mes);
            }
        }

        public string Hasta
        {
            get
            {
                return AnoHasta.ToString() + string.Format("{0:00}", MesHasta);
            }
        }
        public int MesHasta { get; set;}
        public int AnoHasta { get; set; }
        public System.DateTime FechaDesde {get;set;}
        public System.DateTime FechaHasta {get;set;}
        public string FechaCierre {get;set;}
        public int Empresa { get; set; }        
        public string NombreEmpresa {get;set;}
        public ETipoColilla TipoColilla { get; set; }
        public string Descripcion { get; set; }
        public decimal  Porc_Adelanto { get; set; }
        public decimal Horas_periodo { get; set; }
        public decimal Dias_periodo { get; set; }
        public int Periodicidad { get; set; }
        public int DiaPago { get; set; }
        public int AnoProceso { get; set; }
        public int MesProceso { get; set; }
        public string Estado { get; set; }
        /// <summary>
        /// Estado and State are separate strings, and neither is derived from the other.
        /// </summary>
        public string State { get; set; }
        public short TipoRebajoVacaciones { get; set; }
        public short AplicaDeduccionFijas { get; set; }
        public string Dias_Laborados { get; set; }
        public string MsgError {get;set;}
        public bool Corte_Realizado { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        public int id { get; set; }
        public string Fecha_Ejecucion { get; set; }

        /// <summary>
        /// Fecha_Ejecucion and FechaCierre are strings and start empty. FechaDesde and FechaHasta
        /// are not set here, so they start at DateTime.MinValue.
        /// </summary>
        public TRegTipoPlanilla()
        {
            NumNomina = 0;
            TipoPlanilla = 0;
            Mes = 0;
            Ano = 0;
            FechaCierre = "";
            MesHasta = 0;
            AnoHasta = 0;
            Empresa = 0;
            NombreEmpresa = "";
            Descripcion = "";
            Porc_Adelanto = 0.0M;
            Horas_periodo = 0.0M;
            Dias_periodo = 0.0M;
            Periodicidad = 0;
            DiaPago = 0;
            AnoProceso = 0;
            MesProceso = 0;
            Estado = "";
            State = "";
            TipoRebajoVacaciones = 0;
            AplicaDeduccionFijas = 0;
            Dias_Laborados = "";
            MsgError = "";
            Corte_Realizado = false;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900, 1, 1);
            id = 0;
            Fecha_Ejecucion = "";
        }
    }
}
