using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>
    /// Rows of CB_EncabezadoAsiento, one TRegEncabezadoAsiento each. States: 1 entered, 2 approved,
    /// 3 applied. The *Masivo checks work on the entries staged in CB_EncabezadoAsientoMayoriza.
    /// </summary>
    public partial class TEncabezadoAsiento : TTablaRegistros<TRegEncabezadoAsiento>
    {
        public TEncabezadoAsiento(Acceso_Generico pConexion) : base(pConexion, "CB_EncabezadoAsiento", "empresa", "id") { }

        /// <summary>Saves the header under the next free id when Cols.id is 0.</summary>
        public override bool Guardar()
        {
            if (Cols.id == 0)
            {
                var todos = new TEncabezadoAsiento(_Transaccion.Conexion);
                todos.Consultar("Guardar", smt => { });
                Cols.id = todos.ColsList.Select(x => x.id).DefaultIfEmpty(0).Max() + 1;
            }
            return base.Guardar();
        }

        /// <summary>Saves a copy of Cols as a new entry (new id).</summary>
        public bool GuardarDuplicado()
        {
            Cols.id = 0;
            return Guardar();
        }

        public bool ObtenerAsiento(ParamFilter pParam)
        {
            return Consultar("ObtenerAsiento", smt =>
            {
                // Ids are numbered across companies: a zero company leaves that filter out.
                if (pParam.Empresa > 0)
                    smt.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                smt.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
            });
        }

        /// <summary>Next number of the counter pNombre of the company for the period of pFecha, in Cols.Numero.</summary>
        public bool ObtenerContador(int pEmpresa, DateTime pFecha, string pNombre)
        {
            var contabilidad = new TContabilidad(_Transaccion.Conexion);
            contabilidad.Cols.Empresa = pEmpresa;
            contabilidad.Cols.Inicio = pFecha;
            contabilidad.Cols.Nombre = pNombre;
            TRegContabilidad reg = contabilidad.ObtenerSiguienteContadorAsiento();
            if (reg.MsgError != "")
                return Fallo(reg.MsgError, "ObtenerContador");
            Cols.empresa = pEmpresa;
            Cols.Numero = reg.Numero;
            return true;
        }

        /// <summary>Next number of the company's entries of type Cols.Tipo; left in Cols.Numero.</summary>
        public long ObtenerNumero()
        {
            var tipo = new TEncabezadoAsiento(_Transaccion.Conexion);
            tipo.Consultar("ObtenerNumero", smt =>
            {
                smt.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(Cols.empresa));
                smt.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
            });
            Cols.Numero = tipo.ColsList.Select(x => x.Numero).DefaultIfEmpty(0).Max() + 1;
            return Cols.Numero;
        }

        /// <summary>
        /// Sets the state pEstadoNuevo on the company's entries: by date (pPorPeriodo), by number of
        /// Cols.Tipo (pPorNumero), by entry date (pPorFechaDigitado), or else on the entry Cols.id.
        /// </summary>
        public bool ModificarEstado(int pEstadoNuevo, bool pPorPeriodo, bool pPorNumero, bool pPorFechaDigitado,
                                    int pNumeroIni, int pNumeroFin, DateTime pFecha1, DateTime pFecha2)
        {
            try
            {
                TUpdate smt = new TUpdate(_Transaccion.Conexion);
                smt.Table = _Tabla;
                smt.SetValue("Estado", new TValue(pEstadoNuevo));
                smt.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica ?? ""));
                smt.Where(new TField("empresa"), OperadoresFiltros.Igual, new TValue(Cols.empresa));
                if (pPorPeriodo || pPorFechaDigitado)
                {
                    string campo = pPorPeriodo ? "Fecha" : "Digitado";
                    smt.Where(new TField(campo), OperadoresFiltros.MayorOIgual, new TValue(pFecha1));
                    smt.Where(new TField(campo), OperadoresFiltros.MenorOIgual, new TValue(pFecha2));
                }
                if (pPorNumero)
                {
                    smt.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                    smt.Where(new TField("Numero"), OperadoresFiltros.MayorOIgual, new TValue(pNumeroIni));
                    smt.Where(new TField("Numero"), OperadoresFiltros.MenorOIgual, new TValue(pNumeroFin));
                }
                if (!pPorPeriodo && !pPorNumero && !pPorFechaDigitado)
                    smt.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                return smt.Execute() || Fallo(smt.MSG_Error, "ModificarEstado");
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "ModificarEstado");
            }
        }

        public bool ModificarUtilizado()
        {
            return Actualizar("ModificarUtilizado", "Utilizado");
        }

        public bool ModificarFecha()
        {
            return Actualizar("ModificarFecha", "Fecha", "Numero", "Usuario_Modifica");
        }

        /// <summary>Frees (Utilizado = false) the listed entries (ids separated by commas) of the company.</summary>
        public bool DesbloquearAsientos(string pListaAsientos, int pEmpresa, string pUsuario)
        {
            foreach (string id in pListaAsientos.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                Cols = new TRegEncabezadoAsiento { empresa = pEmpresa, id = Convert.ToInt32(id.Trim()), Utilizado = false, Usuario_Modifica = pUsuario };
                if (!Actualizar("DesbloquearAsientos", "Utilizado", "Usuario_Modifica"))
                    return false;
            }
            return true;
        }

        /// <summary>Entries of pParam.Empresa with a line on the account pParam.CtaContable.</summary>
        public bool Listar_Cuenta(ParamFilter pParam)
        {
            return Consultar("Listar_Cuenta", smt =>
            {
                TJoin lineas = new TJoin(TTipoJoin.Inner, "CB_DetalleAsiento", "D");
                lineas.Where(new TField("D", "Asiento"), OperadoresFiltros.Igual, new TField("A", "id"));
                smt.From(lineas);
                smt.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                smt.Where(new TField("D", "Cuenta"), OperadoresFiltros.Igual, new TValue(pParam.CtaContable));
            }) && Distintos();
        }

        bool Distintos()
        {
            ColsList = ColsList.GroupBy(x => x.id).Select(g => g.First()).ToList();
            return true;
        }

        /// <summary>Entries of the company dated up to the end of the month of pPeriodo that are not applied.</summary>
        public bool ListarAsientosSinAplicar(int pEmpresa, DateTime pPeriodo)
        {
            DateTime fin = new DateTime(pPeriodo.Year, pPeriodo.Month, 1).AddMonths(1);
            Consultar("ListarAsientosSinAplicar", smt =>
            {
                smt.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("A", "Estado"), OperadoresFiltros.Menor, new TValue(3));
                smt.Where(new TField("A", "Fecha"), OperadoresFiltros.Menor, new TValue(fin));
            });
            return ColsList.Count > 0;
        }

        /// <summary>Loads into ColsList the staged entries that pFiltro picks; true when there is any.</summary>
        bool Mayorizados(string pOrigen, Func<TRegEncabezadoAsiento, bool> pFiltro)
        {
            Consultar(pOrigen, smt =>
            {
                TJoin mayoriza = new TJoin(TTipoJoin.Inner, "CB_EncabezadoAsientoMayoriza", "M");
                mayoriza.Where(new TField("M", "Id"), OperadoresFiltros.Igual, new TField("A", "id"));
                smt.From(mayoriza);
            });
            ColsList = ColsList.Where(pFiltro).ToList();
            foreach (TRegEncabezadoAsiento fila in ColsList)
                fila.pNumero = fila.Numero.ToString();
            return ColsList.Count > 0;
        }

        public bool VerificarAsientoUtilizado()
        {
            return Mayorizados("VerificarAsientoUtilizado", x => x.Utilizado);
        }

        /// <summary>Staged entries not approved (2) when applying, or not applied (3) when unapplying.</summary>
        public bool VerificarEstadoAsientoMasivo(bool pAplica)
        {
            return Mayorizados("VerificarEstadoAsientoMasivo", x => x.Estado != (pAplica ? 2 : 3));
        }

        /// <summary>Staged entries without lines, each with its message in Descripcion.</summary>
        public bool VerificaDetalleMasivo()
        {
            var detalle = new TDetalleAsiento(_Transaccion.Conexion);
            bool hay = Mayorizados("VerificaDetalleMasivo", x => !detalle.AsientoDetalle_Listar(x.id));
            foreach (TRegEncabezadoAsiento fila in ColsList)
                fila.Descripcion = "El asiento " + fila.pNumero + " no tiene detalle";
            return hay;
        }

        /// <summary>Sets on the staged entries the state applied (3) or approved (2) and the user in Cols.</summary>
        public bool ModificarAsientoDesaplicar(bool pAplica)
        {
            TRegEncabezadoAsiento usuario = Cols;
            Mayorizados("ModificarAsientoDesaplicar", x => true);
            foreach (TRegEncabezadoAsiento fila in ColsList.ToList())
            {
                Cols = fila;
                Cols.Estado = pAplica ? 3 : 2;
                Cols.AplicadoX = usuario.AplicadoX;
                Cols.DigitadoX = usuario.DigitadoX;
                Cols.Modificado = usuario.Modificado;
                Cols.Reversado = usuario.Reversado;
                if (!Actualizar("ModificarAsientoDesaplicar", "Estado", "AplicadoX", "DigitadoX", "Modificado", "Reversado"))
                    return false;
            }
            Cols = usuario;
            return true;
        }
    }
}
