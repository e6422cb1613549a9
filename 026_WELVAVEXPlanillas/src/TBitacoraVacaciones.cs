/*
 * Reads and writes rows of the PL_BITACORA_VACACIONES table, keyed by company, employee and a
 * date. It works through query, insert, update and delete builders bound to the inherited
 * transaction connection. Reads put the result table into the inherited _Data set, mark _Eof false
 * and map rows through Record_Col into Cols or ColsList. Modificar and Eliminar match on the
 * values in Cols, including Fecha_Actualizacion, so Cols must carry the values read from the
 * stored row. Every public method returns false on failure and puts the message in MsgError; it
 * also passes the message to Metodos.Save_Msg in every case except Listar finding no rows.
 */
using System;
using System.Collections.Generic;
using System.Data;

using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    public class TBitacoraVacaciones:TManagerTable
    {

        /// <summary>
        /// Current record: the input for writes and ListKey, and the output of single-row reads;
        /// Record_Col also overwrites it for every row it maps.
        /// </summary>
        public TRegBitacoraVacaciones Cols { get; set; }
        /// <summary>
        /// Filled only by Listar, with one entry per returned row.
        /// </summary>
        public List<TRegBitacoraVacaciones> ColsList { get; set; }


        //Constructor
        public TBitacoraVacaciones(Acceso_Generico pConexion) : base(pConexion)
        {
            //Metodo constructor de la clase BitacoraVacaciones

            this.Cols = new TRegBitacoraVacaciones();
            this.ColsList = new List<TRegBitacoraVacaciones>();

            base.MsgError = "";
        }


        //Metodos
        public bool ObtenerFechaBitacora(int Empresa, int Empleado)
        {
            try
            {
                TQuery Consulta = new TQuery(base._Transaccion.Conexion);

                //Los campos a mostrar
                Consulta.Selected(new TMax(new TField("A", "fecha"), "Fecha_Ultima_Bitacora"));

                //la tabla de donde se extrae la información
                Consulta.From(new TFrom("PL_BITACORA_VACACIONES", "A", true));


                Consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Empresa));
                Consulta.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Empleado));

                // Open returning false means the query failed and is reported with the builder's
                // MSG_Error; a successful query with no rows is reported separately as a missing
                // record.
                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        base._Eof = false;

                        // Record_Load reads Tables[0], so this depends on Clear leaving _Data
                        // without earlier tables before the new result is added.
                        this.Clear();
                        base._Data.Tables.Add(Consulta.Data);
                        this.Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ObtenerFechaBitacora");
                        base.MsgError = "No se encontró el registro";
                        return false;
                    }

                }
                else
                {
                    Metodos.Save_Msg(this, Consulta.MSG_Error, "ObtenerFechaBitacora");
                    base.MsgError = Consulta.MSG_Error;
                    return false;
                }
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "ObtenerFechaBitacora");
                base.MsgError = er.Message;
                return false;
            }
        }


        public bool Modificar()
        {
            try
            {
                bool sw = true;
                TUpdate Modificar = new TUpdate(base._Transaccion.Conexion);
                Modificar.Table = "PL_BITACORA_VACACIONES";

                //Los Valores a actualizar
                Modificar.SetValue("DiasActual", new TValue(this.Cols.DiasActual));
                // Only the two day counts change; the key columns and Fecha_Actualizacion keep
                // their stored values.
                Modificar.SetValue("DiasAcumulaVacaciones", new TValue(this.Cols.DiasAcumulaVacaciones));

                Modificar.Where(new TField("empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                Modificar.Where(new TField("empleado"), OperadoresFiltros.Igual, new TValue(this.Cols.Empleado));
                // Dates go out as eight-digit text in year, month, day order with no separators,
                // the same form used on insert and in the reads; Fecha_Actualizacion is passed as
                // the DateTime itself.
                Modificar.Where(new TField("fecha"), OperadoresFiltros.Igual, new TValue(String.Format("{0:yyyyMMdd}", this.Cols.Fecha)));
                // Matching on Fecha_Actualizacion targets only the row whose stored stamp equals
                // the one in Cols; a Cols built by hand with the default stamp will not match a
                // row stamped otherwise.
                Modificar.Where(new TField("Fecha_Actualizacion"), OperadoresFiltros.Igual, new TValue(this.Cols.Fecha_Actualizacion));

                if (Modificar.Execute() == false)//No modificó el registro
                {
                    Metodos.Save_Msg(this, Modificar.MSG_Error, "Modificar");
                    base.MsgError = Modificar.MSG_Error;
                    sw = false;
                }

                return sw;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Modificar");
                base.MsgError = er.Message;
                return false;
            }
        }

        public bool Eliminar()
        {
            try
            {
                bool sw = true;
                TDelete Eliminar = new TDelete(base._Transaccion.Conexion);

                Eliminar.Table = "PL_BITACORA_VACACIONES";


                Eliminar.Where(new TField("empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                Eliminar.Where(new TField("empleado"), OperadoresFiltros.Igual, new TValue(this.Cols.Empleado));
                // Uses the same four-column match as Modificar, so it needs the same loaded Cols
                // values.
                Eliminar.Where(new TField("fecha"), OperadoresFiltros.Igual, new TValue(String.Format("{0:yyyyMMdd}", this.Cols.Fecha)));
                Eliminar.Where(new TField("Fecha_Actualizacion"), OperadoresFiltros.Igual, new TValue(this.Cols.Fecha_Actualizacion));

                if (Eliminar.Execute() == false)//No Eliminó el registro
                {
                    Metodos.Save_Msg(this, Eliminar.MSG_Error, "Eliminar");
                    base.MsgError = Eliminar.MSG_Error;
                    sw = false;
                }

                return sw;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Eliminar");
                base.MsgError = er.Message;
                return false;
            }
        }

        public bool ListKey()
        {
            try
            {
                TQuery Consulta = new TQuery(base._Transaccion.Conexion);

                //Los campos a mostrar
                Consulta.Selected(new TField("A", "empresa"));
                Consulta.Selected(new TField("A", "empleado"));
                Consulta.Selected(new TField("A", "DiasActual"));
                Consulta.Selected(new TField("A", "fecha"));
                Consulta.Selected(new TField("A", "Fecha_Actualizacion"));
                Consulta.Selected(new TField("A", "DiasAcumulaVacaciones"));
                //la tabla de donde se extrae la información
                Consulta.From(new TFrom("PL_BITACORA_VACACIONES", "A", true));

                //Las condiciones 
                Consulta.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                Consulta.Where(new TField("A", "empleado"), OperadoresFiltros.Igual, new TValue(this.Cols.Empleado));
                Consulta.Where(new TField("A", "fecha"), OperadoresFiltros.Igual, new TValue(String.Format("{0:yyyyMMdd}", this.Cols.Fecha)));

                //El ordenamiento 
                Consulta.OrdenBy(new TField("A", "fecha"), TipoOrden.Descendente);

                //Ejecucion
                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        base._Eof = false;

                        this.Clear();
                        base._Data.Tables.Add(Consulta.Data);
                        // Only the first returned row is mapped into Cols.
                        this.Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        base.MsgError = "No se encontró el registro";
                        return false;
                    }

                }
                else
                {
                    Metodos.Save_Msg(this, Consulta.MSG_Error, "ListKey");
                    base.MsgError = Consulta.MSG_Error;
                    return false;
                }
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "ListKey");
                base.MsgError = er.Message;
                return false;
            }
        }

        public bool Guardar()
        {
            try
            {
                bool sw = true;
                TInsert Insertar = new TInsert(base._Transaccion.Conexion);
                Insertar.Table = "PL_BITACORA_VACACIONES";

                //Los Valores a insertar
                Insertar.Into("empresa", new TValue(this.Cols.Empresa));
                Insertar.Into("empleado", new TValue(this.Cols.Empleado));
                Insertar.Into("DiasActual", new TValue(this.Cols.DiasActual));
                Insertar.Into("DiasAcumulaVacaciones", new TValue(this.Cols.DiasAcumulaVacaciones));
                Insertar.Into("fecha", new TValue(String.Format("{0:yyyyMMdd}", this.Cols.Fecha)));
                // Fecha_Actualizacion comes from TGetDate instead of Cols, so Cols does not learn
                // the stored stamp; Modificar or Eliminar on this record need it read back first,
                // for example through ListKey.
                Insertar.Into("Fecha_Actualizacion", new TGetDate());

                if (Insertar.Execute() == false)//No inserto el registro
                {
                    Metodos.Save_Msg(this, Insertar.MSG_Error, "Guardar");
                    base.MsgError = Insertar.MSG_Error;
                    sw = false;
                }

                return sw;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Guardar");
                base.MsgError = er.Message;
                return false;
            }
        }

        public bool Listar(ParamFilter pParam)
        {
            try
            {

                TQuery SqlQry = new TQuery(base._Transaccion.Conexion);

                //Los campos a mostrar
                SqlQry.Selected(new TField("A", "empresa"));
                SqlQry.Selected(new TField("A", "empleado"));
                SqlQry.Selected(new TField("A", "DiasActual"));
                SqlQry.Selected(new TField("A", "fecha"));
                SqlQry.Selected(new TField("A", "Fecha_Actualizacion"));
                SqlQry.Selected(new TField("A", "DiasAcumulaVacaciones"));

                //la tabla de donde se extrae la información
                SqlQry.From(new TFrom("PL_BITACORA_VACACIONES", "A", true));

                //Las condiciones 
                if (pParam.Empresa > 0)
                {
                    SqlQry.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Empleado > 0)
                {
                    SqlQry.Where(new TField("A", "empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }

                if (pParam.Fecha > DateTime.Parse("1900/01/01"))
                {
                    SqlQry.Where(new TField("A", "fecha"), OperadoresFiltros.Igual, new TValue(String.Format("{0:yyyyMMdd}", pParam.Fecha)));

                }

                if (SqlQry.Open()) //Ejecucion
                {
                    if (SqlQry.RowCount > 0)
                    {
                        base._Eof = false;

                        this.Clear();
                        base._Data.Tables.Add(SqlQry.Data);
                        // ColsList is cleared first, so it only holds the rows of this call.
                        this.ColsList.Clear();
                        this.Record_Load_List();

                        return true;
                    }
                    else
                    {
                        // Unlike the other reads, an empty result here is not passed to Save_Msg;
                        // it only sets MsgError.
                        base.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, SqlQry.MSG_Error, "Listar");
                    base.MsgError = SqlQry.MSG_Error;
                    return false;
                }
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Listar");
                base.MsgError = er.Message;
                return false;
            }
        }


        //Funciones y Procedimientos Privados

        private void Record_Load_List()
        {
            // Maps every row of the first table; because Record_Col overwrites Cols each time,
            // Cols ends holding the last row's values.
            foreach (DataRow Row in base._Data.Tables[0].Rows)
            {
                TRegBitacoraVacaciones Campo = new TRegBitacoraVacaciones();

                Campo = this.Record_Col(Row);
                this.ColsList.Add(Campo);

            }
        }

        private void Record_Load()
        {
            this.Cols = new TRegBitacoraVacaciones();
            // Callers only reach this after checking that RowCount is above zero, so row 0 exists.
            this.Cols = this.Record_Col(base._Data.Tables[0].Rows[0]);
        }

        private TRegBitacoraVacaciones Record_Col(DataRow pItem)
        {
            this.Cols = new TRegBitacoraVacaciones();

            // Columns.Contains lets one mapper serve both the full selects and the single MAX
            // column; any column missing from the result gets 0 or 1900-01-01.
            this.Cols.Empresa = pItem.Table.Columns.Contains("empresa") == true ? pItem.Field<int>("empresa") : 0;
            this.Cols.Empleado = pItem.Table.Columns.Contains("empleado") == true ? pItem.Field<int>("empleado") : 0;
            // Field<T> needs the column's exact type, so DiasActual must arrive as double and
            // DiasAcumulaVacaciones as decimal. A type mismatch, or a DBNull in these non-nullable
            // reads, throws, and the caller's catch turns that into a false result.
            this.Cols.DiasActual = pItem.Table.Columns.Contains("DiasActual") == true ? pItem.Field<double>("DiasActual") : 0;
            this.Cols.DiasAcumulaVacaciones = pItem.Table.Columns.Contains("DiasAcumulaVacaciones") == true ? pItem.Field<decimal>("DiasAcumulaVacaciones") : 0;
            this.Cols.Fecha = pItem.Table.Columns.Contains("fecha") == true ? pItem.Field<DateTime>("fecha") : new DateTime(1900, 1, 1);
            this.Cols.Fecha_Actualizacion = pItem.Table.Columns.Contains("Fecha_Actualizacion") == true ? pItem.Field<DateTime>("Fecha_Actualizacion") : new DateTime(1900, 1, 1);
            this.Cols.Fecha_Ultima_Bitacora = pItem.Table.Columns.Contains("Fecha_Ultima_Bitacora") == true ? pItem.Field<DateTime>("Fecha_Ultima_Bitacora") : new DateTime(1900, 1, 1);

            return this.Cols;
        }

        //Fin funciones y procedimientos privados

    }//fin de la clase
}//Fin del nombre de espacio
