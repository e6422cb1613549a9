using System;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of CxC_Facturas, one TRegCXCFactura each.</summary>
    public partial class TCXCFactura : TTablaRegistros<TRegCXCFactura>
    {
        public TCXCFactura(Acceso_Generico pConexion) : base(pConexion, "CxC_Facturas", "Empresa", "Numero") { }

        /// <summary>An invoice with no Numero is new: it takes the next number of its company, left in Cols.Numero.</summary>
        public override bool Guardar()
        {
            try
            {
                if (string.IsNullOrEmpty(Cols.Numero)) Cols.Numero = SiguienteNumero().ToString();
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "Guardar");
            }
            return base.Guardar();
        }

        /// <summary>One above the highest numeric Numero of the company of Cols (1 for its first invoice).</summary>
        long SiguienteNumero()
        {
            TQuery smt = new TQuery(_Transaccion.Conexion);
            smt.Selected(new TField("A", "Numero"));
            smt.From(new TFrom(_Tabla, "A", true));
            smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
            if (!smt.Open())
                throw new Exception(smt.MSG_Error);
            long mayor = 0, numero;
            foreach (DataRow fila in smt.Data.Rows)
                if (long.TryParse(Convert.ToString(fila[0]), out numero) && numero > mayor) mayor = numero;
            return mayor + 1;
        }

        /// <summary>Stores on the invoice of Cols the key and consecutive number the electronic-invoicing service gave it.</summary>
        public bool ActualizarFacturaFE()
        {
            return Actualizar("ActualizarFacturaFE", "NumConsecutivo", "ClaveNumerica");
        }
    }
}
