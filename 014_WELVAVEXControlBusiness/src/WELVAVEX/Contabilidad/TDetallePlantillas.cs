using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_DetallePlantillas, one TRegDetallePlantillas each; the key is the template, so Eliminar removes all its lines.</summary>
    public partial class TDetallePlantillas : TTablaRegistros<TRegDetallePlantillas>
    {
        public TDetallePlantillas(Acceso_Generico pConexion) : base(pConexion, "CB_DetallePlantillas", "Plantilla") { }

        /// <summary>Lines of the template pPlantilla in line order.</summary>
        public bool PlantillasDetalle_Listar(int pPlantilla)
        {
            return Consultar("PlantillasDetalle_Listar", smt =>
            {
                smt.Where(new TField("A", "Plantilla"), OperadoresFiltros.Igual, new TValue(pPlantilla));
                smt.OrdenBy(new TField("A", "Linea"), TipoOrden.Ascendente);
            });
        }
    }
}
