/*
 * Holds one article's Articulo_Id, Nombre, an Imagen string, and its Puntos and Monto as decimals.
 */
#region Librerias


#endregion

namespace WELVAVEX.PlanLealtad
{
    public class ArticuloCanjeModel
    {
        public string Articulo_Id { get; set; }
        public string Nombre { get; set; }
        public string Imagen { get; set; }
        public decimal Puntos { get; set; }
        public decimal Monto { get; set; }
    }
}
