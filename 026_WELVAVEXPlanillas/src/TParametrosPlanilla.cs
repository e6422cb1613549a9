/*
 * Stores and reads the payroll parameter rows in table PL_ParametrosPlanilla, one row per Empresa
 * value, using the query builders TUpdate, TDelete, TInsert, TQuery and TStoreProcedure on the
 * inherited transaction connection. A caller fills Cols (at least Cols.Empresa) and then calls one
 * method. Guardar inserts, Modificar or Modificar_RebajoDias update, Eliminar deletes, ListKey
 * loads one row back into Cols, and Listar fills ColsList instead. Rows that are read go into the
 * inherited _Data set and are mapped column by column by Record_Col, which also reassigns Cols.
 * Each data method catches its exceptions and returns false (or -1) on failure, with the reason
 * left in MsgError.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

using WELVAVEX.AccesoTablas;
using WELVAVEX.Comunicaciones;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Subclass of TManagerTable. Its methods share Cols, ColsList, MsgError and the inherited
    /// _Data and _Eof without any locking, and every load replaces what an earlier load left in
    /// Cols.
    /// </summary>
    public class TParametrosPlanilla: TManagerTable
    {
        /// <summary>
        /// This is the current record. It is the input for Guardar and both updates, and
        /// Cols.Empresa is the only field that Eliminar, ListKey and Next_Identity read from it.
        /// ListKey replaces it with the loaded row, and Listar also overwrites it through
        /// Record_Col.
        /// </summary>
        public WELVAVEX.AccesoTablas.TRegParametrosPlanilla Cols { get; set; }
        /// <summary>
        /// Only Listar fills this list, through Record_Load_List; ListKey and the write methods
        /// leave it as it was.
        /// </summary>
        public List<WELVAVEX.AccesoTablas.TRegParametrosPlanilla> ColsList { get; set; }
                
        /// <summary>
        /// Passes the connection wrapper to TManagerTable. The methods below never use pConexion
        /// directly; they build every statement on the inherited _Transaccion.Conexion.
        /// </summary>
        public TParametrosPlanilla(WELVAVEX.AccesoDatos.Acceso_Generico pConexion) : base(pConexion)
        {
            // Cols and ColsList both start non-null, so a caller can set fields of Cols or
            // enumerate ColsList before any load has run.
            Cols = new WELVAVEX.AccesoTablas.TRegParametrosPlanilla();
            ColsList = new List<WELVAVEX.AccesoTablas.TRegParametrosPlanilla>();
            // No method in this class clears MsgError on success. A failed call's text stays until
            // another failure overwrites it, so read it only after a false or -1 result.
            MsgError = "";
        }

        /// <summary>
        /// Rewrites every parameter column except Empresa on the row whose Empresa equals
        /// Cols.Empresa, taking each value from Cols. The result reflects only q.Execute(); this
        /// method does not check how many rows changed.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool res = true;
                // A new builder is made on each call and bound to the inherited transaction's
                // connection, so every statement this instance runs goes through that one
                // connection.
                TUpdate q = new TUpdate(_Transaccion.Conexion);

                q.Table = "PL_ParametrosPlanilla";
                q.SetValue("CtaContable", new TValue(Cols.CtaContable));
                q.SetValue("Cesantia", new TValue(Cols.Cesantia));
                q.SetValue("Vacaciones", new TValue(Cols.Vacaciones));
                q.SetValue("Aguinaldo", new TValue(Cols.Aguinaldo));
                q.SetValue("FondoCapit", new TValue(Cols.FondoCapit));
                q.SetValue("Ordinario", new TValue(Cols.Ordinario));
                q.SetValue("ReintegroSalario", new TValue(Cols.ReintegroSalario));
                q.SetValue("PagoVacaciones", new TValue(Cols.PagoVacaciones));
                q.SetValue("Maternidad", new TValue(Cols.Maternidad));
                q.SetValue("DiasNoLab", new TValue(Cols.DiasNoLab));
                q.SetValue("HrsNoLab", new TValue(Cols.HrsNoLab));
                q.SetValue("DiasSuspencion", new TValue(Cols.DiasSuspencion));
                q.SetValue("PagoPermiso", new TValue(Cols.PagoPermiso));
                q.SetValue("AumentoRetro", new TValue(Cols.AumentoRetro));
                q.SetValue("CCSS", new TValue(Cols.CCSS));
                q.SetValue("BcoPopular", new TValue(Cols.BcoPopular));
                q.SetValue("Renta", new TValue(Cols.Renta));
                q.SetValue("PrestAsoc", new TValue(Cols.PrestAsoc));
                q.SetValue("AporteAsoc", new TValue(Cols.AporteAsoc));
                q.SetValue("AportePatrono", new TValue(Cols.AportePatrono));
                q.SetValue("PensAliment", new TValue(Cols.PensAliment));
                q.SetValue("CobroJudicial", new TValue(Cols.CobroJudicial));
                q.SetValue("PensionComp", new TValue(Cols.PensionComp));
                q.SetValue("AdelantoPago", new TValue(Cols.AdelantoPago));
                q.SetValue("PagoIncapacidad", new TValue(Cols.PagoIncapacidad));
                q.SetValue("CuentaBanco", new TValue(Cols.CuentaBanco));
                q.SetValue("OficCtaBanco", new TValue(Cols.OficCtaBanco));
                q.SetValue("Razon", new TValue(Cols.Razon));
                q.SetValue("Funcionario", new TValue(Cols.Funcionario));
                q.SetValue("NumCliente", new TValue(Cols.NumCliente));
                q.SetValue("NumTransferencia", new TValue(Cols.NumTransferencia));
                q.SetValue("CedJuridica", new TValue(Cols.CedJuridica));
                q.SetValue("Sector", new TValue(Cols.Sector));
                q.SetValue("Segregacion", new TValue(Cols.Segregacion));
                q.SetValue("SucCCSS", new TValue(Cols.SucCCSS));
                q.SetValue("NumPlan", new TValue(Cols.NumPlan));
                q.SetValue("NumEnvio", new TValue(Cols.NumEnvio));
                q.SetValue("pais", new TValue(Cols.pais));
                q.SetValue("cedulapatrono", new TValue(Cols.cedulapatrono));
                q.SetValue("tipocedula", new TValue(Cols.tipocedula));
                q.SetValue("TipoAsiento", new TValue(Cols.TipoAsiento));
                q.SetValue("RebajoCxC", new TValue(Cols.RebajoCxC));
                q.SetValue("TipoRebajoVacaciones", new TValue(Cols.TipoRebajoVacaciones));
                q.SetValue("RebajoCxCND", new TValue(Cols.RebajoCxCND));
                q.SetValue("RebajanDiasNoLab", new TValue(Cols.RebajanDiasNoLab));
                q.SetValue("HorasExtraRM", new TValue(Cols.HorasExtraRM));
                q.SetValue("HorasNoLabRM", new TValue(Cols.HorasNoLabRM));
                q.SetValue("HorasDoblesRM", new TValue(Cols.HorasDoblesRM));
                q.SetValue("Centro_Costo", new TValue(Cols.Centro_Costo));
                q.SetValue("Sicere_Extension", new TValue(Cols.Sicere_Extension));
                q.SetValue("TipoRebajoVacacionesLiquida", new TValue(Cols.TipoRebajoVacacionesLiquida));
                q.SetValue("TipoRebajoIncapacidad", new TValue(Cols.TipoRebajoIncapacidad));
                q.SetValue("Ahorro_Escolar", new TValue(Cols.Ahorro_Escolar));
                q.SetValue("Recargo", new TValue(Cols.Recargo));
                q.SetValue("RebajanDiasINS", new TValue(Cols.RebajanDiasINS));
                q.SetValue("Tipopago_PreavisoCensantia", new TValue(Cols.Tipopago_PreavisoCensantia));
                q.SetValue("TipoEstimacionRenta", new TValue(Cols.TipoEstimacionRenta));
                q.SetValue("DiasAcumulaVacaciones", new TValue(Cols.DiasAcumulaVacaciones));
                q.SetValue("Aplica_AumentoRetroactivoInclusiones", new TValue(Cols.Aplica_AumentoRetroactivoInclusiones));
                q.SetValue("AporteMagisterio", new TValue(Cols.AporteMagisterio));
                q.SetValue("AportaEspecialCCSSMAG", new TValue(Cols.AportaEspecialCCSSMAG));
                q.SetValue("Aplica_Auto_Vacaciones", new TValue(Cols.Aplica_Auto_Vacaciones));
                q.SetValue("Aplica_Auto_Permisos", new TValue(Cols.Aplica_Auto_Permisos));
                q.SetValue("HorasExtrasAG", new TValue(Cols.HorasExtrasAG));
                q.SetValue("HorasExtrasDoblesAG", new TValue(Cols.HorasExtrasDoblesAG));
                q.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // The update timestamp is a TGetDate value, not Cols.Usuario_Fecha_Actualiza, so
                // whatever the caller put in that field is not written. Usuario_Modifica, on the
                // line above, does come from Cols.
                q.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                q.SetValue("GastoPersonalDeducible", new TValue(Cols.GastoPersonalDeducible));
                q.SetValue("Aporte_NormaReparto", new TValue(Cols.Aporte_NormaReparto));
                // Empresa is the only filter and is never set as a column, so this method can
                // change a company's parameters but cannot move the row to another Empresa value.
                q.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                q.SetValue("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                q.SetValue("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                q.SetValue("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                q.SetValue("Centro_Costo5", new TValue(Cols.Centro_Costo5));

                // On failure, the builder's message is logged under the label "Modificar" and
                // copied into MsgError, and the method returns false.
                if (!q.Execute())
                {
                    Metodos.Save_Msg(this, q.MSG_Error, "Modificar");
                    MsgError = q.MSG_Error;
                    res = false;
                }

                return res;
            }
            catch (Exception ex)
            {
                // An exception thrown while building or executing the statement also becomes a
                // false result, with ex.Message in MsgError. Callers must test the return value,
                // because nothing is rethrown.
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;

                return false;
            }
        }

        /// <summary>
        /// Narrow update for the row with Cols.Empresa that writes only RebajanDiasNoLab,
        /// RebajanDiasINS and the two audit columns. Every other parameter column keeps its stored
        /// value, even if Cols holds different data.
        /// </summary>
        public bool Modificar_RebajoDias()
        {
            try
            {
                bool res = true;
                TUpdate q = new TUpdate(_Transaccion.Conexion);

                q.Table = "PL_ParametrosPlanilla";
                q.SetValue("RebajanDiasNoLab", new TValue(Cols.RebajanDiasNoLab));
                q.SetValue("RebajanDiasINS", new TValue(Cols.RebajanDiasINS));
                q.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                q.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                // The filter is the same single Empresa match used by Modificar.
                q.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));

                if (!q.Execute())
                {
                    // Failures here are logged under the same "Modificar" label as the full
                    // update, so the log entry alone does not show which of the two ran.
                    Metodos.Save_Msg(this, q.MSG_Error, "Modificar");
                    MsgError = q.MSG_Error;
                    res = false;
                }

                return res;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;

                return false;
            }
        }


        /// <summary>
        /// Deletes the parameter row or rows matching Cols.Empresa; no other field of Cols is read.
        /// Cols itself is left unchanged after the delete.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool res = true;
                TDelete q = new TDelete(_Transaccion.Conexion);

                q.Table = "PL_ParametrosPlanilla";
                q.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));

                // The result comes from Execute alone; deleting a company that has no row is not
                // treated as an error here.
                if (!q.Execute())
                {
                    Metodos.Save_Msg(this, q.MSG_Error, "Eliminar");
                    MsgError = q.MSG_Error;
                    res = false;
                }

                return res;
            }
            catch (Exception ex)
            {
                // Exceptions turn into false with ex.Message in MsgError, the same as in the other
                // write methods.
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }
        
        /// <summary>
        /// Loads the row for Cols.Empresa and replaces Cols with it. Returns true only when the
        /// query opens and returns at least one row.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                WELVAVEX.AccesoTablas.TRegParametrosPlanilla colTemp = new WELVAVEX.AccesoTablas.TRegParametrosPlanilla();
                
                TQuery q = new TQuery( _Transaccion.Conexion);
                
                // This column list must name every column that Record_Col reads. If a column is
                // dropped here, DataRow.Field throws in Record_Col and the catch below turns that
                // into false.
                q.Selected(new TField("A", "Empresa"));
                q.Selected(new TField("A", "CtaContable"));
                q.Selected(new TField("A", "Cesantia"));
                q.Selected(new TField("A", "Vacaciones"));
                q.Selected(new TField("A", "Aguinaldo"));
                q.Selected(new TField("A", "FondoCapit"));
                q.Selected(new TField("A", "Ordinario"));
                q.Selected(new TField("A", "ReintegroSalario"));
                q.Selected(new TField("A", "PagoVacaciones"));
                q.Selected(new TField("A", "Maternidad"));
                q.Selected(new TField("A", "DiasNoLab"));
                q.Selected(new TField("A", "HrsNoLab"));
                q.Selected(new TField("A", "DiasSuspencion"));
                q.Selected(new TField("A", "PagoPermiso"));
                q.Selected(new TField("A", "AumentoRetro"));
                q.Selected(new TField("A", "CCSS"));
                q.Selected(new TField("A", "BcoPopular"));
                q.Selected(new TField("A", "Renta"));
                q.Selected(new TField("A", "PrestAsoc"));
                q.Selected(new TField("A", "AporteAsoc"));
                q.Selected(new TField("A", "AportePatrono"));
                q.Selected(new TField("A", "PensAliment"));
                q.Selected(new TField("A", "CobroJudicial"));
                q.Selected(new TField("A", "PensionComp"));
                q.Selected(new TField("A", "AdelantoPago"));
                q.Selected(new TField("A", "PagoIncapacidad"));
                q.Selected(new TField("A", "CuentaBanco"));
                q.Selected(new TField("A", "OficCtaBanco"));
                q.Selected(new TField("A", "Razon"));
                q.Selected(new TField("A", "Funcionario"));
                q.Selected(new TField("A", "NumCliente"));
                q.Selected(new TField("A", "NumTransferencia"));
                q.Selected(new TField("A", "CedJuridica"));
                q.Selected(new TField("A", "Sector"));
                q.Selected(new TField("A", "Segregacion"));
                q.Selected(new TField("A", "SucCCSS"));
                q.Selected(new TField("A", "NumPlan"));
                q.Selected(new TField("A", "NumEnvio"));
                q.Selected(new TField("A", "pais"));
                q.Selected(new TField("A", "cedulapatrono"));
                q.Selected(new TField("A", "tipocedula"));
                q.Selected(new TField("A", "TipoAsiento"));
                q.Selected(new TField("A", "RebajoCxC"));
                q.Selected(new TField("A", "TipoRebajoVacaciones"));
                q.Selected(new TField("A", "RebajoCxCND"));
                q.Selected(new TField("A", "RebajanDiasNoLab"));
                q.Selected(new TField("A", "HorasExtraRM"));
                q.Selected(new TField("A", "HorasNoLabRM"));
                q.Selected(new TField("A", "HorasDoblesRM"));
                q.Selected(new TField("A", "Centro_Costo"));
                q.Selected(new TField("A", "Sicere_Extension"));
                q.Selected(new TField("A", "TipoRebajoVacacionesLiquida"));
                q.Selected(new TField("A", "TipoRebajoIncapacidad"));
                q.Selected(new TField("A", "Ahorro_Escolar"));
                q.Selected(new TField("A", "Recargo"));
                q.Selected(new TField("A", "RebajanDiasINS"));
                q.Selected(new TField("A", "Tipopago_PreavisoCensantia"));
                q.Selected(new TField("A", "TipoEstimacionRenta"));
                q.Selected(new TField("A", "DiasAcumulaVacaciones"));
                q.Selected(new TField("A", "Aplica_AumentoRetroactivoInclusiones"));
                q.Selected(new TField("A", "AporteMagisterio"));
                q.Selected(new TField("A", "AportaEspecialCCSSMAG"));
                q.Selected(new TField("A", "Aplica_Auto_Vacaciones"));
                q.Selected(new TField("A", "Aplica_Auto_Permisos"));
                q.Selected(new TField("A", "HorasExtrasAG"));
                q.Selected(new TField("A", "HorasExtrasDoblesAG"));
                q.Selected(new TField("A", "Usuario_Modifica"));
                q.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                q.Selected(new TField("A", "GastoPersonalDeducible"));
                q.Selected(new TField("A", "Aporte_NormaReparto"));
                q.Selected(new TField("A", "Centro_Costo2"));
                q.Selected(new TField("A", "Centro_Costo3"));
                q.Selected(new TField("A", "Centro_Costo4"));
                q.Selected(new TField("A", "Centro_Costo5"));

                // "A" is the alias that every TField above refers to, so it must stay in step with
                // them.
                q.From(new TFrom("PL_ParametrosPlanilla", "A", true));
                // The filter value is Cols.Empresa, which must be set before the call. If several
                // rows match, only the first reaches Cols.
                q.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));

                if (q.Open())
                {
                    if (q.RowCount > 0)
                    {
                        // With rows present, the result table is added to _Data right after
                        // Clear(). Record_Load reads _Data.Tables[0], so it depends on this table
                        // being the first one there.
                        _Eof = false;
                        this.Clear();
                        _Data.Tables.Add(q.Data);                        
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        // An empty result also returns false, so the return value alone does not
                        // tell a missing company apart from a query error. In that case Cols keeps
                        // whatever it held before.
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = q.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    // Open failed: the builder's message is logged with the "ListKey" label and
                    // stored in MsgError.
                    Metodos.Save_Msg(this, q.MSG_Error, "ListKey");
                    MsgError = q.MSG_Error;
                    return false;
                }
            }
            catch(Exception ex)
            {
                // Exceptions caught here include casting errors raised in Record_Col, for example
                // a NULL in a column read as int, and they end as a false result.
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts a new row with every column from Cols, including Empresa. The audit date comes
        /// from TGetDate, as in Modificar.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool res = true;
                TInsert q = new TInsert(_Transaccion.Conexion);
                
                q.Table = "PL_ParametrosPlanilla";
                // Empresa is written as a column only here; the update and delete methods use it
                // purely as their filter.
                q.Into("Empresa", new TValue(Cols.Empresa));
                q.Into("CtaContable", new TValue(Cols.CtaContable));
                q.Into("Cesantia", new TValue(Cols.Cesantia));
                q.Into("Vacaciones", new TValue(Cols.Vacaciones));
                q.Into("Aguinaldo", new TValue(Cols.Aguinaldo));
                q.Into("FondoCapit", new TValue(Cols.FondoCapit));
                q.Into("Ordinario", new TValue(Cols.Ordinario));
                q.Into("ReintegroSalario", new TValue(Cols.ReintegroSalario));
                q.Into("PagoVacaciones", new TValue(Cols.PagoVacaciones));
                q.Into("Maternidad", new TValue(Cols.Maternidad));
                q.Into("DiasNoLab", new TValue(Cols.DiasNoLab));
                q.Into("HrsNoLab", new TValue(Cols.HrsNoLab));
                q.Into("DiasSuspencion", new TValue(Cols.DiasSuspencion));
                q.Into("PagoPermiso", new TValue(Cols.PagoPermiso));
                q.Into("AumentoRetro", new TValue(Cols.AumentoRetro));
                q.Into("CCSS", new TValue(Cols.CCSS));
                q.Into("BcoPopular", new TValue(Cols.BcoPopular));
                q.Into("Renta", new TValue(Cols.Renta));
                q.Into("PrestAsoc", new TValue(Cols.PrestAsoc));
                q.Into("AporteAsoc", new TValue(Cols.AporteAsoc));
                q.Into("AportePatrono", new TValue(Cols.AportePatrono));
                q.Into("PensAliment", new TValue(Cols.PensAliment));
                q.Into("CobroJudicial", new TValue(Cols.CobroJudicial));
                q.Into("PensionComp", new TValue(Cols.PensionComp));
                q.Into("AdelantoPago", new TValue(Cols.AdelantoPago));
                q.Into("PagoIncapacidad", new TValue(Cols.PagoIncapacidad));
                q.Into("CuentaBanco", new TValue(Cols.CuentaBanco));
                q.Into("OficCtaBanco", new TValue(Cols.OficCtaBanco));
                q.Into("Razon", new TValue(Cols.Razon));
                q.Into("Funcionario", new TValue(Cols.Funcionario));
                q.Into("NumCliente", new TValue(Cols.NumCliente));
                q.Into("NumTransferencia", new TValue(Cols.NumTransferencia));
                q.Into("CedJuridica", new TValue(Cols.CedJuridica));
                q.Into("Sector", new TValue(Cols.Sector));
                q.Into("Segregacion", new TValue(Cols.Segregacion));
                q.Into("SucCCSS", new TValue(Cols.SucCCSS));
                q.Into("NumPlan", new TValue(Cols.NumPlan));
                q.Into("NumEnvio", new TValue(Cols.NumEnvio));
                q.Into("pais", new TValue(Cols.pais));
                q.Into("cedulapatrono", new TValue(Cols.cedulapatrono));
                q.Into("tipocedula", new TValue(Cols.tipocedula));
                q.Into("TipoAsiento", new TValue(Cols.TipoAsiento));
                q.Into("RebajoCxC", new TValue(Cols.RebajoCxC));
                q.Into("TipoRebajoVacaciones", new TValue(Cols.TipoRebajoVacaciones));
                q.Into("RebajoCxCND", new TValue(Cols.RebajoCxCND));
                q.Into("RebajanDiasNoLab", new TValue(Cols.RebajanDiasNoLab));
                q.Into("HorasExtraRM", new TValue(Cols.HorasExtraRM));
                q.Into("HorasNoLabRM", new TValue(Cols.HorasNoLabRM));
                q.Into("HorasDoblesRM", new TValue(Cols.HorasDoblesRM));
                q.Into("Centro_Costo", new TValue(Cols.Centro_Costo));
                q.Into("Sicere_Extension", new TValue(Cols.Sicere_Extension));
                q.Into("TipoRebajoVacacionesLiquida", new TValue(Cols.TipoRebajoVacacionesLiquida));
                q.Into("TipoRebajoIncapacidad", new TValue(Cols.TipoRebajoIncapacidad));
                q.Into("Ahorro_Escolar", new TValue(Cols.Ahorro_Escolar));
                q.Into("Recargo", new TValue(Cols.Recargo));
                q.Into("RebajanDiasINS", new TValue(Cols.RebajanDiasINS));
                q.Into("Tipopago_PreavisoCensantia", new TValue(Cols.Tipopago_PreavisoCensantia));
                q.Into("TipoEstimacionRenta", new TValue(Cols.TipoEstimacionRenta));
                q.Into("DiasAcumulaVacaciones", new TValue(Cols.DiasAcumulaVacaciones));
                q.Into("Aplica_AumentoRetroactivoInclusiones", new TValue(Cols.Aplica_AumentoRetroactivoInclusiones));
                q.Into("AporteMagisterio", new TValue(Cols.AporteMagisterio));
                q.Into("AportaEspecialCCSSMAG", new TValue(Cols.AportaEspecialCCSSMAG));
                q.Into("Aplica_Auto_Vacaciones", new TValue(Cols.Aplica_Auto_Vacaciones));
                q.Into("Aplica_Auto_Permisos", new TValue(Cols.Aplica_Auto_Permisos));
                q.Into("HorasExtrasAG", new TValue(Cols.HorasExtrasAG));
                q.Into("HorasExtrasDoblesAG", new TValue(Cols.HorasExtrasDoblesAG));
                q.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // The timestamp is generated by TGetDate rather than taken from
                // Cols.Usuario_Fecha_Actualiza.
                q.Into("Usuario_Fecha_Actualiza", new TGetDate());
                q.Into("GastoPersonalDeducible", new TValue(Cols.GastoPersonalDeducible));
                q.Into("Aporte_NormaReparto", new TValue(Cols.Aporte_NormaReparto));
                q.Into("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                q.Into("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                q.Into("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                q.Into("Centro_Costo5", new TValue(Cols.Centro_Costo5));

                // The result reflects Execute only. On failure the builder's message is logged
                // under "Guardar" and kept in MsgError.
                if (!q.Execute())
                {
                    Metodos.Save_Msg(this, q.MSG_Error, "Guardar");
                    MsgError = q.MSG_Error;
                    res = false;
                }
              
                
                return res;
            }
            catch (Exception ex)
            {
                // An exception turns into false with its message in MsgError.
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;

                return false;
            }
        }
        
        /// <summary>
        /// Reads parameter rows into ColsList: one company's row when pParam.Empresa is positive,
        /// or every row otherwise. On success, Cols also ends up holding a row, because Record_Col
        /// sets it.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<WELVAVEX.AccesoTablas.TRegParametrosPlanilla> colListTemp = new List<WELVAVEX.AccesoTablas.TRegParametrosPlanilla>();
                TQuery q = new TQuery(_Transaccion.Conexion);

                // This is the same column list as in ListKey; both lists must match the columns
                // that Record_Col reads.
                q.Selected(new TField("A", "Empresa"));
                q.Selected(new TField("A", "CtaContable"));
                q.Selected(new TField("A", "Cesantia"));
                q.Selected(new TField("A", "Vacaciones"));
                q.Selected(new TField("A", "Aguinaldo"));
                q.Selected(new TField("A", "FondoCapit"));
                q.Selected(new TField("A", "Ordinario"));
                q.Selected(new TField("A", "ReintegroSalario"));
                q.Selected(new TField("A", "PagoVacaciones"));
                q.Selected(new TField("A", "Maternidad"));
                q.Selected(new TField("A", "DiasNoLab"));
                q.Selected(new TField("A", "HrsNoLab"));
                q.Selected(new TField("A", "DiasSuspencion"));
                q.Selected(new TField("A", "PagoPermiso"));
                q.Selected(new TField("A", "AumentoRetro"));
                q.Selected(new TField("A", "CCSS"));
                q.Selected(new TField("A", "BcoPopular"));
                q.Selected(new TField("A", "Renta"));
                q.Selected(new TField("A", "PrestAsoc"));
                q.Selected(new TField("A", "AporteAsoc"));
                q.Selected(new TField("A", "AportePatrono"));
                q.Selected(new TField("A", "PensAliment"));
                q.Selected(new TField("A", "CobroJudicial"));
                q.Selected(new TField("A", "PensionComp"));
                q.Selected(new TField("A", "AdelantoPago"));
                q.Selected(new TField("A", "PagoIncapacidad"));
                q.Selected(new TField("A", "CuentaBanco"));
                q.Selected(new TField("A", "OficCtaBanco"));
                q.Selected(new TField("A", "Razon"));
                q.Selected(new TField("A", "Funcionario"));
                q.Selected(new TField("A", "NumCliente"));
                q.Selected(new TField("A", "NumTransferencia"));
                q.Selected(new TField("A", "CedJuridica"));
                q.Selected(new TField("A", "Sector"));
                q.Selected(new TField("A", "Segregacion"));
                q.Selected(new TField("A", "SucCCSS"));
                q.Selected(new TField("A", "NumPlan"));
                q.Selected(new TField("A", "NumEnvio"));
                q.Selected(new TField("A", "pais"));
                q.Selected(new TField("A", "cedulapatrono"));
                q.Selected(new TField("A", "tipocedula"));
                q.Selected(new TField("A", "TipoAsiento"));
                q.Selected(new TField("A", "RebajoCxC"));
                q.Selected(new TField("A", "TipoRebajoVacaciones"));
                q.Selected(new TField("A", "RebajoCxCND"));
                q.Selected(new TField("A", "RebajanDiasNoLab"));
                q.Selected(new TField("A", "HorasExtraRM"));
                q.Selected(new TField("A", "HorasNoLabRM"));
                q.Selected(new TField("A", "HorasDoblesRM"));
                q.Selected(new TField("A", "Centro_Costo"));
                q.Selected(new TField("A", "Sicere_Extension"));
                q.Selected(new TField("A", "TipoRebajoVacacionesLiquida"));
                q.Selected(new TField("A", "TipoRebajoIncapacidad"));
                q.Selected(new TField("A", "Ahorro_Escolar"));
                q.Selected(new TField("A", "Recargo"));
                q.Selected(new TField("A", "RebajanDiasINS"));
                q.Selected(new TField("A", "Tipopago_PreavisoCensantia"));
                q.Selected(new TField("A", "TipoEstimacionRenta"));
                q.Selected(new TField("A", "DiasAcumulaVacaciones"));
                q.Selected(new TField("A", "Aplica_AumentoRetroactivoInclusiones"));
                q.Selected(new TField("A", "AporteMagisterio"));
                q.Selected(new TField("A", "AportaEspecialCCSSMAG"));
                q.Selected(new TField("A", "Aplica_Auto_Vacaciones"));
                q.Selected(new TField("A", "Aplica_Auto_Permisos"));
                q.Selected(new TField("A", "HorasExtrasAG"));
                q.Selected(new TField("A", "HorasExtrasDoblesAG"));
                q.Selected(new TField("A", "Usuario_Modifica"));
                q.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                q.Selected(new TField("A", "GastoPersonalDeducible"));
                q.Selected(new TField("A", "Aporte_NormaReparto"));
                q.Selected(new TField("A", "Centro_Costo2"));
                q.Selected(new TField("A", "Centro_Costo3"));
                q.Selected(new TField("A", "Centro_Costo4"));
                q.Selected(new TField("A", "Centro_Costo5"));

                q.From(new TFrom("PL_ParametrosPlanilla", "A", true));
                // Example: with pParam.Empresa = 5 the query gets WHERE A.Empresa = 5. With 0 or
                // -1 no filter is added, so every row in the table is returned. A null pParam
                // throws here and the catch returns false.
                if (pParam.Empresa > 0)
                    q.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                if(q.Open())
                {
                    if (q.RowCount > 0)
                    {
                        // This follows the same pattern as ListKey: the table is added right after
                        // Clear(), because Record_Load_List iterates _Data.Tables[0].
                        _Eof = false;
                        this.Clear();
                        _Data.Tables.Add(q.Data);                        
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result sets a fixed message but, unlike ListKey, logs nothing.
                        // ColsList keeps whatever an earlier Listar put in it.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    // Open failed: the builder's message is logged with the "Listar" label and
                    // stored in MsgError.
                    Metodos.Save_Msg(this, q.MSG_Error, "Listar");
                    MsgError = q.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                // An exception turns into false with ex.Message in MsgError, including casting
                // errors from Record_Col.
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Empties ColsList, then adds one record per row of the first table.
        /// </summary>
        private void Record_Load_List()
        {
            // The list is cleared first so that reloading does not append to the rows of an
            // earlier Listar.
            ColsList.Clear();
            foreach (DataRow drItem in _Data.Tables[0].Rows)
            {
                WELVAVEX.AccesoTablas.TRegParametrosPlanilla RegTemp = new WELVAVEX.AccesoTablas.TRegParametrosPlanilla();
                // Record_Col builds a fresh object, assigns it to this.Cols and returns it, so
                // each list entry is distinct. After the loop, Cols is the same object as the last
                // element of ColsList, and editing Cols edits that entry. The object created on
                // the line above is discarded.
                RegTemp = Record_Col(drItem);
                ColsList.Add(RegTemp);
            }
        }

        /// <summary>
        /// Maps the first row of _Data.Tables[0] into Cols. Its only caller, ListKey, has already
        /// checked that RowCount &gt; 0, so Rows[0] exists.
        /// </summary>
        private void Record_Load()
        {
            Cols = new WELVAVEX.AccesoTablas.TRegParametrosPlanilla();

            // Record_Col already sets Cols, so this assignment stores the same reference a second
            // time.
            Cols =  Record_Col(_Data.Tables[0].Rows[0]);
        }

        
        /// <summary>
        /// Builds a new record from one DataRow and also stores it in Cols. Field&lt;T&gt; unboxes,
        /// so each T must match the type the column arrives as. A mismatch, or a DBNull in a column
        /// read as a non-nullable value type, throws InvalidCastException. String columns holding
        /// NULL come back as null.
        /// </summary>
        private WELVAVEX.AccesoTablas.TRegParametrosPlanilla Record_Col(DataRow pItem) 
        {
            // A fresh instance on each call is what gives Record_Load_List separate objects for
            // separate rows.
            Cols = new WELVAVEX.AccesoTablas.TRegParametrosPlanilla();

            // Empresa is read back so a loaded record can feed Modificar, Eliminar or
            // Next_Identity without setting the key again.
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.CtaContable = pItem.Field<int>("CtaContable");
            Cols.Cesantia = pItem.Field<int>("Cesantia");
            Cols.Vacaciones = pItem.Field<int>("Vacaciones");
            Cols.Aguinaldo = pItem.Field<int>("Aguinaldo");
            Cols.FondoCapit = pItem.Field<int>("FondoCapit");
            Cols.Ordinario = pItem.Field<int>("Ordinario");
            Cols.ReintegroSalario = pItem.Field<int>("ReintegroSalario");
            Cols.PagoVacaciones = pItem.Field<int>("PagoVacaciones");
            Cols.Maternidad = pItem.Field<int>("Maternidad");
            Cols.DiasNoLab = pItem.Field<int>("DiasNoLab");
            Cols.HrsNoLab = pItem.Field<int>("HrsNoLab");
            Cols.DiasSuspencion = pItem.Field<int>("DiasSuspencion");
            Cols.PagoPermiso = pItem.Field<int>("PagoPermiso");
            Cols.AumentoRetro = pItem.Field<int>("AumentoRetro");
            Cols.CCSS = pItem.Field<int>("CCSS");
            Cols.BcoPopular = pItem.Field<int>("BcoPopular");
            Cols.Renta = pItem.Field<int>("Renta");
            Cols.PrestAsoc = pItem.Field<int>("PrestAsoc");
            Cols.AporteAsoc = pItem.Field<int>("AporteAsoc");
            Cols.AportePatrono = pItem.Field<int>("AportePatrono");
            Cols.PensAliment = pItem.Field<int>("PensAliment");
            Cols.CobroJudicial = pItem.Field<int>("CobroJudicial");
            Cols.PensionComp = pItem.Field<int>("PensionComp");
            Cols.AdelantoPago = pItem.Field<int>("AdelantoPago");
            Cols.PagoIncapacidad = pItem.Field<int>("PagoIncapacidad");
            Cols.CuentaBanco = pItem.Field<string>("CuentaBanco");
            Cols.OficCtaBanco = pItem.Field<string>("OficCtaBanco");
            Cols.Razon = pItem.Field<string>("Razon");
            Cols.Funcionario = pItem.Field<string>("Funcionario");
            Cols.NumCliente = pItem.Field<int>("NumCliente");
            Cols.NumTransferencia = pItem.Field<int>("NumTransferencia");
            Cols.CedJuridica = pItem.Field<string>("CedJuridica");
            Cols.Sector = pItem.Field<string>("Sector");
            Cols.Segregacion = pItem.Field<string>("Segregacion");
            Cols.SucCCSS = pItem.Field<string>("SucCCSS");
            Cols.NumPlan = pItem.Field<string>("NumPlan");
            Cols.NumEnvio = pItem.Field<int>("NumEnvio");
            Cols.pais = pItem.Field<string>("pais");
            Cols.cedulapatrono = pItem.Field<string>("cedulapatrono");
            Cols.tipocedula = pItem.Field<int>("tipocedula");
            Cols.TipoAsiento = pItem.Field<int>("TipoAsiento");
            Cols.RebajoCxC = pItem.Field<int>("RebajoCxC");
            // This column, like the other Int16 reads below, must arrive as Int16; reading it as
            // int would throw.
            Cols.TipoRebajoVacaciones = pItem.Field<Int16>("TipoRebajoVacaciones");
            Cols.RebajoCxCND = pItem.Field<int>("RebajoCxCND");
            Cols.RebajanDiasNoLab = pItem.Field<string>("RebajanDiasNoLab");
            Cols.HorasExtraRM = pItem.Field<int>("HorasExtraRM");
            Cols.HorasNoLabRM = pItem.Field<int>("HorasNoLabRM");
            Cols.HorasDoblesRM = pItem.Field<int>("HorasDoblesRM");
            Cols.Centro_Costo = pItem.Field<int>("Centro_Costo");
            Cols.Sicere_Extension = pItem.Field<string>("Sicere_Extension");
            Cols.TipoRebajoVacacionesLiquida = pItem.Field<Int16>("TipoRebajoVacacionesLiquida");
            Cols.TipoRebajoIncapacidad = pItem.Field<Int16>("TipoRebajoIncapacidad");
            Cols.Ahorro_Escolar = pItem.Field<int>("Ahorro_Escolar");
            Cols.Recargo = pItem.Field<int>("Recargo");
            Cols.RebajanDiasINS = pItem.Field<string>("RebajanDiasINS");
            Cols.Tipopago_PreavisoCensantia = pItem.Field<Int16>("Tipopago_PreavisoCensantia");
            Cols.TipoEstimacionRenta = pItem.Field<Int16>("TipoEstimacionRenta");
            // DiasAcumulaVacaciones is read as decimal, so the column must come back as a decimal
            // value and not as a float or int.
            Cols.DiasAcumulaVacaciones = pItem.Field<decimal>("DiasAcumulaVacaciones");
            // The bool reads need bit-typed columns with no NULLs; otherwise Field throws and the
            // calling load returns false.
            Cols.Aplica_AumentoRetroactivoInclusiones = pItem.Field<bool>("Aplica_AumentoRetroactivoInclusiones");
            Cols.AporteMagisterio = pItem.Field<int>("AporteMagisterio");
            Cols.AportaEspecialCCSSMAG = pItem.Field<int>("AportaEspecialCCSSMAG");
            Cols.Aplica_Auto_Vacaciones = pItem.Field<bool>("Aplica_Auto_Vacaciones");
            Cols.Aplica_Auto_Permisos = pItem.Field<bool>("Aplica_Auto_Permisos");
            Cols.HorasExtrasAG = pItem.Field<int>("HorasExtrasAG");
            Cols.HorasExtrasDoblesAG = pItem.Field<int>("HorasExtrasDoblesAG");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            // This is read as a non-nullable DateTime, so a NULL in this column makes the whole
            // row fail to load.
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            Cols.GastoPersonalDeducible = pItem.Field<decimal>("GastoPersonalDeducible");
            Cols.Aporte_NormaReparto = pItem.Field<int>("Aporte_NormaReparto");
            Cols.Centro_Costo2 = pItem.Field<int>("Centro_Costo2");
            Cols.Centro_Costo3 = pItem.Field<int>("Centro_Costo3");
            Cols.Centro_Costo4 = pItem.Field<int>("Centro_Costo4");
            Cols.Centro_Costo5 = pItem.Field<int>("Centro_Costo5");

            // The returned reference is the same object now held in Cols.
            return Cols;
        }



        /// <summary>
        /// Runs stored procedure PL_Consecutivo for Cols.Empresa and returns the int in the first
        /// column of its first row, or -1 on failure. The result table is kept in _Data under the
        /// name "Consecutivo". A procedure that itself returns -1 cannot be told apart from a
        /// failure.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int res = -1;
                TStoreProcedure q = new TStoreProcedure(this._Transaccion.Conexion);
                q.ResultData = true;
                q.SpName = "PL_Consecutivo";

                // Cols.Empresa is the only value passed to the procedure, so it must be set before
                // this call.
                q.Param(new TValue(Cols.Empresa), 0);

                if (q.Execute())
                {
                    // Naming the table allows the lookup below. DataTableCollection.Add throws
                    // DuplicateNameException when the name is already present, so a previous
                    // "Consecutivo" result is removed first. That lets Next_Identity run
                    // repeatedly on one instance.
                    q.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(q.Data);                    
                    // The first column must be a non-null int. For example, if the procedure
                    // returns one row holding 12, the method returns 12. An empty result makes
                    // Rows[0] throw, and the catch returns -1.
                    res = q.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // An Execute failure sets MsgError and returns -1 but, unlike the catch below,
                    // logs nothing through Metodos.Save_Msg.
                    MsgError = q.MSG_Error;
                    res = -1;
                }

                return res;
            }
            catch (Exception ex)
            {
                // An exception is logged under "Next_Identity" and turned into -1, with ex.Message
                // kept in MsgError.
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }
        
    }
}
