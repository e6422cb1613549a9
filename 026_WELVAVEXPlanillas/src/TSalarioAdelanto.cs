/*
 * Reads and writes rows of the pl_SalarioAdelanto table, one salary advance for each company,
 * employee, payroll type and payroll number, using query builders bound to the inherited
 * transaction connection. Callers fill Cols with the key, and with the values for writes, before
 * calling a method. ListKey loads one stored row back into Cols, while the list methods append
 * rows to ColsList. Public methods catch their own exceptions and report failure through MsgError
 * and a false (or -1) result instead of throwing. ListarNomina joins employee data to fill the two
 * display columns that the plain reads leave empty.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoDatos;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Holds the current record in Cols and list results in ColsList. Both are created in the
    /// constructor, so neither starts out null.
    /// </summary>
    public class TSalarioAdelanto:TManagerTable
    {

        public TRegSalarioAdelanto Cols { get; set; }
        public List<TRegSalarioAdelanto> ColsList { get; set; }

        public TSalarioAdelanto(Acceso_Generico pConexion) : base(pConexion)
        { 
            Cols = new TRegSalarioAdelanto();
            ColsList = new List<TRegSalarioAdelanto>();
            // MsgError starts empty, and this class sets it only on a failed call, so callers
            // should read it after a false or -1 result.
            MsgError = "";
        }

        /// <summary>
        /// Overwrites every non-key column of the row matched by all four key fields in Cols. The
        /// key fields themselves are never changed, so this cannot move an advance to another
        /// employee or payroll.
        /// </summary>
        public Boolean Modificar()
        {
            try
            {
                Boolean resp = true;

                TUpdate s = new TUpdate(_Transaccion.Conexion);

                s.Table = "pl_SalarioAdelanto";
                s.SetValue("IndMontoPorc", new TValue(Cols.IndMontoPorc));
                s.SetValue("Valor", new TValue(Cols.Valor));
                s.SetValue("SalarioBase", new TValue(Cols.SalarioBase));
                s.SetValue("Moneda_Salario", new TValue(Cols.MonedaSalario));
                s.SetValue("Salario_Adelanto_Extranjera", new TValue(Cols.SalarioAdelantoExtranjera));
                s.SetValue("Tipo_Cambio", new TValue(Cols.TipoCambio));
                s.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                s.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                s.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                s.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                
                // A false Execute is logged and its message is kept in MsgError. An exception
                // while building or running the statement reaches the catch below with the same
                // outcome.
                if (!s.Execute())
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "Modificar");
                    MsgError = s.MSG_Error;
                    resp = false;
                }
                return resp;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Modificar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// A narrower form of Modificar that writes only Valor. IndMontoPorc, the salary columns
        /// and the exchange-rate columns keep their stored values. It uses the same four-field key.
        /// </summary>
        public Boolean ModificarValor()
        {
            try
            {
                Boolean resp = true;

                TUpdate s = new TUpdate(_Transaccion.Conexion);

                s.Table = "pl_SalarioAdelanto";
                s.SetValue("Valor", new TValue(Cols.Valor));
                s.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                s.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                s.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                s.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));

                if (!s.Execute())
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "Modificar");
                    MsgError = s.MSG_Error;
                    resp = false;
                }
                return resp;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Modificar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes by the four-field key. Each key field adds an equality condition, so all four
        /// must be set in Cols to reach the intended row.
        /// </summary>
        public Boolean Eliminar()
        {
            try
            {
                Boolean resp = true;

                TDelete s = new TDelete(_Transaccion.Conexion);

                s.Table = "pl_SalarioAdelanto";
                s.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                s.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                s.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                s.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                
                if (!s.Execute())
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "Eliminar");
                    MsgError = s.MSG_Error;
                    resp = false;
                }
                return resp;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Eliminar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads the row for the key in Cols and replaces Cols with the stored record, so the
        /// values the caller set are overwritten by what the table holds.
        /// </summary>
        public Boolean ListKey()
        {
            TRegSalarioAdelanto Reg = new TRegSalarioAdelanto();
            

            try
            {
                TQuery s = new TQuery(_Transaccion.Conexion);

                s.Selected(new TField("A", "Empresa"));
                s.Selected(new TField("A", "Empleado"));
                s.Selected(new TField("A", "TipoPlanilla"));
                s.Selected(new TField("A", "NumNomina"));
                s.Selected(new TField("A", "IndMontoPorc"));
                s.Selected(new TField("A", "Valor"));
                s.Selected(new TField("A", "SalarioBase"));
                s.Selected(new TField("A", "Moneda_Salario"));
                s.Selected(new TField("A", "Salario_Adelanto_Extranjera"));
                s.Selected(new TField("A", "Tipo_Cambio"));
                // Indicador and NomCompleto are selected as empty constants because Record_Col
                // reads both columns by name. Without them, DataRow.Field would throw for a
                // missing column and the read would end in the catch.
                s.Selected(new TValue("", "Indicador"));
                s.Selected(new TValue("", "NomCompleto"));

                s.From(new TFrom("pl_SalarioAdelanto", "A", true));

                // All four key fields are always applied. A zero in any of them is matched
                // literally rather than skipped, as Listar would skip it.
                s.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                s.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                s.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                s.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));

                if (s.Open())
                {
                    // The row check guards Record_Load, which reads Rows[0]. If more than one row
                    // matched, only the first one reaches Cols.
                    if (s.RowCount > 0)
                    {
                        _Eof = false;                        
                        Clear();
                        _Data.Tables.Add(s.Data);

                        Record_Load();

                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");

                        MsgError = s.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "ListKey");
                    MsgError = s.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "ListKey");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts all ten stored columns from Cols, including the four key fields exactly as the
        /// caller set them. Indicador and NomCompleto are not table columns and are not written.
        /// </summary>
        public Boolean Guardar()
        {
            try
            {
                Boolean resp = true;

                TInsert s = new TInsert(_Transaccion.Conexion);

                s.Table = "pl_SalarioAdelanto";
                s.Into("Empresa", new TValue(Cols.Empresa));
                s.Into("Empleado", new TValue(Cols.Empleado));
                s.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                s.Into("NumNomina", new TValue(Cols.NumNomina));
                s.Into("IndMontoPorc", new TValue(Cols.IndMontoPorc));
                s.Into("Valor", new TValue(Cols.Valor));
                s.Into("SalarioBase", new TValue(Cols.SalarioBase));
                s.Into("Moneda_Salario", new TValue(Cols.MonedaSalario));
                s.Into("Salario_Adelanto_Extranjera", new TValue(Cols.SalarioAdelantoExtranjera));
                s.Into("Tipo_Cambio", new TValue(Cols.TipoCambio));
                
                if (!s.Execute())
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "Guardar");
                    MsgError = s.MSG_Error;
                    resp = false;
                }

                return resp;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Guardar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Each filter is added only when its value is above zero, so zero or a negative value
        /// means no filter on that field. pParam.Id filters Empleado and pParam.TipoDoc filters
        /// TipoPlanilla. For example, Empresa 1, Id 0, TipoDoc 2 and NumNomina 0 list every
        /// employee's advance for company 1 and payroll type 2 across all payroll numbers, and all
        /// zeros list the whole table.
        /// </summary>
        public Boolean Listar(ParamFilter pParam)
        {

            try
            {
                List<TRegSalarioAdelanto> Lista = new List<TRegSalarioAdelanto>();
                TQuery s = new TQuery(_Transaccion.Conexion);

                s.Selected(new TField("A", "Empresa"));
                s.Selected(new TField("A", "Empleado"));
                s.Selected(new TField("A", "TipoPlanilla"));
                s.Selected(new TField("A", "NumNomina"));
                s.Selected(new TField("A", "IndMontoPorc"));
                s.Selected(new TField("A", "Valor"));
                s.Selected(new TField("A", "SalarioBase"));
                s.Selected(new TField("A", "Moneda_Salario"));
                s.Selected(new TField("A", "Salario_Adelanto_Extranjera"));
                s.Selected(new TField("A", "Tipo_Cambio"));
                s.Selected(new TValue("", "Indicador"));
                s.Selected(new TValue("", "NomCompleto"));

                s.From(new TFrom("pl_SalarioAdelanto", "A", true));

                if (pParam.Empresa > 0)
                {
                    s.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Id > 0)
                {
                    s.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                if (pParam.TipoDoc > 0)
                {
                    s.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoDoc));
                }

                if (pParam.NumNomina > 0)
                {
                    s.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                }
               

                if (s.Open())
                {
                    if (s.RowCount > 0)
                    {
                        _Eof = false;                       

                        Clear();
                        _Data.Tables.Add(s.Data);

                        Record_Load_List();

                        return true;
                    }
                    else
                    {
                        // When no rows are found, the method returns false with a fixed message
                        // but does not log, unlike a failed Open.
                        MsgError = "No hay datos por mostrar";                        
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "Listar");
                    MsgError = s.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Listar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists the advances of every employee in one payroll. It filters on Cols.Empresa,
        /// Cols.TipoPlanilla and Cols.NumNomina but not on Cols.Empleado, and it adds each
        /// employee's name and an indicator text taken from Pl_Empleados.
        /// </summary>
        public Boolean ListarNomina()
        {
            try
            {
                List<TRegSalarioAdelanto> Lista = new List<TRegSalarioAdelanto>();

                // The inner join matches on company, employee and payroll type, so an advance
                // whose employee has no matching Pl_Empleados row is left out of the result.
                TJoin join = new TJoin(TTipoJoin.Inner, "Pl_Empleados", "E");
                join.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                join.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));
                join.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("E", "TipoPlanilla"));

                // Indicador is a CASE over A.IndMontoPorc. The value "P" takes the branch built
                // with "Porc- ", and any other value takes the default built with "Monto- ". Both
                // branches are combined with E.MontoAdelPorc converted to text.
                TCase c = new TCase(new TField("A", "IndMontoPorc"), new TConcat(new TValue(""), new TConvertToString(new TField("E", "MontoAdelPorc")), "Monto- "), "Indicador");
                c.AddWhen(new TValue("P"), new TConcat(new TValue(""), new TConvertToString(new TField("E", "MontoAdelPorc")), "Porc- "));

                TQuery s = new TQuery(_Transaccion.Conexion);

                // The key fields get explicit aliases equal to their own names. The joined
                // employee table has columns with the same names, and Record_Col reads these
                // columns by name.
                s.Selected(new TField("A", "Empresa", "Empresa"));
                s.Selected(new TField("A", "Empleado", "Empleado"));
                s.Selected(new TField("A", "TipoPlanilla", "TipoPlanilla"));
                s.Selected(new TField("A", "NumNomina", "NumNomina"));
                s.Selected(new TField("A", "IndMontoPorc"));
                s.Selected(new TField("A", "Valor"));
                s.Selected(new TField("A", "SalarioBase"));
                s.Selected(new TField("A", "Moneda_Salario"));
                s.Selected(new TField("A", "Salario_Adelanto_Extranjera"));
                s.Selected(new TField("A", "Tipo_Cambio"));                
                // NomCompleto is built from the trimmed Apellido1 and Apellido2 joined with a
                // space, followed by the trimmed Nombre, so padding in the stored names does not
                // reach the combined text.
                s.Selected(new TConcat((new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " ")), new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));

                s.Selected(c);

                s.From(new TFrom("pl_SalarioAdelanto", "A", true));

                s.From(join);

                s.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));               
                s.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                s.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));

                if (s.Open())
                {
                    if (s.RowCount > 0)
                    {
                        _Eof = false;                        
                        Clear();
                        _Data.Tables.Add(s.Data);

                        Record_Load_List();

                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");

                        MsgError = s.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "ListKey");
                    MsgError = s.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "ListKey");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Turns each row of the first table in _Data into a record and appends it to ColsList, in
        /// the order the query returned the rows.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow Item in _Data.Tables[0].Rows)
            {
                TRegSalarioAdelanto Reg = new TRegSalarioAdelanto();
                Reg = Record_Col(Item);
                ColsList.Add(Reg);
            }
        }

        /// <summary>
        /// Fills Cols from the first row of the first table in _Data. Its callers check RowCount
        /// first, so Rows[0] exists when this runs.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegSalarioAdelanto();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps one result row to a record by column name. Field&lt;int&gt; and
        /// Field&lt;decimal&gt; throw on a NULL value, so a NULL in any numeric column aborts the
        /// load, and the calling method's catch returns false with the message in MsgError.
        /// </summary>
        private TRegSalarioAdelanto Record_Col(DataRow pItem)
        {
            Cols = new TRegSalarioAdelanto();

            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Empleado = pItem.Field<int>("Empleado");
            Cols.TipoPlanilla = pItem.Field<int>("TipoPlanilla");
            Cols.NumNomina = pItem.Field<int>("NumNomina");
            Cols.IndMontoPorc = pItem.Field<string>("IndMontoPorc");
            Cols.Valor = pItem.Field<decimal>("Valor");
            Cols.SalarioBase = pItem.Field<decimal>("SalarioBase");
            Cols.Indicador = pItem.Field<string>("Indicador");
            Cols.NomCompleto = pItem.Field<string>("NomCompleto");
            Cols.MonedaSalario = pItem.Field<int>("Moneda_Salario");
            Cols.SalarioAdelantoExtranjera = pItem.Field<decimal>("Salario_Adelanto_Extranjera");
            Cols.TipoCambio = pItem.Field<decimal>("Tipo_Cambio");

            return Cols;
        }

        /// <summary>
        /// Runs PL_Consecutivo with no parameters and returns the int in the first column of the
        /// first result row. It returns -1 when Execute fails or anything throws, setting MsgError
        /// in both cases.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int resp = -1;

                TStoreProcedure s = new TStoreProcedure(_Transaccion.Conexion);
                s.ResultData = true;
                s.SpName = "PL_Consecutivo";
                if (s.Execute())
                {
                    s.Data.TableName = "Consecutivo";
                    _Data.Tables.Add(s.Data);
                    resp = s.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = s.MSG_Error;
                    resp = -1;
                }
                return resp;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Next_Identity");
                MsgError = e.Message;
                return -1;
            }
        }

    }
}
