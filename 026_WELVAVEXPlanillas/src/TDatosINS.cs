/*
 * Reads and generates rows of PL_DatosINS. Listar runs one query over PL_DatosINS joined to the
 * employee and work-day-type tables, and turns each returned row into a TRegDatosINS in ColsList.
 * GenerarDatosINS asks the stored procedure PL_GenINS to produce those rows from the values held
 * in Cols. Neither method throws: each returns a bool and leaves the reason for a failure in
 * MsgError. Listar keeps the query result in _Data and maps it through Record_Col, which reads
 * every column by name, so each column Record_Col reads must also be selected by the query.
 */
using WELVAVEX.AccesoTablas;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace WELVAVEX.Planillas
{ 
    public class TDatosINS:TManagerTable
    {
        /// <summary>
        /// Serves as input as well as a record: Listar checks its Empresa, Empleado, Poliza, Mes
        /// and Ano fields, and GenerarDatosINS sends five of its fields to the procedure.
        /// </summary>
        public TRegDatosINS Cols { get; set; }
        /// <summary>
        /// Filled by Listar with one record per result row; it is created once in the constructor,
        /// and Record_Load_List only appends to it.
        /// </summary>
        public List<TRegDatosINS> ColsList { get; set; }

        /// <summary>
        /// Creates Cols and ColsList up front so Listar and GenerarDatosINS can read Cols without a
        /// null check, and starts MsgError empty.
        /// </summary>
        public TDatosINS(Acceso_Generico pconexion):base(pconexion)
        {
            Cols = new TRegDatosINS();
            ColsList = new List<TRegDatosINS>();
            this.MsgError = "";
        }

        /// <summary>
        /// Returns true only when the query opens and gives at least one row. An empty result
        /// returns false with a fixed message, and a query error or an exception while mapping
        /// returns false with that error text in MsgError.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                TQuery Consulta = new TQuery(_Transaccion.Conexion);
                // Left joins keep every PL_DatosINS row even when no employee or work-day type
                // matches. The employee must match on both Empresa and Empleado, so an employee
                // number repeated in another company is not picked up.
                TJoin join = new TJoin(TTipoJoin.Left, "Pl_Empleados", "E");
                join.Where(new TField("E","Empresa"),OperadoresFiltros.Igual, new TField("A","Empresa"));
                join.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                // TJ is joined through E, not A, so the work-day type comes from the employee's
                // own TipoJornada.
                TJoin join2 = new TJoin(TTipoJoin.Left, "PL_TipoJornada", "TJ");
                join2.Where(new TField("TJ", "id"), OperadoresFiltros.Igual, new TField("E", "TipoJornada"));

                // NomCompleto is the trimmed Apellido1 joined to the trimmed Apellido2, and that
                // result joined to the trimmed Nombre, each join using the " " argument.
                Consulta.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "), new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));

                Consulta.Selected(new TField("E", "NumAsegurado"));
                Consulta.Selected(new TField("E", "Nombre"));
                Consulta.Selected(new TField("E", "Apellido1"));
                Consulta.Selected(new TField("E", "Apellido2"));
                // This is a raw trimmed expression with no table alias, read back under the alias
                // Cedula that Record_Col expects.
                Consulta.Selected(new TField("", "rtrim(ltrim(Cedula))","Cedula"));
                Consulta.Selected(new TField("E", "tipocedula"));

                Consulta.Selected(new TField("E", "pais"));
                Consulta.Selected(new TField("E", "fec_nacimiento"));
                Consulta.Selected(new TField("E", "fec_ingreso"));
                Consulta.Selected(new TField("E", "TipoJornada"));
                Consulta.Selected(new TField("E", "Incapacitado"));
                Consulta.Selected(new TField("E", "SalarioBase"));
                Consulta.Selected(new TField("E", "email"));
                Consulta.Selected(new TField("E", "telefono1"));
                Consulta.Selected(new TField("E", "Est_Civil"));
                Consulta.Selected(new TField("E", "sexo"));

                Consulta.Selected(new TField("A", "Empresa"));
                Consulta.Selected(new TField("A", "Empleado"));
                Consulta.Selected(new TField("A", "Poliza"));
                Consulta.Selected(new TField("A", "Ano"));
                Consulta.Selected(new TField("A", "Mes"));
                Consulta.Selected(new TField("A", "Salario"));
                Consulta.Selected(new TField("A", "Dias"));
                Consulta.Selected(new TField("A", "Horas"));
                Consulta.Selected(new TField("A", "CodOcupacion"));
                Consulta.Selected(new TField("A", "Ubicacion"));
                Consulta.Selected(new TField("A", "Area"));
                Consulta.Selected(new TField("A", "Depto"));
                Consulta.Selected(new TField("A", "Seccion"));
                Consulta.Selected(new TField("A", "Oficina"));
                Consulta.Selected(new TField("A", "Semana"));
                Consulta.Selected(new TField("A", "Usuario_Modifica"));
                Consulta.Selected(new TField("A", "Usuario_Fecha_Actualiza"));

                Consulta.Selected(new TField("TJ", "Descripcion"));
                Consulta.Selected(new TField("TJ", "Jornada"));
                Consulta.Selected(new TField("TJ", "HorasPeriodo"));
                Consulta.Selected(new TField("TJ", "DiasPeriodo"));
                // The alias TipoJornadaS keeps this column apart from E.TipoJornada; Record_Col
                // reads both of them.
                Consulta.Selected(new TField("TJ", "TipoJornada", "TipoJornadaS"));

                // A is the base table that both joins and all the filters below refer to.
                Consulta.From(new TFrom("PL_DatosINS", "A", true));
                Consulta.From(join);
                Consulta.From(join2);

                // Each filter is added only when the matching field of Cols is above zero, and its
                // compared value is then taken from pParam. The year filter reads pParam.Anno.
                if (Cols.Empresa > 0)
                {
                    Consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (Cols.Empleado > 0)
                {
                    Consulta.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                if (Cols.Poliza > 0)
                {
                    Consulta.Where(new TField("A", "Poliza"), OperadoresFiltros.Igual, new TValue(pParam.Poliza));
                }

                if (Cols.Mes > 0)
                {
                    Consulta.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(pParam.Mes));
                }
                if (Cols.Ano > 0)
                {
                    Consulta.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(pParam.Anno));
                }
                // Rows come back ordered by employee number, and ColsList keeps that order.
                Consulta.OrdenBy("E", "Empleado", TipoOrden.Ascendente);
                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        // Clear() runs before the result table is added, and Record_Load_List
                        // reads _Data.Tables[0], so the query result must be the first table in
                        // _Data.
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
                    // Only this failure path is logged through Save_Msg; the empty result and the
                    // catch block set MsgError and nothing more.
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, Consulta.MSG_Error, "Listar");
                    this.MsgError = Consulta.MSG_Error;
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
        /// Runs PL_GenINS for the Empresa, Poliza, Ano, Mes and Ubicacion set in Cols beforehand.
        /// ResultData = false means no result set is read, so a true result only says the call
        /// executed.
        /// </summary>
        public bool GenerarDatosINS()
        {
            try
            {
                TStoreProcedure procedure = new TStoreProcedure(_Transaccion.Conexion);
                procedure.ResultData = false;
                procedure.SpName = "PL_GenINS";
                // The parameters carry no names, so this order alone pairs each value with the
                // procedure's inputs.
                procedure.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                procedure.Param(new TValue(Cols.Poliza), TTipoParamSP.Input);
                procedure.Param(new TValue(Cols.Ano), TTipoParamSP.Input);
                procedure.Param(new TValue(Cols.Mes), TTipoParamSP.Input);
                procedure.Param(new TValue(Cols.Ubicacion), TTipoParamSP.Input);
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
        /// Maps the first row of the first table into Cols; it expects at least one row to be
        /// there.
        /// </summary>
        void Record_Load()
        {
            Cols = new TRegDatosINS();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Appends one record per row of _Data.Tables[0], in row order.
        /// </summary>
        void Record_Load_List()
        {

            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegDatosINS Reg = new TRegDatosINS();
                Reg = Record_Col(item);
                ColsList.Add(Reg);
            }
        }

        /// <summary>
        /// Reads each column by name with Field&lt;T&gt;. A name missing from the row's table
        /// throws ArgumentException, and a stored type other than T throws InvalidCastException.
        /// Listar's catch turns either one into false with the message in MsgError.
        /// </summary>
        TRegDatosINS Record_Col(DataRow pItem)
        {
            TRegDatosINS Datos = new TRegDatosINS();

            Datos.Empresa = DataRowExtensions.Field<int>(pItem, "Empresa");
            Datos.Empleado = DataRowExtensions.Field<int>(pItem, "Empleado");
            Datos.Poliza = DataRowExtensions.Field<int>(pItem, "Poliza");
            Datos.Ano = DataRowExtensions.Field<int>(pItem, "Ano");
            Datos.Mes = DataRowExtensions.Field<int>(pItem, "Mes");
            Datos.Salario = DataRowExtensions.Field<decimal>(pItem, "Salario");
            Datos.Dias = DataRowExtensions.Field<int>(pItem, "Dias");
            Datos.Horas = DataRowExtensions.Field<int>(pItem, "Horas");
            Datos.CodOcupacion = DataRowExtensions.Field<string>(pItem, "CodOcupacion");
            Datos.Usuario_Modifica = DataRowExtensions.Field<string>(pItem, "Usuario_Modifica");
            Datos.Usuario_Fecha_Actualiza = DataRowExtensions.Field<DateTime>(pItem, "Usuario_Fecha_Actualiza");
            Datos.Ubicacion = DataRowExtensions.Field<string>(pItem, "Ubicacion");
            Datos.Area = DataRowExtensions.Field<int>(pItem, "Area");
            Datos.Depto = DataRowExtensions.Field<int>(pItem, "Depto");
            Datos.Seccion = DataRowExtensions.Field<int>(pItem, "Seccion");
            Datos.Oficina = DataRowExtensions.Field<int>(pItem, "Oficina");
            Datos.Semana = DataRowExtensions.Field<string>(pItem, "Semana");
            Datos.NomCompleto = DataRowExtensions.Field<string>(pItem, "NomCompleto");
            Datos.Cedula = DataRowExtensions.Field<string>(pItem, "Cedula");
            Datos.NumAsegurado = DataRowExtensions.Field<string>(pItem, "NumAsegurado");
            Datos.Nombre = DataRowExtensions.Field<string>(pItem, "Nombre");
            Datos.Apellido1 = DataRowExtensions.Field<string>(pItem, "Apellido1");
            Datos.Apellido2 = DataRowExtensions.Field<string>(pItem, "Apellido2");
            Datos.tipocedula = DataRowExtensions.Field<int>(pItem, "tipocedula");
            Datos.pais = DataRowExtensions.Field<string>(pItem, "pais");
            Datos.fec_nacimiento = DataRowExtensions.Field<DateTime>(pItem, "fec_nacimiento");
            Datos.fec_ingreso = DataRowExtensions.Field<DateTime>(pItem, "fec_ingreso");
            Datos.SalarioBase = DataRowExtensions.Field<decimal>(pItem, "SalarioBase");
            Datos.TipoJornada = DataRowExtensions.Field<int>(pItem, "TipoJornada");
            Datos.TipoJornadaS = DataRowExtensions.Field<string>(pItem, "TipoJornadaS");
            Datos.telefono1 = DataRowExtensions.Field<string>(pItem, "telefono1");
            Datos.email = DataRowExtensions.Field<string>(pItem, "email");
            Datos.Est_Civil = DataRowExtensions.Field<int>(pItem, "Est_Civil");
            Datos.sexo = DataRowExtensions.Field<string>(pItem, "sexo");
            return Datos;
        }
    }
}
