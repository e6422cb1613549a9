using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Generales
{
    /// <summary>
    /// Common work of the tables of ControlBusiness that no part holds: one row per record of
    /// type T (a TReg* of 002), whose properties are the columns of the table (MsgError is not a
    /// column). Cols is the current row, ColsList the rows of the last Listar. The key columns
    /// pick the row of Modificar, Eliminar and ListKey. Each method answers true or false and
    /// leaves the reason of a failure in MsgError, as the tables of Planillas do.
    /// </summary>
    public abstract class TTablaRegistros<T> : TManagerTable where T : new()
    {
        protected readonly string _Tabla;
        protected readonly string[] _Llaves;

        /// <summary>When set (by a table whose record holds more than its row), the only columns.</summary>
        protected static string[] CamposTabla;

        public T Cols { get; set; }
        public List<T> ColsList { get; set; }

        protected TTablaRegistros(Acceso_Generico pConexion, string pTabla, params string[] pLlaves) : base(pConexion)
        {
            _Tabla = pTabla;
            _Llaves = pLlaves;
            Cols = new T();
            ColsList = new List<T>();
            MsgError = "";
        }

        /// <summary>
        /// The columns: the record's simple properties in declared order, up to MsgError when at
        /// least two stand before it (what follows it are fields read from other tables).
        /// </summary>
        protected static IEnumerable<PropertyInfo> Columnas()
        {
            if (CamposTabla != null)
                return CamposTabla.Select(c => typeof(T).GetProperty(c));
            var propiedades = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Where(p => p.CanRead && p.CanWrite && p.GetIndexParameters().Length == 0)
                .OrderBy(p => p.MetadataToken).ToList();
            int fin = propiedades.FindIndex(p => p.Name == "MsgError");
            if (fin >= 2) propiedades = propiedades.Take(fin).ToList();
            return propiedades.Where(p => p.Name != "MsgError" && EsSimple(Nullable.GetUnderlyingType(p.PropertyType) ?? p.PropertyType));
        }

        static bool EsSimple(Type pTipo)
        {
            return pTipo.IsPrimitive || pTipo == typeof(string) || pTipo == typeof(decimal) || pTipo == typeof(DateTime) || pTipo == typeof(byte[]);
        }

        protected object Valor(string pCampo)
        {
            return typeof(T).GetProperty(pCampo).GetValue(Cols, null) ?? DBNull.Value;
        }

        protected bool Fallo(string pMensaje, string pOrigen)
        {
            Metodos.Save_Msg(this, pMensaje, pOrigen);
            MsgError = pMensaje;
            return false;
        }

        protected void Llaves(TSql pSmt)
        {
            foreach (string llave in _Llaves)
            {
                if (pSmt is TQuery)
                    ((TQuery)pSmt).Where(new TField("A", llave), OperadoresFiltros.Igual, new TValue(Valor(llave)));
                else if (pSmt is TUpdate)
                    ((TUpdate)pSmt).Where(new TField(llave), OperadoresFiltros.Igual, new TValue(Valor(llave)));
                else
                    ((TDelete)pSmt).Where(new TField(llave), OperadoresFiltros.Igual, new TValue(Valor(llave)));
            }
        }

        public virtual bool Guardar()
        {
            try
            {
                TInsert smt = new TInsert(_Transaccion.Conexion);
                smt.Table = _Tabla;
                // A column whose value is null is left out: it stays NULL.
                foreach (PropertyInfo campo in Columnas())
                    if (!(Valor(campo.Name) is DBNull))
                        smt.Into(campo.Name, new TValue(Valor(campo.Name)));
                return smt.Execute() || Fallo(smt.MSG_Error, "Guardar");
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "Guardar");
            }
        }

        /// <summary>Writes every column but the keys of the row Cols names.</summary>
        public virtual bool Modificar()
        {
            return Actualizar("Modificar", Columnas().Select(p => p.Name).Where(c => !_Llaves.Contains(c)).ToArray());
        }

        /// <summary>Writes only the named columns of the row Cols names.</summary>
        protected bool Actualizar(string pOrigen, params string[] pCampos)
        {
            try
            {
                TUpdate smt = new TUpdate(_Transaccion.Conexion);
                smt.Table = _Tabla;
                // A column whose value is null is left as it stands.
                foreach (string campo in pCampos)
                    if (!(Valor(campo) is DBNull))
                        smt.SetValue(campo, new TValue(Valor(campo)));
                Llaves(smt);
                return smt.Execute() || Fallo(smt.MSG_Error, pOrigen);
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, pOrigen);
            }
        }

        public virtual bool Eliminar()
        {
            try
            {
                TDelete smt = new TDelete(_Transaccion.Conexion);
                smt.Table = _Tabla;
                Llaves(smt);
                return smt.Execute() || Fallo(smt.MSG_Error, "Eliminar");
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "Eliminar");
            }
        }

        /// <summary>Loads into Cols the row its key columns name; false when there is none.</summary>
        public override bool ListKey()
        {
            return Consultar("ListKey", Llaves) && ColsList.Count > 0;
        }

        /// <summary>
        /// Lists into ColsList the rows that match each filter of pParam whose name is a column:
        /// a zero number, an empty text or an unset date leaves that filter out.
        /// </summary>
        public virtual bool Listar(ParamFilter pParam)
        {
            var columnas = Columnas().ToDictionary(p => p.Name, StringComparer.OrdinalIgnoreCase);
            return Consultar("Listar", smt =>
            {
                foreach (FieldInfo filtro in typeof(ParamFilter).GetFields())
                {
                    PropertyInfo columna;
                    object valor = filtro.GetValue(pParam);
                    if (!columnas.TryGetValue(filtro.Name, out columna) || !Usado(valor)) continue;
                    smt.Where(new TField("A", columna.Name), OperadoresFiltros.Igual, new TValue(valor));
                }
            });
        }

        static bool Usado(object pValor)
        {
            if (pValor == null || pValor is bool || pValor is Enum) return false;
            if (pValor is string) return (string)pValor != "";
            if (pValor is DateTime) return ((DateTime)pValor).Year > 1900;
            return Convert.ToDecimal(pValor) > 0;
        }

        /// <summary>
        /// Runs a query of all columns of the table, narrowed by pFiltro, into ColsList; Cols
        /// holds the first row. An empty answer is false with "No hay datos por mostrar".
        /// </summary>
        protected bool Consultar(string pOrigen, Action<TQuery> pFiltro)
        {
            try
            {
                TQuery smt = new TQuery(_Transaccion.Conexion);
                foreach (PropertyInfo campo in Columnas())
                    smt.Selected(new TField("A", campo.Name));
                smt.From(new TFrom(_Tabla, "A", true));
                pFiltro(smt);
                ColsList = new List<T>();
                if (!smt.Open())
                    return Fallo(smt.MSG_Error, pOrigen);
                foreach (DataRow fila in smt.Data.Rows)
                    ColsList.Add(Registro(fila));
                if (ColsList.Count == 0)
                {
                    MsgError = "No hay datos por mostrar";
                    return false;
                }
                Cols = ColsList[0];
                return true;
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, pOrigen);
            }
        }

        protected static T Registro(DataRow pFila)
        {
            T reg = new T();
            foreach (PropertyInfo campo in Columnas())
            {
                if (!pFila.Table.Columns.Contains(campo.Name) || pFila[campo.Name] == DBNull.Value) continue;
                campo.SetValue(reg, Convert.ChangeType(pFila[campo.Name], Nullable.GetUnderlyingType(campo.PropertyType) ?? campo.PropertyType), null);
            }
            return reg;
        }

        /// <summary>
        /// The next number of pCampo: one above the highest stored among the rows whose pGrupo
        /// columns hold the values of Cols (1 for the first row).
        /// </summary>
        protected int Siguiente(string pCampo, params string[] pGrupo)
        {
            TQuery smt = new TQuery(_Transaccion.Conexion);
            smt.Selected(new TMax(new TField("A", pCampo), "Maximo"));
            smt.From(new TFrom(_Tabla, "A", true));
            foreach (string campo in pGrupo)
                smt.Where(new TField("A", campo), OperadoresFiltros.Igual, new TValue(Valor(campo)));
            if (!smt.Open())
                throw new Exception(smt.MSG_Error);
            object maximo = smt.Data.Rows.Count > 0 ? smt.Data.Rows[0][0] : DBNull.Value;
            return maximo == DBNull.Value ? 1 : Convert.ToInt32(maximo) + 1;
        }

        /// <summary>
        /// Deletes the rows whose pCampos hold the values of Cols and whose pCampoLista is one of
        /// the comma-separated numbers of pLista; an empty list deletes nothing.
        /// </summary>
        protected bool EliminarPorLista(string pOrigen, string pCampoLista, string pLista, params string[] pCampos)
        {
            try
            {
                var numeros = (pLista ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(n => long.Parse(n.Trim())).ToList();
                if (numeros.Count == 0) return true;
                TDelete smt = new TDelete(_Transaccion.Conexion);
                smt.Table = _Tabla;
                foreach (string campo in pCampos)
                    smt.Where(new TField(campo), OperadoresFiltros.Igual, new TValue(Valor(campo)));
                smt.Where(new TField(pCampoLista), OperadoresFiltros.En, new TConjunto(string.Join(",", numeros)));
                return smt.Execute() || Fallo(smt.MSG_Error, pOrigen);
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, pOrigen);
            }
        }

        /// <summary>Runs a stored procedure with the given input values; false with its error.</summary>
        protected bool Procedimiento(string pNombre, string pOrigen, params object[] pValores)
        {
            try
            {
                TStoreProcedure smt = new TStoreProcedure(_Transaccion.Conexion);
                smt.SpName = pNombre;
                foreach (object valor in pValores)
                    smt.Param(new TValue(valor), TTipoParamSP.Input);
                return smt.Execute() || Fallo(smt.MSG_Error, pOrigen);
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, pOrigen);
            }
        }
    }
}
