using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_CatalogoXCentroCosto, one TRegCatalogoXCentroCosto each: the balances of an account (ID) by cost centre.</summary>
    public partial class TCatalogoXCentroCosto : TTablaRegistros<TRegCatalogoXCentroCosto>
    {
        public TCatalogoXCentroCosto(Acceso_Generico pConexion) : base(pConexion, "CB_CatalogoXCentroCosto", "Empresa", "ID", "Centro_Costo") { }

        /// <summary>Links the account Cols.ID to the centre Cols.Centro_Costo.</summary>
        public bool GuardarSP()
        {
            return Guardar();
        }

        /// <summary>Removes every centre link of the account Cols.ID.</summary>
        public bool EliminarXCuenta()
        {
            return Cuenta("EliminarXCuenta", null);
        }

        /// <summary>Sets Cols.EsHijo on every centre row of the account Cols.ID.</summary>
        public bool ModificarEsHijo()
        {
            bool esHijo = Cols.EsHijo;
            return Cuenta("ModificarEsHijo", smt => smt.SetValue("EsHijo", new TValue(esHijo)));
        }

        bool Cuenta(string pOrigen, System.Action<TUpdate> pCambio)
        {
            try
            {
                if (pCambio == null)
                {
                    TDelete borrar = new TDelete(_Transaccion.Conexion);
                    borrar.Table = _Tabla;
                    borrar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                    borrar.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));
                    return borrar.Execute() || Fallo(borrar.MSG_Error, pOrigen);
                }
                TUpdate cambiar = new TUpdate(_Transaccion.Conexion);
                cambiar.Table = _Tabla;
                pCambio(cambiar);
                cambiar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                cambiar.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));
                return cambiar.Execute() || Fallo(cambiar.MSG_Error, pOrigen);
            }
            catch (System.Exception ex)
            {
                return Fallo(ex.Message, pOrigen);
            }
        }

        /// <summary>Adds Cols.Monto (the year's profit) to the opening balance of the account Cols.ID in the centre Cols.Centro_Costo of Cols.Empresa.</summary>
        public bool ActualizaUtilidad()
        {
            decimal utilidad = Cols.Monto;
            if (!ListKey())
                return MsgError == "No hay datos por mostrar";
            Cols.Saldo_00 = Cols.Saldo_00 + utilidad;
            return Actualizar("ActualizaUtilidad", "Saldo_00");
        }

        /// <summary>Opens the new year for Cols.Empresa: each row's opening balance takes the year's total and the months start at zero.</summary>
        public bool InicializarCatalogo()
        {
            if (!Listar(new ParamFilter { Empresa = Cols.Empresa }))
                return MsgError == "No hay datos por mostrar";
            foreach (TRegCatalogoXCentroCosto fila in ColsList.ToList())
            {
                Cols = fila;
                Cols.Saldo_00 = fila.Saldo_00 + fila.Saldo_01 + fila.Saldo_02 + fila.Saldo_03 + fila.Saldo_04 + fila.Saldo_05 + fila.Saldo_06
                              + fila.Saldo_07 + fila.Saldo_08 + fila.Saldo_09 + fila.Saldo_10 + fila.Saldo_11 + fila.Saldo_12;
                if (!Meses("InicializarCatalogo"))
                    return false;
            }
            return true;
        }

        /// <summary>Sets Cols.Saldo_00 and empties the months of the income and expense accounts of Cols.Empresa, in every centre.</summary>
        public bool ActualizaCuentasIngresosGastos()
        {
            decimal apertura = Cols.Saldo_00;
            var cuentas = new TCatalogo(_Transaccion.Conexion);
            cuentas.Cols.Empresa = Cols.Empresa;
            if (!cuentas.CuentasIngresosGastos())
                return Fallo(cuentas.MsgError, "ActualizaCuentasIngresosGastos");
            var ids = cuentas.ColsList.Select(x => x.ID).ToList();
            if (!Listar(new ParamFilter { Empresa = Cols.Empresa }))
                return MsgError == "No hay datos por mostrar";
            foreach (TRegCatalogoXCentroCosto fila in ColsList.Where(x => ids.Contains(x.ID)).ToList())
            {
                Cols = fila;
                Cols.Saldo_00 = apertura;
                if (!Meses("ActualizaCuentasIngresosGastos"))
                    return false;
            }
            return true;
        }

        bool Meses(string pOrigen)
        {
            Cols.Saldo_01 = Cols.Saldo_02 = Cols.Saldo_03 = Cols.Saldo_04 = Cols.Saldo_05 = Cols.Saldo_06 = 0;
            Cols.Saldo_07 = Cols.Saldo_08 = Cols.Saldo_09 = Cols.Saldo_10 = Cols.Saldo_11 = Cols.Saldo_12 = 0;
            return Actualizar(pOrigen, "Saldo_00", "Saldo_01", "Saldo_02", "Saldo_03", "Saldo_04", "Saldo_05", "Saldo_06",
                              "Saldo_07", "Saldo_08", "Saldo_09", "Saldo_10", "Saldo_11", "Saldo_12");
        }
    }
}
