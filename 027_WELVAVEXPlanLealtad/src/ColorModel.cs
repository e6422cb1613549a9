/*
 * Groups nine System.Drawing colors for the interface theme. TConfiguracion.Establecer_Colores
 * fills every property, and the class is internal, so only this assembly can use it.
 */
#region Librerias

using System.Drawing;

#endregion

namespace WELVAVEX.PlanLealtad
{
    internal class ColorModel
    {
        public Color ColorFondoOscuro { get; set; }
        public Color ColorLetraFondoOscuro { get; set; }
        public Color ColorLetraFondoClaro { get; set; }
        public Color ColorBotonRegular { get; set; }
        public Color ColorBotonGrupo { get; set; }
        public Color ColorBotonMenu { get; set; }
        public Color ColorListaLineaPar { get; set; }
        public Color ColorOtrasFormas { get; set; }
        public Color ColorBordeOtrasFormas { get; set; }
    }
}
