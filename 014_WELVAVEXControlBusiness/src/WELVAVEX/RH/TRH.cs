using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;

namespace WELVAVEX.RH
{
    /// <summary>
    /// Processes of human resources over several tables: cancelling vacations, revaluing a salary
    /// category, retroactive raises and the severance calculation. Each answers true or false and
    /// leaves the reason of a failure in MsgError; ColsList holds the rows of the calculation.
    /// </summary>
    public class TRH : TManagerTable
    {
        public List<TRegCalculoLiquidacion> ColsList { get; set; }

        public TRH(Acceso_Generico pConexion) : base(pConexion)
        {
            ColsList = new List<TRegCalculoLiquidacion>();
            MsgError = "";
        }

        bool Fallo(string pMensaje)
        {
            MsgError = pMensaje;
            return false;
        }

        /// <summary>
        /// Cancels ("N") a vacation action: with Version "V" the personnel action itself, otherwise
        /// the periodic header and its lines that are still active ("A").
        /// </summary>
        public bool AnularVacaciones(int pEmpresa, int pEmpleado, int pNumero, DateTime pDesde, DateTime pHasta, string pVersion)
        {
            if (pVersion == "V")
            {
                TAccionPersonal accion = new TAccionPersonal(_Transaccion.Conexion);
                accion.cols.Empresa = pEmpresa;
                accion.cols.Empleado_id = pEmpleado;
                accion.cols.Numero = pNumero;
                accion.cols.Estado = "N";
                return accion.ActualizarEstado() || Fallo(accion.MsgError);
            }
            TAccionPeriodicoEncabezado encabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
            encabezado.Cols.Empresa = pEmpresa;
            encabezado.Cols.Empleado = pEmpleado;
            encabezado.Cols.Numero = pNumero;
            encabezado.Cols.Estado = "N";
            if (!encabezado.Anular()) return Fallo(encabezado.MsgError);
            TAccionPeriodicoDetalle detalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
            detalle.Cols.Empresa = pEmpresa;
            detalle.Cols.Empleado = pEmpleado;
            detalle.Cols.Numero = pNumero;
            detalle.Cols.Estado = "N";
            detalle.Cols.EstadoAct = "A";
            return detalle.AnularGral() || Fallo(detalle.MsgError);
        }

        /// <summary>
        /// Raises the minimum (pChkMin) and the maximum (pChkMax) salary of the category by pValor:
        /// an amount when pIndMontoPorc is "M", a percentage otherwise.
        /// </summary>
        public bool RevaluacionCategoria(int pEmpresa, int pCategoria, string pIndMontoPorc, decimal pValor, bool pChkMin, bool pChkMax, string pMsg, string pUsuario)
        {
            TCategoria categoria = new TCategoria(_Transaccion.Conexion);
            categoria.Cols.id = pCategoria;
            if (!categoria.ListKey()) return Fallo(categoria.MsgError);
            Func<decimal, decimal> revaluar = salario => pIndMontoPorc == "M" ? salario + pValor : salario + salario * pValor / 100;
            if (pChkMin) categoria.Cols.SalMinimo = revaluar(categoria.Cols.SalMinimo);
            if (pChkMax) categoria.Cols.SalMaximo = revaluar(categoria.Cols.SalMaximo);
            categoria.Cols.Usuario_Modifica = pUsuario;
            return categoria.Modificar() || Fallo(categoria.MsgError);
        }

        /// <summary>The retroactive raise calculation is not in the sources: it answers false with the reason.</summary>
        public bool AumentoRetroActivo(int pEmpresa, DateTime pDesde, string pProposito, int pEmpleado, string pIndPorcMontoSal, decimal pValor, string pUsuario)
        {
            return Fallo("El cálculo del aumento retroactivo no está disponible");
        }

        /// <summary>The severance calculation is not in the sources: it answers false, with the reason in ColsList.</summary>
        public bool CalcularLiquidacion(int pEmpresa, int pEmpleado, DateTime pFecha, decimal pTipoCambio)
        {
            Fallo("El cálculo de la liquidación no está disponible");
            ColsList = new List<TRegCalculoLiquidacion> { new TRegCalculoLiquidacion { MsgError = MsgError } };
            return false;
        }
    }
}
