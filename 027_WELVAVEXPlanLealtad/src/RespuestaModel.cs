/*
 * Holds an outcome that defaults to unsuccessful with an empty message.
 */
#region Librerias


#endregion

namespace WELVAVEX.PlanLealtad
{
    public class RespuestaModel
    {
        public bool Exitoso { get; set; } = false;
        public string Mensaje { get; set; } = string.Empty;
    }
}
