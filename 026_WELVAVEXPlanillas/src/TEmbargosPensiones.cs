/*
 * Reads and writes rows of pl_EmbargosPensiones, where the key is Empresa, Empleado and Embargo.
 * The single record in Cols carries the input for the insert, update, delete, key lookup and
 * stored-procedure calls, and receives the result of a key lookup. List queries append rows to
 * ColsList. Every read opens a query, places the result in the inherited _Data, and maps each row
 * through Record_Col. Failures return false and leave text in MsgError, and several paths also log
 * through Save_Msg. Guardar obtains the new Embargo value from Next_Identity before it inserts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Inherits _Transaccion, _Data, _Eof, Clear and MsgError from TManagerTable. Callers fill Cols
    /// (the key fields at least) before calling a method that acts on one record.
    /// </summary>
    public class TEmbargosPensiones : TManagerTable
    {
        /// <summary>
        /// Working record: the write methods and ListKey read their values from it, and ListKey and
        /// list loads replace it with a freshly mapped instance.
        /// </summary>
        public TRegEmbargosPensiones Cols { get; set; }
        /// <summary>
        /// This class only appends to it through Record_Load_List and never resets it, so a second
        /// list call adds its rows after those already present.
        /// </summary>
        public List<TRegEmbargosPensiones> ColsList { get; set; }

        public TEmbargosPensiones(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegEmbargosPensiones();
            ColsList = new List<TRegEmbargosPensiones>();
            // An empty MsgError means no failure has been recorded yet; AplicarEmbPen also resets
            // it to empty on success.
            MsgError = "";
        }

        /// <summary>
        /// Overwrites every non-key column of the row matched by the Cols key with the current Cols
        /// values, so any field left at its default is written as that default.
        /// Usuario_Fecha_Actualiza is set through TGetDate, not from Cols.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool vR = true;
                TUpdate Mov = new TUpdate(_Transaccion.Conexion);
                Mov.Table = "pl_EmbargosPensiones";
                Mov.SetValue("Tipo", new TValue(Cols.Tipo));
                Mov.SetValue("Monto_inicial", new TValue(Cols.Monto_inicial));
                Mov.SetValue("Monto_pagar", new TValue(Cols.Monto_pagar));
                Mov.SetValue("Monto_restante", new TValue(Cols.Monto_restante));
                Mov.SetValue("Beneficiario", new TValue(Cols.Beneficiario));
                Mov.SetValue("Alcaldia", new TValue(Cols.Alcaldia));
                Mov.SetValue("CuentaBancaria", new TValue(Cols.CuentaBancaria));
                Mov.SetValue("Estado", new TValue(Cols.Estado));
                Mov.SetValue("ComentarioAnula", new TValue(Cols.ComentarioAnula));
                Mov.SetValue("UsuarioAnula", new TValue(Cols.UsuarioAnula));
                Mov.SetValue("FechaAnula", new TValue(Cols.FechaAnula));
                Mov.SetValue("Monto_Aguinaldo", new TValue(Cols.Monto_Aguinaldo));
                Mov.SetValue("SalarioEscolar", new TValue(Cols.SalarioEscolar));
                Mov.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                Mov.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                // All three key filters are needed. With only Empresa and Empleado, the update
                // would reach every embargo of that employee.
                Mov.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Mov.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                Mov.Where(new TField("Embargo"), OperadoresFiltros.Igual, new TValue(Cols.Embargo));

                // A false Execute is recorded both in the log and in MsgError, and the method
                // returns false instead of throwing.
                if (!Mov.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Mov.MSG_Error, "Modificar");
                    MsgError = Mov.MSG_Error;
                    vR = false;
                }
                return vR;
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes the row that matches all three key fields of Cols. It reports failure the same
        /// way Modificar does.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool vR = true;
                TDelete Mov = new TDelete(_Transaccion.Conexion);
                Mov.Table = "pl_EmbargosPensiones";
                Mov.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Mov.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                Mov.Where(new TField("Embargo"), OperadoresFiltros.Igual, new TValue(Cols.Embargo));
                if (!Mov.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Mov.MSG_Error, "Eliminar");
                    MsgError = Mov.MSG_Error;
                    vR = false;
                }
                return vR;
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads one record by its full key into Cols and adds the employee's full name. The join
        /// is inner, so a row whose employee is missing from Pl_Empleados comes back as not found.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TJoin Emp = new TJoin(TTipoJoin.Inner, "Pl_Empleados", "E");
                Emp.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                Emp.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                TQuery Qry = new TQuery(_Transaccion.Conexion);
                Qry.Selected(new TField("A", "Empresa"));
                Qry.Selected(new TField("A", "Empleado"));
                Qry.Selected(new TField("A", "Embargo"));
                Qry.Selected(new TField("A", "Tipo"));
                Qry.Selected(new TField("A", "Monto_inicial"));
                Qry.Selected(new TField("A", "Monto_pagar"));
                Qry.Selected(new TField("A", "Monto_restante"));
                Qry.Selected(new TField("A", "Beneficiario"));
                Qry.Selected(new TField("A", "Alcaldia"));
                Qry.Selected(new TField("A", "CuentaBancaria"));
                Qry.Selected(new TField("A", "Estado"));
                Qry.Selected(new TField("A", "ComentarioAnula"));
                Qry.Selected(new TField("A", "UsuarioAnula"));
                Qry.Selected(new TField("A", "FechaAnula"));
                Qry.Selected(new TField("A", "Monto_Aguinaldo"));
                Qry.Selected(new TField("A", "SalarioEscolar"));
                Qry.Selected(new TField("A", "Usuario_Modifica"));
                Qry.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // Builds the name as trim(Apellido1) + " " + trim(Apellido2) + " " + trim(Nombre).
                // For example, "Mora ", "Soto", "Ana" gives "Mora Soto Ana".
                Qry.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "), new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));
                // Placeholders make sure Record_Col finds TipoPlanilla and MontoFaltante, which
                // are 0 here. The decimal cast matters because Field<decimal> throws on a boxed
                // double.
                Qry.Selected(new TValue(0, "TipoPlanilla"));
                Qry.Selected(new TValue((decimal)0.0, "MontoFaltante"));

                Qry.From(new TFrom("pl_EmbargosPensiones", "A", true));
                Qry.From(Emp);

                Qry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Qry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                Qry.Where(new TField("A", "Embargo"), OperadoresFiltros.Igual, new TValue(Cols.Embargo));

                if (Qry.Open())
                {
                    // With zero rows the method returns false, and Cols keeps whatever it held
                    // before the call.
                    if (Qry.RowCount > 0)
                    {
                        // Record_Load reads row 0 of _Data.Tables[0], so this result must be the
                        // first table in _Data when it runs.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Qry.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        WELVAVEX.Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = Qry.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Qry.MSG_Error, "ListKey");
                    MsgError = Qry.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts Cols as a new row. Next_Identity writes the new key into Cols.Embargo, so after
        /// success the caller can use Cols directly for Modificar, Eliminar or AplicarEmbPen.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool vR = true;
                TInsert Inst = new TInsert(_Transaccion.Conexion);
                // The key is drawn before the insert is built, so a counter value is consumed even
                // when the insert later fails. If the counter call fails, Embargo is -1 and
                // nothing is inserted.
                Cols.Embargo = Next_Identity();
                // Nothing is logged or set here, because Next_Identity has already put its error
                // in MsgError on each path that returns -1.
                if (Cols.Embargo == -1)
                {
                    return false;
                }
                Inst.Table = "pl_EmbargosPensiones";
                Inst.Into("Empresa", new TValue(Cols.Empresa));
                Inst.Into("Empleado", new TValue(Cols.Empleado));
                Inst.Into("Embargo", new TValue(Cols.Embargo));
                Inst.Into("Tipo", new TValue(Cols.Tipo));
                Inst.Into("Monto_inicial", new TValue(Cols.Monto_inicial));
                Inst.Into("Monto_pagar", new TValue(Cols.Monto_pagar));
                Inst.Into("Monto_restante", new TValue(Cols.Monto_restante));
                Inst.Into("Beneficiario", new TValue(Cols.Beneficiario));
                Inst.Into("Alcaldia", new TValue(Cols.Alcaldia));
                Inst.Into("CuentaBancaria", new TValue(Cols.CuentaBancaria));
                Inst.Into("Estado", new TValue(Cols.Estado));
                Inst.Into("ComentarioAnula", new TValue(Cols.ComentarioAnula));
                Inst.Into("UsuarioAnula", new TValue(Cols.UsuarioAnula));
                Inst.Into("FechaAnula", new TValue(Cols.FechaAnula));
                Inst.Into("Monto_Aguinaldo", new TValue(Cols.Monto_Aguinaldo));
                Inst.Into("SalarioEscolar", new TValue(Cols.SalarioEscolar));
                Inst.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                Inst.Into("Usuario_Fecha_Actualiza", new TGetDate());
                // On a failed insert, Cols.Embargo still holds the drawn number, even though no
                // row has that key.
                if (!Inst.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Inst.MSG_Error, "Guardar");
                    MsgError = Inst.MSG_Error;
                    vR = false;
                }
                return vR;
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Runs PL_ProcesaEmbPens on the record in Cols. No result set is read. Cols.Ultima is a
        /// parameter here, but Record_Col never fills it, so the caller must set it even after a
        /// ListKey.
        /// </summary>
        public bool AplicarEmbPen()
        {
            try
            {
                TStoreProcedure SP = new TStoreProcedure(_Transaccion.Conexion);
                SP.ResultData = false;
                SP.SpName = "PL_ProcesaEmbPens";
                // The Param calls carry no names, so their order (Empresa, Empleado, Embargo,
                // Tipo, Ultima) is what tells them apart.
                SP.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                SP.Param(new TValue(Cols.Empleado), TTipoParamSP.Input);
                SP.Param(new TValue(Cols.Embargo), TTipoParamSP.Input);
                SP.Param(new TValue(Cols.Tipo), TTipoParamSP.Input);
                SP.Param(new TValue(Cols.Ultima), TTipoParamSP.Input);

                if (SP.Execute())
                {
                    MsgError = "";
                    return true;

                }
                else
                {
                    // Unlike the other methods, neither failure path here calls Save_Msg. The
                    // error is only in MsgError.
                    MsgError = SP.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists rows from pl_EmbargosPensiones with optional filters taken from pParam. A filter
        /// is added only when its value is positive or a non-empty string. For example, Empresa=3,
        /// Empleado=0, Id=0, Tipo="EM" and EstadoDoc null filter on Empresa=3 and Tipo='EM' only,
        /// and a pParam with every field empty returns the whole table.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                TQuery Qry = new TQuery(_Transaccion.Conexion);
                Qry.Selected(new TField("A", "Empresa"));
                Qry.Selected(new TField("A", "Empleado"));
                Qry.Selected(new TField("A", "Embargo"));
                Qry.Selected(new TField("A", "Tipo"));
                Qry.Selected(new TField("A", "Monto_inicial"));
                Qry.Selected(new TField("A", "Monto_pagar"));
                Qry.Selected(new TField("A", "Monto_restante"));
                Qry.Selected(new TField("A", "Beneficiario"));
                Qry.Selected(new TField("A", "Alcaldia"));
                Qry.Selected(new TField("A", "CuentaBancaria"));
                Qry.Selected(new TField("A", "Estado"));
                Qry.Selected(new TField("A", "ComentarioAnula"));
                Qry.Selected(new TField("A", "UsuarioAnula"));
                Qry.Selected(new TField("A", "FechaAnula"));
                Qry.Selected(new TField("A", "Monto_Aguinaldo"));
                Qry.Selected(new TField("A", "SalarioEscolar"));
                Qry.Selected(new TField("A", "Usuario_Modifica"));
                Qry.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // There is no employee join here, so NomCompleto is "", TipoPlanilla is 0 and
                // MontoFaltante is 0 for every row. The columns exist only so that Record_Col can
                // read them.
                Qry.Selected(new TValue("", "NomCompleto"));
                Qry.Selected(new TValue(0, "TipoPlanilla"));
                Qry.Selected(new TValue((decimal)0.0, "MontoFaltante"));

                Qry.From(new TFrom("pl_EmbargosPensiones", "A", true));
                if (pParam.Empresa > 0)
                {
                    Qry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Empleado > 0)
                {
                    Qry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                if (pParam.Id > 0)
                {
                    Qry.Where(new TField("A", "Embargo"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                // A null Tipo and an empty Tipo both mean no filter; the same holds for EstadoDoc.
                if (pParam.Tipo != null && pParam.Tipo != "")
                {
                    Qry.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pParam.Tipo));
                }
                if (pParam.EstadoDoc != null && pParam.EstadoDoc != "")
                {
                    Qry.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue(pParam.EstadoDoc));
                }
                if (Qry.Open())
                {
                    if (Qry.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Qry.Data);
                        // Results are appended to ColsList, and Cols ends up as the last row read.
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result sets MsgError without logging it and leaves ColsList as
                        // it was.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Qry.MSG_Error, "Listar");
                    MsgError = Qry.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists the embargoes of Cols.Empresa whose Estado equals Cols.Estado, with the employee's
        /// full name and payroll type. Rows are sorted by name, then Empleado, then Tipo. The
        /// caller must set both Cols.Empresa and Cols.Estado first.
        /// </summary>
        public bool ListarEP()
        {
            try
            {
                // MontoFaltante is Monto_Restante when Tipo is "EM" and Monto_pagar otherwise. For
                // example, an "EM" row with Monto_pagar 5000 and Monto_restante 20000 yields
                // 20000, while any other type yields 5000.
                TCase Falt = new TCase(new TField("A", "Tipo"), new TField("A", "Monto_pagar"), "MontoFaltante");
                Falt.AddWhen(new TValue("EM"), new TField("A", "Monto_Restante"));

                TJoin Emp = new TJoin(TTipoJoin.Inner, "Pl_Empleados", "E");
                Emp.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                Emp.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                TQuery Qry = new TQuery(_Transaccion.Conexion);
                Qry.Selected(new TField("A", "Empresa"));
                Qry.Selected(new TField("A", "Empleado"));
                Qry.Selected(new TField("A", "Embargo"));
                Qry.Selected(new TField("A", "Tipo"));
                Qry.Selected(new TField("A", "Monto_inicial"));
                Qry.Selected(new TField("A", "Monto_pagar"));
                Qry.Selected(new TField("A", "Monto_restante"));
                Qry.Selected(new TField("A", "Beneficiario"));
                Qry.Selected(new TField("A", "Alcaldia"));
                Qry.Selected(new TField("A", "CuentaBancaria"));
                Qry.Selected(new TField("A", "Estado"));
                Qry.Selected(new TField("A", "ComentarioAnula"));
                Qry.Selected(new TField("A", "UsuarioAnula"));
                Qry.Selected(new TField("A", "FechaAnula"));
                Qry.Selected(new TField("A", "Monto_Aguinaldo"));
                Qry.Selected(new TField("A", "SalarioEscolar"));
                Qry.Selected(new TField("A", "Usuario_Modifica"));
                Qry.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                Qry.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "), new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));
                // TipoPlanilla comes from the employee row here, whereas ListKey and Listar return
                // the constant 0.
                Qry.Selected(new TField("E", "TipoPlanilla"));
                Qry.Selected(Falt);

                Qry.From(new TFrom("pl_EmbargosPensiones", "A", true));
                Qry.From(Emp);

                Qry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Qry.Where(new TField("A", "Empleado"));
                Qry.Where(new TField("A", "Embargo"));
                Qry.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue(Cols.Estado));
                // Sorts by the select alias NomCompleto rather than by a table column.
                Qry.OrdenBy("", "NomCompleto");
                Qry.OrdenBy(new TField("A", "Empleado"));
                Qry.OrdenBy(new TField("A", "Tipo"));

                if (Qry.Open())
                {
                    if (Qry.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Qry.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    // Errors are logged under the name Listar, so log entries from both list
                    // methods share that label.
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Qry.MSG_Error, "Listar");
                    MsgError = Qry.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Each row gets its own instance because Record_Col allocates a new Cols before filling
        /// it. Afterward, Cols and the last entry of ColsList are the same object, so a change to
        /// Cols also changes that entry.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow Fila in _Data.Tables[0].Rows)
            {
                TRegEmbargosPensiones MyReg = new TRegEmbargosPensiones();
                MyReg = Record_Col(Fila);
                ColsList.Add(MyReg);
            }
        }

        /// <summary>
        /// Reads only row 0. Any further rows in the table are ignored.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegEmbargosPensiones();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }


        /// <summary>
        /// Rebuilds and returns the shared Cols field itself rather than a fresh local, so after a
        /// list load Cols holds the last row read. Every nullable column read here through
        /// Field&lt;Int32&gt;, Field&lt;decimal&gt; or Field&lt;DateTime&gt; throws on a database
        /// NULL, except FechaAnula, which is left unset when NULL.
        /// </summary>
        private TRegEmbargosPensiones Record_Col(DataRow pItem)
        {
            Cols = new TRegEmbargosPensiones();
            Cols.Empresa = pItem.Field<Int32>("Empresa");
            Cols.Empleado = pItem.Field<Int32>("Empleado");
            Cols.Embargo = pItem.Field<Int32>("Embargo");
            Cols.Tipo = pItem.Field<string>("Tipo");
            Cols.Monto_inicial = pItem.Field<decimal>("Monto_inicial");
            Cols.Monto_pagar = pItem.Field<decimal>("Monto_pagar");
            Cols.Monto_restante = pItem.Field<decimal>("Monto_restante");
            Cols.Beneficiario = pItem.Field<string>("Beneficiario");
            Cols.Alcaldia = pItem.Field<string>("Alcaldia");
            Cols.CuentaBancaria = pItem.Field<string>("CuentaBancaria");
            Cols.Estado = pItem.Field<string>("Estado");
            Cols.ComentarioAnula = pItem.Field<string>("ComentarioAnula");
            Cols.UsuarioAnula = pItem.Field<string>("UsuarioAnula");
            // The IsNull check keeps Field<DateTime> from throwing on a NULL annulment date.
            if (!pItem.IsNull("FechaAnula"))
            {
                Cols.FechaAnula = pItem.Field<DateTime>("FechaAnula");
            }
            Cols.Monto_Aguinaldo = pItem.Field<decimal>("Monto_Aguinaldo");
            Cols.SalarioEscolar = pItem.Field<decimal>("SalarioEscolar");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            // NomCompleto, TipoPlanilla and MontoFaltante must be present as columns in every
            // query mapped here; that is why ListKey and Listar select constant placeholders for
            // them.
            Cols.NomCompleto = pItem.Field<string>("NomCompleto");
            Cols.TipoPlanilla = pItem.Field<Int32>("TipoPlanilla");
            Cols.MontoFaltante = pItem.Field<decimal>("MontoFaltante");
            return Cols;
        }

        /// <summary>
        /// Returns the next Embargo value from PL_ConsecutivoWeb, or -1 on any failure. Guardar
        /// depends on that -1 to stop before inserting.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int vCod = -1;
                TStoreProcedure SP = new TStoreProcedure(_Transaccion.Conexion);
                SP.ResultData = true;
                SP.SpName = "PL_ConsecutivoWeb";
                // Cols.Empresa must be set before the call, because it is the first input. The
                // second input is the fixed code "EMBPEN".
                SP.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                SP.Param(new TValue("EMBPEN"), TTipoParamSP.Input);

                if (SP.Execute())
                {
                    SP.Data.TableName = "Consecutivo";
                    // DataSet.Tables.Add throws DuplicateNameException when a table with the same
                    // name already exists, so any earlier Consecutivo result is removed first.
                    // Repeated calls therefore leave exactly one such table.
                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }
                    _Data.Tables.Add(SP.Data);
                    // Takes the first column of the first row. If the procedure returns no rows or
                    // a NULL, Rows[0] or Field<Int32> throws, and the catch turns that into -1.
                    vCod = SP.Data.Rows[0].Field<Int32>(0);
                }
                else
                {
                    MsgError = SP.MSG_Error;
                    vCod = -1;
                }
                return vCod;
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }
    }
}
