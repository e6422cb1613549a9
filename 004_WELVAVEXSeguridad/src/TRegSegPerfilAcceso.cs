using System;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla Seg_PerfilAcceso. MsgError carries a failure back to the caller.
    /// </summary>
    public class TRegSegPerfilAcceso
    {
        public int      ID              { get; set; }
        public string   Descripcion     { get; set; }
        public bool     Activo          { get; set; }
        public int      UsuarioCrea     { get; set; }
        public DateTime FechaCrea       { get; set; }
        public int      UsuarioModifica { get; set; }
        public DateTime FechaModifica   { get; set; }
        public string   MsgError        { get; set; }
    }

    /// <summary>
    /// Registro de la tabla Seg_MenuXPerfil.
    /// </summary>
    public class TRegSegMenuXPerfil
    {
        public int      ModuloID           { get; set; }
        public int      MenuID             { get; set; }
        public int      PerfilAccesoID     { get; set; }
        public DateTime FechaActualizacion { get; set; }
    }
}
