using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_AccionPeriodicoDetalle, one TRegAccionPeriodicoDetalle each.</summary>
    public partial class TAccionPeriodicoDetalle : TTablaRegistros<TRegAccionPeriodicoDetalle>
    {
        public TAccionPeriodicoDetalle(Acceso_Generico pConexion) : base(pConexion, "RH_AccionPeriodicoDetalle", "Empresa", "Empleado", "Numero", "IdDetalle") { }

        /// <summary>A line with IdDetalle 0 is new: it takes the next IdDetalle of its company. The line is stamped with the time of saving.</summary>
        public override bool Guardar()
        {
            try
            {
                if (Cols.IdDetalle == 0) Cols.IdDetalle = Siguiente("IdDetalle", "Empresa");
                Cols.Usuario_Fecha_Actualiza = DateTime.Now;
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "Guardar");
            }
            return base.Guardar();
        }

        /// <summary>Lists by the column filters of pParam; a Descripcion narrows to the lines in that Estado.</summary>
        public override bool Listar(ParamFilter pParam)
        {
            if (string.IsNullOrEmpty(pParam.Descripcion)) return base.Listar(pParam);
            string estado = pParam.Estado;
            pParam.Estado = pParam.Descripcion;
            try { return base.Listar(pParam); }
            finally { pParam.Estado = estado; }
        }

        /// <summary>The lines of one action of the company whose Estado is not pEstado.</summary>
        public bool ListarPorEstadoDistintoDe(int pEmpresa, int pNumero, string pEstado)
        {
            return Consultar("ListarPorEstadoDistintoDe", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("A", "Numero"), OperadoresFiltros.Igual, new TValue(pNumero));
                smt.Where(new TField("A", "Estado"), OperadoresFiltros.Diferente, new TValue(pEstado));
            });
        }

        /// <summary>Deletes line pIdDetalle of the action, or every line of it when pIdDetalle is 0.</summary>
        public bool Eliminar(int pEmpresa, int pEmpleado, int pNumero, int pIdDetalle)
        {
            try
            {
                TDelete smt = new TDelete(_Transaccion.Conexion);
                smt.Table = _Tabla;
                smt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                smt.Where(new TField("Numero"), OperadoresFiltros.Igual, new TValue(pNumero));
                if (pIdDetalle > 0)
                    smt.Where(new TField("IdDetalle"), OperadoresFiltros.Igual, new TValue(pIdDetalle));
                return smt.Execute() || Fallo(smt.MSG_Error, "Eliminar");
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "Eliminar");
            }
        }

        /// <summary>Moves every line of the action that is in state Cols.EstadoAct to state Cols.Estado.</summary>
        public bool AnularGral()
        {
            try
            {
                TUpdate smt = new TUpdate(_Transaccion.Conexion);
                smt.Table = _Tabla;
                smt.SetValue("Estado", new TValue(Cols.Estado));
                smt.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                smt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                smt.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                smt.Where(new TField("Numero"), OperadoresFiltros.Igual, new TValue(Cols.Numero));
                smt.Where(new TField("Estado"), OperadoresFiltros.Igual, new TValue(Cols.EstadoAct));
                return smt.Execute() || Fallo(smt.MSG_Error, "AnularGral");
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "AnularGral");
            }
        }
    }
}
