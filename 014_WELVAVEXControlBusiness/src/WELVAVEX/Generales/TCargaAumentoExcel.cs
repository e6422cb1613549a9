using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of RH_CargaAumento_Excel, one TRegCargaAumentoExcel each: the header of a batch raise file.</summary>
    public partial class TCargaAumentoExcel : TTablaRegistros<TRegCargaAumentoExcel>
    {
        public TCargaAumentoExcel(Acceso_Generico pConexion) : base(pConexion, "RH_CargaAumento_Excel", "Empresa", "Id") { }

        /// <summary>Saves a new file under the next Id of its company, left in Cols.Id.</summary>
        public override bool Guardar()
        {
            try
            {
                Cols.Id = Siguiente("Id", "Empresa");
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "Guardar");
            }
            return base.Guardar();
        }

        /// <summary>
        /// Writes the state of the file Cols names, with who loaded it and when (when Usuario_Carga
        /// is given) and who applied it and when (when Usuario_aplica is given).
        /// </summary>
        public bool ActualizarEstadoArchivo()
        {
            var campos = new List<string> { "Estado", "Usuario_Modifica" };
            if (!string.IsNullOrEmpty(Cols.Usuario_Carga)) campos.AddRange(new[] { "Usuario_Carga", "Fecha_Carga" });
            if (!string.IsNullOrEmpty(Cols.Usuario_aplica)) campos.AddRange(new[] { "Usuario_aplica", "Fecha_Aplica" });
            return Actualizar("ActualizarEstadoArchivo", campos.ToArray());
        }
    }
}
