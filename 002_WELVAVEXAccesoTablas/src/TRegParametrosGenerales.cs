/*
 * Holds one set of general settings: MontoEsposa and MontoHijo amounts, percentages, a photo
 * location, a print count, display and permission flags, an exchange rate and the Azure Blob
 * Storage connection string, container name and file-service URL. The constructor sets every
 * decimal to zero, every flag to false, every string to empty and the update date to 1 January
 * 1900, so a new record has no null strings.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegParametrosGenerales
    {
        public int ID { get; set; }
        public decimal MontoEsposa{ get; set; }
        public decimal MontoHijo { get; set; }
        public decimal SalInembargable { get; set; }
        public decimal PorcPensionado { get; set; }
        public string UbicacionFotos { get; set; }
        public int ImpresionesAccionPersonal { get; set; }
        public decimal PorcExoneracionCargSoc { get; set; }
        public bool  Controla_Cantidad_PlazaOficinas { get; set; }
        public bool Muestra_DiasVacaciones { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        /// <summary>
        /// Tipo_Cambio starts at zero, and a decimal division by zero throws DivideByZeroException,
        /// so a new record needs a rate before it is used in a conversion.
        /// </summary>
        public decimal Tipo_Cambio { get; set; }
        public bool Muestra_Antiguedad { get; set; }
        public string MsgError { get; set; }
        public bool Permite_Indicar_Beneficiario { get; set; }
        public bool Permite_Vacacion_Fraccionada{ get; set; }
        /// <summary>
        /// Habilita_GuardadoNube starts false while the connection string, container name and URL
        /// start empty, so a new record describes no cloud storage until all of these are filled
        /// in.
        /// </summary>
        public Boolean Habilita_GuardadoNube { get; set; }
        public String     Cadena_Conexion_AzureBlobStorage { get; set; }
        public String     Nombre_Contenedor_AzureBlobStorage { get; set; }
        public String URL_ServicioArchivos { get; set; }

        public TRegParametrosGenerales()
        {
            ID = 0;
            MontoEsposa = 0.0M;
            MontoHijo = 0.0M;
            SalInembargable = 0.0M;
            PorcPensionado = 0.0M;
            UbicacionFotos = "";
            ImpresionesAccionPersonal = 0;
            PorcExoneracionCargSoc = 0.0M;
            Controla_Cantidad_PlazaOficinas = false;
            Muestra_DiasVacaciones = false;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900,1,1);
            Tipo_Cambio = 0.0M;
            Muestra_Antiguedad = false;
            Permite_Indicar_Beneficiario = false;
            Permite_Vacacion_Fraccionada = false;
            Habilita_GuardadoNube=false;
            Cadena_Conexion_AzureBlobStorage = "";
            Nombre_Contenedor_AzureBlobStorage = "";
            URL_ServicioArchivos = "";
            MsgError = "";
        }
    }
}
