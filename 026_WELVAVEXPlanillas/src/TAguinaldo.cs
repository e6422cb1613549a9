/*
 * Maintains rows of Pl_Aguinaldo, which every write and key lookup here identifies by Empresa,
 * Empleado, TipoPlanilla, Ano and Meses. Cols is the shared record that those methods read and
 * that the loaders refill. Callers set the key fields of Cols before Modificar, Eliminar or
 * ListKey and every field before Guardar, while Listar takes a ParamFilter and fills ColsList.
 * CalculoAguinaldoNicargua runs a stored procedure and loads its first row into Cols, which
 * Guardar or Modificar can then write. Failures return false, or -1 from Next_Identity, with the
 * text in MsgError, and several of them are also logged through Metodos.Save_Msg.
 */
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using System;
using System.Data;
using System.Collections.Generic;

namespace WELVAVEX.Planillas
{
    public class TAguinaldo : TManagerTable
    {
        #region    "Propiedades del objeto"
        /// <summary>
        /// Serves as input key and values for the write and lookup methods, and as output of
        /// ListKey, CalculoAguinaldoNicargua and Record_Col. Record_Col replaces it on every call,
        /// so after Listar it holds the last listed row.
        /// </summary>
        public TRegAguinaldo Cols { get; set; }
        /// <summary>
        /// Result of Listar. It is cleared before each reload, so it holds the rows of the most
        /// recent Listar that found any.
        /// </summary>
        public List<TRegAguinaldo> ColsList { get; set; }
        #endregion

        #region     "Constructor"
        public TAguinaldo(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegAguinaldo();
            ColsList = new List<TRegAguinaldo>();
            MsgError = "";
        }
        #endregion

        /// <summary>
        /// Metodos Publicos de la Clase para el Manejo de los Datos
        /// 
        /// </summary>
        #region     " Metodos Publicos"

        public bool Modificar()
        {
            try
            {
                bool blnResult = true;
                TUpdate wQuery = new TUpdate(this._Transaccion.Conexion);
                wQuery.Table = "Pl_Aguinaldo";
                wQuery.SetValue("Acumulado", new TValue(Cols.Acumulado));
                wQuery.SetValue("Monto", new TValue(Cols.Monto));
                wQuery.SetValue("Embargo", new TValue(Cols.Embargo));
                wQuery.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                wQuery.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                wQuery.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                wQuery.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                wQuery.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                wQuery.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));
                wQuery.Where(new TField("Meses"), OperadoresFiltros.Igual, new TValue(Cols.Meses));
                // The failure text from Execute is both logged under the method name and kept in
                // MsgError for the caller.
                if (!wQuery.Execute())
                {
                    Metodos.Save_Msg(this, wQuery.MSG_Error, "Modificar");
                    MsgError = wQuery.MSG_Error;
                    blnResult = false;
                }
                return blnResult;
            }
            catch (Exception wEx)
            {
                Metodos.Save_Msg(this, wEx.Message, "Modificar");
                MsgError = wEx.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes by the same five-field key as Modificar, so Cols.Ano and Cols.Meses must be set
        /// as well as the employee.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool blnResult = true;
                TDelete wQuery = new TDelete(this._Transaccion.Conexion);
                wQuery.Table = "Pl_Aguinaldo";
                wQuery.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                wQuery.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                wQuery.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                wQuery.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));
                wQuery.Where(new TField("Meses"), OperadoresFiltros.Igual, new TValue(Cols.Meses));
                if (!wQuery.Execute())
                {
                    Metodos.Save_Msg(this, wQuery.MSG_Error, "Eliminar");
                    MsgError = wQuery.MSG_Error;
                    blnResult = false;
                }
                return blnResult;
            }
            catch (Exception wEx)
            {
                Metodos.Save_Msg(this, wEx.Message, "Eliminar");
                MsgError = wEx.Message;
                return false;
            }
        }

        /// <summary>
        /// Reads one row by the full five-field key taken from Cols and maps it back into Cols
        /// through Record_Load.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegAguinaldo _ItemRow = new TRegAguinaldo();
                TQuery wQuery = new TQuery(this._Transaccion.Conexion);
                wQuery.Selected(new TField("A", "Empresa"));
                wQuery.Selected(new TField("A", "Empleado"));
                wQuery.Selected(new TField("A", "TipoPlanilla"));
                wQuery.Selected(new TField("A", "Ano"));
                wQuery.Selected(new TField("A", "Meses"));
                wQuery.Selected(new TField("A", "Acumulado"));
                wQuery.Selected(new TField("A", "Monto"));
                wQuery.Selected(new TField("A", "Embargo"));
                wQuery.Selected(new TField("A", "Usuario_Modifica"));
                wQuery.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                wQuery.From(new TFrom("Pl_Aguinaldo", "A"));
                wQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                wQuery.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                wQuery.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                wQuery.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));
                wQuery.Where(new TField("A", "Meses"), OperadoresFiltros.Igual, new TValue(Cols.Meses));
                if (wQuery.Open())
                {
                    if (wQuery.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(wQuery.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = wQuery.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, wQuery.MSG_Error, "ListKey");
                    MsgError = wQuery.MSG_Error;
                    return false;
                }

            }
            catch (Exception wEx)
            {
                Metodos.Save_Msg(this, wEx.Message, "ListKey");
                MsgError = wEx.Message;
                return false;
            }
        }

        /// <summary>
        /// Proceso que calcula el monto del aguinaldo
        /// </summary>
        /// <param name="pEmpresa"></param>
        /// <param name="pEmpleado"></param>
        /// <param name="pTipoPlanilla"></param>
        /// <param name="pFechaInicial"></param>
        /// <param name="pFechaFinal"></param>
        /// <returns></returns>
        public bool CalculoAguinaldoNicargua(int pEmpresa, int pEmpleado, int pTipoPlanilla, DateTime pFechaInicial, DateTime pFechaFinal)
        {
            try
            {
                // The procedure receives company, payroll type, employee, start and end in that
                // order, which differs from the order of this method's own parameters.
                TStoreProcedure wProcedimiento = new TStoreProcedure(this._Transaccion.Conexion);
                wProcedimiento.ResultData = true;
                wProcedimiento.SpName = "PL_CalcAguinaldoNicaragua";
                wProcedimiento.Param(new TValue(pEmpresa));
                wProcedimiento.Param(new TValue(pTipoPlanilla));
                wProcedimiento.Param(new TValue(pEmpleado));
                // Dates are sent as eight-digit yyyyMMdd strings, so any time of day in
                // pFechaInicial or pFechaFinal is dropped.
                wProcedimiento.Param(new TValue(pFechaInicial.ToString("yyyyMMdd")));
                wProcedimiento.Param(new TValue(pFechaFinal.ToString("yyyyMMdd")));

                if (wProcedimiento.Execute())
                {
                    // A positive RowAfected is taken to mean a result row is present, and only the
                    // first row is read.
                    if (wProcedimiento.RowAfected > 0)
                    {
                        // _Data is cleared first so that Tables[0] is the table just returned.
                        Clear();
                        _Data.Tables.Add(wProcedimiento.Data);
                        Cols = new TRegAguinaldo();
                        Cols.Empresa = _Data.Tables[0].Rows[0].Field<int>("Empresa");
                        Cols.Empleado = _Data.Tables[0].Rows[0].Field<int>("Empleado");
                        Cols.TipoPlanilla = _Data.Tables[0].Rows[0].Field<int>("TipoPlanilla");
                        Cols.Ano = _Data.Tables[0].Rows[0].Field<int>("Ano");
                        /* El campo Mes del resultado se usa en la columna Meses de la tabla de aguinaldos
                         ya que el campo Mes es parte de la llave primaria de esta tabla.*/
                        Cols.Meses = _Data.Tables[0].Rows[0].Field<int>("Mes");
                        // The procedure returns Acumulado and Monto as double, so they are read
                        // with Field<double> and converted to decimal. Embargo and
                        // Usuario_Modifica are not read and stay as the new TRegAguinaldo leaves
                        // them.
                        Cols.Acumulado = Convert.ToDecimal(_Data.Tables[0].Rows[0].Field<double>("Acumulado"));
                        Cols.Monto = Convert.ToDecimal(_Data.Tables[0].Rows[0].Field<double>("Monto"));

                        // MsgError is cleared only on this success path.
                        MsgError = "";
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = wProcedimiento.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    // A failed Execute and an exception here are only copied to MsgError, not
                    // logged through Metodos.Save_Msg.
                    MsgError = wProcedimiento.MSG_Error;
                    return false;
                }
            }
            catch (Exception wEx)
            {
                MsgError = wEx.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts a new row from every field of Cols, so the five key fields and amounts must
        /// already be set, for instance by CalculoAguinaldoNicargua.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool blnResult = true;
                TInsert wQuery = new TInsert(this._Transaccion.Conexion);
                wQuery.Table = "Pl_Aguinaldo";
                wQuery.Into("Empresa", new TValue(Cols.Empresa));
                wQuery.Into("Empleado", new TValue(Cols.Empleado));
                wQuery.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                wQuery.Into("Ano", new TValue(Cols.Ano));
                wQuery.Into("Meses", new TValue(Cols.Meses));
                wQuery.Into("Acumulado", new TValue(Cols.Acumulado));
                wQuery.Into("Monto", new TValue(Cols.Monto));
                wQuery.Into("Embargo", new TValue(Cols.Embargo));
                wQuery.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                wQuery.Into("Usuario_Fecha_Actualiza", new TGetDate());
                if (!wQuery.Execute())
                {
                    Metodos.Save_Msg(this, wQuery.MSG_Error, "Guardar");
                    MsgError = wQuery.MSG_Error;
                    blnResult = false;
                }
                return blnResult;
            }
            catch (Exception wEx)
            {
                Metodos.Save_Msg(this, wEx.Message, "Guardar");
                MsgError = wEx.Message;
                return false;
            }
        }

        /// <summary>
        /// Each ParamFilter field adds its filter only when greater than zero, so zero or a
        /// negative value means no restriction on that column. For example, Empresa 3 with every
        /// other field 0 lists all rows of company 3.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegAguinaldo> wLista = new List<TRegAguinaldo>();
               
                TQuery wQuery = new TQuery(this._Transaccion.Conexion);
                wQuery.Selected(new TField("A", "Empresa"));
                wQuery.Selected(new TField("A", "Empleado"));
                wQuery.Selected(new TField("A", "TipoPlanilla"));
                wQuery.Selected(new TField("A", "Ano"));
                wQuery.Selected(new TField("A", "Meses"));
                wQuery.Selected(new TField("A", "Acumulado"));
                wQuery.Selected(new TField("A", "Monto"));
                wQuery.Selected(new TField("A", "Embargo"));
                wQuery.Selected(new TField("A", "Usuario_Modifica"));
                wQuery.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                wQuery.From(new TFrom("Pl_Aguinaldo", "A"));
                if (pParam.Empresa > 0)
                {
                    wQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Empleado > 0)
                {
                    wQuery.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                if (pParam.TipoPlanilla > 0)
                {
                    wQuery.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }
                if (pParam.Anno > 0)
                {
                    wQuery.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(pParam.Anno));
                }
                if (pParam.Mes > 0)
                {
                    wQuery.Where(new TField("A", "Meses"), OperadoresFiltros.Igual, new TValue(pParam.Mes));
                }
                if (wQuery.Open())
                {
                    if (wQuery.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(wQuery.Data);
                        // Replaces the contents of ColsList with the rows of this query.
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result is not logged and leaves ColsList and Cols as they were.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, wQuery.MSG_Error, "Listar");
                    MsgError = wQuery.MSG_Error;
                    return false;
                }
            }
            catch (Exception wEx)
            {
                Metodos.Save_Msg(this, wEx.Message, "Listar");
                MsgError = wEx.Message;
                return false;
            }
        }

        #endregion

        #region     "Metodos Privados"
        /// <summary>
        /// Builds ColsList from _Data.Tables[0]. Since Record_Col writes into Cols, Cols ends up as
        /// the last row.
        /// </summary>
        private void Record_Load_List()
        {
            ColsList.Clear();
            foreach(DataRow _item in _Data.Tables[0].Rows)
            {
                TRegAguinaldo _ItemRow = new TRegAguinaldo();
                _ItemRow = Record_Col(_item);
                ColsList.Add(_ItemRow);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegAguinaldo();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }
        /// <summary>
        /// Maps one row into a fresh object stored in Cols and returned. Every column except
        /// Usuario_Modifica is read with a non-nullable type, so a null in any of them throws an
        /// InvalidCastException that the public caller's catch handles.
        /// </summary>
        private TRegAguinaldo Record_Col(DataRow pItem)
        {
            Cols = new TRegAguinaldo();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Empleado = pItem.Field<int>("Empleado");
            Cols.TipoPlanilla = pItem.Field<int>("TipoPlanilla");
            Cols.Ano = pItem.Field<int>("Ano");
            Cols.Meses = pItem.Field<int>("Meses");
            Cols.Acumulado = pItem.Field<decimal>("Acumulado");
            Cols.Monto = pItem.Field<decimal>("Monto");
            Cols.Embargo = pItem.Field<decimal>("Embargo");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            
            return Cols;
        }

        /// <summary>
        /// Asks PL_Consecutivo for the next number and returns it. The result is -1 when the
        /// procedure fails or throws, including when it returns no rows.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int Siguiente = -1;

                TStoreProcedure storeProcedureTrans = new TStoreProcedure(this._Transaccion.Conexion);
                storeProcedureTrans.ResultData = true;
                storeProcedureTrans.SpName = "PL_Consecutivo";

                if (storeProcedureTrans.Execute())
                {
                    // The result is named Consecutivo, and any earlier table of that name is
                    // removed first because DataSet.Tables.Add rejects a second table with the
                    // same name. Other tables in _Data are left in place.
                    storeProcedureTrans.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(storeProcedureTrans.Data);
                    // Field<int>(0) reads by position, so the procedure's first column must be an
                    // int. Any other type throws and is caught, giving -1.
                    Siguiente = storeProcedureTrans.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = storeProcedureTrans.MSG_Error;
                    Siguiente = -1;
                }
                return Siguiente;
            }
            catch (Exception xX)
            {
                Metodos.Save_Msg(this, xX.Message, "Next_Identity");
                MsgError = xX.Message;
                return -1;
            }
        }
        #endregion
    }
}
