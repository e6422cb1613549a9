using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_AccionPeriodicoEncabezado, one TRegAccionPeriodicoEncabezado each.</summary>
    public partial class TAccionPeriodicoEncabezado : TTablaRegistros<TRegAccionPeriodicoEncabezado>
    {
        public TAccionPeriodicoEncabezado(Acceso_Generico pConexion) : base(pConexion, "RH_AccionPeriodicoEncabezado", "Empresa", "Empleado", "Numero") { }

        /// <summary>A header with Numero 0 is new: it takes the next number of its company.</summary>
        public override bool Guardar()
        {
            try
            {
                if (Cols.Numero == 0) Cols.Numero = Siguiente("Numero", "Empresa");
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "Guardar");
            }
            return base.Guardar();
        }

        /// <summary>The headers of one action number of the company.</summary>
        public bool ConsultaEncabezadoAccionPersonal(int pEmpresa, int pNumero)
        {
            return Consultar("ConsultaEncabezadoAccionPersonal", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("A", "Numero"), OperadoresFiltros.Igual, new TValue(pNumero));
            });
        }

        /// <summary>The headers of the company in state pEstado of action type pTipoAccion.</summary>
        public bool ListarPorTipoAccion(int pEmpresa, string pEstado, string pTipoAccion)
        {
            return Consultar("ListarPorTipoAccion", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue(pEstado));
                smt.Where(new TField("A", "TipoAccion"), OperadoresFiltros.Igual, new TValue(pTipoAccion));
            });
        }

        /// <summary>
        /// The headers of ColsList as records of type R: each property of R takes the header's
        /// property of the same name (Tipo, text here, goes into a number where R keeps it so).
        /// </summary>
        public List<R> ColsListComo<R>() where R : new()
        {
            var lista = new List<R>();
            foreach (TRegAccionPeriodicoEncabezado encabezado in ColsList)
            {
                R reg = new R();
                foreach (PropertyInfo destino in typeof(R).GetProperties().Where(p => p.CanWrite))
                {
                    PropertyInfo origen = typeof(TRegAccionPeriodicoEncabezado).GetProperty(destino.Name);
                    object valor = origen == null ? null : origen.GetValue(encabezado, null);
                    if (valor == null) continue;
                    Type tipo = Nullable.GetUnderlyingType(destino.PropertyType) ?? destino.PropertyType;
                    int numero;
                    if (tipo == typeof(int) && valor is string && !int.TryParse((string)valor, out numero)) continue;
                    destino.SetValue(reg, Convert.ChangeType(valor, tipo), null);
                }
                lista.Add(reg);
            }
            return lista;
        }

        /// <summary>Writes Estado and Usuario_Modifica of the header Cols names.</summary>
        public bool ActualizarEstado()
        {
            return Actualizar("ActualizarEstado", "Estado", "Usuario_Modifica");
        }

        /// <summary>Puts the header Cols names in the state Cols.Estado holds (the cancelled one).</summary>
        public bool Anular()
        {
            return Actualizar("Anular", "Estado", "Usuario_Modifica");
        }

        /// <summary>
        /// False, with the number of the other action, when another header of the employee that is
        /// not cancelled ("N") and of the same TipoAccion overlaps Desde..Hasta of Cols.
        /// </summary>
        public bool ValidarFechas()
        {
            TRegAccionPeriodicoEncabezado propio = Cols;
            try
            {
                TQuery smt = new TQuery(_Transaccion.Conexion);
                smt.Selected(new TField("A", "Numero"));
                smt.From(new TFrom(_Tabla, "A", true));
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(propio.Empresa));
                smt.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(propio.Empleado));
                smt.Where(new TField("A", "TipoAccion"), OperadoresFiltros.Igual, new TValue(propio.TipoAccion));
                smt.Where(new TField("A", "Numero"), OperadoresFiltros.Diferente, new TValue(propio.Numero));
                smt.Where(new TField("A", "Estado"), OperadoresFiltros.Diferente, new TValue("N"));
                smt.Where(new TField("A", "Desde"), OperadoresFiltros.MenorOIgual, new TValue(propio.Hasta));
                smt.Where(new TField("A", "Hasta"), OperadoresFiltros.MayorOIgual, new TValue(propio.Desde));
                if (!smt.Open())
                    return Fallo(smt.MSG_Error, "ValidarFechas");
                if (smt.Data.Rows.Count > 0)
                {
                    MsgError = "Las fechas se traslapan con la acción " + Convert.ToString(smt.Data.Rows[0]["Numero"]);
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "ValidarFechas");
            }
        }
    }
}
