using System;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>
    /// Rows of Catalogo (the chart of accounts, as 024 and 026 read it), one TRegCatalogo each.
    /// Saldo_01..Saldo_12 are the months, Saldo_00 the opening balance. A child's Padres is its
    /// parent's Padres followed by the parent's ID in six digits.
    /// </summary>
    public partial class TCatalogo : TTablaRegistros<TRegCatalogo>
    {
        public TCatalogo(Acceso_Generico pConexion) : base(pConexion, "Catalogo", "Empresa", "ID") { }

        /// <summary>The row's columns; ColumnaNombre and Total are worked out by ListarTablaSaldos.</summary>
        static TCatalogo()
        {
            CamposTabla = new[] { "Empresa", "ID", "Cuenta", "Nombre", "Padres", "Tipo", "Nivel", "Saldo_00", "Saldo_01", "Saldo_02", "Saldo_03",
                                  "Saldo_04", "Saldo_05", "Saldo_06", "Saldo_07", "Saldo_08", "Saldo_09", "Saldo_10", "Saldo_11", "Saldo_12",
                                  "Estado", "Fecha_Actualizacion", "CuentaSAP", "Usuario_Modifica", "Usuario_Fecha_Actualiza" };
        }

        /// <summary>Loads the account by company and code (Cols.Cuenta).</summary>
        public bool ListKeyCuenta()
        {
            return Consultar("ListKeyCuenta", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                smt.Where(new TField("A", "Cuenta"), OperadoresFiltros.Igual, new TValue(Cols.Cuenta));
            });
        }

        /// <summary>Whether another account than Cols.ID hangs from the chain pPadres.</summary>
        public bool TieneHijosCuenta(int pEmpresa, string pPadres)
        {
            var hijos = new TCatalogo(_Transaccion.Conexion);
            hijos.Consultar("TieneHijosCuenta", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("A", "Padres"), OperadoresFiltros.Igual, new TValue(pPadres ?? ""));
            });
            return hijos.ColsList.Any(x => x.ID != Cols.ID);
        }

        /// <summary>Accounts of the company whose code lies under pCuenta_Codigo.</summary>
        public bool ListarHijosCuenta(int pEmpresa, string pCuenta_Codigo)
        {
            Listar(new ParamFilter { Empresa = pEmpresa });
            ColsList = ColsList.Where(x => (x.Cuenta ?? "").StartsWith(pCuenta_Codigo + "-")).ToList();
            return ColsList.Count > 0;
        }

        /// <summary>Whether the account pId (chain pPadres) has no children: a detail account.</summary>
        public bool CuentaDetalle(int pEmpresa, int pId, string pPadres)
        {
            var hijos = new TCatalogo(_Transaccion.Conexion);
            return !hijos.Listar(new ParamFilter { Empresa = pEmpresa, Padres = (pPadres ?? "") + pId.ToString().PadLeft(6, '0') });
        }

        public string PadreCta(string pCuenta)
        {
            return WELVAVEX.ControlBusiness.TUtilidades.ObtenerCuentaPadre(pCuenta ?? "");
        }

        /// <summary>Adds pMonto to the balance of month pMes (1-12) of the account Cols names.</summary>
        public bool ModificarMontoCuenta(int pMes, decimal pMonto)
        {
            var actual = new TCatalogo(_Transaccion.Conexion);
            actual.Cols = new TRegCatalogo { Empresa = Cols.Empresa, ID = Cols.ID };
            if (!actual.ListKey())
                return Fallo(actual.MsgError, "ModificarMontoCuenta");
            string campo = "Saldo_" + pMes.ToString("00");
            var propiedad = typeof(TRegCatalogo).GetProperty(campo);
            propiedad.SetValue(Cols, (decimal)propiedad.GetValue(actual.Cols, null) + pMonto, null);
            return Actualizar("ModificarMontoCuenta", campo);
        }

        /// <summary>Adds Cols.Total (the year's profit) to the opening balance of the account.</summary>
        public bool ActualizaUtilidad()
        {
            decimal utilidad = Cols.Total;
            if (!ListKey())
                return false;
            Cols.Saldo_00 = Cols.Saldo_00 + utilidad;
            return Actualizar("ActualizaUtilidad", "Saldo_00");
        }

        public bool ModificarCatTipo()
        {
            return Actualizar("ModificarCatTipo", "Tipo");
        }

        public bool ModificarUsuario()
        {
            return Actualizar("ModificarUsuario", "Usuario_Modifica");
        }

        /// <summary>
        /// Income and expense accounts of Cols.Empresa into ColsList: those whose subtype
        /// (CB_SubTiposCuentas) is not of the balance classes 0, 4, 5, 6 and 8.
        /// </summary>
        public bool CuentasIngresosGastos()
        {
            int empresa = Cols.Empresa;
            var subtipos = new TSubTiposCuentas(_Transaccion.Conexion);
            subtipos.Listar(new ParamFilter { Empresa = empresa });
            var resultado = subtipos.ColsList.Where(x => !new[] { 0, 4, 5, 6, 8 }.Contains(x.Tipo)).Select(x => x.ID).ToList();
            if (!Listar(new ParamFilter { Empresa = empresa }) && MsgError != "No hay datos por mostrar")
                return false;
            ColsList = ColsList.Where(x => resultado.Contains(x.Tipo)).ToList();
            MsgError = "";
            return true;
        }

        /// <summary>Sets Cols.Saldo_00 and empties the months of the income and expense accounts of Cols.Empresa.</summary>
        public bool ActualizaCuentasIngresosGastos()
        {
            decimal apertura = Cols.Saldo_00;
            var cuentas = new TCatalogo(_Transaccion.Conexion);
            cuentas.Cols.Empresa = Cols.Empresa;
            if (!cuentas.CuentasIngresosGastos())
                return Fallo(cuentas.MsgError, "ActualizaCuentasIngresosGastos");
            foreach (TRegCatalogo cuenta in cuentas.ColsList)
            {
                Cols = cuenta;
                Cols.Saldo_00 = apertura;
                Cols.Saldo_01 = Cols.Saldo_02 = Cols.Saldo_03 = Cols.Saldo_04 = Cols.Saldo_05 = Cols.Saldo_06 = 0;
                Cols.Saldo_07 = Cols.Saldo_08 = Cols.Saldo_09 = Cols.Saldo_10 = Cols.Saldo_11 = Cols.Saldo_12 = 0;
                if (!Actualizar("ActualizaCuentasIngresosGastos", "Saldo_00", "Saldo_01", "Saldo_02", "Saldo_03", "Saldo_04", "Saldo_05",
                                "Saldo_06", "Saldo_07", "Saldo_08", "Saldo_09", "Saldo_10", "Saldo_11", "Saldo_12"))
                    return false;
            }
            return true;
        }

        /// <summary>The accounts that pParam picks, each with its code and name in ColumnaNombre and its balance (all slots) in Total.</summary>
        public bool ListarTablaSaldos(ParamFilter pParam)
        {
            if (!Listar(pParam))
                return false;
            foreach (TRegCatalogo c in ColsList)
            {
                c.ColumnaNombre = c.Cuenta + " " + c.Nombre;
                c.Total = c.Saldo_00 + c.Saldo_01 + c.Saldo_02 + c.Saldo_03 + c.Saldo_04 + c.Saldo_05 + c.Saldo_06
                        + c.Saldo_07 + c.Saldo_08 + c.Saldo_09 + c.Saldo_10 + c.Saldo_11 + c.Saldo_12;
            }
            return true;
        }
    }
}
