using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>
    /// Rows of Contratos (the lease contracts), one TREG_Contratos each; their files are the rows
    /// of Contratos_Archivos.
    /// </summary>
    public partial class TContrato : TTablaRegistros<TREG_Contratos>
    {
        public TContrato(Acceso_Generico pConexion) : base(pConexion, "Contratos", "Empresa", "Contrato_id") { }

        /// <summary>Saves the contract of Cols under the next Contrato_id, left in Cols.Contrato_id.</summary>
        public override bool Guardar()
        {
            Cols.Contrato_id = GetNext_Identity(_Tabla, "Contrato_id");
            return base.Guardar();
        }

        /// <summary>The contracts of company pEmp_Id; empty when there are none.</summary>
        public List<TREG_Contratos> Lista_Web(int pEmp_Id)
        {
            return Consultar("Lista_Web", smt => smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmp_Id)))
                ? ColsList : new List<TREG_Contratos>();
        }

        public bool InsertFile(TRegContratoArchivos pArchivo)
        {
            TContratoArchivos archivos = new TContratoArchivos(_Transaccion.Conexion) { Cols = pArchivo };
            return archivos.Guardar() || Fallo(archivos.MsgError, "InsertFile");
        }

        /// <summary>Deletes the file pParam names: Empresa, Id (the contract), Numero (its URL_Imagen).</summary>
        public bool DeleteFile(ParamFilter pParam)
        {
            TContratoArchivos archivos = new TContratoArchivos(_Transaccion.Conexion);
            archivos.Cols.Empresa = pParam.Empresa;
            archivos.Cols.Contrato_id = (int)pParam.Id;
            archivos.Cols.URL_Imagen = pParam.Numero;
            return archivos.Eliminar() || Fallo(archivos.MsgError, "DeleteFile");
        }

        /// <summary>The files of the contract pParam names (Empresa, Id); empty when there are none.</summary>
        public IEnumerable<TRegContratoArchivos> GetFiles(ParamFilter pParam)
        {
            TContratoArchivos archivos = new TContratoArchivos(_Transaccion.Conexion);
            archivos.Cols.Empresa = pParam.Empresa;
            archivos.Cols.Contrato_id = (int)pParam.Id;
            return archivos.Del_Contrato() ? archivos.ColsList : new List<TRegContratoArchivos>();
        }
    }

    /// <summary>Rows of Contratos_Archivos: the stored files of a contract and its assets.</summary>
    public class TContratoArchivos : TTablaRegistros<TRegContratoArchivos>
    {
        public TContratoArchivos(Acceso_Generico pConexion) : base(pConexion, "Contratos_Archivos", "Empresa", "Contrato_id", "URL_Imagen") { }

        /// <summary>Lists into ColsList the files of contract Cols.Contrato_id of Cols.Empresa (of asset Cols.Activo_id when set).</summary>
        public bool Del_Contrato()
        {
            return Consultar("GetFiles", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                smt.Where(new TField("A", "Contrato_id"), OperadoresFiltros.Igual, new TValue(Cols.Contrato_id));
                if (Cols.Activo_id > 0)
                    smt.Where(new TField("A", "Activo_id"), OperadoresFiltros.Igual, new TValue(Cols.Activo_id));
            });
        }
    }
}
