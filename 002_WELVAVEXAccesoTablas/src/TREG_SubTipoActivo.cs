/*
 * Holds an asset subtype keyed by company and subtype id; id_tipo ties it to a TREG_TipoActivo,
 * and the constructor starts everything at 0 or empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TREG_SubTipoActivo
    {
        public int id_empresa { get; set; }
        public int id_sub_tipo { get; set; }
        public int id_tipo { get; set; }
        public string des_subtipo { get; set; }
        public TREG_SubTipoActivo()
        {
            id_empresa = 0; id_sub_tipo = 0; id_tipo = 0; des_subtipo = "";
        }
    }
}
