/*
 * Reads and writes employee rows in PL_Empleados and related tables through the TQuery, TUpdate,
 * TInsert and TStoreProcedure builders created on the inherited _Transaccion.Conexion.
 * Single-record work goes through the shared cols object: ConsultaEmpleado, ListKey and
 * ConsultarSalarioPorDia fill it, and the update, insert, password, photo and token methods take
 * their keys and values from it, so a lookup normally runs first. List queries put their result
 * table into _Data and turn each row into a TRegEmpleado in ColsList through Record_Load_List and
 * Record_Col, which accepts any subset of columns. Most methods report failure by returning false,
 * 0 or an empty string and putting the reason in MsgError instead of throwing. The 50-week average
 * and the gross salary calls open their own SqlConnection and run a short T-SQL batch that turns a
 * procedure's output parameter into a result row.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Security.Cryptography;

using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// The class declares only cols, ColsList and SalBruto. _Transaccion, _Data, _Eof, MsgError and
    /// Clear, used throughout, come from the base class chain. Each query builder here is created
    /// on _Transaccion.Conexion, and the two direct SqlCommand calls use that connection's
    /// StringDeConexion to open a separate SqlConnection.
    /// </summary>
    public class TEmpleado : TManagerTable
    {

        /// <summary>
        /// Current employee record, used as both input and output. Update, password, photo and
        /// count methods read Empresa, Empleado and other values from it; ConsultaEmpleado fills it
        /// field by field, and ListKey and ConsultarSalarioPorDia replace it through Record_Load.
        /// Record_Col also reassigns this field for every row it converts, so after a list load
        /// cols refers to the record built from the last row.
        /// </summary>
        public TRegEmpleado cols { get; set; }
        /// <summary>
        /// Records of the last list query. Record_Load_List appends to it without emptying it
        /// first, while ListaEmpleadosPorJefeConUbicacion assigns a new list, dropping earlier
        /// entries.
        /// </summary>
        public List<TRegEmpleado> ColsList { get; set; }

        public bool SalBruto { get; set; }

        /// <summary>
        /// Starts with an empty record, an empty list and a blank MsgError, so callers can read all
        /// three before any query has run.
        /// </summary>
        public TEmpleado(Acceso_Generico pConexion)
            : base(pConexion)
        {
            this.cols = new TRegEmpleado();
            ColsList = new List<TRegEmpleado>();
            MsgError = "";
            SalBruto = false;
        }

        /// <summary>
        /// Adds up Gestion_DiasSolicitado for one employee's RH_Autogestion rows of Gestion_Tipo
        /// 'VA' whose Gestion_Estado is none of three excluded values, counting NULL day amounts as
        /// 0. Any failure, including a failed Open, yields 0; neither MsgError nor cols.MsgError is
        /// set, so a caller cannot tell a failure from zero days.
        /// </summary>
        public decimal ConsultaDiasVacacionesRH(int pEmpleado, int pEmpresa)
        {
            // Starts at 0 so that a failed Open, which skips both branches below, still returns 0.
            decimal dias = 0.0m;
            try
            {
                // No table alias is used in this query, so the field names below are unqualified
                // and refer to RH_Autogestion alone.
                TQuery query = new TQuery(_Transaccion.Conexion);

                // ISNULL maps each NULL day amount to 0.0 before SUM adds them, and the sum is
                // named Total for the read below.
                query.Selected(new TSum(new TIsNull(new TField("Gestion_DiasSolicitado"), new TValue("0.0")), "Total"));

                query.From(new TFrom("RH_Autogestion", true));

                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                // Rows must have Gestion_Tipo 'VA'. Each of the next three inequality filters
                // removes one Gestion_Estado value and they combine with AND, so a row must differ
                // from all three; for example, a row in state 'RE' passes the first inequality,
                // fails the second and is left out.
                query.Where(new TField("Gestion_Tipo"), OperadoresFiltros.Igual, new TValue("VA"));
                query.Where(new TField("Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("FI"));
                query.Where(new TField("Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("RE"));
                query.Where(new TField("Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("EL"));


                if (query.Open())
                {
                    // An aggregate query without GROUP BY returns exactly one row even when
                    // nothing matches, and that row's Total is then NULL. Field<decimal> throws on
                    // DBNull, so with no matching rows the catch below is what returns 0, not the
                    // else branch.
                    if (query.RowCount > 0)
                    {
                        dias = query.Data.Rows[0].Field<decimal>("Total");
                    }
                    else
                    {
                        dias = 0.0m;
                    }
                }

            }
            catch (Exception ex)
            {
                // Exceptions, including the DBNull cast above, end here; the caller receives 0
                // with no message recorded anywhere.
                dias = 0.0m;
            }
            return dias;

        }

        /// <summary>
        /// Loads one active employee, found by pEmail or, when pEmail is empty, by the pair
        /// pEmpresa and pEmpleado, together with photo data, payroll-type dates, company name, two
        /// approval counts and parameter flags, into cols field by field. It returns false with the
        /// reason in cols.MsgError (not this.MsgError) when no row matches, when the query fails,
        /// or when a column read as a value type holds NULL.
        /// </summary>
        public bool ConsultaEmpleado(string pEmail, int pEmpresa = 0, int pEmpleado = 0)
        {
            try
            {


                // Left join, so an employee without a PL_FotoEmpleado row is still found; the
                // ISNULL selections further down then supply an empty location and a date from
                // TGetDate.
                TJoin j;
                j = new TJoin(TTipoJoin.Left, "PL_FotoEmpleado", "B");
                j.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                j.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("B", "Empleado"));

                // The selected A fields come from PL_Empleados and each is read back below by its
                // exact column name or alias, so renaming an alias here means changing the
                // matching Field<T> call too.
                TQuery query = new TQuery(this._Transaccion.Conexion);
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "Nombre"));
                query.Selected(new TField("A", "Apellido1"));
                query.Selected(new TField("A", "Apellido2"));
                query.Selected(new TField("A", "TipoPlanilla"));
                query.Selected(new TField("A", "Estado"));
                query.Selected(new TField("A", "Email"));
                query.Selected(new TField("A", "Password"));
                query.Selected(new TField("A", "CambiaPassword"));
                query.Selected(new TField("A", "Usuario_Bloqueado"));
                query.Selected(new TField("A", "DiasVac"));
                query.Selected(new TField("A", "ApruebaAcciones"));

                // ISNULL gives an empty string as UbicacionFotos when the employee has no
                // PL_FotoEmpleado row, so cols.UbicacionFotos is never null after a successful
                // lookup.
                query.Selected(new TIsNull(new TField("B", "UbicacionFotos"), new TValue(""), "UbicacionFotos"));
                // A missing photo date falls back to the TGetDate expression evaluated by the
                // server, so FechaFoto then carries the time of the query; RHFoto later compares
                // RH photo dates against this value.
                query.Selected(new TIsNull(new TField("B", "Fecha_Actualizacion"), new TGetDate(), "Fecha_Actualizacion"));
                // Each correlated subquery counts the rows returned by a table-valued function for
                // this employee's Empresa and Empleado; the counts become CantidadEncargados and
                // CantidadEncargadosJefe. COUNT never returns NULL, so the int reads below do not
                // fail on them.
                query.Selected(new TField("", "(select count(1) from FN_Tabla_RH_AprobacionEmpleado(A.Empresa, A.Empleado))", "Cantidad"));
                query.Selected(new TField("", "(select count(1) from FN_Tabla_RH_AprobacionEmpleadoJefe(A.Empresa, A.Empleado))", "CantidadJefe"));
                // Desde and Hasta come from the employee's PL_TipoPlanilla row and are turned into
                // text further down.
                query.Selected(new TField("TP", "Desde"));
                query.Selected(new TField("TP", "Hasta"));
                query.Selected(new TField("E", "Nombre", "NombreEmpresa"));
                query.Selected(new TField("A", "ReportarA"));
                query.Selected(new TField("A", "ReportaAJefe"));
                // Aplica_Auto_Vacaciones and Aplica_Auto_Permisos come from the company's
                // PL_ParametrosPlanilla row, and Muestra_DiasVacaciones from
                // pl_Parametrosgenerales, so these flags are shared by every employee of the same
                // company rather than stored per employee.
                query.Selected(new TField("P", "Aplica_Auto_Vacaciones"));
                query.Selected(new TField("P", "Aplica_Auto_Permisos"));
                query.Selected(new TField("G", "Muestra_DiasVacaciones"));
                query.Selected(new TField("A", "Permite_Solicitud_Horas_Extra"));               

                // pl_Parametrosgenerales (G) is listed without any condition tying it to A, so its
                // columns accompany every employee row; only the first result row is read below.
                query.From(new TFrom("pl_Parametrosgenerales", "G", true));
                query.From(new TFrom("PL_Empleados", "A", true));
                query.From(j);
                query.From(new TFrom("PL_TipoPlanilla", "TP", true));
                query.From(new TFrom("Empresas", "E", true));
                query.From(new TFrom("PL_ParametrosPlanilla", "P", true));

               
                // An empty pEmail switches to the key lookup; pEmpresa and pEmpleado default to 0
                // and are compared exactly as passed, so calling with no arguments but an empty
                // email searches for employee 0 of company 0.
                if (pEmail != "")
                {
                    query.Where(new TField("A", "Email"), OperadoresFiltros.Igual, new TValue(pEmail));
                }
                else
                {
                    query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                    query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                }
                // Only rows whose Estado is 'A' are found, for both the email lookup and the key
                // lookup.
                query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
                
                // These WHERE conditions act as inner joins: the employee must have a matching
                // Empresas row, a PL_TipoPlanilla row for its company and payroll type, and a
                // PL_ParametrosPlanilla row for its company, otherwise no row comes back and the
                // 'Empleado no existe' exception follows.
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("E", "ID"));
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("TP", "Empresa"));
                query.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("TP", "TipoPlanilla"));
                query.Where( new TField( "P", "Empresa" ), OperadoresFiltros.Igual, new TField( "A", "Empresa" ) );

                if (query.Open())
                {

                    // Only the first row is read. No ORDER BY is given, so if one email matches
                    // several active employees, which of them is loaded is left to the database.
                    if (query.RowCount > 0)
                    {
                        // Field<int>, Field<bool>, Field<decimal> and Field<DateTime> throw on
                        // DBNull, so a NULL in any of these non-nullable reads ends in the catch,
                        // and the whole lookup returns false with the cast error as message.
                        this.cols.Empresa = query.Data.Rows[0].Field<int>("Empresa");
                        this.cols.Empleado = query.Data.Rows[0].Field<int>("Empleado");
                        this.cols.Nombre = query.Data.Rows[0].Field<string>("Nombre");
                        this.cols.Apellido1 = query.Data.Rows[0].Field<string>("Apellido1");
                        this.cols.Apellido2 = query.Data.Rows[0].Field<string>("Apellido2");
                        this.cols.TipoPlanilla = query.Data.Rows[0].Field<int>("TipoPlanilla");
                        this.cols.Estado = query.Data.Rows[0].Field<string>("Estado");
                        this.cols.email = query.Data.Rows[0].Field<string>("Email");
                        this.cols.Password = query.Data.Rows[0].Field<string>("Password");
                        this.cols.CambiaPassword = query.Data.Rows[0].Field<bool>("CambiaPassword");
                        this.cols.UsuarioBloqueado = query.Data.Rows[0].Field<bool>("Usuario_Bloqueado");
                        this.cols.DiasVacaciones = query.Data.Rows[0].Field<decimal>("DiasVac");
                        this.cols.ApruebaAcciones = query.Data.Rows[0].Field<bool>("ApruebaAcciones");
                        this.cols.UbicacionFotos = query.Data.Rows[0].Field<string>("UbicacionFotos");
                        // Fecha_Actualizacion cannot be NULL here because of the ISNULL in the
                        // select list, so this DateTime read does not fail for an employee without
                        // a photo.
                        this.cols.FechaFoto = query.Data.Rows[0].Field<DateTime>("Fecha_Actualizacion");
                        this.cols.CantidadEncargados = query.Data.Rows[0].Field<int>("Cantidad");
                        this.cols.CantidadEncargadosJefe = query.Data.Rows[0].Field<int>("CantidadJefe");
                        this.cols.EmpresaNombre = query.Data.Rows[0].Field<string>("NombreEmpresa");
                        // Desde and Hasta are kept as 8-character strings in year, month, day
                        // order through the yyyyMMdd format; a NULL date here throws like the
                        // other value-type reads.
                        this.cols.Desde = String.Format("{0:yyyyMMdd}", query.Data.Rows[0].Field<DateTime>("Desde"));
                        this.cols.Hasta = String.Format("{0:yyyyMMdd}", query.Data.Rows[0].Field<DateTime>("Hasta"));
                        // ReportarA is read as a non-nullable int, so an employee with a NULL
                        // ReportarA cannot be loaded by this method.
                        this.cols.ReportarA = query.Data.Rows[0].Field<int>("ReportarA");
                        this.cols.Aplica_Auto_Permisos = query.Data.Rows[0].Field<bool>("Aplica_Auto_Permisos");
                        this.cols.Aplica_Auto_Vacaciones = query.Data.Rows[0].Field<bool>("Aplica_Auto_Vacaciones");
                        this.cols.Muestra_DiasVacaciones = query.Data.Rows[0].Field<bool>("Muestra_DiasVacaciones");

                        // Runs a second query on the same connection after the first result has
                        // already been read into query.Data; a failure there yields 0 pending days
                        // instead of failing this lookup, and the call needs Empresa and Empleado,
                        // which are assigned just above.
                        this.cols.DiasPendientesRH = ConsultaDiasVacacionesRH( this.cols.Empleado, this.cols.Empresa);
                        this.cols.ReportaAJefe = query.Data.Rows[0].Field<int>("ReportaAJefe");

                        // Permite_Solicitud_Horas_Extra is read last; like the other flags it must
                        // not be NULL.
                        this.cols.PermiteSolicitudHorasExtra = query.Data.Rows[0].Field<bool>( "Permite_Solicitud_Horas_Extra" );

                    }
                    else
                    {
                        // Thrown exceptions all reach the catch below, the single place where
                        // cols.MsgError is set by this method.
                        throw new Exception("Empleado no existe. ");
                    }

                }
                else
                {
                    throw new Exception("Error al consultar. " + query.MSG_Error);
                }

            }
            catch (Exception ex)
            {
                // The message goes to cols.MsgError, a property of the record, whereas the other
                // methods in this class write this.MsgError from the base class; callers of
                // ConsultaEmpleado must read the former.
                this.cols.MsgError = ex.Message;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Lists active employees of one company, payroll type and bank type with Tipopago 2, each
        /// with an amount whose source depends on pTipoArchivo: 1 takes FPL_GetSalario with 'SN', 2
        /// takes pl_SalarioAdelanto.Valor, 3 takes pl_Aguinaldo.Monto and 4 takes pl_Bono14.Monto
        /// for year Ano. Rows reach ColsList through Record_Load_List, sorted by the surname-first
        /// name. Any other pTipoArchivo adds no Monto column and no extra join, so Record_Col
        /// leaves each Monto at 0.
        /// </summary>
        public bool ConsultaEmpleadoPorTipoBancoYTipoPlanilla(int pEmpresa, int pTipoPlanilla, string pTipoBanco, int pTipoArchivo,int Ano)
        {
            List<TRegEmpleado> list = new List<TRegEmpleado>();

            try
            {
                // Columns come from A unless given as raw SQL text; the raw fragments such as
                // RTRIM(LTRIM(cedula)) are unqualified and SQL Server resolves them across all
                // joined tables.
                TQuery query = new TQuery(this._Transaccion.Conexion);
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                // Both ends of cedula and Nacionalidad are trimmed. Record_Col looks the column up
                // as 'cedula', and DataTable name lookups fall back to case-insensitive matching,
                // so the same mapping also works for queries that select Cedula.
                query.Selected(new TField("", "RTRIM(LTRIM(cedula))", "cedula"));
                query.Selected(new TField("A", "CuentaBanco"));
                query.Selected(new TField("A", "TipoCtaBanco"));
                // ISNULL replaces a missing NumTarjeta with 0, so the column is never NULL in this
                // result.
                query.Selected(new TField("", "ISNULL(NumTarjeta, 0)", "NumTarjeta"));
                query.Selected(new TField("", "RTRIM(LTRIM(Nacionalidad))", "Nacionalidad"));
                query.Selected(new TField("A", "TipoCedula"));
                query.Selected(new TField("A", "OficCtaBanco"));
                query.Selected(new TField("A", "email"));
                // Builds 'Nombre Apellido1 Apellido2' as NomCompleto and 'Apellido1 Apellido2
                // Nombre' as NomCompleto2 from trimmed parts joined by single spaces; for Nombre
                // 'N ', Apellido1 'A1' and Apellido2 ' A2' the results are 'N A1 A2' and 'A1 A2
                // N'. NomCompleto2 is also the sort key below.
                query.Selected(new TConcat(new TConcat(new TTrim(new TField("A", "Nombre")), new TTrim(new TField("A", "Apellido1")), " "), new TTrim(new TField("A", "Apellido2")), "NomCompleto", " "));
                query.Selected(new TConcat(new TConcat(new TTrim(new TField("A", "Apellido1")), new TTrim(new TField("A", "Apellido2")), " "), new TTrim(new TField("A", "Nombre")), "NomCompleto2", " "));

                // Every branch names its amount Monto, so Record_Col reads it into cols.Monto
                // without knowing which table supplied it.
                if( pTipoArchivo == 1 )
                {
                    query.Selected( new TField( "", "dbo.FPL_GetSalario(A.Empresa,A.Empleado,'SN')", "Monto" ) );

                    // For bank types 'POP' and 'BIND' a second FPL_GetSalario value with 'SB' is
                    // selected under the name SalarioBase, which Record_Col reads into
                    // cols.SalarioBase; for other banks no SalarioBase column exists and the field
                    // stays 0. The bank codes are compared case-sensitively by String.Equals.
                    if (pTipoBanco.Equals("POP") || pTipoBanco.Equals("BIND")) query.Selected(new TField("", "dbo.FPL_GetSalario(A.Empresa,A.Empleado,'SB')", "SalarioBase"));
                } else if( pTipoArchivo == 2 )
                {
                    query.Selected( new TField( "C", "Valor", "Monto" ) );
                } else if( pTipoArchivo == 3 || pTipoArchivo == 4 )
                {
                    // pl_Aguinaldo and pl_Bono14 both expose the amount as Monto, so file types 3
                    // and 4 share this selection while joining different tables below.
                    query.Selected( new TField( "C", "Monto", "Monto" ) );
                }

                // PL_Empleados is the driving table as A; every filter at the end of the method is
                // on its columns.
                query.From(new TFrom("PL_Empleados", "A", true));

                // Inner join on company and payroll type, so an employee whose payroll type has no
                // pl_TipoPlanilla row is dropped; B also supplies NumNomina for the file type 2
                // join.
                TJoin j = new TJoin(TTipoJoin.Inner, "pl_TipoPlanilla", "B");
                j.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                j.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("B", "TipoPlanilla"));
                query.From(j);

                // Only the table joined as C changes between file types. It is an inner join, so
                // employees without a matching row are not listed at all rather than listed with
                // an empty amount.
                if (pTipoArchivo == 2)
                {
                    // Advance rows must match the employee, the payroll type and the NumNomina
                    // currently held in pl_TipoPlanilla, so only the advance for that payroll
                    // number is listed.
                    TJoin j1 = new TJoin(TTipoJoin.Inner, "pl_SalarioAdelanto", "C");
                    j1.Where( new TField( "A", "Empresa" ), OperadoresFiltros.Igual, new TField( "C", "Empresa" ) );
                    j1.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("C", "Empleado"));
                    j1.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("C", "TipoPlanilla"));
                    j1.Where(new TField("B", "NumNomina"), OperadoresFiltros.Igual, new TField("C", "NumNomina"));
                    query.From(j1);
                }
                else if( pTipoArchivo == 3)
                {
                    // Only pl_Aguinaldo rows of year Ano with Meses equal to 11 are joined; an
                    // employee without such a row is excluded by the inner join.
                    TJoin j1 = new TJoin(TTipoJoin.Inner, "pl_Aguinaldo", "C");
                    j1.Where( new TField( "A", "Empresa" ), OperadoresFiltros.Igual, new TField( "C", "Empresa" ) );
                    j1.Where( new TField( "A", "Empleado" ), OperadoresFiltros.Igual, new TField( "C", "Empleado" ) );
                    j1.Where( new TField( "A", "TipoPlanilla" ), OperadoresFiltros.Igual, new TField( "C", "TipoPlanilla" ) );
                    j1.Where( new TField( "C", "Ano" ), OperadoresFiltros.Igual, new TValue(Ano));
                    j1.Where( new TField( "C", "Meses" ), OperadoresFiltros.Igual, new TValue( 11 ) );
                    query.From( j1 );
                }
                else if (pTipoArchivo == 4)
                {
                    // pl_Bono14 rows are matched on company, employee, payroll type and year Ano,
                    // with Meses 6 for bank type 'BIND' and Meses 11 for every other bank type.
                    TJoin j1 = new TJoin(TTipoJoin.Inner, "pl_Bono14", "C");
                    j1.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                    j1.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("C", "Empleado"));
                    j1.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("C", "TipoPlanilla"));
                    j1.Where(new TField("C", "Ano"), OperadoresFiltros.Igual, new TValue(Ano));
                    if( pTipoBanco.Equals( "BIND" ) )
                        j1.Where( new TField( "C", "Meses" ), OperadoresFiltros.Igual, new TValue( 6 ) );
                    else
                        j1.Where(new TField("C", "Meses"), OperadoresFiltros.Igual, new TValue(11));
                    query.From(j1);
                }

                // Company, payroll type and bank type narrow the list; TipoBanco is compared with
                // pTipoBanco as given, Tipopago must be 2 and Estado must be 'A'.
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                query.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla));
                query.Where(new TField("A", "TipoBanco"), OperadoresFiltros.Igual, new TValue(pTipoBanco));
                query.Where(new TField("A", "Tipopago"), OperadoresFiltros.Igual, new TValue(2));
                query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));

                if (pTipoArchivo == 1)
                {
                    // For file type 1 only, the row's incapacitado, with NULL replaced by 0, must
                    // differ from '0'; employees whose value is 0 or NULL are left out of this
                    // list.
                    query.Where(new TField("", "ISNULL(incapacitado, 0)", "incapacitado"), OperadoresFiltros.Diferente, new TValue("0"));
                }
                // The sort uses the NomCompleto2 alias from the select list, which ORDER BY is
                // allowed to reference.
                query.OrdenBy("", "NomCompleto2", TipoOrden.Ascendente);

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        // _Eof false marks that a current record exists. Record_Load_List reads
                        // _Data.Tables[0], so this relies on Clear() leaving no earlier table
                        // ahead of the one added next.
                        this._Eof = false;
                        Clear();
                        this._Data.Tables.Add(query.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                        this.MsgError = "No hay datos por mostrar";
                    // An empty result and a failed Open both return false; only the text in
                    // MsgError tells them apart.
                    return false;
                }
                else
                    this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Checks whether the PL_Empleados row keyed by cols.Empresa and cols.Empleado holds
        /// exactly pPassword in its Password column. The value is compared as passed, so it must be
        /// in the same form the column stores, for example the output of Usuario.Encriptar when
        /// GeneraClave set it.
        /// </summary>
        public bool VerificaClave(string pPassword)
        {
            TQuery query = new TQuery(this._Transaccion.Conexion);
            query.Selected(new TField("A", "Empresa"));
            query.From(new TFrom("PL_Empleados", "A", true));
            query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.cols.Empresa));
            query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(this.cols.Empleado));
            query.Where(new TField("A", "Password"), OperadoresFiltros.Igual, new TValue(pPassword));

            // A failed Open returns false, the same answer as a non-matching password, and
            // MsgError is not set.
            if (query.Open())
            {

                return (query.RowCount > 0);
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Stores pPassword exactly as passed in Password and clears CambiaPassword for the
        /// employee in cols. It returns true only when the update ran and changed at least one row,
        /// so keys that match nobody give false.
        /// </summary>
        public bool ActualizaClave(string pPassword)
        {
            TUpdate update = new TUpdate(this._Transaccion.Conexion);

            update.Table = "PL_Empleados";

            update.SetValue("Password", new TValue(pPassword));
            update.SetValue("CambiaPassword", new TValue(0));

            update.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.cols.Empresa));
            update.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(this.cols.Empleado));

            // RowAfected counts the rows the update changed; a failed Execute returns false
            // without filling MsgError.
            if (update.Execute())
            {
                return update.RowAfected > 0;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Creates a six-digit numeric code, stores its Usuario.Encriptar form as the employee's
        /// Password with CambiaPassword set to 1, and returns the plain code. When the update fails
        /// or matches no row it returns a message string in its place; the code always has exactly
        /// six characters, each a digit, which callers can use to tell the cases apart.
        /// </summary>
        public string GeneraClave( TRegSegUsuario Usuario )
        {
            string password = "";
            // RandomNumberGenerator supplies cryptographic random bytes and is disposed when this
            // block ends, before the database update starts.
            using (RandomNumberGenerator random = RandomNumberGenerator.Create())
            {
                byte[] buffer = new byte[1];
                // Six passes, one decimal digit each, appended as text so leading zeros are kept.
                // Example: bytes 40, 7, 123, 99, 18, 61 give digits 0, 7, 3, 9, 8, 1 and the code
                // '073981'.
                for (int i = 1; i <= 6; i++)
                {
                    do
                    {
                        random.GetBytes(buffer);
                    } while (buffer[0] >= 250);
                    password = password + (buffer[0] % 10).ToString();
                }
            }
            // The update runs only after the code is complete. Its keys come from cols, so cols
            // must already hold the employee found by an earlier lookup.
            TUpdate update = new TUpdate(this._Transaccion.Conexion);

            update.Table = "Pl_Empleados";

            // Usuario is used only for its Encriptar method; the stored value is its result for
            // the code with true as second argument, and the plain code itself is never written.
            update.SetValue("Password", new TValue(Usuario.Encriptar(password, true)));
            // CambiaPassword is set to 1 here and set back to 0 by ActualizaClave when a new
            // password is saved.
            update.SetValue("CambiaPassword", new TValue(1));

            update.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.cols.Empresa));
            update.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(this.cols.Empleado));

            if (update.Execute())
            {
                // An update that ran but matched no row returns a fixed message instead of the
                // code, even though the code was already generated.
                if (update.RowAfected == 0)
                {
                    return "Error al actualizar el empleado";
                }
            }
            else
            {
                // When Execute fails, the builder's own error text is returned in place of the
                // code.
                return update.MSG_Error;
            }
            // Reached only when the update changed at least one row; the returned code is the
            // plain form of what was just stored.
            return password;
        }

        public bool ObtenerTokenPlanilla()
        {
            // Public entry for creating a session token. cols.email must already be loaded, for
            // example by ConsultaEmpleado, because it becomes the row's Usuario_ID.
            return InsertarConexion();
        }

        /// <summary>
        /// Inserts a Seg_Conexiones row for a new token valid for the current local day and, on
        /// success, leaves the token in cols.Llave. On failure MsgError holds the reason and
        /// cols.Llave keeps its earlier value.
        /// </summary>
        private bool InsertarConexion()
        {
            try
            {
                TInsert insert = new TInsert(this._Transaccion.Conexion);

                // Guid.ToString() gives 36 characters with four hyphens; removing them leaves 32
                // hexadecimal characters.
                string token = Guid.NewGuid().ToString().Replace("-", "");
                insert.Table = "Seg_Conexiones";

                // Usuario_ID stores the employee's email from cols, not the employee number.
                insert.Into("Token", new TValue(token));
                insert.Into("Usuario_ID", new TValue(cols.email));
                insert.Into("Ultimo_Acceso", new TValue(DateTime.Now));
                // The validity window runs from local midnight to 23:59:00 of the same day, built
                // from DateTime.Now; a token created at 23:59:30 is therefore already past its
                // Hasta when stored.
                insert.Into("Desde", new TValue(new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)));
                insert.Into("Hasta", new TValue(new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 23, 59, 0)));

                // Only a successful insert publishes the token through cols.Llave, so a caller
                // reading Llave after a false return sees the previous token.
                if (insert.Execute())
                {
                    cols.Llave = token;
                    return true;
                }

                MsgError = insert.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Returns the RH_FotoEmpleado location for the employee in cols, but only when that row's
        /// Fecha_Actualizacion is not earlier than cols.FechaFoto. With no RH row, an older RH date
        /// or any error it returns an empty string, and no message is recorded.
        /// </summary>
        public string RHFoto()
        {

            string fotos = "";
            try
            {
                // The query runs on the same connection as the other methods and reads only the
                // first matching row.
                TQuery query = new TQuery(_Transaccion.Conexion);

                query.Selected(new TField("A", "UbicacionFotos"));
                query.Selected(new TField("A", "Fecha_Actualizacion"));

                query.From(new TFrom("RH_FotoEmpleado", "A", true));

                // Keys come from cols, so ConsultaEmpleado, ListKey or a list load must have
                // filled Empresa, Empleado and FechaFoto first.
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        // cols.FechaFoto is the PL_FotoEmpleado date, or the query time when that
                        // row is missing. Example: FechaFoto 10:00 and an RH date of 10:05 the
                        // same day return the RH location; an RH date of 09:55 returns an empty
                        // string.
                        if (cols.FechaFoto <= query.Data.Rows[0].Field<DateTime>("Fecha_Actualizacion"))
                        {
                            fotos = query.Data.Rows[0].Field<string>("UbicacionFotos");
                        }
                    }
                }
            }
            catch (Exception ex)
            {

            }
            return fotos;
        }

        /// <summary>
        /// Stores cols.RHUbicacionFotos as the employee's RH photo location with a date from
        /// TGetDate, updating the existing RH_FotoEmpleado row or inserting one when the update
        /// changes none. The result turns false only when an exception is thrown; Execute returning
        /// false leaves it true.
        /// </summary>
        public bool RHFoto_Actualiza()
        {
            bool resultado = true;
            try
            {

                TUpdate update = new TUpdate(_Transaccion.Conexion);

                update.Table = "RH_FotoEmpleado";

                // cols.RHUbicacionFotos must be set by the caller before this call; ListKey and
                // Listar also load it from RH_FotoEmpleado.
                update.SetValue("UbicacionFotos", new TValue( cols.RHUbicacionFotos ));
                update.SetValue("Fecha_Actualizacion", new TGetDate());

                update.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                update.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));

                // Update first and insert only when zero rows matched, so calling this twice for
                // the same employee updates one row rather than adding a second.
                if (update.Execute())
                {
                    if (update.RowAfected == 0)
                    {
                        // The insert repeats the keys and values of the update so the new row
                        // looks the same as an updated one.
                        TInsert insert = new TInsert(_Transaccion.Conexion);

                        insert.Table = "RH_FotoEmpleado";
                        insert.Into("Empresa", new TValue(cols.Empresa));
                        insert.Into("Empleado", new TValue(cols.Empleado));
                        insert.Into("UbicacionFotos", new TValue(cols.RHUbicacionFotos));
                        insert.Into("Fecha_Actualizacion", new TGetDate());

                        if (insert.Execute())
                        {

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                resultado = false;
            }


            return resultado;
        }

        /// <summary>
        /// Recomputes SalHora and SalDia for every employee with the given tipoJornada and estado,
        /// dividing each row's own stored SalarioBase on the server by the divisors held in
        /// cols.SalHora and cols.SalDia; here those fields carry divisors, not rates. Example:
        /// SalarioBase 300000 with cols.SalHora 240 and cols.SalDia 30 gives SalHora 1250 and
        /// SalDia 10000.
        /// </summary>
        public bool Modificar_TipoJornadaMontos()
        {
            try
            {

                bool bRes = true;

                // A divisor of 0 is replaced by 1 in cols itself before the update is built, so
                // the SQL never divides by zero; the stored rate then equals SalarioBase. The
                // changed cols values remain after the call.
                cols.SalHora = (cols.SalHora== 0 ? 1:cols.SalHora);
                cols.SalDia = (cols.SalDia == 0?1:cols.SalDia);

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "Pl_Empleados";

                // SalarioBase is a column reference, not a value from cols, so each matched row is
                // divided using its own stored salary.
                query.SetValue("SalHora", new TExpOperation( new TField("SalarioBase"),OperacionExp.Div, new TValue(cols.SalHora)));
                query.SetValue("SalDia", new TExpOperation(new TField("SalarioBase"), OperacionExp.Div, new TValue(cols.SalDia)));
                query.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());

                // No Empresa or Empleado filter is added, so employees of every company sharing
                // this tipoJornada and estado are updated.
                query.Where(new TField("tipoJornada"), OperadoresFiltros.Igual, new TValue(cols.TipoJornada));
                query.Where(new TField("estado"), OperadoresFiltros.Igual, new TValue(cols.Estado));

                // A failed Execute is the only failure reported; zero matched rows still return
                // true.
                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }

        }

        /// <summary>
        /// Writes nearly every column of the employee keyed by cols.Empresa and cols.Empleado from
        /// cols in one update, so cols should first be filled completely, for example with ListKey;
        /// any field left at its default overwrites the stored value. Fecha_Salida is read by the
        /// list queries but not written here.
        /// </summary>
        public bool Modificar()
        {
            try
            {

                bool bRes = true;

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "PL_Empleados";


                query.SetValue("NumAsegurado", new TValue(cols.NumAsegurado));
                query.SetValue("Cedula", new TValue(cols.Cedula));
                query.SetValue("Nombre", new TValue(cols.Nombre));
                query.SetValue("Apellido1", new TValue(cols.Apellido1));
                query.SetValue("Apellido2", new TValue(cols.Apellido2));
                query.SetValue("Area", new TValue(cols.Area));
                query.SetValue("Depto", new TValue(cols.Depto));
                query.SetValue("Seccion", new TValue(cols.Seccion));
                query.SetValue("Oficina", new TValue(cols.Oficina));
                query.SetValue("TipoPlanilla", new TValue(cols.TipoPlanilla));
                query.SetValue("TipoPoliza", new TValue(cols.TipoPoliza));
                query.SetValue("Puesto", new TValue(cols.Puesto));
                query.SetValue("Categoria", new TValue(cols.Categoria));
                query.SetValue("TipoSeguro", new TValue(cols.TipoSeguro));
                query.SetValue("TipoJornada", new TValue(cols.TipoJornada));
                query.SetValue("Direccion", new TValue(cols.Direccion));
                query.SetValue("telefono1", new TValue(cols.telefono1));
                query.SetValue("telefono2", new TValue(cols.telefono2));
                query.SetValue("telefono3", new TValue(cols.telefono3));
                query.SetValue("telefono4", new TValue(cols.telefono4));
                query.SetValue("fec_ingreso", new TValue(cols.fec_ingreso));
                query.SetValue("fec_nacimiento", new TValue(cols.fec_nacimiento));
                query.SetValue("fec_IniCesantia", new TValue(cols.fec_IniCesantia));
                query.SetValue("Est_Civil", new TValue(cols.Est_Civil));
                query.SetValue("Cant_hijos", new TValue(cols.Cant_hijos));
                query.SetValue("estado", new TValue(cols.Estado));
                query.SetValue("sexo", new TValue(cols.sexo));
                query.SetValue("email", new TValue(cols.email));
                query.SetValue("Apartado", new TValue(cols.Apartado));
                query.SetValue("nacionalidad", new TValue(cols.nacionalidad));
                query.SetValue("profesion", new TValue(cols.profesion));
                // SalarioBase, SalHora and SalDia are written as separate values; nothing here
                // derives the rates from the base salary.
                query.SetValue("SalarioBase", new TValue(cols.SalarioBase));

                query.SetValue("SalHora", new TValue(cols.SalHora));
                query.SetValue("SalDia", new TValue(cols.SalDia));
                query.SetValue("DiasVac", new TValue(cols.DiasVac));
                query.SetValue("TipoSangre", new TValue(cols.TipoSangre));
                query.SetValue("IndAdelPorc", new TValue(cols.IndAdelPorc));
                query.SetValue("MontoAdelPorc", new TValue(cols.MontoAdelPorc));
                query.SetValue("TipoBanco", new TValue(cols.TipoBanco));
                query.SetValue("CuentaBanco", new TValue(cols.CuentaBanco));
                query.SetValue("TipoCtaBanco", new TValue(cols.TipoCtaBanco));
                query.SetValue("OficCtaBanco", new TValue(cols.OficCtaBanco));
                query.SetValue("NumTarjeta", new TValue(cols.NumTarjeta));
                query.SetValue("Marca_Tarjeta", new TValue(cols.Marca_Tarjeta));
                query.SetValue("Asociado", new TValue(cols.Asociado));
                query.SetValue("Cotiza_caja", new TValue(cols.Cotiza_caja));
                query.SetValue("Incapacitado", new TValue(cols.Incapacitado));
                query.SetValue("IndPensionado", new TValue(cols.IndPensionado));
                query.SetValue("TipoPago", new TValue(cols.TipoPago));
                query.SetValue("Lista_Negra", new TValue(cols.Lista_Negra));
                query.SetValue("area_l", new TValue(cols.area_l));
                query.SetValue("Depto_l", new TValue(cols.Depto_l));
                query.SetValue("Seccion_l", new TValue(cols.Seccion_l));
                query.SetValue("Oficina_l", new TValue(cols.Oficina_l));
                query.SetValue("Cta_BAnco", new TValue(cols.Cta_BAnco));
                query.SetValue("tipocedula", new TValue(cols.tipocedula));
                query.SetValue("pais", new TValue(cols.pais));
                query.SetValue("Preliquidado", new TValue(cols.Preliquidado));
                query.SetValue("Prestamo_Pendiente", new TValue(cols.Prestamo_Pendiente));
                query.SetValue("NumeroContratoPC", new TValue(cols.NumeroContratoPC));
                query.SetValue("MontoMensualPC", new TValue(cols.MontoMensualPC));
                query.SetValue("Ahorro_escolar", new TValue(cols.Ahorro_escolar));

                query.SetValue("ReportarA", new TValue(cols.ReportarA));
                query.SetValue("ApruebaAcciones", new TValue(cols.ApruebaAcciones));
                // Password is written back exactly as cols holds it, so a ListKey followed by
                // Modificar leaves the stored value unchanged.
                query.SetValue("Password", new TValue(cols.Password));
                query.SetValue("CambiaPassword", new TValue(cols.CambiaPassword));
                query.SetValue("Usuario_Bloqueado", new TValue(cols.Usuario_Bloqueado));
                query.SetValue("Email2", new TValue(cols.Email2));
                query.SetValue("UsuarioLDCOM", new TValue(cols.UsuarioLDCOM));
                query.SetValue("UsuarioLDFAS", new TValue(cols.UsuarioLDFAS));
                query.SetValue("UsuarioOtros", new TValue(cols.UsuarioOtros));

                query.SetValue("AportaMagisterio", new TValue(cols.AportaMagisterio));
                query.SetValue("TipoSalario", new TValue(cols.TipoSalario));
                query.SetValue("ReportarARelojMarcador", new TValue(cols.ReportarARelojMarcador));
                query.SetValue("UsuarioSistema", new TValue(cols.UsuarioSistema));
                query.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                // Usuario_Fecha_Actualiza gets a TGetDate expression rather than a value from
                // cols, so cols.Usuario_Fecha_Actualiza is never written back by this method.
                query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                query.SetValue("Magisterio_Reparto", new TValue(cols.Magisterio_Reparto));

                query.SetValue("Conyuge", new TValue(cols.Conyuge));
                query.SetValue("NIT", new TValue(cols.NIT));
                query.SetValue("Irtra", new TValue(cols.Irtra));
                query.SetValue("Adelanto_Cesantia", new TValue(cols.Adelanto_Cesantia));
                query.SetValue("Moneda_Salario", new TValue(cols.Moneda_Salario));
                query.SetValue("Salario_Base_Extranjera", new TValue(cols.Salario_Base_Extranjera));
                query.SetValue("Acumula_Vacaciones", new TValue(cols.Acumula_Vacaciones));
                query.SetValue("Acumula_Antiguedad", new TValue(cols.Acumula_Antiguedad));
                query.SetValue("Fecha_Antiguedad", new TValue(cols.Fecha_Antiguedad));
                query.SetValue("Antiguedad_Reconocida", new TValue(cols.Antiguedad_Reconocida));

                query.SetValue( "ReportaAJefe", new TValue( cols.ReportaAJefe ) );


                // Only the Empresa and Empleado pair identifies the row; neither appears in the
                // SET list, so the key cannot change here.
                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));

                // Success does not look at RowAfected, so keys matching no employee still return
                // true; only a failed Execute returns false with MsgError set.
                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }

        }

        /// <summary>
        /// Sets Estado for the employee in cols and stamps Usuario_Modifica with an update date.
        /// ConsultaEmpleado and several lists require Estado 'A', so moving away from 'A' hides the
        /// employee from them.
        /// </summary>
        public bool CambiarEstado()
        {
            try
            {

                bool bRes = true;

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "PL_Empleados";


                query.SetValue("Estado", new TValue(cols.Estado));
                query.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());

                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));

                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Writes SalarioBase, SalHora, SalDia and Salario_Base_Extranjera exactly as given in
        /// cols; the caller keeps the rates consistent with the base salary. Unlike most updates
        /// here it does not set Usuario_Fecha_Actualiza.
        /// </summary>
        public bool ActualizarSalario()
        {
            try
            {
                bool bRes = true;

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "PL_Empleados";

                query.SetValue("SalarioBase ", new TValue(cols.SalarioBase));
                query.SetValue("SalHora", new TValue(cols.SalHora));
                query.SetValue("SalDia", new TValue(cols.SalDia));
                query.SetValue( "Usuario_Modifica", new TValue( cols.Usuario_Modifica ) );

                query.SetValue( "Salario_Base_Extranjera", new TValue( cols.Salario_Base_Extranjera ) );


                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));

                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Changes the employee's Puesto and records who changed it and when. Listar joins Puesto
        /// to PL_Puestos by Id, so a value without a catalog row makes the employee disappear from
        /// that list.
        /// </summary>
        public bool ActualizarPuesto()
        {
            try
            {
                bool bRes = true;

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "PL_Empleados";

                query.SetValue("Puesto ", new TValue(cols.Puesto));
                query.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());

                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));

                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Writes cols.Incapacitado, held as a string in TRegEmpleado, with the modifying user but
        /// no update date; this is the value that file type 1 in
        /// ConsultaEmpleadoPorTipoBancoYTipoPlanilla compares with '0'.
        /// </summary>
        public bool ActualizarIncapacidado()
        {
            try
            {
                bool bRes = true;

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "PL_Empleados";

                query.SetValue("Incapacitado  ", new TValue(cols.Incapacitado));
                query.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));

                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));

                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Changes the employee's Categoria and stamps the modifying user and date; Listar and
        /// Empleados_TieneEmpleadosUbicacionBorrar filter on this column when pParam.Categoria is
        /// above 0.
        /// </summary>
        public bool CambiarCategoria()
        {
            try
            {
                bool bRes = true;

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "PL_Empleados";


                query.SetValue("Categoria", new TValue(cols.Categoria));
                query.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));

                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Sets DiasVac, the column ConsultaEmpleado reads as DiasVacaciones; the pending days from
        /// ConsultaDiasVacacionesRH are computed separately and are not affected.
        /// </summary>
        public bool ActualizarVacaciones()
        {
            try
            {
                bool bRes = true;

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "PL_Empleados";

                query.SetValue("DiasVac", new TValue(cols.DiasVac));
                query.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());

                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));

                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Detaches every employee of company Empresa who reports to ReportarA by setting their
        /// ReportarA to 0, whatever their Estado. Only Usuario_Modifica is taken from cols; the
        /// company and supervisor come from the parameters. It returns true even when nobody
        /// matched.
        /// </summary>
        public bool ActualizarReportarA( int Empresa, int ReportarA)
        {
            try
            {
                bool bRes = true;

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "PL_Empleados";

                // The value 0 is written instead of NULL, so later reads of ReportarA as a
                // non-nullable int keep working.
                query.SetValue("ReportarA", new TValue(0));
                query.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());

                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Empresa));
                query.Where(new TField("ReportarA"), OperadoresFiltros.No_Es_Nulo, null);
                query.Where(new TField("ReportarA"), OperadoresFiltros.Igual, new TValue(ReportarA));

                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Changes only Preliquidado, without recording the modifying user or date, for the
        /// employee keyed in cols.
        /// </summary>
        public bool CambiarEstadoPreliquidado()
        {
            try
            {
                bool bRes = true;

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "PL_Empleados";

                query.SetValue("Preliquidado", new TValue(cols.Preliquidado));

                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));

                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Writes the four location levels together. Listar and similar lists inner join them to
        /// PL_Areas, PL_Departamentos, PL_Secciones and PL_Oficinas with the full key, so a
        /// combination without matching catalog rows makes the employee vanish from those lists.
        /// </summary>
        public bool CambiarUbicacion()
        {
            try
            {
                bool bRes = true;

                TUpdate query = new TUpdate(base._Transaccion.Conexion);
                query.Table = "PL_Empleados";

                query.SetValue("Area", new TValue(cols.Area));
                query.SetValue("Depto", new TValue(cols.Depto));
                query.SetValue("Seccion", new TValue(cols.Seccion));
                query.SetValue("Oficina", new TValue(cols.Oficina));

                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));

                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Reloads the employee keyed by cols.Empresa and cols.Empleado into cols through
        /// Record_Load, with both photo locations and the FPL_GetSalario 'SB' value as
        /// SalarioBruto. With zero rows it returns false and copies query.MSG_Error, which may be
        /// empty, into MsgError.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TJoin j;
                // Both photo tables are left joined, so an employee without photos is still
                // returned; the ISNULL selections further down then supply empty locations and
                // TGetDate dates.
                j = new TJoin(TTipoJoin.Left, "PL_FotoEmpleado", "H");
                j.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("H", "Empresa"));
                j.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("H", "Empleado"));

                TJoin j2;
                j2 = new TJoin(TTipoJoin.Left, "RH_FotoEmpleado", "I");
                j2.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("I", "Empresa"));
                j2.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("I", "Empleado"));

                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "NumAsegurado"));
                query.Selected(new TField("A", "Cedula"));
                query.Selected(new TField("A", "Nombre"));
                query.Selected(new TField("A", "Apellido1"));
                query.Selected(new TField("A", "Apellido2"));
                query.Selected(new TField("A", "Area"));
                query.Selected(new TField("A", "Depto"));
                query.Selected(new TField("A", "Seccion"));
                query.Selected(new TField("A", "Oficina"));
                query.Selected(new TField("A", "TipoPlanilla"));
                query.Selected(new TField("A", "TipoPoliza"));
                query.Selected(new TField("A", "Puesto"));
                query.Selected(new TField("A", "Categoria"));
                query.Selected(new TField("A", "TipoSeguro"));
                query.Selected(new TField("A", "TipoJornada"));
                query.Selected(new TField("A", "Direccion"));
                query.Selected(new TField("A", "telefono1"));
                query.Selected(new TField("A", "telefono2"));
                query.Selected(new TField("A", "telefono3"));
                query.Selected(new TField("A", "telefono4"));
                query.Selected(new TField("A", "fec_ingreso"));
                query.Selected(new TField("A", "fec_nacimiento"));
                query.Selected(new TField("A", "fec_IniCesantia"));
                query.Selected(new TField("A", "Est_Civil"));
                query.Selected(new TField("A", "Cant_hijos"));
                query.Selected(new TField("A", "estado"));
                query.Selected(new TField("A", "sexo"));
                query.Selected(new TField("A", "email"));
                query.Selected(new TField("A", "Apartado"));
                query.Selected(new TField("A", "nacionalidad"));
                query.Selected(new TField("A", "profesion"));
                query.Selected(new TField("A", "SalarioBase"));
                query.Selected(new TField("A", "SalHora"));
                query.Selected(new TField("A", "SalDia"));
                query.Selected(new TField("A", "DiasVac"));
                query.Selected(new TField("A", "TipoSangre"));
                query.Selected(new TField("A", "IndAdelPorc"));
                query.Selected(new TField("A", "MontoAdelPorc"));
                query.Selected(new TField("A", "TipoBanco"));
                query.Selected(new TField("A", "CuentaBanco"));
                query.Selected(new TField("A", "TipoCtaBanco"));
                query.Selected(new TField("A", "OficCtaBanco"));
                query.Selected(new TField("A", "NumTarjeta"));
                query.Selected(new TField("A", "Marca_Tarjeta"));
                query.Selected(new TField("A", "Asociado"));
                query.Selected(new TField("A", "Cotiza_caja"));
                query.Selected(new TField("A", "Incapacitado"));
                query.Selected(new TField("A", "IndPensionado"));
                query.Selected(new TField("A", "TipoPago"));
                query.Selected(new TField("A", "Fecha_Salida"));
                query.Selected(new TField("A", "Lista_Negra"));
                query.Selected(new TField("A", "area_l"));
                query.Selected(new TField("A", "Depto_l"));
                query.Selected(new TField("A", "Seccion_l"));
                query.Selected(new TField("A", "Oficina_l"));
                query.Selected(new TField("A", "Cta_BAnco"));
                query.Selected(new TField("A", "tipocedula"));
                query.Selected(new TField("A", "pais"));
                query.Selected(new TField("A", "Preliquidado"));
                query.Selected(new TField("A", "Prestamo_Pendiente"));
                query.Selected(new TField("A", "NumeroContratoPC"));
                query.Selected(new TField("A", "MontoMensualPC"));
                query.Selected(new TField("A", "Ahorro_escolar"));

                query.Selected(new TField("A", "ReportarA"));
                query.Selected(new TField("A", "ApruebaAcciones"));
                query.Selected(new TField("A", "Password"));
                query.Selected(new TField("A", "CambiaPassword"));
                query.Selected(new TField("A", "Usuario_Bloqueado"));
                query.Selected(new TField("A", "Email2"));
                query.Selected(new TField("A", "UsuarioLDCOM"));
                query.Selected(new TField("A", "UsuarioLDFAS"));
                query.Selected(new TField("A", "UsuarioOtros"));
                query.Selected(new TField("A", "AportaMagisterio"));
                query.Selected(new TField("A", "TipoSalario"));
                query.Selected(new TField("A", "ReportarARelojMarcador"));
                query.Selected(new TField("A", "UsuarioSistema"));
                query.Selected(new TField("A", "Usuario_Modifica"));
                query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                query.Selected(new TField("A", "Magisterio_Reparto"));

                // Description columns are empty string constants, not catalog lookups, so
                // Record_Col fills DescripcionPuesto and the others with empty text; Listar is the
                // method that returns the real descriptions.
                query.Selected(new TValue("", "DescripcionPuesto"));
                query.Selected(new TValue("", "DescripcionTipoP"));
                query.Selected(new TValue("", "DescripcionArea"));
                query.Selected(new TValue("", "DescripcionDepto"));
                query.Selected(new TValue("", "DescripcionSec"));
                query.Selected(new TValue("", "DescripcionOfic"));

                query.Selected(new TField("A", "Conyuge"));
                query.Selected(new TField("A", "NIT"));
                query.Selected(new TField("A", "Irtra"));
                query.Selected(new TField("A", "Adelanto_Cesantia"));
                query.Selected(new TField("A", "Moneda_Salario"));
                query.Selected(new TField("A", "Salario_Base_Extranjera"));
                query.Selected(new TField("A", "Acumula_Vacaciones"));
                query.Selected(new TField("A", "Acumula_Antiguedad"));
                query.Selected(new TField("A", "Fecha_Antiguedad"));
                query.Selected(new TField("A", "Antiguedad_Reconocida"));

                // The scalar function FPL_GetSalario is called with the employee's keys and 'SB';
                // Record_Col reads the result as SalarioBruto and expects a decimal.
                query.Selected(new TField("", "dbo.FPL_GetSalario(A.Empresa,A.Empleado,'SB')", "SalarioBruto"));
                query.Selected( new TIsNull( new TField( "H", "UbicacionFotos" ), new TValue( "" ), "UbicacionFotos" ) );
                query.Selected( new TIsNull( new TField( "H", "Fecha_Actualizacion" ), new TGetDate(), "Fecha_Actualizacion" ) );
                query.Selected( new TIsNull( new TField( "I", "UbicacionFotos" ), new TValue( "" ), "RHUbicacionFotos" ) );
                query.Selected( new TIsNull( new TField( "I", "Fecha_Actualizacion" ), new TGetDate(), "Fecha_ActualizacionRH" ) );

                query.Selected( new TField( "A", "ReportaAJefe" ) );

                // No catalog tables are joined, so the employee is returned even when its Puesto
                // or location codes have no matching catalog row.
                query.From(new TFrom("PL_Empleados", "A", true));
                query.From(j);
                query.From( j2 );
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));
                if (query.Open())
                {
                    if (query.RowCount > 0 )
                    {
                        // Record_Load reads _Data.Tables[0], so this relies on Clear() having
                        // removed any earlier table before this result is added.
                        this._Eof = false;
                        Clear();
                        this._Data.Tables.Add(query.Data);
                        // Both Empresa and Empleado are filtered, so at most the one employee with
                        // that pair is loaded, and cols is replaced by a new record.
                        Record_Load();
                        return true;
                    }
                    this.MsgError = query.MSG_Error;
                    return false;
                }
                else
                {
                    this.MsgError = query.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts a new PL_Empleados row from cols after taking the next number from
        /// Next_Identity. The number is written into cols.Empleado before the insert, so cols holds
        /// the new key afterwards whether or not the insert succeeds.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool bRes = true;

                TInsert query = new TInsert(base._Transaccion.Conexion);
                // Next_Identity returns -1 with MsgError set when it cannot obtain a number; the
                // result is assigned to cols.Empleado as returned.
                cols.Empleado = Next_Identity();
                query.Table = "PL_Empleados";

                query.Into("Empresa", new TValue(cols.Empresa));
                query.Into("Empleado", new TValue(cols.Empleado));
                query.Into("NumAsegurado", new TValue(cols.NumAsegurado));
                query.Into("Cedula", new TValue(cols.Cedula));
                query.Into("Nombre", new TValue(cols.Nombre));
                query.Into("Apellido1", new TValue(cols.Apellido1));
                query.Into("Apellido2", new TValue(cols.Apellido2));
                query.Into("Area", new TValue(cols.Area));
                query.Into("Depto", new TValue(cols.Depto));
                query.Into("Seccion", new TValue(cols.Seccion));
                query.Into("Oficina", new TValue(cols.Oficina));
                query.Into("TipoPlanilla", new TValue(cols.TipoPlanilla));
                query.Into("TipoPoliza", new TValue(cols.TipoPoliza));
                query.Into("Puesto", new TValue(cols.Puesto));
                query.Into("Categoria", new TValue(cols.Categoria));
                query.Into("TipoSeguro", new TValue(cols.TipoSeguro));
                query.Into("TipoJornada", new TValue(cols.TipoJornada));
                query.Into("Direccion", new TValue(cols.Direccion));
                query.Into("telefono1", new TValue(cols.telefono1));
                query.Into("telefono2", new TValue(cols.telefono2));
                query.Into("telefono3", new TValue(cols.telefono3));
                query.Into("telefono4", new TValue(cols.telefono4));
                query.Into("fec_ingreso", new TValue(cols.fec_ingreso));
                query.Into("fec_nacimiento", new TValue(cols.fec_nacimiento));
                query.Into("fec_IniCesantia", new TValue(cols.fec_IniCesantia));
                query.Into("Est_Civil", new TValue(cols.Est_Civil));
                query.Into("Cant_hijos", new TValue(cols.Cant_hijos));
                query.Into("estado", new TValue(cols.Estado));
                query.Into("sexo", new TValue(cols.sexo));
                query.Into("email", new TValue(cols.email));
                query.Into("Apartado", new TValue(cols.Apartado));
                query.Into("nacionalidad", new TValue(cols.nacionalidad));
                query.Into("profesion", new TValue(cols.profesion));
                query.Into("SalarioBase", new TValue(cols.SalarioBase));

                query.Into("SalHora", new TValue(cols.SalHora));
                query.Into("SalDia", new TValue(cols.SalDia));
                query.Into("DiasVac", new TValue(cols.DiasVac));
                query.Into("TipoSangre", new TValue(cols.TipoSangre));
                query.Into("IndAdelPorc", new TValue(cols.IndAdelPorc));
                query.Into("MontoAdelPorc", new TValue(cols.MontoAdelPorc));
                query.Into("TipoBanco", new TValue(cols.TipoBanco));
                query.Into("CuentaBanco", new TValue(cols.CuentaBanco));
                query.Into("TipoCtaBanco", new TValue(cols.TipoCtaBanco));
                query.Into("OficCtaBanco", new TValue(cols.OficCtaBanco));
                query.Into("NumTarjeta", new TValue(cols.NumTarjeta));
                query.Into("Marca_Tarjeta", new TValue(cols.Marca_Tarjeta));
                query.Into("Asociado", new TValue(cols.Asociado));
                query.Into("Cotiza_caja", new TValue(cols.Cotiza_caja));
                query.Into("Incapacitado", new TValue(cols.Incapacitado));
                query.Into("IndPensionado", new TValue(cols.IndPensionado));
                query.Into("TipoPago", new TValue(cols.TipoPago));
                query.Into("Lista_Negra", new TValue(cols.Lista_Negra));
                query.Into("area_l", new TValue(cols.area_l));
                query.Into("Depto_l", new TValue(cols.Depto_l));
                query.Into("Seccion_l", new TValue(cols.Seccion_l));
                query.Into("Oficina_l", new TValue(cols.Oficina_l));
                query.Into("Cta_BAnco", new TValue(cols.Cta_BAnco));
                query.Into("tipocedula", new TValue(cols.tipocedula));
                query.Into("pais", new TValue(cols.pais));
                query.Into("Preliquidado", new TValue(cols.Preliquidado));
                query.Into("Prestamo_Pendiente", new TValue(cols.Prestamo_Pendiente));
                query.Into("NumeroContratoPC", new TValue(cols.NumeroContratoPC));
                query.Into("MontoMensualPC", new TValue(cols.MontoMensualPC));
                query.Into("Ahorro_escolar", new TValue(cols.Ahorro_escolar));

                query.Into("ReportarA", new TValue(cols.ReportarA));
                query.Into("ApruebaAcciones", new TValue(cols.ApruebaAcciones));
                // Password is inserted as cols holds it; GeneraClave can later replace it with the
                // encrypted form of a six-digit code.
                query.Into("Password", new TValue(cols.Password));
                query.Into("CambiaPassword", new TValue(cols.CambiaPassword));
                query.Into("Usuario_Bloqueado", new TValue(cols.Usuario_Bloqueado));
                query.Into("Email2", new TValue(cols.Email2));
                query.Into("UsuarioLDCOM", new TValue(cols.UsuarioLDCOM));
                query.Into("UsuarioLDFAS", new TValue(cols.UsuarioLDFAS));
                query.Into("UsuarioOtros", new TValue(cols.UsuarioOtros));

                query.Into("AportaMagisterio", new TValue(cols.AportaMagisterio));
                query.Into("TipoSalario", new TValue(cols.TipoSalario));
                query.Into("ReportarARelojMarcador", new TValue(cols.ReportarARelojMarcador));
                query.Into("UsuarioSistema", new TValue(cols.UsuarioSistema));
                query.Into("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                // The update date comes from a TGetDate expression; the remaining columns mirror
                // the SET list in Modificar, plus Empresa and Empleado as the key.
                query.Into("Usuario_Fecha_Actualiza", new TGetDate());
                query.Into("Magisterio_Reparto", new TValue(cols.Magisterio_Reparto));

                query.Into("Conyuge", new TValue(cols.Conyuge));
                query.Into("NIT", new TValue(cols.NIT));
                query.Into("Irtra", new TValue(cols.Irtra));
                query.Into("Adelanto_Cesantia", new TValue(cols.Adelanto_Cesantia));
                query.Into("Moneda_Salario", new TValue(cols.Moneda_Salario));
                query.Into("Salario_Base_Extranjera", new TValue(cols.Salario_Base_Extranjera));
                query.Into("Acumula_Vacaciones", new TValue(cols.Acumula_Vacaciones));
                query.Into("Acumula_Antiguedad", new TValue(cols.Acumula_Antiguedad));
                query.Into("Fecha_Antiguedad", new TValue(cols.Fecha_Antiguedad));
                query.Into("Antiguedad_Reconocida", new TValue(cols.Antiguedad_Reconocida));

                query.Into( "ReportaAJefe", new TValue( cols.ReportaAJefe ) );

                // Only a failed Execute is reported; a successful insert returns true with the new
                // number already in cols.Empleado.
                if (!query.Execute())
                {
                    this.MsgError = query.MSG_Error;
                    bRes = false;
                }
                return bRes;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Counts active employees of pParam.Empresa with RH_AccionPersonal rows of Tipo 'IC' in
        /// state 'A' or 'P' dated from FechaDesde through FechaHasta, whose PL_TipoJornada
        /// HorasPeriodo divided by DiasPeriodo, as text, contains a '.'. COUNT counts joined rows,
        /// so an employee with two such actions counts twice. A failed query gives 0.
        /// </summary>
        public int ValidaJornadaDec(ParamFilter pParam)
        {
            TJoin j;
            // Inner join, so employees without any RH_AccionPersonal row do not count at all.
            j = new TJoin(TTipoJoin.Inner, "Rh_AccionPersonal", "AP");
            j.Where(new TField("AP", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
            j.Where(new TField("AP", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));

            TJoin jTipoJornada;
            jTipoJornada = new TJoin(TTipoJoin.Inner, "Pl_TipoJornada", "TJ");
            // Pl_TipoJornada is matched by its id to the employee's TipoJornada; employees whose
            // TipoJornada has no row there are not counted.
            jTipoJornada.Where(new TField("TJ", "id"), OperadoresFiltros.Igual, new TField("E", "TipoJornada"));

            TQuery query = new TQuery(_Transaccion.Conexion);
            query.Selected(new TCount(new TField("E", "Empleado"), "Total"));

            query.From(new TFrom("PL_Empleados", "E", true));
            query.From(j);
            query.From(jTipoJornada);
            query.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
            query.Where(new TField("E", "Empleado"), OperadoresFiltros.No_Es_Nulo, null);
            query.Where(new TField("E", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
            query.Where(new TField("AP", "Numero"), OperadoresFiltros.No_Es_Nulo, null);
            query.Where(new TField("AP", "Fecha"), OperadoresFiltros.MayorOIgual, new TValue(pParam.FechaDesde));
            // The upper bound is FechaHasta plus one day with a strict less-than, so every time on
            // the last day is included; with FechaHasta at midnight of day D, anything before
            // midnight of D+1 qualifies.
            query.Where(new TField("AP", "Fecha"), OperadoresFiltros.Menor, new TValue(pParam.FechaHasta.AddDays(1)));
            query.Where(new TField("AP", "Tipo"), OperadoresFiltros.Igual, new TValue("IC"));
            // The IN list is passed as ready SQL text holding the two quoted state codes.
            query.Where(new TField("AP", "Estado"), OperadoresFiltros.En, new TConjunto("'A','P'"));
            // CHARINDEX returns the 1-based position of '.' in the converted text, or 0 when it is
            // absent, so a result above 0 means the division was rendered with a decimal point.
            query.Where(new TCharIndex(".", new TConvertToString(new TExpOperation(new TField("TJ", "HorasPeriodo"), OperacionExp.Div, new TField("TJ", "DiasPeriodo")), "108")), OperadoresFiltros.Mayor, new TValue(0));

            if (query.Open())
            {
                if( Convert.IsDBNull( query.Data.Rows[0].Field<int>( "Total" ) ) )
                {
                    return 0;
                }
                else
                {
                    return query.Data.Rows[0].Field<int>("Total");
                }
            }
            else
            {
                return 0;
            }
        }
        /// <summary>
        /// Searches employees with optional filters from pParam, each applied only when set:
        /// numeric ones when above 0, text ones when neither null nor empty; with every filter
        /// unset it returns all employees of all companies. Inner joins to six catalogs supply the
        /// Descripcion columns and drop employees missing any of them; the two photo tables are
        /// left joined. Results go to ColsList.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegEmpleado> list = new List<TRegEmpleado>();


                TJoin j1;
                j1 = new TJoin(TTipoJoin.Inner, "PL_Puestos", "B");
                // PL_Puestos and PL_Areas are matched by Id alone, while departments, sections and
                // offices use the company and every higher location level as part of their key.
                j1.Where(new TField("B", "Id"), OperadoresFiltros.Igual, new TField("A", "Puesto"));
                TJoin j2;
                j2 = new TJoin(TTipoJoin.Inner, "PL_TipoPlanilla", "C");
                j2.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j2.Where(new TField("C", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("A", "tipoplanilla"));
                TJoin j3;
                j3 = new TJoin(TTipoJoin.Inner, "PL_Areas", "D");
                j3.Where(new TField("D", "Id"), OperadoresFiltros.Igual, new TField("A", "Area"));
                TJoin j4;
                j4 = new TJoin(TTipoJoin.Inner, "PL_Departamentos", "E");
                j4.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j4.Where(new TField("E", "Area"), OperadoresFiltros.Igual, new TField("A", "Area"));
                j4.Where(new TField("E", "Id"), OperadoresFiltros.Igual, new TField("A", "Depto"));
                TJoin j5;
                j5 = new TJoin(TTipoJoin.Inner, "PL_Secciones", "F");
                j5.Where(new TField("F", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j5.Where(new TField("F", "Area"), OperadoresFiltros.Igual, new TField("A", "Area"));
                j5.Where(new TField("F", "Depto"), OperadoresFiltros.Igual, new TField("A", "Depto"));
                j5.Where(new TField("F", "Id"), OperadoresFiltros.Igual, new TField("A", "Seccion"));
                TJoin j6;
                j6 = new TJoin(TTipoJoin.Inner, "PL_Oficinas", "G");
                j6.Where(new TField("G", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j6.Where(new TField("G", "Area"), OperadoresFiltros.Igual, new TField("A", "Area"));
                j6.Where(new TField("G", "Depto"), OperadoresFiltros.Igual, new TField("A", "Depto"));
                j6.Where(new TField("G", "Seccion"), OperadoresFiltros.Igual, new TField("A", "Seccion"));
                j6.Where(new TField("G", "Id"), OperadoresFiltros.Igual, new TField("A", "Oficina"));

                TJoin j;
                // Left joins to both photo tables keep employees without photos, whose locations
                // and dates then come from the ISNULL selections.
                j = new TJoin(TTipoJoin.Left, "PL_FotoEmpleado", "H");
                j.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("H", "Empresa"));
                j.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("H", "Empleado"));

                TJoin j2m;
                j2m = new TJoin(TTipoJoin.Left, "RH_FotoEmpleado", "I");
                j2m.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("I", "Empresa"));
                j2m.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("I", "Empleado"));

                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "NumAsegurado"));
                query.Selected(new TField("A", "Cedula"));
                query.Selected(new TField("A", "Nombre"));
                query.Selected(new TField("A", "Apellido1"));
                query.Selected(new TField("A", "Apellido2"));
                query.Selected(new TField("A", "Area"));
                query.Selected(new TField("A", "Depto"));
                query.Selected(new TField("A", "Seccion"));
                query.Selected(new TField("A", "Oficina"));
                query.Selected(new TField("A", "TipoPlanilla"));
                query.Selected(new TField("A", "TipoPoliza"));
                query.Selected(new TField("A", "Puesto"));
                query.Selected(new TField("A", "Categoria"));
                query.Selected(new TField("A", "TipoSeguro"));
                query.Selected(new TField("A", "TipoJornada"));
                query.Selected(new TField("A", "Direccion"));
                query.Selected(new TField("A", "telefono1"));
                query.Selected(new TField("A", "telefono2"));
                query.Selected(new TField("A", "telefono3"));
                query.Selected(new TField("A", "telefono4"));
                query.Selected(new TField("A", "fec_ingreso"));
                query.Selected(new TField("A", "fec_nacimiento"));
                query.Selected(new TField("A", "fec_IniCesantia"));
                query.Selected(new TField("A", "Est_Civil"));
                query.Selected(new TField("A", "Cant_hijos"));
                query.Selected(new TField("A", "estado"));
                query.Selected(new TField("A", "sexo"));
                query.Selected(new TField("A", "email"));
                query.Selected(new TField("A", "Apartado"));
                query.Selected(new TField("A", "nacionalidad"));
                query.Selected(new TField("A", "profesion"));
                query.Selected(new TField("A", "SalarioBase"));
                query.Selected(new TField("A", "SalHora"));
                query.Selected(new TField("A", "SalDia"));
                query.Selected(new TField("A", "DiasVac"));
                query.Selected(new TField("A", "TipoSangre"));
                query.Selected(new TField("A", "IndAdelPorc"));
                query.Selected(new TField("A", "MontoAdelPorc"));
                query.Selected(new TField("A", "TipoBanco"));
                query.Selected(new TField("A", "CuentaBanco"));
                query.Selected(new TField("A", "TipoCtaBanco"));
                query.Selected(new TField("A", "OficCtaBanco"));
                query.Selected(new TField("A", "NumTarjeta"));
                query.Selected(new TField("A", "Marca_Tarjeta"));
                query.Selected(new TField("A", "Asociado"));
                query.Selected(new TField("A", "Cotiza_caja"));
                query.Selected(new TField("A", "Incapacitado"));
                query.Selected(new TField("A", "IndPensionado"));
                query.Selected(new TField("A", "TipoPago"));
                query.Selected(new TField("A", "Fecha_Salida"));
                query.Selected(new TField("A", "Lista_Negra"));
                query.Selected(new TField("A", "area_l"));
                query.Selected(new TField("A", "Depto_l"));
                query.Selected(new TField("A", "Seccion_l"));
                query.Selected(new TField("A", "Oficina_l"));
                query.Selected(new TField("A", "Cta_BAnco"));
                query.Selected(new TField("A", "tipocedula"));
                query.Selected(new TField("A", "pais"));
                query.Selected(new TField("A", "Preliquidado"));
                query.Selected(new TField("A", "Prestamo_Pendiente"));
                query.Selected(new TField("A", "NumeroContratoPC"));
                query.Selected(new TField("A", "MontoMensualPC"));
                query.Selected(new TField("A", "Ahorro_escolar"));
                query.Selected(new TField("A", "ReportarA"));
                query.Selected(new TField("A", "ApruebaAcciones"));
                query.Selected(new TField("A", "Password"));
                query.Selected(new TField("A", "CambiaPassword"));
                query.Selected(new TField("A", "Usuario_Bloqueado"));
                query.Selected(new TField("A", "Email2"));
                query.Selected(new TField("A", "UsuarioLDCOM"));
                query.Selected(new TField("A", "UsuarioLDFAS"));
                query.Selected(new TField("A", "UsuarioOtros"));
                query.Selected(new TField("A", "AportaMagisterio"));
                query.Selected(new TField("A", "TipoSalario"));
                query.Selected(new TField("A", "ReportarARelojMarcador"));
                query.Selected(new TField("A", "UsuarioSistema"));
                query.Selected(new TField("A", "Usuario_Modifica"));
                query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                query.Selected(new TField("A", "Magisterio_Reparto"));
                query.Selected(new TField("B", "Descripcion", "DescripcionPuesto"));
                query.Selected(new TField("C", "Descripcion", "DescripcionTipoP"));
                query.Selected(new TField("D", "Descripcion", "DescripcionArea"));
                query.Selected(new TField("E", "Descripcion", "DescripcionDepto"));
                query.Selected(new TField("F", "Descripcion", "DescripcionSec"));
                query.Selected(new TField("G", "Descripcion", "DescripcionOfic"));

                query.Selected(new TField("A", "Conyuge"));
                query.Selected(new TField("A", "NIT"));
                query.Selected(new TField("A", "Irtra"));
                query.Selected(new TField("A", "Adelanto_Cesantia"));
                query.Selected(new TField("A", "Moneda_Salario"));
                query.Selected(new TField("A", "Salario_Base_Extranjera"));
                query.Selected(new TField("A", "Acumula_Vacaciones"));
                query.Selected(new TField("A", "Acumula_Antiguedad"));
                query.Selected(new TField("A", "Fecha_Antiguedad"));
                query.Selected(new TField("A", "Antiguedad_Reconocida"));
                // FPL_GetSalario is evaluated once for each result row, so large lists make one
                // function call per employee on the server.
                query.Selected(new TField("", "dbo.FPL_GetSalario(A.Empresa,A.Empleado,'SB')", "SalarioBruto"));

                query.Selected(new TField("A", "ReportaAJefe"));
                                
                query.Selected( new TIsNull( new TField( "H", "UbicacionFotos" ), new TValue( "" ), "UbicacionFotos" ) );
                query.Selected( new TIsNull( new TField( "H", "Fecha_Actualizacion" ), new TGetDate(), "Fecha_Actualizacion" ) );
                query.Selected( new TIsNull( new TField( "I", "UbicacionFotos" ), new TValue( "" ), "RHUbicacionFotos" ) );
                query.Selected( new TIsNull( new TField( "I", "Fecha_Actualizacion" ), new TGetDate(), "Fecha_ActualizacionRH" ) );


                query.From(new TFrom("PL_Empleados", "A", true));
                query.From(j1);
                query.From(j2);
                query.From(j3);
                query.From(j4);
                query.From(j5);
                query.From(j6);
                query.From(j);
                query.From( j2m );

                
                // Each optional filter is added only when set; for example Area 5 with Depto 0
                // lists every department of area 5.
                if (pParam.Empresa > 0)
                {
                    query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Id > 0)
                {
                    query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                // pParam.Tipo filters estado after trimming, so ' A ' matches 'A'; a value of only
                // spaces counts as unset.
                if (pParam.Tipo != null && pParam.Tipo.Trim() != "")
                {
                    query.Where(new TField("A", "estado"), OperadoresFiltros.Igual, new TValue(pParam.Tipo.Trim()));
                }

                // Cedula, Nombre and Apellido1 are exact equality matches, not partial searches,
                // and are not trimmed.
                if (pParam.Cedula != null && pParam.Cedula != "")
                {
                    query.Where(new TField("A", "Cedula"), OperadoresFiltros.Igual, new TValue(pParam.Cedula));
                }

                if (pParam.Nombre != null && pParam.Nombre != "")
                {
                    query.Where(new TField("A", "Nombre"), OperadoresFiltros.Igual, new TValue(pParam.Nombre));
                }

                if (pParam.Apellido1 != null && pParam.Apellido1 != "")
                {
                    query.Where(new TField("A", "Apellido1"), OperadoresFiltros.Igual, new TValue(pParam.Apellido1));
                }

                if (pParam.Area > 0)
                {
                    query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                }

                if (pParam.Depto > 0)
                {
                    query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
                }

                if (pParam.Seccion > 0)
                {
                    query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));
                }

                if (pParam.Oficina > 0)
                {
                    query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(pParam.Oficina));
                }

                if (pParam.Categoria > 0)
                {
                    query.Where(new TField("A", "Categoria"), OperadoresFiltros.Igual, new TValue(pParam.Categoria));
                }

                if (pParam.Puesto > 0)
                {
                    query.Where(new TField("A", "Puesto"), OperadoresFiltros.Igual, new TValue(pParam.Puesto));
                }

                // Results go to ColsList through Record_Load_List, which leaves cols as the record
                // of the last row.
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        this._Eof = false;
                        Clear();
                        this._Data.Tables.Add(query.Data);
                        Record_Load_List();
                        return true;
                    }
                    // An empty result is reported as false with this fixed message, separate from
                    // the query error text used when Open fails.
                    this.MsgError = "No hay datos por mostrar";
                    return false;
                }
                else
                    this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists active employees of company Empresa who have no RH_AccionPersonal row of type
        /// TipoAccion. The left join carries the type test in its ON clause and the WHERE keeps
        /// rows where B.Empleado is NULL, so actions of other types do not exclude anyone.
        /// </summary>
        public bool ListarActivosValidaTipoAccion(int Empresa, string TipoAccion)
        {
            try
            {
                List<TRegEmpleado> list = new List<TRegEmpleado>();

                TJoin j;
                j = new TJoin(TTipoJoin.Left, "RH_AccionPersonal", "B");
                j.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j.Where(new TField("B", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                // The type condition sits in the join, not in the WHERE; moved to the WHERE it
                // would require a matching action and, combined with the NULL test below, leave no
                // rows.
                j.Where(new TField("B", "Tipo"), OperadoresFiltros.Igual, new TValue(TipoAccion));
                              

                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "NumAsegurado"));
                query.Selected(new TField("A", "Cedula"));
                query.Selected(new TField("A", "Nombre"));
                query.Selected(new TField("A", "Apellido1"));
                query.Selected(new TField("A", "Apellido2"));
                query.Selected(new TField("A", "Area"));
                query.Selected(new TField("A", "Depto"));
                query.Selected(new TField("A", "Seccion"));
                query.Selected(new TField("A", "Oficina"));
                query.Selected(new TField("A", "TipoPlanilla"));
                query.Selected(new TField("A", "TipoPoliza"));
                query.Selected(new TField("A", "Puesto"));
                query.Selected(new TField("A", "Categoria"));
                query.Selected(new TField("A", "TipoSeguro"));
                query.Selected(new TField("A", "TipoJornada"));
                query.Selected(new TField("A", "Direccion"));
                query.Selected(new TField("A", "telefono1"));
                query.Selected(new TField("A", "telefono2"));
                query.Selected(new TField("A", "telefono3"));
                query.Selected(new TField("A", "telefono4"));
                query.Selected(new TField("A", "fec_ingreso"));
                query.Selected(new TField("A", "fec_nacimiento"));
                query.Selected(new TField("A", "fec_IniCesantia"));
                query.Selected(new TField("A", "Est_Civil"));
                query.Selected(new TField("A", "Cant_hijos"));
                query.Selected(new TField("A", "estado"));
                query.Selected(new TField("A", "sexo"));
                query.Selected(new TField("A", "email"));
                query.Selected(new TField("A", "Apartado"));
                query.Selected(new TField("A", "nacionalidad"));
                query.Selected(new TField("A", "profesion"));
                query.Selected(new TField("A", "SalarioBase"));
                query.Selected(new TField("A", "SalHora"));
                query.Selected(new TField("A", "SalDia"));
                query.Selected(new TField("A", "DiasVac"));
                query.Selected(new TField("A", "TipoSangre"));
                query.Selected(new TField("A", "IndAdelPorc"));
                query.Selected(new TField("A", "MontoAdelPorc"));
                query.Selected(new TField("A", "TipoBanco"));
                query.Selected(new TField("A", "CuentaBanco"));
                query.Selected(new TField("A", "TipoCtaBanco"));
                query.Selected(new TField("A", "OficCtaBanco"));
                query.Selected(new TField("A", "NumTarjeta"));
                query.Selected(new TField("A", "Marca_Tarjeta"));
                query.Selected(new TField("A", "Asociado"));
                query.Selected(new TField("A", "Cotiza_caja"));
                query.Selected(new TField("A", "Incapacitado"));
                query.Selected(new TField("A", "IndPensionado"));
                query.Selected(new TField("A", "TipoPago"));
                query.Selected(new TField("A", "Fecha_Salida"));
                query.Selected(new TField("A", "Lista_Negra"));
                query.Selected(new TField("A", "area_l"));
                query.Selected(new TField("A", "Depto_l"));
                query.Selected(new TField("A", "Seccion_l"));
                query.Selected(new TField("A", "Oficina_l"));
                query.Selected(new TField("A", "Cta_BAnco"));
                query.Selected(new TField("A", "tipocedula"));
                query.Selected(new TField("A", "pais"));
                query.Selected(new TField("A", "Preliquidado"));
                query.Selected(new TField("A", "Prestamo_Pendiente"));
                query.Selected(new TField("A", "NumeroContratoPC"));
                query.Selected(new TField("A", "MontoMensualPC"));
                query.Selected(new TField("A", "Ahorro_escolar"));
                query.Selected(new TField("A", "ReportarA"));
                query.Selected(new TField("A", "ApruebaAcciones"));
                query.Selected(new TField("A", "Password"));
                query.Selected(new TField("A", "CambiaPassword"));
                query.Selected(new TField("A", "Usuario_Bloqueado"));
                query.Selected(new TField("A", "Email2"));
                query.Selected(new TField("A", "UsuarioLDCOM"));
                query.Selected(new TField("A", "UsuarioLDFAS"));
                query.Selected(new TField("A", "UsuarioOtros"));
                query.Selected(new TField("A", "AportaMagisterio"));
                query.Selected(new TField("A", "TipoSalario"));
                query.Selected(new TField("A", "ReportarARelojMarcador"));
                query.Selected(new TField("A", "UsuarioSistema"));
                query.Selected(new TField("A", "Usuario_Modifica"));
                query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                query.Selected(new TField("A", "Magisterio_Reparto"));

                query.Selected(new TField("A", "Conyuge"));
                query.Selected(new TField("A", "NIT"));
                query.Selected(new TField("A", "Irtra"));
                query.Selected(new TField("A", "Adelanto_Cesantia"));
                query.Selected(new TField("A", "Moneda_Salario"));
                query.Selected(new TField("A", "Salario_Base_Extranjera"));
                query.Selected(new TField("A", "Acumula_Vacaciones"));
                query.Selected(new TField("A", "Acumula_Antiguedad"));
                query.Selected(new TField("A", "Fecha_Antiguedad"));
                query.Selected(new TField("A", "Antiguedad_Reconocida"));

                query.Selected(new TField("A", "ReportaAJefe"));

                query.From(new TFrom("PL_Empleados", "A", true));
                query.From(j);

                // Only active employees of the given company are considered; Empresa is always
                // applied, even when 0.
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Empresa));
                query.Where(new TField("A", "estado"), OperadoresFiltros.Igual, new TValue("A"));
                // B.Empleado is NULL exactly when the left join found no action of that type, so
                // this keeps employees without one; employees with several such actions produce no
                // row at all.
                query.Where(new TField("B", "Empleado"), OperadoresFiltros.Es_Nulo, null);

                
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        this._Eof = false;
                        Clear();
                        this._Data.Tables.Add(query.Data);
                        Record_Load_List();
                        return true;
                    }
                    this.MsgError = "No hay datos por mostrar";
                    return false;
                }
                else
                    this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Same anti-join as ListarActivosValidaTipoAccion with the action type fixed to 'CE', plus
        /// optional area, department, section, office, employee and payroll-type filters applied
        /// when above 0. Results go to ColsList through Record_Load_List.
        /// </summary>
        public bool ListarValidaCese(ParamFilter pParam)
        {
            try
            {
                List<TRegEmpleado> list = new List<TRegEmpleado>();

                TJoin j;
                j = new TJoin(TTipoJoin.Left, "RH_AccionPersonal", "B");
                j.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j.Where(new TField("B", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                // The action type 'CE' is fixed here, where ListarActivosValidaTipoAccion takes
                // the type as a parameter.
                j.Where(new TField("B", "Tipo"), OperadoresFiltros.Igual, new TValue("CE"));

                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "NumAsegurado"));
                query.Selected(new TField("A", "Cedula"));
                query.Selected(new TField("A", "Nombre"));
                query.Selected(new TField("A", "Apellido1"));
                query.Selected(new TField("A", "Apellido2"));
                query.Selected(new TField("A", "Area"));
                query.Selected(new TField("A", "Depto"));
                query.Selected(new TField("A", "Seccion"));
                query.Selected(new TField("A", "Oficina"));
                query.Selected(new TField("A", "TipoPlanilla"));
                query.Selected(new TField("A", "TipoPoliza"));
                query.Selected(new TField("A", "Puesto"));
                query.Selected(new TField("A", "Categoria"));
                query.Selected(new TField("A", "TipoSeguro"));
                query.Selected(new TField("A", "TipoJornada"));
                query.Selected(new TField("A", "Direccion"));
                query.Selected(new TField("A", "telefono1"));
                query.Selected(new TField("A", "telefono2"));
                query.Selected(new TField("A", "telefono3"));
                query.Selected(new TField("A", "telefono4"));
                query.Selected(new TField("A", "fec_ingreso"));
                query.Selected(new TField("A", "fec_nacimiento"));
                query.Selected(new TField("A", "fec_IniCesantia"));
                query.Selected(new TField("A", "Est_Civil"));
                query.Selected(new TField("A", "Cant_hijos"));
                query.Selected(new TField("A", "estado"));
                query.Selected(new TField("A", "sexo"));
                query.Selected(new TField("A", "email"));
                query.Selected(new TField("A", "Apartado"));
                query.Selected(new TField("A", "nacionalidad"));
                query.Selected(new TField("A", "profesion"));
                query.Selected(new TField("A", "SalarioBase"));
                query.Selected(new TField("A", "SalHora"));
                query.Selected(new TField("A", "SalDia"));
                query.Selected(new TField("A", "DiasVac"));
                query.Selected(new TField("A", "TipoSangre"));
                query.Selected(new TField("A", "IndAdelPorc"));
                query.Selected(new TField("A", "MontoAdelPorc"));
                query.Selected(new TField("A", "TipoBanco"));
                query.Selected(new TField("A", "CuentaBanco"));
                query.Selected(new TField("A", "TipoCtaBanco"));
                query.Selected(new TField("A", "OficCtaBanco"));
                query.Selected(new TField("A", "NumTarjeta"));
                query.Selected(new TField("A", "Marca_Tarjeta"));
                query.Selected(new TField("A", "Asociado"));
                query.Selected(new TField("A", "Cotiza_caja"));
                query.Selected(new TField("A", "Incapacitado"));
                query.Selected(new TField("A", "IndPensionado"));
                query.Selected(new TField("A", "TipoPago"));
                query.Selected(new TField("A", "Fecha_Salida"));
                query.Selected(new TField("A", "Lista_Negra"));
                query.Selected(new TField("A", "area_l"));
                query.Selected(new TField("A", "Depto_l"));
                query.Selected(new TField("A", "Seccion_l"));
                query.Selected(new TField("A", "Oficina_l"));
                query.Selected(new TField("A", "Cta_BAnco"));
                query.Selected(new TField("A", "tipocedula"));
                query.Selected(new TField("A", "pais"));
                query.Selected(new TField("A", "Preliquidado"));
                query.Selected(new TField("A", "Prestamo_Pendiente"));
                query.Selected(new TField("A", "NumeroContratoPC"));
                query.Selected(new TField("A", "MontoMensualPC"));
                query.Selected(new TField("A", "Ahorro_escolar"));
                query.Selected(new TField("A", "ReportarA"));
                query.Selected(new TField("A", "ApruebaAcciones"));
                query.Selected(new TField("A", "Password"));
                query.Selected(new TField("A", "CambiaPassword"));
                query.Selected(new TField("A", "Usuario_Bloqueado"));
                query.Selected(new TField("A", "Email2"));
                query.Selected(new TField("A", "UsuarioLDCOM"));
                query.Selected(new TField("A", "UsuarioLDFAS"));
                query.Selected(new TField("A", "UsuarioOtros"));
                query.Selected(new TField("A", "AportaMagisterio"));
                query.Selected(new TField("A", "TipoSalario"));
                query.Selected(new TField("A", "ReportarARelojMarcador"));
                query.Selected(new TField("A", "UsuarioSistema"));
                query.Selected(new TField("A", "Usuario_Modifica"));
                query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                query.Selected(new TField("A", "Magisterio_Reparto"));

                query.Selected(new TField("A", "Conyuge"));
                query.Selected(new TField("A", "NIT"));
                query.Selected(new TField("A", "Irtra"));
                query.Selected(new TField("A", "Adelanto_Cesantia"));
                query.Selected(new TField("A", "Moneda_Salario"));
                query.Selected(new TField("A", "Salario_Base_Extranjera"));
                query.Selected(new TField("A", "Acumula_Vacaciones"));
                query.Selected(new TField("A", "Acumula_Antiguedad"));
                query.Selected(new TField("A", "Fecha_Antiguedad"));
                query.Selected(new TField("A", "Antiguedad_Reconocida"));

                query.Selected(new TField("A", "ReportaAJefe"));
                
                query.From(new TFrom("PL_Empleados", "A", true));
                query.From(j);

                // Empresa is applied unconditionally, unlike in Listar, so pParam.Empresa 0 only
                // lists employees of company 0.
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                query.Where(new TField("A", "estado"), OperadoresFiltros.Igual, new TValue("A"));
                query.Where(new TField("B", "Empleado"), OperadoresFiltros.Es_Nulo, null);

                if (pParam.Area > 0)
                {
                    query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                }

                if (pParam.Depto > 0)
                {
                    query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
                }

                if (pParam.Seccion > 0)
                {
                    query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));
                }

                if (pParam.Oficina > 0)
                {
                    query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(pParam.Oficina));
                }

                // A positive pParam.Empleado limits the list to that one employee, which turns the
                // call into a check for that person.
                if (pParam.Empleado > 0)
                {
                    query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }

                if (pParam.TipoPlanilla > 0)
                {
                    query.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }


                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        this._Eof = false;
                        Clear();
                        this._Data.Tables.Add(query.Data);
                        Record_Load_List();
                        return true;
                    }
                    this.MsgError = "No hay datos por mostrar";
                    return false;
                }
                else
                    this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists active employees of pParam.Empresa whose ReportarA equals pParam.Empleado and
        /// whose office has Control_Marcas '1', each with a schedule assignment inside the date
        /// range and a location text from FPL_Ubicacion. Unlike the other lists it builds ColsList
        /// itself, replacing the list rather than appending, and fills only a handful of fields.
        /// </summary>
        public bool ListaEmpleadosPorJefeConUbicacion(ParamFilter pParam)
        {
            try
            {
                List<TRegEmpleado> list = new List<TRegEmpleado>();

              

                TJoin j1;
                j1 = new TJoin(TTipoJoin.Inner, "PL_Puestos", "B");
                j1.Where(new TField("B", "Id"), OperadoresFiltros.Igual, new TField("A", "Puesto"));
                TJoin j2;
                j2 = new TJoin(TTipoJoin.Inner, "PL_TipoPlanilla", "C");
                j2.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j2.Where(new TField("C", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("A", "tipoplanilla"));

                TJoin j4;
                // Left join keeps employees without a schedule. An assignment joins only when it
                // starts on or after FechaDesde and ends on or before FechaHasta plus one day, so
                // one overlapping the window's edges is not joined, and an employee with two
                // assignments inside the window appears twice.
                j4 = new TJoin(TTipoJoin.Left, "PLMarca_Asignacion_Horario_x_Empleado", "D");
                j4.Where(new TField("D", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j4.Where(new TField("D", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                j4.Where(new TField("D", "FechaInicial"), OperadoresFiltros.MayorOIgual, new TValue(pParam.FechaDesde));
                j4.Where(new TField("D", "FechaFinal"), OperadoresFiltros.MenorOIgual, new TValue(pParam.FechaHasta.AddDays(1)));

                TJoin j5;
                j5 = new TJoin(TTipoJoin.Left, "PLMarca_Horario_Encabezado", "EH");
                j5.Where(new TField("EH", "Empresa"), OperadoresFiltros.Igual, new TField("D", "Empresa"));
                j5.Where(new TField("EH", "HorarioID"), OperadoresFiltros.Igual, new TField("D", "HorarioID"));

                TJoin j6;
                // Inner join to PL_Oficinas by office id and company only, needed for the
                // Control_Marcas test below; employees whose office has no row are excluded.
                j6 = new TJoin(TTipoJoin.Inner, "PL_Oficinas", "E");
                j6.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TField("E", "id"));
                j6.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));


                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "Nombre"));
                query.Selected(new TField("A", "Apellido1"));
                query.Selected(new TField("A", "Apellido2"));
                query.Selected(new TField("A", "Area"));
                query.Selected(new TField("A", "Depto"));
                query.Selected(new TField("A", "Seccion"));
                query.Selected(new TField("A", "Oficina"));
                query.Selected(new TField("A", "TipoPlanilla"));
                query.Selected(new TField("A", "TipoPoliza"));
                // A missing schedule gives HorarioID '0', which Convert.ToInt32 turns into 0 when
                // the list is built.
                query.Selected(new TIsNull(new TField("D", "HorarioID"), new TValue("0"), "HorarioID"));
                // FPL_Ubicacion receives the company and the four location levels and returns the
                // text that is stored in each record's Direccion.
                query.Selected(new TField("", "dbo.FPL_Ubicacion(A.Empresa,A.Area,A.Depto,A.Seccion,A.Oficina)", "Ubicacion"));

                query.From(new TFrom("PL_Empleados", "A", true));
                query.From(j1);
                query.From(j2);
                query.From(j4);
                query.From(j5);
                query.From(j6);


                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                // pParam.Empleado is the supervisor's number here, compared with each employee's
                // ReportarA.
                query.Where(new TField("A", "ReportarA"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
                // Control_Marcas is compared with the text '1'; offices with any other value
                // exclude their employees.
                query.Where(new TField("E", "Control_Marcas"), OperadoresFiltros.Igual, new TValue("1"));

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        this._Eof = false;
                        Clear();
                        // The table is still placed in _Data, but ColsList is built from
                        // query.Data directly rather than through Record_Col, so cols is left
                        // unchanged by this method.
                        this._Data.Tables.Add(query.Data);

                        // Convert.ToInt32 and ToString are used instead of Field<T>: a DBNull in a
                        // text column becomes an empty string, while a DBNull in a numeric column
                        // throws and ends as a false return. Direccion receives the FPL_Ubicacion
                        // text, so in these records it is a location label, not the stored
                        // address.
                        var regEmpleados = query.Data.Rows.Cast<DataRow>().Select(dr => new TRegEmpleado
                        {
                            Empresa = Convert.ToInt32(dr["Empresa"]),
                            Empleado = Convert.ToInt32(dr["Empleado"]),
                            Nombre = dr["Nombre"].ToString(),
                            Apellido1 = dr["Apellido1"].ToString(),
                            Apellido2 = dr["Apellido2"].ToString(),
                            Area = Convert.ToInt32(dr["Area"]),
                            Depto = Convert.ToInt32(dr["Depto"]),
                            Seccion = Convert.ToInt32(dr["Seccion"]),
                            Oficina = Convert.ToInt32(dr["Oficina"]),
                            Direccion = dr["Ubicacion"].ToString(),
                            HorarioID = Convert.ToInt32(dr["HorarioID"]),

                        }).ToList();
                        // Assigning a new list drops earlier ColsList entries, unlike
                        // Record_Load_List, which appends.
                        ColsList = regEmpleados;

                        return true;
                    }
                    this.MsgError = "No hay datos por mostrar";
                    return false;
                }
                else
                    this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists employees with an email for the kind of record named in pParam.TipoColilla,
        /// joining Pl_SalarioActual ('SAC'), Pl_SalarioHisto ('SHI'), Pl_SalarioAdelanto ('SAD') or
        /// Pl_Aguinaldo ('SAG') as SA, so only employees with rows there are listed. Extra columns
        /// depend on the kind: seniority in whole years for 'SAC' and 'SHI', the amount for 'SAD',
        /// and Acumulado, Monto, Embargo, Ano and Meses for 'SAG'. Results go to ColsList.
        /// </summary>
        public bool ListarEnvioCorreo( ParamFilter pParam )
        {
            try
            {
                List<TRegEmpleado> list = new List<TRegEmpleado>();


                TJoin jSalario;
                // Starts as a Pl_SalarioHisto join without conditions; each recognised TipoColilla
                // value below replaces it with a join that has its own conditions.
                jSalario = new TJoin( TTipoJoin.Inner, "Pl_SalarioHisto", "SA" );

                // The 'SAC' and 'SHI' joins also match on payroll type and require
                // IngresoDeduccion and Tipo to be present; 'SAD' and 'SAG' match on company and
                // employee only, so rows of any payroll type join.
                if (pParam.TipoColilla == "SAC")
                {
                    jSalario = new TJoin(TTipoJoin.Inner, "Pl_SalarioActual", "SA");
                    jSalario.Where(new TField("SA", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                    jSalario.Where(new TField("SA", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                    jSalario.Where(new TField("SA", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("A", "tipoplanilla"));
                    jSalario.Where(new TField("SA", "IngresoDeduccion"), OperadoresFiltros.No_Es_Nulo, null);
                    jSalario.Where(new TField("SA", "Tipo"), OperadoresFiltros.No_Es_Nulo, null);
                }

                if (pParam.TipoColilla == "SHI")
                {
                    jSalario = new TJoin(TTipoJoin.Inner, "Pl_SalarioHisto", "SA");
                    jSalario.Where(new TField("SA", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                    jSalario.Where(new TField("SA", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                    jSalario.Where(new TField("SA", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("A", "tipoplanilla"));
                    jSalario.Where(new TField("SA", "IngresoDeduccion"), OperadoresFiltros.No_Es_Nulo, null);
                    jSalario.Where(new TField("SA", "Tipo"), OperadoresFiltros.No_Es_Nulo, null);
                    jSalario.Where(new TField("SA", "Empleado"), OperadoresFiltros.No_Es_Nulo, null);
                }

                if (pParam.TipoColilla == "SAD")
                {
                    jSalario = new TJoin(TTipoJoin.Inner, "Pl_SalarioAdelanto", "SA");
                    jSalario.Where(new TField("SA", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                    jSalario.Where(new TField("SA", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                    jSalario.Where(new TField("SA", "Empleado"), OperadoresFiltros.No_Es_Nulo, null);
                }

                if (pParam.TipoColilla == "SAG")
                {
                    jSalario = new TJoin(TTipoJoin.Inner, "Pl_Aguinaldo", "SA");
                    jSalario.Where(new TField("SA", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                    jSalario.Where(new TField("SA", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                    jSalario.Where(new TField("SA", "Empleado"), OperadoresFiltros.No_Es_Nulo, null);
                }


                TJoin j1;
                j1 = new TJoin(TTipoJoin.Inner, "PL_Puestos", "B");
                j1.Where(new TField("B", "Id"), OperadoresFiltros.Igual, new TField("A", "Puesto"));
                TJoin j2;
                j2 = new TJoin(TTipoJoin.Inner, "PL_TipoPlanilla", "C");
                j2.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j2.Where(new TField("C", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("A", "tipoplanilla"));
                TJoin j3;
                j3 = new TJoin(TTipoJoin.Inner, "PL_Areas", "D");
                j3.Where(new TField("D", "Id"), OperadoresFiltros.Igual, new TField("A", "Area"));
                TJoin j4;
                j4 = new TJoin(TTipoJoin.Inner, "PL_Departamentos", "E");
                j4.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j4.Where(new TField("E", "Area"), OperadoresFiltros.Igual, new TField("A", "Area"));
                j4.Where(new TField("E", "Id"), OperadoresFiltros.Igual, new TField("A", "Depto"));
                
                TJoin j5;
                j5 = new TJoin(TTipoJoin.Inner, "PL_Secciones", "F");
                j5.Where(new TField("F", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j5.Where(new TField("F", "Area"), OperadoresFiltros.Igual, new TField("A", "Area"));
                j5.Where(new TField("F", "Depto"), OperadoresFiltros.Igual, new TField("A", "Depto"));
                j5.Where(new TField("F", "Id"), OperadoresFiltros.Igual, new TField("A", "Seccion"));
                TJoin j6;
                j6 = new TJoin(TTipoJoin.Inner, "PL_Oficinas", "G");
                j6.Where(new TField("G", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j6.Where(new TField("G", "Area"), OperadoresFiltros.Igual, new TField("A", "Area"));
                j6.Where(new TField("G", "Depto"), OperadoresFiltros.Igual, new TField("A", "Depto"));
                j6.Where(new TField("G", "Seccion"), OperadoresFiltros.Igual, new TField("A", "Seccion"));
                j6.Where(new TField("G", "Id"), OperadoresFiltros.Igual, new TField("A", "Oficina"));

                TQuery query = new TQuery(_Transaccion.Conexion);

                // DISTINCT collapses the repeats that the salary join produces, since one employee
                // can have many SA rows while most selected columns are per employee; for 'SAD'
                // and 'SAG' SA columns are selected too, so rows differing in them remain
                // separate.
                query.Distinct = true;

                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "NumAsegurado"));
                query.Selected(new TField("A", "Cedula"));
                query.Selected(new TField("A", "Nombre"));
                query.Selected(new TField("A", "Apellido1"));
                query.Selected(new TField("A", "Apellido2"));
                query.Selected(new TField("A", "Area"));
                query.Selected(new TField("A", "Depto"));
                query.Selected(new TField("A", "Seccion"));
                query.Selected(new TField("A", "Oficina"));
                query.Selected(new TField("A", "TipoPlanilla"));
                query.Selected(new TField("A", "TipoPoliza"));
                query.Selected(new TField("A", "Puesto"));
                query.Selected(new TField("A", "Categoria"));
                query.Selected(new TField("A", "TipoSeguro"));
                query.Selected(new TField("A", "TipoJornada"));
                query.Selected(new TField("A", "Direccion"));
                query.Selected(new TField("A", "telefono1"));
                query.Selected(new TField("A", "telefono2"));
                query.Selected(new TField("A", "telefono3"));
                query.Selected(new TField("A", "telefono4"));
                query.Selected(new TField("A", "fec_ingreso"));
                query.Selected(new TField("A", "fec_nacimiento"));
                query.Selected(new TField("A", "fec_IniCesantia"));
                query.Selected(new TField("A", "Est_Civil"));
                query.Selected(new TField("A", "Cant_hijos"));
                query.Selected(new TField("A", "estado"));
                query.Selected(new TField("A", "sexo"));
                query.Selected(new TField("A", "email"));
                query.Selected(new TField("A", "Apartado"));
                query.Selected(new TField("A", "nacionalidad"));
                query.Selected(new TField("A", "profesion"));
                query.Selected(new TField("A", "SalarioBase"));
                query.Selected(new TField("A", "SalHora"));
                query.Selected(new TField("A", "SalDia"));
                query.Selected(new TField("A", "DiasVac"));
                query.Selected(new TField("A", "TipoSangre"));
                query.Selected(new TField("A", "IndAdelPorc"));
                query.Selected(new TField("A", "MontoAdelPorc"));
                query.Selected(new TField("A", "TipoBanco"));
                query.Selected(new TField("A", "CuentaBanco"));
                query.Selected(new TField("A", "TipoCtaBanco"));
                query.Selected(new TField("A", "OficCtaBanco"));
                query.Selected(new TField("A", "NumTarjeta"));
                query.Selected(new TField("A", "Marca_Tarjeta"));
                query.Selected(new TField("A", "Asociado"));
                query.Selected(new TField("A", "Cotiza_caja"));
                query.Selected(new TField("A", "Incapacitado"));
                query.Selected(new TField("A", "IndPensionado"));
                query.Selected(new TField("A", "TipoPago"));
                query.Selected(new TField("A", "Fecha_Salida"));
                query.Selected(new TField("A", "Lista_Negra"));
                query.Selected(new TField("A", "area_l"));
                query.Selected(new TField("A", "Depto_l"));
                query.Selected(new TField("A", "Seccion_l"));
                query.Selected(new TField("A", "Oficina_l"));
                query.Selected(new TField("A", "Cta_BAnco"));
                query.Selected(new TField("A", "tipocedula"));
                query.Selected(new TField("A", "pais"));
                query.Selected(new TField("A", "Preliquidado"));
                query.Selected(new TField("A", "Prestamo_Pendiente"));
                query.Selected(new TField("A", "NumeroContratoPC"));
                query.Selected(new TField("A", "MontoMensualPC"));
                query.Selected(new TField("A", "Ahorro_escolar"));
                query.Selected(new TField("A", "ReportarA"));
                query.Selected(new TField("A", "ApruebaAcciones"));
                query.Selected(new TField("A", "Password"));
                query.Selected(new TField("A", "CambiaPassword"));
                query.Selected(new TField("A", "Usuario_Bloqueado"));
                query.Selected(new TField("A", "Email2"));
                query.Selected(new TField("A", "UsuarioLDCOM"));
                query.Selected(new TField("A", "UsuarioLDFAS"));
                query.Selected(new TField("A", "UsuarioOtros"));
                query.Selected(new TField("A", "AportaMagisterio"));
                query.Selected(new TField("A", "TipoSalario"));
                query.Selected(new TField("A", "ReportarARelojMarcador"));
                query.Selected(new TField("A", "UsuarioSistema"));
                query.Selected(new TField("A", "Usuario_Modifica"));
                query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                query.Selected(new TField("A", "Magisterio_Reparto"));
                query.Selected(new TField("B", "Descripcion", "DescripcionPuesto"));
                query.Selected(new TField("C", "Descripcion", "DescripcionTipoP"));
                query.Selected(new TField("D", "Descripcion", "DescripcionArea"));
                query.Selected(new TField("E", "Descripcion", "DescripcionDepto"));
                query.Selected(new TField("F", "Descripcion", "DescripcionSec"));
                query.Selected(new TField("G", "Descripcion", "DescripcionOfic"));

                query.Selected(new TField("A", "Conyuge"));
                query.Selected(new TField("A", "NIT"));
                query.Selected(new TField("A", "Irtra"));
                query.Selected(new TField("A", "Adelanto_Cesantia"));
                query.Selected(new TField("A", "Moneda_Salario"));
                query.Selected(new TField("A", "Salario_Base_Extranjera"));
                query.Selected(new TField("A", "Acumula_Vacaciones"));
                query.Selected(new TField("A", "Acumula_Antiguedad"));
                query.Selected(new TField("A", "Fecha_Antiguedad"));
                query.Selected(new TField("A", "Antiguedad_Reconocida"));
                query.Selected(new TField("", "dbo.FPL_GetSalario(A.Empresa,A.Empleado,'SB')", "SalarioBruto"));

                query.Selected(new TField("A", "ReportaAJefe"));
                // The same name concatenations as in ConsultaEmpleadoPorTipoBancoYTipoPlanilla;
                // NomCompleto2 is also one of the sort keys.
                query.Selected(new TConcat(new TConcat(new TTrim(new TField("A", "Nombre")), new TTrim(new TField("A", "Apellido1")), " "), new TTrim(new TField("A", "Apellido2")), "NomCompleto", " "));
                query.Selected(new TConcat(new TConcat(new TTrim(new TField("A", "Apellido1")), new TTrim(new TField("A", "Apellido2")), " "), new TTrim(new TField("A", "Nombre")), "NomCompleto2", " "));



                if (pParam.TipoColilla == "SAC")
                {
                    // Whole years from A.fecha_antiguedad to C.Hasta of the payroll type: the
                    // month difference is negated, divided by 12.0, rounded up by CEILING and made
                    // positive again, which drops the fraction. Example: 30 months gives -2.5,
                    // ceiling -2, absolute value 2 years.
                    query.Selected(new TField("", "cast(abs(ceiling(-(datediff(MONTH,A.fecha_antiguedad, C.Hasta))/12.0))as int)", "Antiguedad_Empresa"));
                    // Adds Antiguedad_Reconocida years, as months, before the same rounding.
                    // Example: 30 months plus 3 recognised years gives 66 months, -5.5, ceiling
                    // -5, result 5 years.
                    query.Selected(new TField("", "cast(abs(ceiling(-((datediff(MONTH,A.fecha_antiguedad, C.Hasta) + A.Antiguedad_Reconocida * 12.0) /12))) as int)", "Antiguedad_Acumula"));
                }

                if (pParam.TipoColilla == "SHI")
                {
                    // Same formulas as the 'SAC' case, producing the same two columns.
                    query.Selected(new TField("", "cast(abs(ceiling(-(datediff(month,A.fecha_antiguedad, C.Hasta))/12.0)) as int)", "Antiguedad_Empresa"));
                    query.Selected(new TField("", "cast(abs(ceiling(-(datediff(month,A.fecha_antiguedad, C.Hasta) + A.Antiguedad_Reconocida * 12.0)/12.0)) as int)", "Antiguedad_Acumula"));
                }

                if (pParam.TipoColilla == "SAD")
                {
                    // For 'SAD' the SA Valor column is named Monto, which Record_Col reads into
                    // cols.Monto.
                    query.Selected(new TField("SA", "Valor", "Monto"));
                }

                if (pParam.TipoColilla == "SAG")
                {
                    // For 'SAG' five SA columns are selected; Record_Col reads Acumulado, Monto
                    // and Embargo as decimal and Ano and Meses as int, so their column types must
                    // match.
                    query.Selected(new TField("SA", "Acumulado", "Acumulado"));
                    query.Selected(new TField("SA", "Monto", "Monto"));
                    query.Selected(new TField("SA", "Embargo", "Embargo"));
                    query.Selected(new TField("SA", "Ano", "Ano"));
                    query.Selected(new TField("SA", "Meses", "Meses"));
                }


                // Catalog joins are inner joins, so employees lacking any catalog row are left
                // out, as in Listar.
                query.From(new TFrom("PL_Empleados", "A", true));
                query.From(j1);
                query.From(j2);
                query.From(j3);
                query.From(j4);
                query.From(j5);
                query.From(j6);
                query.From(jSalario);


                // Optional employee and location filters behave as in Listar: numbers apply when
                // above 0, text when neither null nor empty.
                if (pParam.Empresa > 0)
                {
                    query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Empleado > 0)
                {
                    query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }

                if (pParam.Cedula != null && pParam.Cedula != "")
                {
                    query.Where(new TField("A", "Cedula"), OperadoresFiltros.Igual, new TValue(pParam.Cedula));
                }

                if (pParam.Nombre != null && pParam.Nombre != "")
                {
                    query.Where(new TField("A", "Nombre"), OperadoresFiltros.Igual, new TValue(pParam.Nombre));
                }

                if (pParam.Apellido1 != null && pParam.Apellido1 != "")
                {
                    query.Where(new TField("A", "Apellido1"), OperadoresFiltros.Igual, new TValue(pParam.Apellido1));
                }

                if (pParam.Area > 0)
                {
                    query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                }

                if (pParam.Depto > 0)
                {
                    query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
                }

                if (pParam.Seccion > 0)
                {
                    query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));
                }

                if (pParam.Oficina > 0)
                {
                    query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(pParam.Oficina));
                }

                // The Estado 'A' filter applies only to 'SAC' and 'SAD'; for 'SHI' and 'SAG'
                // employees in any state can be listed.
                if (pParam.TipoColilla == "SAC" || pParam.TipoColilla == "SAD")
                {
                    query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
                }

                // A positive NumNomina narrows 'SAD' and 'SHI' to one payroll number on the SA
                // rows.
                if (pParam.TipoColilla == "SAD" || pParam.TipoColilla == "SHI")
                {
                    if (pParam.NumNomina > 0)
                    {
                        query.Where(new TField("SA", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                    }
                }

                if (pParam.TipoColilla == "SAG")
                {
                    if (pParam.Anno > 0)
                    {
                        query.Where(new TField("SA", "Ano"), OperadoresFiltros.Igual, new TValue(pParam.Anno2));
                    }
                }

                // With Mensual set, 'SHI' rows are limited by the year and month of SA.Hasta, each
                // part only when above 0.
                if (pParam.TipoColilla == "SHI")
                {
                    if (pParam.Mensual)
                    {
                        if (pParam.Anno > 0)
                        {
                            // DATEPART of SA.Hasta is compared with Anno; with Anno set and Mes 0,
                            // every month of that year qualifies.
                            query.Where(new TDatePart(new TField("SA", "Hasta"), PartOfDate.YYYY, ""), OperadoresFiltros.Igual, new TValue(pParam.Anno));
                        }

                        if (pParam.Mes > 0)
                        {
                            query.Where(new TDatePart(new TField("SA", "Hasta"), PartOfDate.MM, ""), OperadoresFiltros.Igual, new TValue(pParam.Mes));
                        }
                    }

                }

                if (pParam.TipoPlanilla > 0)
                {
                    query.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }


                // Employee and Email must be non-NULL. The two WhereOR conditions test Email and
                // Email2 against the empty string; how they are grouped with the AND filters is
                // decided by TQuery.
                query.Where(new TField("A", "Empleado"), OperadoresFiltros.No_Es_Nulo, null);
                query.Where(new TField("A", "Email"), OperadoresFiltros.No_Es_Nulo, null);

                query.WhereOR(new TField("A", "Email"), OperadoresFiltros.Diferente, new TValue(""));
                query.WhereOR(new TField("a", "Email2"), OperadoresFiltros.Diferente, new TValue(""));


                // Sorted by area, department, section and office, then by surname-first name and
                // finally employee number, so employees with the same name keep a fixed order.
                query.OrdenBy("A", "Area", TipoOrden.Ascendente);
                query.OrdenBy("A", "Depto", TipoOrden.Ascendente);
                query.OrdenBy("A", "Seccion", TipoOrden.Ascendente);
                query.OrdenBy("A", "Oficina", TipoOrden.Ascendente);
                query.OrdenBy("", "NomCompleto2", TipoOrden.Ascendente);
                query.OrdenBy("A", "Empleado", TipoOrden.Ascendente);


                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        this._Eof = false;
                        Clear();
                        this._Data.Tables.Add(query.Data);
                        Record_Load_List();
                        return true;
                    }
                    // No matching employee gives false with this fixed text; a failed Open gives
                    // false with the query's error.
                    this.MsgError = "No hay datos por mostrar";
                    return false;
                }
                else
                    this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Counts active employees of cols.Empresa at exactly the area, department, section and
        /// office held in cols; ConsultaPlazas does the same from parameters. A failed query gives
        /// 0.
        /// </summary>
        public int CantidadPlazas()
        {
            TQuery query = new TQuery(_Transaccion.Conexion);

            // COUNT of A.Empleado, which is not NULL for an existing row, so every matching
            // employee counts once.
            query.Selected(new TCount(new TField("A", "Empleado"), "Plazas"));

            query.From(new TFrom("PL_Empleados", "A", true));

            query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
            query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
            query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(cols.Area));
            query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(cols.Depto));
            query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(cols.Seccion));
            query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(cols.Oficina));

            if (query.Open())
            {
                if (Convert.IsDBNull(query.Data.Rows[0].Field<int>("Plazas")))
                {
                    return 0;
                }
                else
                {
                    return query.Data.Rows[0].Field<int>("Plazas");
                }
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Counts other employees of cols.Empresa, excluding cols.Empleado and any with Estado 'I',
        /// whose Email equals cols.email; a result above 0 means another employee of the company
        /// already uses the address. ConsultaEmpleado reads only the first active match for an
        /// email, so duplicates there decide which record is found.
        /// </summary>
        public int CantidadEmail()
        {
            TQuery query = new TQuery(_Transaccion.Conexion);

            query.Selected(new TCount(new TField("A", "Empleado"), "Emails"));

            query.From(new TFrom("PL_Empleados", "A", true));

            query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.cols.Empresa));
            query.Where(new TField("A", "Estado"), OperadoresFiltros.Diferente, new TValue("I"));
            query.Where(new TField("A", "Email"), OperadoresFiltros.Igual, new TValue(this.cols.email));
            // Excluding the record's own Empleado lets an existing employee keep its address
            // without counting itself; a new record with Empleado 0 compares against everyone.
            query.Where(new TField("A", "Empleado"), OperadoresFiltros.Diferente, new TValue(this.cols.Empleado));

            if (query.Open())
            {
                if (Convert.IsDBNull(query.Data.Rows[0].Field<int>("Emails")))
                {
                    return 0;
                }
                else
                {
                    return query.Data.Rows[0].Field<int>("Emails");
                }
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Runs stored procedure PL_SalEmpleado with Empresa, Empleado and FechaHasta as inputs in
        /// that order; true means the call executed, with MsgError cleared. What it computes is
        /// defined in the procedure.
        /// </summary>
        public bool CalsularSalario(int Empresa, int Empleado, DateTime FechaHasta)
        {
            try
            {
                TStoreProcedure query = new TStoreProcedure(_Transaccion.Conexion);
                // ResultData is false and query.Data is not read afterwards; only success or
                // failure of the call matters.
                query.ResultData = false;
                query.SpName = "PL_SalEmpleado";
                query.Param(new TValue(Empresa), TTipoParamSP.Input);
                query.Param(new TValue(Empleado), TTipoParamSP.Input);
                query.Param(new TValue(FechaHasta), TTipoParamSP.Input);

                if (query.Execute())
                {
                    MsgError = "";
                    return true;
                }

                MsgError = query.MSG_Error;
                return false;

            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Sums PL_LibroSalarios.Ingresos, with NULL as 0, for one active employee over months from
        /// month 7 of pAnoIni to month 6 of pAnoFin. The one-row result is also left in
        /// _Data.Tables after Clear().
        /// </summary>
        public decimal ConsultarBono14(int pEmpresa, int pEmpleado, int pAnoIni, int pAnoFin)
        {
            List<TRegEmpleado> list = new List<TRegEmpleado>();
            try
            {
                TQuery query = new TQuery(_Transaccion.Conexion);
                TJoin j;
                // Inner join, so only months that have PL_LibroSalarios rows contribute to the
                // sum.
                j = new TJoin(TTipoJoin.Inner, "PL_LibroSalarios", "B");
                j.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                j.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("B", "Empleado"));

                query.Selected(new TSum(new TIsNull(new TField("B", "Ingresos"), new TValue("0.0")), "Acumulado"));

                query.From(new TFrom("PL_Empleados", "A", true));
                query.From(j);
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
                // Year and month are combined as Ano * 100 + Mes to compare as one number.
                // Example: pAnoIni N and pAnoFin N+1 give bounds N*100+7 and (N+1)*100+6, which
                // cover twelve months.
                query.Where(new TField("", "Ano * 100 + Mes"), OperadoresFiltros.MayorOIgual, new TValue(((pAnoIni * 100) + 7)));
                query.Where(new TField("", "Ano * 100 + Mes"), OperadoresFiltros.MenorOIgual, new TValue(((pAnoFin * 100) + 6)));

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        this._Eof = false;
                        Clear();
                        this._Data.Tables.Add(query.Data);

                        // With no matching months SUM yields NULL, the decimal cast throws, and
                        // the catch returns 0 with the cast message in MsgError.
                        return (decimal)this._Data.Tables[0].Rows[0][0];
                    }
                    this.MsgError = "No hay datos por mostrar";
                    return 0.0m;
                }
                else
                    this.MsgError = query.MSG_Error;
                return 0.0m;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return 0.0m;
            }
        }

        /// <summary>
        /// Loads into cols one active employee of the given company and payroll type with current
        /// SalarioBase and SalDia and the previous calendar month's values from PL_LibroSalarios:
        /// Ingresos as SalarioBaseAnterior and Ingresos divided by 30 as SalDiaAnterior, falling
        /// back to the current values when that month has no row. Example: Ingresos 450000 gives
        /// SalDiaAnterior 15000.
        /// </summary>
        public bool ConsultarSalarioPorDia(int pEmpresa, int pEmpleado, int pTipoPlanilla)
        {
            List<TRegEmpleado> list = new List<TRegEmpleado>();
            try
            {
                TGetDate glFecha = new TGetDate();

                // AddMonths(-1) handles the year change, so in January both the year and the month
                // refer to December of the year before.
                int anoant = DateTime.Now.AddMonths(-1).Date.Year;
                int mesant = DateTime.Now.AddMonths(-1).Date.Month;

                TQuery query = new TQuery(_Transaccion.Conexion);

                TJoin j;
                // Inner join to PL_TipoJornada requires the employee's TipoJornada to exist there,
                // although none of its columns are selected.
                j = new TJoin(TTipoJoin.Inner, "PL_TipoJornada", "B");
                j.Where(new TField("A", "TipoJornada"), OperadoresFiltros.Igual, new TField("B", "Id"));

                TJoin j2;
                // Left join, so an employee without a salary book row for last month is still
                // returned, with the fallbacks below.
                j2 = new TJoin(TTipoJoin.Left, "PL_LibroSalarios", "C");
                j2.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("C", "Empresa"));
                j2.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("C", "Empleado"));
                j2.Where(new TField("C", "Ano"), OperadoresFiltros.Igual, new TValue(anoant));
                j2.Where(new TField("C", "Mes"), OperadoresFiltros.Igual, new TValue(mesant));

                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "TipoJornada"));
                query.Selected(new TField("A", "SalarioBase"));
                query.Selected(new TField("A", "SalDia"));
                // ISNULL falls back to the current SalarioBase when last month has no
                // PL_LibroSalarios row.
                query.Selected(new TIsNull(new TField("C", "Ingresos"), new TField("A", "SalarioBase"), "SalarioBaseAnterior"));
                query.Selected(new TIsNull(new TField("C", "Ingresos / 30"), new TField("A", "SalDia"), "SalDiaAnterior"));

                query.From(new TFrom("PL_Empleados", "A", true));
                query.From(j2);
                query.From(j);
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
                query.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla));
                query.OrdenBy(new TField("A", "Empleado"), TipoOrden.Ascendente);

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        this._Eof = false;
                        Clear();
                        this._Data.Tables.Add(query.Data);
                        // Record_Load takes the first row; with both keys filtered that is the one
                        // requested employee, whose record replaces cols.
                        Record_Load();

                        return true;
                    }
                    this.MsgError = "No hay datos por mostrar";
                    return false;
                }
                else
                    this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Counts active employees at one exact company and location given as parameters; it does
        /// the same as CantidadPlazas without needing cols. Errors give 0 with MsgError set.
        /// </summary>
        public int ConsultaPlazas(int Empresa, int Area, int Depto, int Seccion, int Oficina)
        {
            try
            {
                TQuery query = new TQuery(_Transaccion.Conexion);

                query.Selected(new TCount(new TValue(1), "Plazas"));

                query.From(new TFrom("PL_Empleados", "A", true));

                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Empresa));
                query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
                query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(Area));
                query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(Depto));
                query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(Seccion));
                query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(Oficina));

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        // COUNT comes back as an int, so the direct unboxing cast works; an
                        // aggregate without GROUP BY always returns one row, so the zero-row
                        // branch is not reached after a successful Open.
                        return (int)query.Data.Rows[0]["Plazas"];
                    }
                    this.MsgError = "No hay datos por mostrar";
                    return 0;
                }
                else
                    this.MsgError = query.MSG_Error;
                return 0;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return 0;
            }
        }

        /// <summary>
        /// True when at least one active employee of Empresa has ReportarA equal to Empleado; false
        /// carries 'No tiene empleados a cargo' or the query error in MsgError.
        /// </summary>
        public bool TieneEmpleadosACargo(int Empresa, int Empleado)
        {
            try
            {
                TQuery query = new TQuery(_Transaccion.Conexion);

                query.Selected(new TField("A", "ReportarA"));

                query.From(new TFrom("PL_Empleados", "A", true));

                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Empresa));
                query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
                query.Where(new TField("A", "ReportarA"), OperadoresFiltros.Igual, new TValue(Empleado));

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        return true;
                    }
                    this.MsgError = "No tiene empleados a cargo";
                    return false;
                }
                else
                    this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Runs RH_Promedio50Semanas through a short T-SQL batch on a new SqlConnection built from
        /// the connection string, and stores the output amount in cols.MontoPromedio50Sem. The
        /// method returns true whenever no exception occurs, even if no row came back and the field
        /// kept its earlier value.
        /// </summary>
        public bool ConsultarPromerio50Semanas(int Empresa, int Empleado, int CantidadDias, DateTime FechaHasta, bool Resultado, int MonedaExtranjera, decimal TipoCambio)
        {
            bool result = false;

            try
            {
                SqlDataReader myReader;
                SqlConnection ConecBD = new SqlConnection(_Transaccion.Conexion.StringDeConexion);
                // The batch declares @Monto, passes it as OUTPUT to the procedure and then selects
                // it, which turns the output parameter into the single column of one result row.
                SqlCommand MyCommand = new SqlCommand("declare @Monto as Money " + Environment.NewLine
                                          + "execute RH_Promedio50Semanas @Empresa, @Empleado, @Monto output, @CantidadDias, @FechaHasta, @Resultado, @MonedaExtranjera, @TipoCambio" + Environment.NewLine
                                           + "Select @Monto ", ConecBD);
                MyCommand.Parameters.AddWithValue("@Empresa", Empresa);
                MyCommand.Parameters.AddWithValue("@Empleado", Empleado);
                MyCommand.Parameters.AddWithValue("@CantidadDias", CantidadDias);
                // FechaHasta is sent as yyyyMMdd text and MonedaExtranjera as the text of its
                // number, leaving their conversion to the server.
                MyCommand.Parameters.AddWithValue("@FechaHasta", FechaHasta.ToString("yyyyMMdd"));
                // The bool Resultado is sent as 1 or 0.
                MyCommand.Parameters.AddWithValue("@Resultado", Resultado ? 1 : 0);
                MyCommand.Parameters.AddWithValue("@MonedaExtranjera", MonedaExtranjera.ToString());
                MyCommand.Parameters.AddWithValue("@TipoCambio", TipoCambio);
                // The connection opens only after every parameter is set; MyCommand already uses
                // ConecBD from its constructor, so the next assignment sets the same connection
                // again.
                ConecBD.Open();
                MyCommand.Connection = ConecBD;
                myReader = MyCommand.ExecuteReader();
                if (myReader.HasRows)
                {
                    while (myReader.Read())
                    {
                        // Each row read overwrites the field, so the last row wins; a NULL @Monto
                        // makes Convert.ToDecimal throw and the method returns false.
                        this.cols.MontoPromedio50Sem = Convert.ToDecimal(myReader[0]);
                    }
                }
                myReader.Close();
                ConecBD.Close();
                result = true;
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Checks whether any employee matches the pParam filters, using the same joins and
        /// optional filters as Listar. It returns true with MsgError 'tiene empleados asociados'
        /// when one does; false with empty MsgError means no match, while false with a message
        /// means the query failed, so callers must look at MsgError.
        /// </summary>
        public bool Empleados_TieneEmpleadosUbicacionBorrar(ParamFilter pParam)
        {
            try
            {
                List<TRegEmpleado> list = new List<TRegEmpleado>();

                TJoin j1;
                j1 = new TJoin(TTipoJoin.Inner, "PL_Puestos", "B");
                j1.Where(new TField("B", "Id"), OperadoresFiltros.Igual, new TField("A", "Puesto"));
                TJoin j2;
                j2 = new TJoin(TTipoJoin.Inner, "PL_TipoPlanilla", "C");
                j2.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j2.Where(new TField("C", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("A", "tipoplanilla"));
                TJoin j3;
                j3 = new TJoin(TTipoJoin.Inner, "PL_Areas", "D");
                j3.Where(new TField("D", "Id"), OperadoresFiltros.Igual, new TField("A", "Area"));
                TJoin j4;
                j4 = new TJoin(TTipoJoin.Inner, "PL_Departamentos", "E");
                j4.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j4.Where(new TField("E", "Area"), OperadoresFiltros.Igual, new TField("A", "Area"));
                j4.Where(new TField("E", "Id"), OperadoresFiltros.Igual, new TField("A", "Depto"));
                TJoin j5;
                j5 = new TJoin(TTipoJoin.Inner, "PL_Secciones", "F");
                j5.Where(new TField("F", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j5.Where(new TField("F", "Area"), OperadoresFiltros.Igual, new TField("A", "Area"));
                j5.Where(new TField("F", "Depto"), OperadoresFiltros.Igual, new TField("A", "Depto"));
                j5.Where(new TField("F", "Id"), OperadoresFiltros.Igual, new TField("A", "Seccion"));
                TJoin j6;
                j6 = new TJoin(TTipoJoin.Inner, "PL_Oficinas", "G");
                j6.Where(new TField("G", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                j6.Where(new TField("G", "Area"), OperadoresFiltros.Igual, new TField("A", "Area"));
                j6.Where(new TField("G", "Depto"), OperadoresFiltros.Igual, new TField("A", "Depto"));
                j6.Where(new TField("G", "Seccion"), OperadoresFiltros.Igual, new TField("A", "Seccion"));
                j6.Where(new TField("G", "Id"), OperadoresFiltros.Igual, new TField("A", "Oficina"));

                TJoin j;
                j = new TJoin(TTipoJoin.Left, "PL_FotoEmpleado", "H");
                j.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("H", "Empresa"));
                j.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("H", "Empleado"));

                TJoin j2m;
                j2m = new TJoin(TTipoJoin.Left, "RH_FotoEmpleado", "I");
                j2m.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("I", "Empresa"));
                j2m.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("I", "Empleado"));

                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "NumAsegurado"));
                query.Selected(new TField("A", "Cedula"));
                query.Selected(new TField("A", "Nombre"));
                query.Selected(new TField("A", "Apellido1"));
                query.Selected(new TField("A", "Apellido2"));
                query.Selected(new TField("A", "Area"));
                query.Selected(new TField("A", "Depto"));
                query.Selected(new TField("A", "Seccion"));
                query.Selected(new TField("A", "Oficina"));

                // The inner catalog joins mean employees lacking a catalog row are not counted,
                // even if their location codes match the filters.
                query.From(new TFrom("PL_Empleados", "A", true));
                query.From(j1);
                query.From(j2);
                query.From(j3);
                query.From(j4);
                query.From(j5);
                query.From(j6);
                query.From(j);
                query.From(j2m);




                if (pParam.Empresa > 0)
                {
                    query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Id > 0)
                {
                    query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                if (pParam.Tipo != null && pParam.Tipo.Trim() != "")
                {
                    query.Where(new TField("A", "estado"), OperadoresFiltros.Igual, new TValue(pParam.Tipo.Trim()));
                }

                if (pParam.Cedula != null && pParam.Cedula != "")
                {
                    query.Where(new TField("A", "Cedula"), OperadoresFiltros.Igual, new TValue(pParam.Cedula));
                }

                if (pParam.Nombre != null && pParam.Nombre != "")
                {
                    query.Where(new TField("A", "Nombre"), OperadoresFiltros.Igual, new TValue(pParam.Nombre));
                }

                if (pParam.Apellido1 != null && pParam.Apellido1 != "")
                {
                    query.Where(new TField("A", "Apellido1"), OperadoresFiltros.Igual, new TValue(pParam.Apellido1));
                }

                if (pParam.Area > 0)
                {
                    query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                }

                if (pParam.Depto > 0)
                {
                    query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
                }

                if (pParam.Seccion > 0)
                {
                    query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));
                }

                if (pParam.Oficina > 0)
                {
                    query.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(pParam.Oficina));
                }

                if (pParam.Categoria > 0)
                {
                    query.Where(new TField("A", "Categoria"), OperadoresFiltros.Igual, new TValue(pParam.Categoria));
                }

                if (pParam.Puesto > 0)
                {
                    query.Where(new TField("A", "Puesto"), OperadoresFiltros.Igual, new TValue(pParam.Puesto));
                }

                // Only RowCount is used; the selected columns are not loaded into cols or
                // ColsList.
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        this.MsgError = "tiene empleados asociados";
                        return true;
                    }

                    this.MsgError = "";
                    return false;

                }
                else
                    this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Converts every row of _Data.Tables[0] and appends it to ColsList. Record_Col creates a
        /// new TRegEmpleado for each row, so list items are separate objects, but it also leaves
        /// cols holding the last row's record.
        /// </summary>
        private void Record_Load_List()
        {

            foreach (DataRow r in this._Data.Tables[0].Rows)
            {
                TRegEmpleado item = new TRegEmpleado();
                item = Record_Col(r);
                ColsList.Add(item);
            }
        }

        /// <summary>
        /// Sets cols to the record built from the first row of _Data.Tables[0]; callers reach it
        /// only after checking that the query returned rows.
        /// </summary>
        private void Record_Load()
        {
            this.cols = new TRegEmpleado();
            this.cols = Record_Col(this._Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps one DataRow to a new TRegEmpleado, assigning it to the cols field as it goes and
        /// returning it. Each column is read only if the row's table has it, otherwise a default
        /// applies: empty text, 0, false or a fixed default date, which lets one mapper serve
        /// queries with different column sets. A column that exists but holds DBNull still throws
        /// for non-nullable types.
        /// </summary>
        private TRegEmpleado Record_Col(DataRow pItem)
        {
            cols = new TRegEmpleado();

            // Empresa and Empleado are read without a Contains check, so every query passed to
            // this mapper must select both.
            cols.Empresa = pItem.Field<int>("Empresa");
            cols.Empleado = pItem.Field<int>("Empleado");
            cols.NumAsegurado = pItem.Table.Columns.Contains("NumAsegurado") ? pItem.Field<string>("NumAsegurado") : "";
            // Looks up 'cedula'; DataTable column lookups fall back to case-insensitive matching,
            // so columns named Cedula or cedula are both found.
            cols.Cedula = pItem.Table.Columns.Contains("cedula") ? pItem.Field<string>("cedula") : "";
            cols.Nombre = pItem.Table.Columns.Contains("Nombre") ? pItem.Field<string>("Nombre") : "";
            cols.Apellido1 = pItem.Table.Columns.Contains("Apellido1") ? pItem.Field<string>("Apellido1") : "";
            cols.Apellido2 = pItem.Table.Columns.Contains("Apellido2") ? pItem.Field<string>("Apellido2") : "";
            cols.Area = pItem.Table.Columns.Contains("Area") ? pItem.Field<int>("Area") : 0;
            cols.Depto = pItem.Table.Columns.Contains("Depto") ? pItem.Field<int>("Depto") : 0;
            cols.Seccion = pItem.Table.Columns.Contains("Seccion") ? pItem.Field<int>("Seccion") : 0;
            cols.Oficina = pItem.Table.Columns.Contains("Oficina") ? pItem.Field<int>("Oficina") : 0;
            cols.TipoPlanilla = pItem.Table.Columns.Contains("TipoPlanilla") ? pItem.Field<int>("TipoPlanilla") : 0;
            cols.TipoPoliza = pItem.Table.Columns.Contains("TipoPoliza") ? pItem.Field<int>("TipoPoliza") : 0;
            cols.Puesto = pItem.Table.Columns.Contains("Puesto") ? pItem.Field<int>("Puesto") : 0;
            cols.Categoria = pItem.Table.Columns.Contains("Categoria") ? pItem.Field<int>("Categoria") : 0;
            cols.TipoSeguro = pItem.Table.Columns.Contains("TipoSeguro") ? pItem.Field<int>("TipoSeguro") : 0;
            cols.TipoJornada = pItem.Table.Columns.Contains("TipoJornada") ? pItem.Field<int>("TipoJornada") : 0;
            cols.Direccion = pItem.Table.Columns.Contains("Direccion") ? pItem.Field<string>("Direccion") : "";
            cols.telefono1 = pItem.Table.Columns.Contains("telefono1") ? pItem.Field<string>("telefono1") : "";
            cols.telefono2 = pItem.Table.Columns.Contains("telefono2") ? pItem.Field<string>("telefono2") : "";
            cols.telefono3 = pItem.Table.Columns.Contains("telefono3") ? pItem.Field<string>("telefono3") : "";
            cols.telefono4 = pItem.Table.Columns.Contains("telefono4") ? pItem.Field<string>("telefono4") : "";
            // Dates absent from the query get a fixed default date rather than DateTime.MinValue;
            // a selected but NULL date still throws.
            cols.fec_ingreso = pItem.Table.Columns.Contains("fec_ingreso") ? pItem.Field<DateTime>("fec_ingreso") : DateTime.Parse("1900/01/01");
            cols.fec_nacimiento = pItem.Table.Columns.Contains("fec_nacimiento") ? pItem.Field<DateTime>("fec_nacimiento") : DateTime.Parse("1900/01/01");
            cols.fec_IniCesantia = pItem.Table.Columns.Contains("fec_IniCesantia") ? pItem.Field<DateTime>("fec_IniCesantia") : DateTime.Parse("1900/01/01");
            cols.Est_Civil = pItem.Table.Columns.Contains("Est_Civil") ? pItem.Field<int>("Est_Civil") : 0;
            cols.Cant_hijos = pItem.Table.Columns.Contains("Cant_hijos") ? pItem.Field<int>("Cant_hijos") : 0;
            cols.Estado = pItem.Table.Columns.Contains("estado") ? pItem.Field<string>("estado") : "";
            cols.sexo = pItem.Table.Columns.Contains("sexo") ? pItem.Field<string>("sexo") : "";
            cols.email = pItem.Table.Columns.Contains("email") ? pItem.Field<string>("email") : "";
            cols.Apartado = pItem.Table.Columns.Contains("Apartado") ? pItem.Field<string>("Apartado") : "";
            cols.nacionalidad = pItem.Table.Columns.Contains("nacionalidad") ? pItem.Field<string>("nacionalidad") : "";
            cols.profesion = pItem.Table.Columns.Contains("profesion") ? pItem.Field<string>("profesion") : "";
            // Money and decimal columns arrive as decimal, matching Field<decimal>; absent ones
            // default to 0.
            cols.SalarioBase = pItem.Table.Columns.Contains("SalarioBase") ? pItem.Field<decimal>("SalarioBase") : 0;
            cols.SalHora = pItem.Table.Columns.Contains("SalHora") ? pItem.Field<decimal>("SalHora") : 0;
            cols.SalDia = pItem.Table.Columns.Contains("SalDia") ? pItem.Field<decimal>("SalDia") : 0;
            cols.DiasVac = pItem.Table.Columns.Contains("DiasVac") ? pItem.Field<decimal>("DiasVac") : 0;
            cols.TipoSangre = pItem.Table.Columns.Contains("TipoSangre") ? pItem.Field<int>("TipoSangre") : 0;
            cols.IndAdelPorc = pItem.Table.Columns.Contains("IndAdelPorc") ? pItem.Field<bool>("IndAdelPorc") : false;
            cols.MontoAdelPorc = pItem.Table.Columns.Contains("MontoAdelPorc") ? pItem.Field<decimal>("MontoAdelPorc") : 0;
            cols.TipoBanco = pItem.Table.Columns.Contains("TipoBanco") ? pItem.Field<string>("TipoBanco") : "";
            cols.CuentaBanco = pItem.Table.Columns.Contains("CuentaBanco") ? pItem.Field<string>("CuentaBanco") : "";
            cols.TipoCtaBanco = pItem.Table.Columns.Contains("TipoCtaBanco") ? pItem.Field<int>("TipoCtaBanco") : 0;
            cols.OficCtaBanco = pItem.Table.Columns.Contains("OficCtaBanco") ? pItem.Field<string>("OficCtaBanco") : "";
            cols.NumTarjeta = pItem.Table.Columns.Contains("NumTarjeta") ? pItem.Field<string>("NumTarjeta") : "";
            cols.Marca_Tarjeta = pItem.Table.Columns.Contains("Marca_Tarjeta") ? pItem.Field<bool>("Marca_Tarjeta") : false;
            cols.Asociado = pItem.Table.Columns.Contains("Asociado") ? pItem.Field<bool>("Asociado") : false;
            cols.Cotiza_caja = pItem.Table.Columns.Contains("Cotiza_caja") ? pItem.Field<bool>("Cotiza_caja") : false;
            // Incapacitado is read as a string, matching the text comparison with '0' used for
            // file type 1.
            cols.Incapacitado = pItem.Table.Columns.Contains("Incapacitado") ? pItem.Field<string>("Incapacitado") : "";
            cols.IndPensionado = pItem.Table.Columns.Contains("IndPensionado") ? pItem.Field<bool>("IndPensionado") : false;
            cols.TipoPago = pItem.Table.Columns.Contains("TipoPago") ? pItem.Field<int>("TipoPago") : 0;
            // Fecha_Salida and the four *_l location fields use nullable Field<T>, so a NULL value
            // yields null instead of throwing, while an absent column gives the fixed default date
            // or 0.
            cols.Fecha_Salida = pItem.Table.Columns.Contains("Fecha_Salida") ? pItem.Field<DateTime?>("Fecha_Salida") : DateTime.Parse("1900/01/01");
            cols.Lista_Negra = pItem.Table.Columns.Contains("Lista_Negra") ? pItem.Field<bool>("Lista_Negra") : false;
            cols.area_l = pItem.Table.Columns.Contains("area_l") ? pItem.Field<int?>("area_l") : 0;
            cols.Depto_l = pItem.Table.Columns.Contains("Depto_l") ? pItem.Field<int?>("Depto_l") : 0;
            cols.Seccion_l = pItem.Table.Columns.Contains("Seccion_l") ? pItem.Field<int?>("Seccion_l") : 0;
            cols.Oficina_l = pItem.Table.Columns.Contains("Oficina_l") ? pItem.Field<int?>("Oficina_l") : 0;
            cols.Cta_BAnco = pItem.Table.Columns.Contains("Cta_BAnco") ? pItem.Field<string>("Cta_BAnco") : "";
            cols.tipocedula = pItem.Table.Columns.Contains("tipocedula") ? pItem.Field<int>("tipocedula") : 0;
            cols.pais = pItem.Table.Columns.Contains("pais") ? pItem.Field<string>("pais") : "";
            cols.Preliquidado = pItem.Table.Columns.Contains("Preliquidado") ? pItem.Field<bool>("Preliquidado") : false;
            cols.Prestamo_Pendiente = pItem.Table.Columns.Contains("Prestamo_Pendiente") ? pItem.Field<bool>("Prestamo_Pendiente") : false;
            cols.NumeroContratoPC = pItem.Table.Columns.Contains("NumeroContratoPC") ? pItem.Field<string>("NumeroContratoPC") : "";
            cols.MontoMensualPC = pItem.Table.Columns.Contains("MontoMensualPC") ? pItem.Field<decimal>("MontoMensualPC") : 0;
            cols.Ahorro_escolar = pItem.Table.Columns.Contains("Ahorro_escolar") ? pItem.Field<bool>("Ahorro_escolar") : false;
            cols.ReportarA = pItem.Table.Columns.Contains("ReportarA") ? pItem.Field<int>("ReportarA") : 0;
            cols.ApruebaAcciones = pItem.Table.Columns.Contains("ApruebaAcciones") ? pItem.Field<bool>("ApruebaAcciones") : false;
            cols.Password = pItem.Table.Columns.Contains("Password") ? pItem.Field<string>("Password") : "";
            cols.CambiaPassword = pItem.Table.Columns.Contains("CambiaPassword") ? pItem.Field<bool>("CambiaPassword") : false;
            cols.Usuario_Bloqueado = pItem.Table.Columns.Contains("Usuario_Bloqueado") ? pItem.Field<bool>("Usuario_Bloqueado") : false;
            cols.Email2 = pItem.Table.Columns.Contains("Email2") ? pItem.Field<string>("Email2") : "";
            cols.UsuarioLDCOM = pItem.Table.Columns.Contains("UsuarioLDCOM") ? pItem.Field<string>("UsuarioLDCOM") : "";
            cols.UsuarioLDFAS = pItem.Table.Columns.Contains("UsuarioLDFAS") ? pItem.Field<string>("UsuarioLDFAS") : "";
            cols.UsuarioOtros = pItem.Table.Columns.Contains("UsuarioOtros") ? pItem.Field<string>("UsuarioOtros") : "";
            cols.AportaMagisterio = pItem.Table.Columns.Contains("AportaMagisterio") ? pItem.Field<bool>("AportaMagisterio") : false;
            // Field<short> needs the column to hold Int16 values; an Int32 value would not unbox
            // to short and would throw.
            cols.TipoSalario = pItem.Table.Columns.Contains("TipoSalario") ? pItem.Field<short>("TipoSalario") : (short)0;
            cols.ReportarARelojMarcador = pItem.Table.Columns.Contains("ReportarARelojMarcador") ? pItem.Field<int>("ReportarARelojMarcador") : 0;
            cols.UsuarioSistema = pItem.Table.Columns.Contains("UsuarioSistema") ? pItem.Field<string>("UsuarioSistema") : "";
            cols.Usuario_Modifica = pItem.Table.Columns.Contains("Usuario_Modifica") ? pItem.Field<string>("Usuario_Modifica") : "";
            cols.Usuario_Fecha_Actualiza = pItem.Table.Columns.Contains("Usuario_Fecha_Actualiza") ? pItem.Field<DateTime>("Usuario_Fecha_Actualiza") : DateTime.Parse("1900/01/01");
            cols.Magisterio_Reparto = pItem.Table.Columns.Contains("Magisterio_Reparto") ? pItem.Field<bool>("Magisterio_Reparto") : false;
            cols.DescripcionPuesto = pItem.Table.Columns.Contains("DescripcionPuesto") ? pItem.Field<string>("DescripcionPuesto") : "";
            cols.DescripcionTipoP = pItem.Table.Columns.Contains("DescripcionTipoP") ? pItem.Field<string>("DescripcionTipoP") : "";
            cols.DescripcionArea = pItem.Table.Columns.Contains("DescripcionArea") ? pItem.Field<string>("DescripcionArea") : "";
            cols.DescripcionDepto = pItem.Table.Columns.Contains("DescripcionDepto") ? pItem.Field<string>("DescripcionDepto") : "";
            cols.DescripcionSec = pItem.Table.Columns.Contains("DescripcionSec") ? pItem.Field<string>("DescripcionSec") : "";
            cols.DescripcionOfic = pItem.Table.Columns.Contains("DescripcionOfic") ? pItem.Field<string>("DescripcionOfic") : "";
            cols.Conyuge = pItem.Table.Columns.Contains("Conyuge") ? pItem.Field<string>("Conyuge") : "";
            cols.NIT = pItem.Table.Columns.Contains("NIT") ? pItem.Field<string>("NIT") : "";
            cols.Irtra = pItem.Table.Columns.Contains("Irtra") ? pItem.Field<string>("Irtra") : "";
            cols.Adelanto_Cesantia = pItem.Table.Columns.Contains("Adelanto_Cesantia") ? pItem.Field<bool>("Adelanto_Cesantia") : false;
            cols.Moneda_Salario = pItem.Table.Columns.Contains("Moneda_Salario") ? pItem.Field<int>("Moneda_Salario") : 0;
            cols.Salario_Base_Extranjera = pItem.Table.Columns.Contains("Salario_Base_Extranjera") ? pItem.Field<decimal>("Salario_Base_Extranjera") : 0;
            cols.Acumula_Vacaciones = pItem.Table.Columns.Contains("Acumula_Vacaciones") ? pItem.Field<int>("Acumula_Vacaciones") : 0;
            cols.Acumula_Antiguedad = pItem.Table.Columns.Contains("Acumula_Antiguedad") ? pItem.Field<bool>("Acumula_Antiguedad") : false;
            cols.Fecha_Antiguedad = pItem.Table.Columns.Contains("Fecha_Antiguedad") ? pItem.Field<DateTime>("Fecha_Antiguedad") : DateTime.Parse("1900/01/01");
            cols.Antiguedad_Reconocida = pItem.Table.Columns.Contains("Antiguedad_Reconocida") ? pItem.Field<int>("Antiguedad_Reconocida") : 0;
            // SalarioBruto, NomCompleto, NomCompleto2, Monto and the fields below appear only in
            // the queries that add them; records from other queries keep their defaults.
            cols.SalarioBruto = pItem.Table.Columns.Contains("SalarioBruto") ? pItem.Field<decimal>("SalarioBruto") : 0;
            cols.NomCompleto = pItem.Table.Columns.Contains("NomCompleto") ? pItem.Field<string>("NomCompleto") : "";
            cols.NomCompleto2 = pItem.Table.Columns.Contains("NomCompleto2") ? pItem.Field<string>("NomCompleto2") : "";
            cols.Monto = pItem.Table.Columns.Contains("Monto") ? pItem.Field<decimal>("Monto") : 0;
            cols.Antiguedad_Empresa = pItem.Table.Columns.Contains("Antiguedad_Empresa") ? pItem.Field<int>("Antiguedad_Empresa") : 0;
            cols.Antiguedad_Acumula = pItem.Table.Columns.Contains("Antiguedad_Acumula") ? pItem.Field<int>("Antiguedad_Acumula") : 0;
            cols.Acumulado = pItem.Table.Columns.Contains("Acumulado") ? pItem.Field<decimal>("Acumulado") : 0;
            cols.Embargo = pItem.Table.Columns.Contains("Embargo") ? pItem.Field<decimal>("Embargo") : 0;
            cols.Ano = pItem.Table.Columns.Contains("Ano") ? pItem.Field<int>("Ano") : 0;
            cols.Meses = pItem.Table.Columns.Contains("Meses") ? pItem.Field<int>("Meses") : 0;
            cols.RHUbicacionFotos = pItem.Table.Columns.Contains( "RHUbicacionFotos" ) ? pItem.Field<string>( "RHUbicacionFotos" ) : "";
            cols.UbicacionFotos = pItem.Table.Columns.Contains( "UbicacionFotos" ) ? pItem.Field<string>( "UbicacionFotos" ) : "";
            // Fecha_Actualizacion is the PL_FotoEmpleado date and becomes FechaFoto, the value
            // RHFoto compares against; Fecha_ActualizacionRH is the RH_FotoEmpleado date.
            cols.FechaFoto = pItem.Table.Columns.Contains( "Fecha_Actualizacion" ) ? pItem.Field<DateTime>( "Fecha_Actualizacion" ) : DateTime.Parse( "1900/01/01" );
            cols.FechaFotoRH = pItem.Table.Columns.Contains( "Fecha_ActualizacionRH" ) ? pItem.Field<DateTime>( "Fecha_ActualizacionRH" ) : DateTime.Parse( "1900/01/01" );
            cols.SalarioBaseAnterior = pItem.Table.Columns.Contains( "SalarioBaseAnterior" ) ? pItem.Field<decimal>( "SalarioBaseAnterior" ) : 0;
            cols.SalDiaAnterior = pItem.Table.Columns.Contains( "SalDiaAnterior" ) ? pItem.Field<decimal>( "SalDiaAnterior" ) : 0;
            // ReportaAJefe is read as a non-nullable int, like ReportarA; absent columns default
            // to 0.
            cols.ReportaAJefe = pItem.Table.Columns.Contains( "ReportaAJefe" ) ? pItem.Field<int>( "ReportaAJefe" ) : 0;


            // Returns the same object now held in cols, so the caller's record and cols are one
            // instance.
            return cols;
        }

        /// <summary>
        /// Gets the next employee number from stored procedure PL_ConsecutivoWeb, passing 999999
        /// and 'Empleado' as its two inputs, and returns the first column of its first row. It
        /// returns -1 with MsgError set when the call fails or throws, and adds the procedure's
        /// result table to _Data as Consecutivo.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int result = -1;
                TStoreProcedure query = new TStoreProcedure(_Transaccion.Conexion);
                query.ResultData = true;
                query.SpName = "PL_ConsecutivoWeb";
                query.Param(new TValue(999999), TTipoParamSP.Input);
                query.Param(new TValue("Empleado"), TTipoParamSP.Input);

                if (query.Execute())
                {
                    query.Data.TableName = "Consecutivo";
                    this._Data.Tables.Add(query.Data);
                    // Field<int>(0) takes column zero of the first row, so the procedure must
                    // return an int there; no row at all throws and the catch returns -1.
                    result = query.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    this.MsgError = query.MSG_Error;
                    result = -1;
                }
                return result;
            }
            catch (Exception ex)
            {
                this.MsgError = ex.Message;
                return -1;
            }
        }


        /// <summary>
        /// Calls PL_GetSalario through a T-SQL batch on its own SqlConnection and returns its money
        /// output for the employee and pTipoSalario. When no row is read it returns the starting
        /// value 0.1; any exception also returns 0.1 with MsgError set.
        /// </summary>
        public decimal SalarioBruto(int pEmpresa, int pEmpleado, string pTipoSalario)
        {
            try
            {
                decimal mSal = 0.1m;
                SqlDataReader myReader;
                SqlConnection ConecBD = new SqlConnection(_Transaccion.Conexion.StringDeConexion);
                // As in ConsultarPromerio50Semanas, the batch declares a money variable, passes it
                // as OUTPUT and selects it so the reader can fetch the value.
                SqlCommand MyCommand = new SqlCommand("declare @Salarios as money " + Environment.NewLine
                                                      + "execute PL_GetSalario @Empresa, @Empleado, @TipoSalario,  @Salarios output"
                                                       + Environment.NewLine + "Select @Salarios ", ConecBD);
                MyCommand.Parameters.AddWithValue("@Empresa", pEmpresa);
                MyCommand.Parameters.AddWithValue("@Empleado", pEmpleado);
                // A null parameter value would leave @TipoSalario unsent, so a null pTipoSalario
                // is replaced by an empty string; the object cast lets the ?? operator combine the
                // two.
                MyCommand.Parameters.AddWithValue("@TipoSalario", (object)pTipoSalario ?? "");
                ConecBD.Open();
                MyCommand.Connection = ConecBD;
                myReader = MyCommand.ExecuteReader();
                if (myReader.HasRows)
                {
                    while (myReader.Read())
                    {
                        // GetValue(0) reads the selected output; a NULL output makes
                        // Convert.ToDecimal throw, which ends in the catch with 0.1.
                        mSal = Convert.ToDecimal(myReader.GetValue(0));
                    }
                }
                myReader.Close();
                ConecBD.Close();
                return mSal;
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return 0.1m;
            }
        }
    }
}
