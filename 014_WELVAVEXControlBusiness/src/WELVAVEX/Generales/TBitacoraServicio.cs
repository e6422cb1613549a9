using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of Bitacora_Servicios, the log of the service processes, one TREGBitacora_Servicios each.</summary>
    public partial class TBitacoraServicio : TTablaRegistros<TREGBitacora_Servicios>
    {
        public TBitacoraServicio(Acceso_Generico pConexion) : base(pConexion, "Bitacora_Servicios", "IdServicio") { }

        /// <summary>The entry being written (TLogging names it cols).</summary>
        public TREGBitacora_Servicios cols { get { return Cols; } set { Cols = value; } }

        /// <summary>Writes the entry of Cols under the next IdServicio.</summary>
        public override bool Guardar()
        {
            Cols.IdServicio = GetNext_Identity(_Tabla, "IdServicio");
            return base.Guardar();
        }
    }
}
