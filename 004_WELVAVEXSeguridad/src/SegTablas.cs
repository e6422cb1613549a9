/*
 * Each static class maps one table. _NombreTabla holds the table name, and every other constant
 * holds a column name equal to the constant's own name, so queries can use these members instead
 * of literal strings.
 */
namespace WELVAVEX.Seguridad
{
    // Table and column names of the Seg_ tables the C# classes query.

    public static class Seg_Menu
    {
        /// <summary>
        /// These are const fields, so their values are compiled into every assembly that uses them,
        /// and changing one needs those callers rebuilt.
        /// </summary>
        public const string _NombreTabla = "Seg_Menu";
        public const string Modulo_Id = "Modulo_Id";
        public const string Menu_Id = "Menu_Id";
        public const string Menu_Padre = "Menu_Padre";
        public const string Menu_Nombre_Corto = "Menu_Nombre_Corto";
        public const string Menu_Imagen = "Menu_Imagen";
    }

    public static class Seg_Menu_x_Rol
    {
        public const string _NombreTabla = "Seg_Menu_x_Rol";
        public const string Modulo_Id = "Modulo_Id";
        public const string Menu_Id = "Menu_Id";
        public const string Rol_Id = "Rol_Id";
        public const string MxR_Fec_Actualizacion = "MxR_Fec_Actualizacion";
    }

    public static class Seg_Menu_x_Usuario
    {
        public const string _NombreTabla = "Seg_Menu_x_Usuario";
        public const string Modulo_Id = "Modulo_Id";
        public const string Menu_Id = "Menu_Id";
        public const string Usuario_Id = "Usuario_Id";
        public const string Rol_Id = "Rol_Id";
        public const string MxU_Fec_Actualizacion = "MxU_Fec_Actualizacion";
    }

    public static class Seg_MenuXPerfil
    {
        public const string _NombreTabla = "Seg_MenuXPerfil";
        public const string PerfilAcceso_ID = "PerfilAcceso_ID";
        public const string Modulo_Id = "Modulo_Id";
        public const string Menu_Id = "Menu_Id";
        /// <summary>
        /// This uses the same MxR_Fec_Actualizacion column name that Seg_Menu_x_Rol also declares.
        /// </summary>
        public const string MxR_Fec_Actualizacion = "MxR_Fec_Actualizacion";
    }
}
