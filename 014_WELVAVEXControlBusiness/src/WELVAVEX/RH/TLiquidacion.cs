using System;
using System.Reflection;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of USP_Cnf_Liquidacion, one TRegLiquidacion each.</summary>
    public partial class TLiquidacion : TTablaRegistros<TRegLiquidacion>
    {
        public TLiquidacion(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_Liquidacion", "Empresa", "Empleado", "Numero") { }

        /// <summary>
        /// Settles the employee from the pre-settlement stored for it: its totals go field by field
        /// into a new settlement row, numbered next in the company (Cols.Numero), dated pFecha. False
        /// when the employee has no pre-settlement.
        /// </summary>
        public bool LiquidarEmpleado(int pEmpresa, int pEmpleado, string pNombreCompleto, DateTime pFecha, bool pListaNegra, string pUsuario)
        {
            try
            {
                TPreLiquidacion previa = new TPreLiquidacion(_Transaccion.Conexion);
                previa.Cols.Empresa = pEmpresa;
                previa.Cols.Empleado = pEmpleado;
                if (!previa.ConsultarEmpleado())
                    return Fallo("El empleado " + pNombreCompleto + " no tiene preliquidación: " + previa.MsgError, "LiquidarEmpleado");
                Cols = new TRegLiquidacion();
                foreach (PropertyInfo campo in typeof(TRegPreLiquidacion).GetProperties())
                {
                    PropertyInfo destino = typeof(TRegLiquidacion).GetProperty(campo.Name);
                    if (destino != null && destino.CanWrite && campo.Name != "MsgError")
                        destino.SetValue(Cols, campo.GetValue(previa.Cols, null), null);
                }
                Cols.Fecha_Salida = pFecha;
                Cols.Usuario_Modifica = pUsuario;
                Cols.Usuario_Fecha_Actualiza = DateTime.Now;
                Cols.Numero = Siguiente("Numero", "Empresa");
                return Guardar();
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "LiquidarEmpleado");
            }
        }
    }
}
