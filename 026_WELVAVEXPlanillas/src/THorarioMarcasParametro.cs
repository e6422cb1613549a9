/*
 * Keeps the name/value parameter rows of PLMarca_Parametro for one company as a whole set. Listar
 * loads a company's rows into ColsList. Insertar replaces them: Eliminar first deletes every row
 * of the company, and then each ColsList entry is inserted. Record_Col maps rows by reusing the
 * Cols property, and failures return false with the reason in MsgError.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    public class THorarioMarcasParametro : TManagerTable
    {
        #region Atributos

        public TRegHorarioMarcasParametro Cols { get; set; }
        public List<TRegHorarioMarcasParametro> ColsList { get; set; }

        #endregion

        #region "Constructores"

        public THorarioMarcasParametro(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegHorarioMarcasParametro();
            ColsList = new List<TRegHorarioMarcasParametro>();
            MsgError = "";
        }

        #endregion

        /// <summary>
        /// Filters on Empresa only, so one statement removes every parameter of that company.
        /// </summary>
        public bool Eliminar(int pEmpresa) {
            try
            {
                bool bs_Return = true;

                var query = new TDelete(_Transaccion.Conexion);

                query.Table = "PLMarca_Parametro";
                query.Where((new TField("Empresa")), OperadoresFiltros.Igual, (new TValue(pEmpresa)));

                if (!query.Execute())
                {
                    Metodos.Save_Msg(this, query.MSG_Error, "Eliminar");
                    MsgError = query.MSG_Error;
                    bs_Return = false;
                }


                return bs_Return;
            }
            catch (Exception err)
            {
                Metodos.Save_Msg(this, err.Message, "Eliminar");
                MsgError = err.Message;

                return false;
            } 
        }

        /// <summary>
        /// Filters on the company and appends each row to ColsList. Its messages are logged under
        /// the "ListKey" label. An empty result returns false, with MsgError copied from the
        /// query's error text.
        /// </summary>
        public bool Listar(int pEmpresa)
        {
            try
            {
                var i = new TRegHorario ();
                var query = new TQuery(_Transaccion.Conexion);

                query.Selected(new TField("A", "Empresa"));

                query.Selected(new TField("A", "ParametroNombre"));
                query.Selected(new TField("A", "ParametroValor"));
                query.Selected(new TField("A", "FechaActualizacion"));
                query.Selected(new TField("A", "UsuarioModifica"));

                query.From(new TFrom("PLMarca_Parametro", "A", true));

                query.Where((new TField("A", "Empresa")), OperadoresFiltros.Igual, (new TValue(pEmpresa)));

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();

                        _Data.Tables.Add(query.Data);
                        Record_Load_List();

                        return true;
                    }
                    else
                    {
                        Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = query.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Mensajes.Metodos.Save_Msg(this, query.MSG_Error, "ListKey");
                    MsgError = query.MSG_Error;
                    return false;
                }
            }
            catch (System.Exception err)
            {
                Mensajes.Metodos.Save_Msg(this, err.Message, "ListKey");
                MsgError = err.Message;
                return false;
            }
        }


        /// <summary>
        /// Deletes before inserting, so names missing from ColsList disappear and names already
        /// present are not duplicated. If the delete fails, the method returns before any insert.
        /// The Empresa column always takes pEmpresa, and item.Empresa is ignored. A failed row does
        /// not stop the loop. An empty ColsList leaves the company with no parameters and returns
        /// true.
        /// </summary>
        public bool Insertar(int pEmpresa)
        {
            try
            {
                if (!Eliminar(pEmpresa))
                {
                    Metodos.Save_Msg(this, "Error al eliminar Parametros", "Insertar");
                    MsgError = "Error al eliminar Detalle";

                    return false;
                }


                bool bs_Return = true;

                var q_Insert = new TInsert(_Transaccion.Conexion);

                foreach (TRegHorarioMarcasParametro item in ColsList)
                {
                    q_Insert.Table = "PLMarca_Parametro";

                    q_Insert.Into("Empresa", new TValue(pEmpresa));
                    q_Insert.Into("ParametroNombre", new TValue(item.ParametroNombre));
                    q_Insert.Into("ParametroValor", new TValue(item.ParametroValor));
                    q_Insert.Into("FechaActualizacion", new TValue(item.FechaActualizacion));
                    q_Insert.Into("UsuarioModifica", new TValue(item.UsuarioModifica));

       
                    if (!q_Insert.Execute())
                    {
                        Metodos.Save_Msg(this, q_Insert.MSG_Error, "Insertar");
                        MsgError = q_Insert.MSG_Error;
                        bs_Return = false;
                    }

                    q_Insert.Clear();
                }

                return bs_Return;
            }
            catch (Exception err)
            {
                Metodos.Save_Msg(this, err.Message, "Insertar");
                MsgError = err.Message;

                return false;
            } 
        }

        #region "Privados"

        /// <summary>
        /// Appends one new record per row of _Data.Tables[0]. Cols is left referring to the last
        /// one.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (System.Data.DataRow item in _Data.Tables[0].Rows)
            {
                TRegHorarioMarcasParametro vT = new TRegHorarioMarcasParametro();

                vT = Record_Col(item);
                ColsList.Add(vT);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegHorarioMarcasParametro();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// FechaActualizacion is read as a non-nullable DateTime, so a DBNull value there throws.
        /// Listar catches that exception and returns false.
        /// </summary>
        private TRegHorarioMarcasParametro Record_Col(System.Data.DataRow pItem)
        {
            Cols = new TRegHorarioMarcasParametro();

            Cols.Empresa = pItem.Field<int>("Empresa");

            Cols.ParametroNombre = pItem.Field<string>("ParametroNombre");
            Cols.ParametroValor = pItem.Field<string>("ParametroValor");
            Cols.FechaActualizacion = pItem.Field<DateTime>("FechaActualizacion");
            Cols.UsuarioModifica = pItem.Field<string>("UsuarioModifica");

            return Cols;
        }

        #endregion
    }
}
