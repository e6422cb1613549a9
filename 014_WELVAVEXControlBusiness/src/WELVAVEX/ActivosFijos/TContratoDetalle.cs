using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>Rows of Contratos_Detalle (the assets of a contract), one TREG_Contratos_Detalle each.</summary>
    public partial class TContratoDetalle : TTablaRegistros<TREG_Contratos_Detalle>
    {
        public TContratoDetalle(Acceso_Generico pConexion) : base(pConexion, "Contratos_Detalle", "id_empresa", "Contrato_id", "Detalle_id") { }

        /// <summary>True when the company of Cols already has an asset numbered Cols.Num_Anterior.</summary>
        public bool ExisteActivo()
        {
            return Existe(Cols.id_empresa, Cols.Num_Anterior);
        }

        bool Existe(int pEmpresa, string pNum_Anterior)
        {
            TContratoDetalle otro = new TContratoDetalle(_Transaccion.Conexion);
            return otro.Consultar("ExisteActivo", smt =>
            {
                smt.Where(new TField("A", "id_empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("A", "Num_Anterior"), OperadoresFiltros.Igual, new TValue(pNum_Anterior));
            });
        }

        /// <summary>Saves the line of Cols under the next Detalle_id.</summary>
        public override bool Insert()
        {
            Cols.Detalle_id = GetNext_Identity(_Tabla, "Detalle_id");
            return Guardar();
        }

        /// <summary>
        /// Deletes the line of Cols and the stored files of its asset: each blob in the container
        /// pContainer of the account pCS (when given), then its row of Contratos_Archivos.
        /// </summary>
        public bool Remove(string pCS, string pContainer)
        {
            if (!Eliminar()) return false;
            TContratoArchivos archivos = new TContratoArchivos(_Transaccion.Conexion);
            archivos.Cols.Empresa = Cols.id_empresa;
            archivos.Cols.Contrato_id = Cols.Contrato_id;
            archivos.Cols.Activo_id = Cols.Num_Activo;
            if (!archivos.Del_Contrato()) return true;
            foreach (TRegContratoArchivos archivo in archivos.ColsList)
            {
                if (!string.IsNullOrEmpty(pCS))
                {
                    AzureStorageBLOB blob = new AzureStorageBLOB(pCS, pContainer);
                    if (!blob.DeleteBlob(archivo.URL_Imagen)) return Fallo(blob.MessageError, "Remove");
                }
                archivos.Cols = archivo;
                if (!archivos.Eliminar()) return Fallo(archivos.MsgError, "Remove");
            }
            return true;
        }

        /// <summary>
        /// Checks each row of the first table of pDsArticulos (its Num_Anterior) against the assets
        /// of its company (id_empresa) and leaves in Data one row per row read, with the reason it
        /// cannot be loaded in MensajeError (empty when it can).
        /// </summary>
        public bool Validacion_Masiva(DataSet pDsArticulos, int pAccion, string pUsuario)
        {
            DataSet resultado = new DataSet("Validacion");
            DataTable tabla = resultado.Tables.Add("Validacion");
            tabla.Columns.Add("Num_Anterior");
            tabla.Columns.Add("MensajeError");
            foreach (DataRow fila in pDsArticulos.Tables[0].Rows)
            {
                string numero = fila["Num_Anterior"].ToString();
                string mensaje = Existe(System.Convert.ToInt32(fila["id_empresa"]), numero) ? "Ya existe un activo con número " + numero + "." : "";
                tabla.Rows.Add(numero, mensaje);
            }
            Data = resultado;
            return true;
        }
    }
}
