/*
 * Reads and writes rows of the PL_Empleado_Imagen table through query builders bound to the
 * connection held in _Transaccion. Callers fill Cols before calling Modificar, Eliminar, ListKey
 * or Guardar, which select their target by Cols.Empresa and Cols.Empleado; Listar takes a filter
 * object instead and fills ColsList. Reads add the result table to the inherited _Data set, and
 * every returned row is mapped into a TRegEmpleadoImagen by Record_Col. Each public method catches
 * exceptions and reports failure as false or -1, with the reason left in MsgError and, on most
 * paths, logged through Metodos.Save_Msg.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    public class TEmpleadoImagen : TManagerTable
    {
        /// <summary>
        /// Working record: it is the input for the keyed operations and the output of ListKey and
        /// Guardar. Record_Col also reassigns it for every row it maps, so after Listar it refers
        /// to the last listed row.
        /// </summary>
        public TRegEmpleadoImagen Cols { get; set; }
        /// <summary>
        /// Filled by Listar through Record_Load_List, which appends to the list without emptying it
        /// first.
        /// </summary>
        public List<TRegEmpleadoImagen> ColsList { get; set; }

        public TEmpleadoImagen(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegEmpleadoImagen();
            ColsList = new List<TRegEmpleadoImagen>();
            base.MsgError = "";
        }

        /// <summary>
        /// Changes only Nombre and sets Fecha_Ultima_Actualizacion through TGetDate, on the row
        /// matching Cols.Empresa and Cols.Empleado. Both conditions are needed to keep the update
        /// to that single employee and company. Returns true when Execute succeeds.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool R = true;
                TUpdate Q = new TUpdate(_Transaccion.Conexion);

                Q.Table = "PL_Empleado_Imagen";
                Q.SetValue("Nombre", new TValue(Cols.Nombre));
                Q.SetValue("Fecha_Ultima_Actualizacion", new TGetDate());
                Q.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Q.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));

                // A failed Execute is logged and also copied into MsgError, so the caller can read
                // why the method returned false.
                if (Q.Execute() == false)
                {
                    Metodos.Save_Msg(this, Q.MSG_Error,"Modificar");
                    MsgError = Q.MSG_Error;
                    R = false;
                }

                return R;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Modificar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes by Cols.Empresa and Cols.Empleado. Without both conditions, rows of other
        /// employees or companies would also match.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool R = true;
                TDelete Q = new TDelete(_Transaccion.Conexion);

                Q.Table = "PL_Empleado_Imagen";
                Q.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Q.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));

                if (Q.Execute() == false)
                {
                    Metodos.Save_Msg(this, Q.MSG_Error, "Eliminar");
                    MsgError = Q.MSG_Error;
                    R = false;
                }

                return R;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Eliminar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads the image row for Cols.Empresa and Cols.Empleado and replaces Cols with it. Only
        /// the first returned row is mapped.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegEmpleadoImagen pParam = new TRegEmpleadoImagen();
                TQuery Q = new TQuery(_Transaccion.Conexion);

                Q.Selected(new TField("A", "Consecutivo"));
                Q.Selected(new TField("A", "Empresa"));
                Q.Selected(new TField("A", "Empleado"));
                Q.Selected(new TField("A", "Nombre"));
                Q.Selected(new TField("A", "Fecha_Ultima_Actualizacion"));


                Q.From(new TFrom("PL_Empleado_Imagen", "A", true));
                Q.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Q.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                if (Q.Open() == true)
                {
                    // On an empty result it logs "No se encontró el registro", returns false and
                    // leaves Cols as it was.
                    if (Q.RowCount > 0)
                    {
                        // Record_Load reads _Data.Tables[0], so this result has to be the first
                        // table there once it is added.
                        base._Eof = false;
                        Clear();
                        _Data.Tables.Add(Q.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro","ListKey");
                        MsgError = Q.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Q.MSG_Error, "ListKey");
                    MsgError = Q.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message,"ListKey");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts a row from Cols, reads the generated Consecutivo, then rewrites Nombre to a
        /// unique pattern with a second update. For example, with Empleado 15, Empresa 2,
        /// Consecutivo 40 and Nombre "foto.jpg", the stored name becomes "15--2--40.jpg".
        /// </summary>
        public bool Guardar()
        {
            try
            {
                // Holds the employee number that becomes the first segment of the rebuilt file
                // name.
                int ID_Persona = Cols.Empleado;
                bool R = true;
                TInsert Q = new TInsert(_Transaccion.Conexion);

                Q.Table = "PL_Empleado_Imagen";
                Q.Into("Empresa", new TValue(Cols.Empresa));
                Q.Into("Empleado", new TValue(Cols.Empleado));
                Q.Into("Nombre", new TValue(Cols.Nombre));
                Q.Into("Fecha_Ultima_Actualizacion", new TGetDate());

                if (Q.Execute() == true)
                {
                    TQuery R2 = new TQuery(_Transaccion.Conexion);
                    // Reads the last identity value generated on this connection's session and uses
                    // it as the new record's Consecutivo. If this query fails, Consecutivo keeps its
                    // previous value.
                    R2.Selected(new TField("@@IDENTITY"));

                    if (R2.Open() == true)
                    {
                        Cols.Consecutivo = Convert.ToInt32(R2.Data.Rows[0][0]);
                    }


                    // Obtiene extensión de archivo
                    string[] ext = Cols.Nombre.Split('.');

                    // Only names containing a dot are rebuilt, and the text after the last dot is
                    // kept as the extension, so "a.b.png" ends in ".png". A name without a dot
                    // keeps its text, but the update below still runs. A null Nombre makes Split
                    // throw, and the catch returns false even though the insert has already run.
                    if (ext.Length > 1)
                    {
                        Cols.Nombre = ID_Persona.ToString() + "--" +
                            Cols.Empresa.ToString() + "--" + Cols.Consecutivo.ToString() + "." + ext[ext.Length - 1];
                    }

                    TUpdate Q2 = new TUpdate(_Transaccion.Conexion);
                    Q2.Table = "PL_Empleado_Imagen";
                    Q2.SetValue("Nombre", new TValue(Cols.Nombre));
                    // Filters by Consecutivo alone, because that identity value by itself selects
                    // the row just inserted.
                    Q2.Where(new TField("Consecutivo"), OperadoresFiltros.Igual, new TValue(Cols.Consecutivo));

                    if (Q2.Execute() == false)
                    {
                        // Throwing hands the failure to the catch, which logs it under "Guardar"
                        // and returns false. The inserted row is not removed here.
                        throw new Exception(Q2.MSG_Error);
                    }

                }
                else
                {
                    Metodos.Save_Msg(this, Q.MSG_Error, "Guardar");
                    MsgError = Q.MSG_Error;
                    R = false;
                }

                return R;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Guardar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Each filter in pParam adds its own condition only when it is set: Id, Empresa and
        /// Empleado when greater than zero, and Nombre when neither null nor empty. For example,
        /// Empresa 3 with Empleado 0 filters by company only. With nothing set, the query has no
        /// conditions and reads the whole table.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List < TRegEmpleadoImagen > Lista = new List<TRegEmpleadoImagen>();
                TQuery Q = new TQuery(_Transaccion.Conexion);

                
                Q.Selected(new TField("A", "Consecutivo"));
                Q.Selected(new TField("A", "Empresa"));
                Q.Selected(new TField("A", "Empleado"));
                Q.Selected(new TField("A", "Nombre"));
                Q.Selected(new TField("A", "Fecha_Ultima_Actualizacion"));


                Q.From(new TFrom("PL_Empleado_Imagen", "A", true));
                if (pParam.Id > 0)
                {
                    Q.Where(new TField("A", "Consecutivo"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                
                if (pParam.Empresa > 0)
                {
                    Q.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Empleado > 0)
                {
                    Q.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                if(pParam.Nombre != null && pParam.Nombre != "")
                {
                    Q.Where(new TField("A", "Nombre"), OperadoresFiltros.Igual, new TValue(pParam.Nombre));
                }

                if (Q.Open() == true)
                {
                    if (Q.RowCount > 0)
                    {
                        base._Eof = false;
                        Clear();
                        _Data.Tables.Add(Q.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        

                        // An empty result sets MsgError but, unlike a query failure, is not logged
                        // through Save_Msg.
                        base.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Q.MSG_Error, "Listar");
                    MsgError = Q.MSG_Error;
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
        /// Appends one mapped record per row of _Data.Tables[0]. Record_Col creates a new object on
        /// each call, so every list entry is a separate instance.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegEmpleadoImagen pItem = new TRegEmpleadoImagen();
                pItem = Record_Col(item);
                ColsList.Add(pItem);
            }
        }

        /// <summary>
        /// Maps only the first row. The caller must already have checked RowCount &gt; 0, as
        /// ListKey does.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegEmpleadoImagen();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Field&lt;int&gt; and Field&lt;DateTime&gt; are non-nullable, so a DBNull in Consecutivo,
        /// Empresa, Empleado or Fecha_Ultima_Actualizacion throws, and the exception reaches the
        /// calling method's catch. As a side effect, the method also points Cols at the record it
        /// returns.
        /// </summary>
        private TRegEmpleadoImagen Record_Col(DataRow pItem)
        {
            Cols = new TRegEmpleadoImagen();

            Cols.Consecutivo = pItem.Field<int>("Consecutivo");
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Empleado = pItem.Field<int>("Empleado");
            Cols.Nombre = pItem.Field<string>("Nombre");
            Cols.Fecha_Ultima_Actualizacion = pItem.Field<DateTime>("Fecha_Ultima_Actualizacion");

            return Cols;
        }

        /// <summary>
        /// Runs the PL_Consecutivo procedure and returns the integer in the first column of its
        /// first row, or -1 on failure. The result is renamed "Consecutivo" and any earlier table
        /// with that name is removed first, because adding a second table with the same name to a
        /// DataSet throws.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int R = -1;
                TStoreProcedure Q = new TStoreProcedure(_Transaccion.Conexion);

                Q.ResultData = true;
                Q.SpName = "PL_Consecutivo";

                if (Q.Execute() == true)
                {
                    Q.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }
                    _Data.Tables.Add(Q.Data);
                    // If the procedure returns no rows, Rows[0] throws and the catch returns -1.
                    R = Q.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = Q.MSG_Error;
                    R = -1;
                }

                return R;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message,"Next_Identity");
                MsgError = e.Message;
                return -1;
            }
        }

        


    }
}
