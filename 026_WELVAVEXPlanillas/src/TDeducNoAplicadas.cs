/*
 * Maintains rows of PL_DeducNoAplicadas, each identified by six columns: Empresa, Empleado,
 * IngresoDeduccion, Tipo, TipoPlanilla and NumNomina. Guardar, Modificar, Eliminar and ListKey act
 * on the single record in Cols, while Listar and ListarDNA fill ColsList from filtered queries.
 * Aplicar and Next_Identity call stored procedures. Every query selects the same twelve columns
 * and pads the ones it lacks with constants, because Record_Col reads all twelve by name. Each
 * public method catches its own exceptions and reports failure through its return value and
 * MsgError, and most paths also log the text through Save_Msg.
 */
using WELVAVEX.AccesoTablas;

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace WELVAVEX.Planillas
{
    public class TDeducNoAplicadas : TManagerTable
    {
        /// <summary>
        /// Holds the key and values for the single-record operations; ListKey replaces it with the
        /// stored row it finds.
        /// </summary>
        public TRegDeducNoAplicadas Cols { get; set; }
        /// <summary>
        /// Filled by Listar and ListarDNA; Record_Load_List appends to it in result-row order.
        /// </summary>
        public List<TRegDeducNoAplicadas> ColsList { get; set; }

        /// <summary>
        /// Creates Cols and ColsList so the key fields can be set and read before any query runs,
        /// and starts MsgError empty.
        /// </summary>
        public TDeducNoAplicadas(Acceso_Generico pConexion)
            : base(pConexion)
        {
            Cols = new TRegDeducNoAplicadas();
            ColsList = new List<TRegDeducNoAplicadas>();
            this.MsgError = "";
        }

        /// <summary>
        /// Sets Monto, Saldo and prioridad on the row whose six key columns equal those in Cols.
        /// The key columns themselves are only used in the WHERE and are never written here, so
        /// giving a record a different key means deleting it and inserting it again.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                // Result starts true and turns false only when Execute reports failure, so the
                // method returns true whenever Execute succeeds.
                bool Result = true;
                TUpdate Upd = new TUpdate(_Transaccion.Conexion);
                Upd.Table = "PL_DeducNoAplicadas";
                Upd.SetValue("Monto", new TValue(Cols.Monto));
                Upd.SetValue("Saldo", new TValue(Cols.Saldo));
                Upd.SetValue("prioridad", new TValue(Cols.prioridad));
                // All six conditions must hold together; this is the same key that Eliminar,
                // ListKey and Aplicar use.
                Upd.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Upd.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                Upd.Where(new TField("IngresoDeduccion"), OperadoresFiltros.Igual, new TValue(Cols.IngresoDeduccion));
                Upd.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                Upd.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Upd.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                if (!Upd.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Upd.MSG_Error, "Modificar");
                    this.MsgError = Upd.MSG_Error;
                    Result = false;
                }
                return Result;
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Modificar");
                this.MsgError = e.Message;
                return false;
            }
        }



        /// <summary>
        /// Deletes the row matching the six key values in Cols, so all six must be set first. A
        /// wrong value in any one of them makes the WHERE target a different key.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Result = true;
                TDelete Del = new TDelete(_Transaccion.Conexion);
                Del.Table = "PL_DeducNoAplicadas";
                Del.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Del.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                Del.Where(new TField("IngresoDeduccion"), OperadoresFiltros.Igual, new TValue(Cols.IngresoDeduccion));
                Del.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                Del.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Del.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                if (!Del.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Del.MSG_Error, "Eliminar");
                    this.MsgError = Del.MSG_Error;
                    Result = false;
                }
                return Result;
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Eliminar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads into Cols the row whose six key columns equal the current Cols values. The caller
        /// sets the key in Cols first, and on success the whole Cols record, including Monto, Saldo
        /// and prioridad, is replaced by the stored row.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TQuery Consulta = new TQuery(_Transaccion.Conexion);
                Consulta.Selected(new TField("A", "Empresa"));
                Consulta.Selected(new TField("A", "Empleado"));
                Consulta.Selected(new TField("A", "IngresoDeduccion"));
                Consulta.Selected(new TField("A", "Tipo"));
                Consulta.Selected(new TField("A", "TipoPlanilla"));
                Consulta.Selected(new TField("A", "NumNomina"));
                Consulta.Selected(new TField("A", "Monto"));
                Consulta.Selected(new TField("A", "Saldo"));
                Consulta.Selected(new TField("A", "prioridad"));
                // Constant placeholders for NomCompleto, Abono and NomIngDed give the result the
                // same shape that Record_Col reads; without them Field<T> would throw for a
                // missing column.
                Consulta.Selected(new TValue("", "NomCompleto"));
                Consulta.Selected(new TValue(0.0m, "Abono"));
                Consulta.Selected(new TValue("", "NomIngDed"));
                Consulta.From(new TFrom("PL_DeducNoAplicadas", "A", true));
                Consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Consulta.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                Consulta.Where(new TField("A", "IngresoDeduccion"), OperadoresFiltros.Igual, new TValue(Cols.IngresoDeduccion));
                Consulta.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                Consulta.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Consulta.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));




                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Consulta.Data);
                        // Record_Load takes only the first row of the result.
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        WELVAVEX.Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = Consulta.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Consulta.MSG_Error, "ListKey");
                    this.MsgError = Consulta.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "ListKey");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts a row from the nine stored columns in Cols; NomCompleto, NomIngDed and Abono
        /// exist only on the record and are not written.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool Result = true;
                TInsert Ins = new TInsert(_Transaccion.Conexion);
                Ins.Table = "PL_DeducNoAplicadas";

                Ins.Into("Empresa", new TValue(Cols.Empresa));
                Ins.Into("Empleado", new TValue(Cols.Empleado));
                Ins.Into("IngresoDeduccion", new TValue(Cols.IngresoDeduccion));
                Ins.Into("Tipo", new TValue(Cols.Tipo));
                Ins.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                Ins.Into("NumNomina", new TValue(Cols.NumNomina));
                Ins.Into("Monto", new TValue(Cols.Monto));
                Ins.Into("Saldo", new TValue(Cols.Saldo));
                Ins.Into("prioridad", new TValue(Cols.prioridad));

                if (!Ins.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ins.MSG_Error, "Guardar");
                    this.MsgError = Ins.MSG_Error;
                    Result = false;
                }
                return Result;
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Guardar");
                this.MsgError = e.Message;
                return false;
            }

        }
        /// <summary>
        /// Sends the six key values and Cols.Abono to PL_AplicarDedNoAplicada. Every query in this
        /// class loads Abono as 0, so unless the caller sets Cols.Abono before this call, 0 is
        /// passed.
        /// </summary>
        public bool Aplicar()
        {
            try
            {
                TStoreProcedure procedure = new TStoreProcedure(_Transaccion.Conexion);
                // ResultData = false: no rows are read back. On success MsgError is cleared, and
                // on failure it takes the procedure's error without logging through Save_Msg.
                procedure.ResultData = false;
                procedure.SpName = "PL_AplicarDedNoAplicada";
                procedure.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                procedure.Param(new TValue(Cols.Empleado), TTipoParamSP.Input);
                procedure.Param(new TValue(Cols.IngresoDeduccion), TTipoParamSP.Input);
                procedure.Param(new TValue(Cols.Tipo), TTipoParamSP.Input);
                procedure.Param(new TValue(Cols.TipoPlanilla), TTipoParamSP.Input);
                procedure.Param(new TValue(Cols.NumNomina), TTipoParamSP.Input);
                procedure.Param(new TValue(Cols.Abono), TTipoParamSP.Input);
                if (procedure.Execute())
                {
                    this.MsgError = "";
                    return true;
                }
                else
                {
                    this.MsgError = procedure.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                this.MsgError = e.Message;
                return false;
            }
        }


        /// <summary>
        /// Builds its filter from pParam: each numeric criterion applies only when it is above
        /// zero, and Tipo only when it is neither null nor empty. With every criterion unset the
        /// query has no WHERE and returns every row of the table. For example, Empresa = 2 with all
        /// else zero lists every row of company 2.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                TQuery Consulta = new TQuery(_Transaccion.Conexion);
                Consulta.Selected(new TField("A", "Empresa"));
                Consulta.Selected(new TField("A", "Empleado"));
                Consulta.Selected(new TField("A", "IngresoDeduccion"));
                Consulta.Selected(new TField("A", "Tipo"));
                Consulta.Selected(new TField("A", "TipoPlanilla"));
                Consulta.Selected(new TField("A", "NumNomina"));
                Consulta.Selected(new TField("A", "Monto"));
                Consulta.Selected(new TField("A", "Saldo"));
                Consulta.Selected(new TField("A", "prioridad"));
                Consulta.Selected(new TValue("", "NomCompleto"));
                Consulta.Selected(new TValue(0.0m, "Abono"));
                Consulta.Selected(new TValue("", "NomIngDed"));
                Consulta.From(new TFrom("PL_DeducNoAplicadas", "A", true));

                if (pParam.Empresa > 0)
                {
                    Consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Empleado > 0)
                {
                    Consulta.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                // pParam.Id is the value compared with IngresoDeduccion.
                if (pParam.Id > 0)
                {
                    Consulta.Where(new TField("A", "IngresoDeduccion"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                if (pParam.Tipo != null && pParam.Tipo != "")
                {
                    Consulta.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pParam.Tipo));
                }
                if (pParam.TipoPlanilla > 0)
                {
                    Consulta.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }
                if( pParam.NumNomina > 0)
                {
                    Consulta.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                }


                // Same outcome handling as the other queries: true with rows loaded, false with a
                // fixed message on an empty result, or false with the query's error.
                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Consulta.Data);
                        // Record_Load_List reads _Data.Tables[0], which is why Clear() runs before
                        // this result table is added.
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Consulta.MSG_Error, "Listar");
                    this.MsgError = Consulta.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Listar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// For the Empresa in Cols, lists rows whose other five key columns are all null and whose
        /// Saldo is above zero. Each row gets the employee's full name and the Nombre from
        /// PL_Ingresos_Deducciones through left joins, and the filters below use only Cols.Empresa
        /// from Cols.
        /// </summary>
        public bool ListarDNA()
        {
            try
            {
                TJoin join = new TJoin(TTipoJoin.Left, "PL_Empleados", "B");
                join.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                join.Where(new TField("B", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                // C must match A on Empresa, Id against IngresoDeduccion, and Tipo, so the name
                // returned belongs to the same Tipo as the row.
                TJoin join2 = new TJoin(TTipoJoin.Left, "PL_Ingresos_Deducciones", "C");
                join2.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                join2.Where(new TField("C", "Id"), OperadoresFiltros.Igual, new TField("A", "IngresoDeduccion"));
                join2.Where(new TField("C", "Tipo"), OperadoresFiltros.Igual, new TField("A", "Tipo"));


                TQuery Consulta = new TQuery(_Transaccion.Conexion);
                Consulta.Selected(new TField("A", "Empresa"));
                Consulta.Selected(new TField("A", "Empleado"));
                Consulta.Selected(new TField("A", "IngresoDeduccion"));
                Consulta.Selected(new TField("A", "Tipo"));
                Consulta.Selected(new TField("A", "TipoPlanilla"));
                Consulta.Selected(new TField("A", "NumNomina"));
                Consulta.Selected(new TField("A", "Monto"));
                Consulta.Selected(new TField("A", "Saldo"));
                Consulta.Selected(new TField("A", "prioridad"));
                // NomCompleto is the trimmed Apellido1 and Apellido2 joined with " ", then joined
                // to the trimmed Nombre.
                Consulta.Selected(new TConcat(new TConcat(new TTrim(new TField("B","Apellido1")), new TTrim(new TField("B", "Apellido2")), " "), new TTrim(new TField("B", "Nombre")), "NomCompleto", " "));
                Consulta.Selected(new TValue(0.0m, "Abono"));
                // C.Nombre is read back as NomIngDed, the column Record_Col expects.
                Consulta.Selected(new TField("C","Nombre","NomIngDed"));
                Consulta.From(new TFrom("PL_DeducNoAplicadas", "A", true));
                Consulta.From(join);
                Consulta.From(join2);
                Consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                // Es_Nulo compares against no value, so null is passed as the third argument.
                Consulta.Where(new TField("A", "Empleado"), OperadoresFiltros.Es_Nulo, null);
                Consulta.Where(new TField("A", "IngresoDeduccion"), OperadoresFiltros.Es_Nulo, null);
                Consulta.Where(new TField("A", "Tipo"), OperadoresFiltros.Es_Nulo, null);
                Consulta.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Es_Nulo, null);
                Consulta.Where(new TField("A", "NumNomina"), OperadoresFiltros.Es_Nulo, null);
                // Keeps only rows whose Saldo is greater than 0; a Saldo of 0 or below is left
                // out.
                Consulta.Where(new TField("A", "Saldo"), OperadoresFiltros.Mayor, new TValue(0));



                // Failures here are logged under the label "Listar".
                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Consulta.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Consulta.MSG_Error, "Listar");
                    this.MsgError = Consulta.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Listar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Maps every row of _Data.Tables[0]; each call to Record_Col returns a newly created
        /// record, so the entries in ColsList are separate objects.
        /// </summary>
        void Record_Load_List()
        {
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegDeducNoAplicadas Reg = new TRegDeducNoAplicadas();
                Reg = Record_Col(item);
                ColsList.Add(Reg);
            }
        }

        /// <summary>
        /// Maps the first row of the first table; ListKey calls it only after checking that
        /// RowCount is above zero.
        /// </summary>
        void Record_Load()
        {
            Cols = new TRegDeducNoAplicadas();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Builds the record in Cols itself and returns it, so after a list load Cols holds the
        /// last row mapped. Each column is read by name with Field&lt;T&gt;, and a missing column
        /// or a mismatched type throws into the caller's catch.
        /// </summary>
        TRegDeducNoAplicadas Record_Col(DataRow pItem)
        {
            Cols = new TRegDeducNoAplicadas();
            Cols.Empresa = DataRowExtensions.Field<int>(pItem, "Empresa");
            Cols.Empleado = DataRowExtensions.Field<int>(pItem, "Empleado");
            Cols.IngresoDeduccion = DataRowExtensions.Field<int>(pItem, "IngresoDeduccion");
            Cols.Tipo = DataRowExtensions.Field<string>(pItem, "Tipo");
            Cols.TipoPlanilla = DataRowExtensions.Field<int>(pItem, "TipoPlanilla");
            Cols.NumNomina = DataRowExtensions.Field<int>(pItem, "NumNomina");
            Cols.Monto = DataRowExtensions.Field<decimal>(pItem, "Monto");
            Cols.Saldo = DataRowExtensions.Field<decimal>(pItem, "Saldo");
            Cols.prioridad = DataRowExtensions.Field<int>(pItem, "prioridad");
            Cols.NomIngDed = DataRowExtensions.Field<string>(pItem, "NomIngDed");
            Cols.NomCompleto = DataRowExtensions.Field<string>(pItem, "NomCompleto");
            Cols.Abono = DataRowExtensions.Field<decimal>(pItem, "Abono");
            return Cols;
        }
        


        /// <summary>
        /// Runs PL_Consecutivo and returns the int in the first column of its first row. It returns
        /// -1 when the call fails or throws, and the result table is also kept in _Data under the
        /// name Consecutivo.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int Result = -1;
                TStoreProcedure procedure = new TStoreProcedure(_Transaccion.Conexion);
                procedure.ResultData = true;
                procedure.SpName = "PL_Consecutivo";
                if (procedure.Execute())
                {
                    procedure.Data.TableName = "Consecutivo";
                    // DataSet.Tables.Add throws DuplicateNameException for a second table with the
                    // same name, so an earlier Consecutivo table is removed before this one is
                    // added.
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(procedure.Data);
                    // Field<int> with index 0 reads the first column. An empty result makes
                    // Rows[0] throw IndexOutOfRangeException, which the catch turns into -1.
                    Result = DataRowExtensions.Field<int>(procedure.Data.Rows[0],0);
                }
                else
                {
                    // On an execution failure MsgError takes the procedure's error, but nothing is
                    // logged through Save_Msg.
                    this.MsgError = procedure.MSG_Error;
                    Result = -1;
                }

                return Result;
            }
            catch (Exception e)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, e.Message, "Next_Identity");
                this.MsgError = e.Message;
                return -1;
            }
        }
    }
}
