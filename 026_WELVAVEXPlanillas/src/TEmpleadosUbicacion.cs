/*
 * Reads and writes employee placements in PL_Empleados_Ubicacion, where one placement is keyed by
 * company, employee, area, department, section and office. The write methods copy the key from
 * Cols into TInsert, TUpdate or TDelete builders on the inherited transaction connection. The read
 * methods run a TQuery, add its result table to the inherited _Data set and map rows through
 * Record_Col into Cols (one record) or ColsList (many). Every public method catches exceptions and
 * reports failure through its return value (false, or -1 for Next_Identity), with the text in
 * MsgError, so callers must check results rather than expect throws.
 */
using System;
using WELVAVEX.AccesoDatos;
using System.Data;
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoTablas;
using System.Collections.Generic;

namespace WELVAVEX.Planillas
{

    /// <summary>
    /// Derives from TManagerTable, whose _Transaccion, _Data, _Eof, Clear and MsgError members are
    /// used throughout, so all methods of one instance share the same connection and result set.
    /// </summary>
    public class TEmpleadosUbicacion : TManagerTable
    {
        #region Atributos y Propiedades

        /// <summary>
        /// Single working record. It is the input for the write methods and ListKey, and the output
        /// of ListKey. Record_Col also reassigns it, so after Listar or ListarAsociado it holds the
        /// last row mapped.
        /// </summary>
        public TRegEmpleadosUbicacion Cols { get; set; }
      

        /// <summary>
        /// Receives the rows mapped by Listar and ListarAsociado. Record_Load_List appends to it
        /// and nothing in this class empties it, so a second listing on the same instance adds to
        /// the earlier rows.
        /// </summary>
        public List<TRegEmpleadosUbicacion> ColsList { get; set; }


        #endregion
        #region Constructores

        /// <summary>
        /// The connection goes to the base class. An empty Cols, an empty list and a blank MsgError
        /// give a known state before any call.
        /// </summary>
        public TEmpleadosUbicacion(WELVAVEX.AccesoDatos.Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegEmpleadosUbicacion();
            ColsList = new List<TRegEmpleadosUbicacion>();
            MsgError = "";
        }



        #endregion
        #region M e t o d o s

        /// <summary>
        /// Changes only the audit columns of one placement: Usuario_Modifica from Cols, and
        /// Usuario_Fecha_Actualiza from a TGetDate value rather than a client DateTime. The key
        /// columns are filters, not SET targets, so this method cannot move a placement to another
        /// office; that takes Eliminar followed by Guardar.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool r = true;

                TUpdate sql = new TUpdate(_Transaccion.Conexion);
                sql.Table = "PL_Empleados_Ubicacion";

                sql.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                sql.SetValue("Usuario_Fecha_Actualiza", new TGetDate());

                //---------------------------------------------------

                sql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                // All six key parts are matched, so only the placement named by Cols can be hit.
                // This method does not check how many rows were changed.
                sql.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                sql.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                sql.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                sql.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                sql.Where(new TField("Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));

                // On a failed Execute, the builder's MSG_Error is both logged through
                // Metodos.Save_Msg and kept in MsgError, and the method returns false instead of
                // throwing.
                if (!sql.Execute())
                {

                    Metodos.Save_Msg(this, sql.MSG_Error, "Modificar");
                    MsgError = sql.MSG_Error;
                    r = false;
                }

                return r;


            }
            catch (Exception ex)
            {

                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;

                return false;
            }
        }

        /// <summary>
        /// With pPorEmpleado false (the default), one placement is removed by its full key. With
        /// true, every placement of Cols.Empleado in Cols.Empresa is removed, whatever Area, Depto,
        /// Seccion and Oficina hold. Example: Empresa 2, Empleado 15 and pPorEmpleado true deletes
        /// all rows of employee 15 in company 2.
        /// </summary>
        public bool Eliminar(bool pPorEmpleado = false)
        {
            try
            {
                bool r = true;

                TDelete sql = new TDelete(_Transaccion.Conexion);
                sql.Table = "PL_Empleados_Ubicacion";

                //---------------------------------------------------
                sql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                // Skipping these four filters is what widens the delete from one office to the
                // whole employee within the company.
                if (!pPorEmpleado)
                {
                    sql.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                    sql.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                    sql.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                    sql.Where(new TField("Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                }

                if (!sql.Execute())
                {

                    Metodos.Save_Msg(this, sql.MSG_Error, "Eliminar");
                    MsgError = sql.MSG_Error;
                    r = false;
                }

                return r;


            }
            catch (Exception ex)
            {

                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;

                return false;
            }
        }


        //-----------------------------------------------------------------------------------------

        public bool ListKey()
        {
            try
            {
                // Looks up one placement by the full six-part key taken from Cols and, on a hit,
                // replaces Cols with the stored row.
                TQuery sql = new TQuery(_Transaccion.Conexion);

                sql.Selected(new TField("A", "Empresa"));
                sql.Selected(new TField("A", "Empleado"));
                sql.Selected(new TField("A", "Area"));
                sql.Selected(new TField("A", "Depto"));
                sql.Selected(new TField("A", "Seccion"));
                sql.Selected(new TField("A", "Oficina"));
                sql.Selected(new TField("A", "Usuario_Modifica"));
                sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // AreaD to OficinaD are selected as empty strings and Disponible as the constant
                // 1. This gives the result the same columns as ListarAsociado, so Record_Col can
                // read every field. No descriptions are looked up here.
                sql.Selected(new TValue("", "AreaD"));
                sql.Selected(new TValue("", "DeptoD"));
                sql.Selected(new TValue("", "SeccionD"));
                sql.Selected(new TValue("", "OficinaD"));
                sql.Selected(new TValue(1, "Disponible"));

                sql.From(new TFrom("PL_Empleados_Ubicacion", "A", true));
                sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                sql.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                sql.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                sql.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                sql.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));

                // Open returning true means the query ran; a result with zero rows is then handled
                // separately from a query error.
                if (sql.Open())
                {

                    if (sql.RowCount > 0)
                    {
                        // Record_Load reads _Data.Tables[0], so this order relies on Clear
                        // emptying _Data before the new result is added; that way the index points
                        // at this query's table.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sql.Data);
                        Record_Load();

                        return true;
                    }
                    else
                    {
                        // A missing row is logged with a fixed message, but MsgError takes
                        // sql.MSG_Error, the builder's own error text, not that message.
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = sql.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, sql.MSG_Error, "ListKey");
                    MsgError = sql.MSG_Error;
                    return false;
                }


            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }

        //***********************************************************************

        public bool Guardar()
        {
            try
            {
                bool r = true;
                // Inserts Cols as a new placement with its full key and audit user, taking
                // Usuario_Fecha_Actualiza from TGetDate. No existence check is made first;
                // whatever the database does with a repeated key comes back through Execute and
                // MSG_Error.
                TInsert sql = new TInsert(_Transaccion.Conexion);

                sql.Table = "PL_Empleados_Ubicacion";

                sql.Into("Empresa", new TValue(Cols.Empresa));
                sql.Into("Empleado", new TValue(Cols.Empleado));
                sql.Into("Area", new TValue(Cols.Area));
                sql.Into("Depto", new TValue(Cols.Depto));
                sql.Into("Seccion", new TValue(Cols.Seccion));
                sql.Into("Oficina", new TValue(Cols.Oficina));

                sql.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                sql.Into("Usuario_Fecha_Actualiza", new TGetDate());

                if (!sql.Execute())
                {
                    Metodos.Save_Msg(this, sql.MSG_Error, "Guardar");
                    MsgError = sql.MSG_Error;
                    r = false;
                }

                return r;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }

        //**********************************************************************

        public bool Listar(ParamFilter pParam)
        {
            try
            {
                // Each filter is added only when its ParamFilter value is above zero, so zero or a
                // negative value means any. Example: Empresa 3, Area 5 and everything else 0 gives
                // A.Empresa = 3 AND A.Area = 5, listing every placement in that area of company 3.
                // With all six at 0, the whole table is listed.
                TQuery sql = new TQuery(_Transaccion.Conexion);

                sql.Selected(new TField("A", "Empresa"));
                sql.Selected(new TField("A", "Empleado"));
                sql.Selected(new TField("A", "Area"));
                sql.Selected(new TField("A", "Depto"));
                sql.Selected(new TField("A", "Seccion"));
                sql.Selected(new TField("A", "Oficina"));
                sql.Selected(new TField("A", "Usuario_Modifica"));
                sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // These are the same constant placeholder columns as in ListKey, so Record_Col can
                // map these rows too.
                sql.Selected(new TValue("", "AreaD"));
                sql.Selected(new TValue("", "DeptoD"));
                sql.Selected(new TValue("", "SeccionD"));
                sql.Selected(new TValue("", "OficinaD"));
                sql.Selected(new TValue(1, "Disponible"));


                sql.From(new TFrom("PL_Empleados_Ubicacion", "A", true));


                if (pParam.Empresa > 0)
                {
                    sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                  

                }
                if (pParam.Empleado > 0)
                {
                    sql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                   

                }
                if (pParam.Area > 0)
                {
                    sql.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                  

                }
                if (pParam.Depto > 0)
                {
                    sql.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
               

                }
                if (pParam.Seccion > 0)
                {
                    sql.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));
                

                }
                if (pParam.Oficina > 0)
                {
                    sql.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(pParam.Oficina));
                

                }

                if (sql.Open())
                {

                    if (sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sql.Data);
                        Record_Load_List();

                        return true;
                    }
                    else
                    {
                        // An empty result is not logged through Save_Msg; only MsgError tells the
                        // caller why false came back.
                        MsgError = "No hay datos por mostrar";
                      
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, sql.MSG_Error, "Listar");
                    MsgError = sql.MSG_Error;
                    return false;
                }


            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Parametros: Empleado, Empresa
        /// </summary>
        /// <param name="pParam"></param>
        /// <returns></returns>
        public bool ListarAsociado(ParamFilter pParam)
        {
            try
            {
                // Builds the company's organisation tree: PL_Areas (B), then area-company links
                // (C), departments (D), sections (E) and offices (F). Each is a LEFT join keyed on
                // the parts above it, and the result marks which offices hold a placement for
                // pParam.Empleado. Rows follow the tree, not the placement table.
                TJoin Area = new TJoin(TTipoJoin.Left, "PL_Area_Empresa", "C");
                Area.Where(new TField("B", "Id"), OperadoresFiltros.Igual, new TField("C", "Area"));

                TJoin Depto = new TJoin(TTipoJoin.Left, "PL_Departamentos", "D");
                Depto.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("D", "Empresa"));
                Depto.Where(new TField("C", "Area"), OperadoresFiltros.Igual, new TField("D", "Area"));

                TJoin Seccion = new TJoin(TTipoJoin.Left, "PL_Secciones", "E");
                Seccion.Where(new TField("D", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                Seccion.Where(new TField("D", "Area"), OperadoresFiltros.Igual, new TField("E", "Area"));
                Seccion.Where(new TField("D", "Id"), OperadoresFiltros.Igual, new TField("E", "Depto"));


                TJoin Oficina = new TJoin(TTipoJoin.Left, "PL_Oficinas", "F");
                Oficina.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("F", "Empresa"));
                Oficina.Where(new TField("E", "Area"), OperadoresFiltros.Igual, new TField("F", "Area"));
                Oficina.Where(new TField("E", "Depto"), OperadoresFiltros.Igual, new TField("F", "Depto"));
                Oficina.Where(new TField("E", "Id"), OperadoresFiltros.Igual, new TField("F", "Seccion"));


                // This LEFT join comes last after the other LEFT joins and carries
                // the employee filter in its ON clause; the null handling in the CASE below and in
                // the selected audit columns is what lets offices without a placement still
                // appear.
                TJoin Ubicacion = new TJoin(TTipoJoin.Left, "PL_Empleados_Ubicacion", "A");
                Ubicacion.Where(new TField("F", "Empresa"),OperadoresFiltros.Igual, new TField("A", "Empresa"));
                Ubicacion.Where(new TField("F", "Area"),OperadoresFiltros.Igual, new TField("A", "Area"));
                Ubicacion.Where(new TField("F", "Depto"),OperadoresFiltros.Igual, new TField("A", "Depto"));
                Ubicacion.Where(new TField("F", "Seccion"),OperadoresFiltros.Igual, new TField("A", "Seccion"));
                Ubicacion.Where(new TField("F", "id"),OperadoresFiltros.Igual, new TField("A", "Oficina"));
                Ubicacion.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));

                // Disponible is a CASE over ISNULL(A.Area, 0). AddWhen pairs the value 0 (no
                // placement joined) with 0, and 1 is the other value supplied. Record_Col turns 0
                // into false and anything else into true.
                TCase Case = new TCase(new TIsNull(new TField("A", "Area"),new TValue(0)),new TValue(1),"Disponible");
                Case.AddWhen(new TValue(0),new TValue(0));

                TQuery sql = new TQuery(_Transaccion.Conexion);

                sql.Selected(new TField("C", "Empresa"));
                // Empleado is the constant from pParam, not A.Empleado, so every row carries the
                // requested employee even where no placement joined.
                sql.Selected(new TValue(pParam.Empleado, "Empleado"));
                sql.Selected(new TField("B", "id", "Area"));
                sql.Selected(new TField("D", "id", "Depto"));
                sql.Selected(new TField("E", "id", "Seccion"));
                sql.Selected(new TField("F", "id" ,"Oficina"));

                // The ISNULL defaults are needed because Record_Col reads these columns with
                // Field<string> and Field<DateTime>. Field<DateTime> throws on a database null, so
                // an unplaced office gets an empty user and 1900-01-01 instead.
                sql.Selected(new TIsNull(new TField("A", "Usuario_Modifica"),new TValue(""),"Usuario_Modifica"));
                sql.Selected(new TIsNull(new TField("A", "Usuario_Fecha_Actualiza"),new TValue(new DateTime(1900,1,1))
                ,"Usuario_Fecha_Actualiza" ));
                sql.Selected(new TField("B", "Descripcion", "AreaD"));
                sql.Selected(new TField("D", "Descripcion", "DeptoD"));
                sql.Selected(new TField("E", "Descripcion", "SeccionD"));
                sql.Selected(new TField("F", "Descripcion", "OficinaD"));

                sql.Selected(Case);


                // PL_Areas is the root of the FROM. The joins must follow in this order because
                // each ON clause refers to aliases introduced by the earlier ones.
                sql.From(new TFrom("PL_Areas", "B", true));
                sql.From(Area);
                sql.From(Depto);
                sql.From(Seccion);
                sql.From(Oficina);
                sql.From(Ubicacion);


                // The company filter applies to C, the area-company link, so only areas linked to
                // pParam.Empresa come back.
                sql.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));


                //----------------------------------------------------------------------------------
                if (sql.Open())
                {

                    if (sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sql.Data);
                        // As in Listar, the rows go to ColsList rather than to Cols alone.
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
                    // Errors here are logged under the name Listar, so log entries from both list
                    // methods share that label.
                    Metodos.Save_Msg(this, sql.MSG_Error, "Listar");
                    MsgError = sql.MSG_Error;
                    return false;
                }


            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }

        private void Record_Load_List()
        {
            // Maps every row of the first table in _Data into ColsList, in result order.
            foreach (DataRow Fila in _Data.Tables[0].Rows)
            {
                // The record created here is replaced by the one Record_Col returns. That object
                // is also the current Cols, so Cols ends up as the same object as the last list
                // entry.
                TRegEmpleadosUbicacion Reg = new TRegEmpleadosUbicacion();

                //Cargando registros



                Reg = Record_Col(Fila);

                ColsList.Add(Reg);

            }
        }

        /// <summary>
        /// Maps only the first row. ListKey filters on the full key, so at most one row is expected
        /// there.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegEmpleadosUbicacion();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Builds a fresh record from one row, stores it in Cols as well as returning it, and
        /// converts Disponible from 0 or other to false or true. Field&lt;int&gt; and
        /// Field&lt;DateTime&gt; throw on a null cell or a mismatched column type. Every caller
        /// runs inside a try, whose catch turns that into false with the message in MsgError.
        /// </summary>
        private TRegEmpleadosUbicacion Record_Col(DataRow pItem)
        {
            Cols = new TRegEmpleadosUbicacion();

            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Empleado = pItem.Field<int>("Empleado");
            Cols.Area = pItem.Field<int>("Area");
            Cols.Depto = pItem.Field<int>("Depto");
            Cols.Seccion = pItem.Field<int>("Seccion");
            Cols.Oficina = pItem.Field<int>("Oficina");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            Cols.AreaD = pItem.Field<string>("AreaD");
            Cols.DeptoD = pItem.Field<string>("DeptoD");
            Cols.SeccionD = pItem.Field<string>("SeccionD");
            Cols.OficinaD = pItem.Field<string>("OficinaD");
            Cols.Disponible = pItem.Field<int>("Disponible") == 0 ? false : true;

            return Cols;
        }

        /// <summary>
        /// Runs the PL_Consecutivo stored procedure and returns the integer in the first column of
        /// its first row, or -1 when the call fails or throws. The result table is also kept in
        /// _Data under the name Consecutivo.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int Result = -1;

                TStoreProcedure sql = new TStoreProcedure(_Transaccion.Conexion);

                sql.ResultData = true;
                sql.SpName = "PL_Consecutivo";

                if (sql.Execute())
                {
                    sql.Data.TableName = "Consecutivo";
                    // DataSet table names must be unique, so an earlier Consecutivo table is
                    // removed before the new one is added. Without this, a second call would throw
                    // and return -1.
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(sql.Data);

                    // If the procedure returns no rows, Rows[0] throws, and the catch turns that
                    // into -1 with the message logged.
                    Result = sql.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // Unlike the catch branch, a failed Execute only sets MsgError and is not
                    // logged through Save_Msg.
                    MsgError = sql.MSG_Error;
                    Result = -1;
                }



                return Result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }

        #endregion
    }
}
