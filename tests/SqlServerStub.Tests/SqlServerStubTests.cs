/*
 * Runs SQL through ADO.NET against the server named by the connection string and checks what comes
 * back: column names, CLR types, values, row counts and error numbers. Each test opens its own
 * connection with Open, rebuilds its tables with CreateTable, then sends statements through Run,
 * Select or a hand-built SqlCommand. The helpers share only the static connection string, so tests
 * do not depend on one another's connections. Drop-then-create keeps reruns starting from empty
 * tables with identities back at 1. Several checks depend on earlier steps of the same test, so
 * statements within a test must keep their order.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Xunit;

namespace SqlServerStub.Tests
{
    // Each test goes through a real SqlConnection to the stand-in that stubs/SqlServer/start.sh started.
    public class SqlServerStubTests
    {
        /// <summary>
        /// Read once per process: the SQLSTANDIN_CONNECTION environment variable wins, otherwise a
        /// local address on port 1433 with a five-second connect timeout is used.
        /// </summary>
        static readonly string ConnectionString = Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION")
            ?? "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5";

        /// <summary>
        /// Returns an already opened connection; the caller owns it and disposes it, which every
        /// test does with a using block.
        /// </summary>
        static SqlConnection Open()
        {
            var connection = new SqlConnection(ConnectionString);
            connection.Open();
            return connection;
        }

        static void Run(SqlConnection connection, string sql)
        {
            // The affected-row count is discarded; a server error surfaces here as SqlException,
            // which the error tests catch through Assert.Throws.
            using (var command = new SqlCommand(sql, connection)) command.ExecuteNonQuery();
        }

        /// <summary>
        /// Buffers a query result into a DataTable; column names and CLR types come from the
        /// reader's schema, so assertions on row values also check the types the server reports.
        /// </summary>
        static DataTable Select(SqlConnection connection, string sql)
        {
            var table = new DataTable();
            using (var command = new SqlCommand(sql, connection))
            using (var reader = command.ExecuteReader()) table.Load(reader);
            return table;
        }

        static void CreateTable(SqlConnection connection, string name)
        {
            // Dropping first makes reruns start empty and restarts the identity, so the first
            // inserted row always gets Id 1, which several assertions expect.
            Run(connection, "DROP TABLE IF EXISTS " + name);
            // Defines ten columns, with Activo the only NOT NULL one besides the identity key. The
            // text ends with a GO line, as scripts are written, and the server is expected to
            // accept it.
            Run(connection, "CREATE TABLE [dbo].[" + name + "] (Id int IDENTITY(1,1) NOT NULL, Nombre varchar(50) NULL, " +
                "Activo bit NOT NULL, Monto money NULL, Fecha datetime NULL, Dia date NULL, Peso float NULL, Nivel tinyint NULL, Total decimal(18,2) NULL, " +
                "Foto varbinary(max) NULL, CONSTRAINT [PK_" + name + "] PRIMARY KEY CLUSTERED ([Id] ASC)) ON [PRIMARY]\r\nGO");
        }

        [Fact]
        public void TableDefinitionLiteralsAndColumnTypes()
        {
            using (var connection = Open())
            {
                CreateTable(connection, "Stub_Tipos");
                // The date literals use the unseparated yyyymmdd form, and Foto is left out, so it
                // stays null.
                Run(connection, "Insert Into dbo.Stub_Tipos (Nombre, Activo, Monto, Fecha, Dia, Peso, Nivel, Total) " +
                    "Values ('Ana', 1, 12.5, '20240105 10:11:12', '20240106', 1.25, 7, 3.10)");
                // The NOLOCK hint and the alias must be accepted; Select * returns the columns in
                // the order CreateTable declared them.
                var row = Select(connection, "Select * From dbo.Stub_Tipos A WITH(NOLOCK) Where A.Activo = 1").Rows[0];
                Assert.Equal("Id", row.Table.Columns[0].ColumnName);
                // int arrives as a boxed Int32, and the value is 1 because the table was just
                // recreated.
                Assert.Equal(1, row["Id"]);
                Assert.Equal("Ana", row["Nombre"]);
                Assert.Equal(true, row["Activo"]);
                // money reads back as decimal; decimal equality ignores scale, so 12.5m matches
                // 12.5000.
                Assert.Equal(12.5m, row["Monto"]);
                Assert.Equal(new DateTime(2024, 1, 5, 10, 11, 12), row["Fecha"]);
                // A date column reads as DateTime at midnight.
                Assert.Equal(new DateTime(2024, 1, 6), row["Dia"]);
                // float maps to double and tinyint to byte, hence the byte cast on 7.
                Assert.Equal(1.25, row["Peso"]);
                Assert.Equal((byte)7, row["Nivel"]);
                Assert.Equal(3.10m, row["Total"]);
                // A column never set comes back as DBNull.Value, not null.
                Assert.Equal(DBNull.Value, row["Foto"]);
            }
        }

        [Fact]
        public void FunctionsConversionsAndTextComparisons()
        {
            using (var connection = Open())
            {
                CreateTable(connection, "Stub_Funciones");
                // Monto is left null here, so the ISNULL check below exercises the fallback.
                Run(connection, "Insert Into dbo.Stub_Funciones (Nombre, Activo, Fecha) Values ('Ana', 0, '20240105 08:09:10')");
                // Grouping by every non-aggregate column folds the one row into one group. The
                // WHERE compares 'ANA' and 'an%' with 'Ana', so both comparisons must ignore case.
                var row = Select(connection,
                    "Select Convert(VarChar(10), A.Fecha, 112) F112, Convert(VarChar(10), A.Fecha, 103) F103, Convert(VarChar(10), A.Fecha, 101) F101, " +
                    "Convert(VarChar(8), A.Fecha, 108) F108, CONVERT(VARCHAR(9), A.Fecha, 6) F6, Convert(VarChar(12), A.Fecha, 114) F114, " +
                    "Convert(VarChar(10), A.Fecha, 105) F105, Convert(VarChar(19), A.Fecha, 120) F120, CONVERT(INT, '42') Numero, " +
                    "CAST (A.Activo as Int) Entero, DateAdd(day, 30, A.Fecha) Vence, DatePart(month, A.Fecha) Mes, DateDiff(day, A.Fecha, '20240110') Dias, " +
                    "isNull(A.Monto, 0) Monto, A.Nombre + ' ' + [Nombre] Doble, getdate() Ahora, COUNT(A.Id), DatePart(isoww, '20210103') Semana, " +
                    "DATEPART (ISO_WEEK, A.Fecha) SemanaIso, Convert(VarChar(10), '20240105 08:09:10', 112) Texto, (A.Activo & A.Activo) Ambos " +
                    "From dbo.Stub_Funciones A WITH(NOLOCK) Where A.Nombre = 'ANA' And A.Nombre Like 'an%' And A.Activo = 0 " +
                    "Group By A.Fecha, A.Activo, A.Monto, A.Nombre").Rows[0];
                Assert.Equal("20240105", row["F112"]);
                // Style 103 is day/month/year, while 101 below is month/day/year.
                Assert.Equal("05/01/2024", row["F103"]);
                Assert.Equal("01/05/2024", row["F101"]);
                Assert.Equal("08:09:10", row["F108"]);
                // Style 6 gives day, abbreviated month and two-digit year.
                Assert.Equal("05 Jan 24", row["F6"]);
                Assert.Equal("08:09:10:000", row["F114"]);
                Assert.Equal("05-01-2024", row["F105"]);
                Assert.Equal("2024-01-05 08:09:10", row["F120"]);
                Assert.Equal(42, row["Numero"]);
                Assert.Equal(0, row["Entero"]);
                // Adding 30 days to January 5 runs past January's 31 days: 5 + 30 = 35, so
                // February 4, with the time kept.
                Assert.Equal(new DateTime(2024, 2, 4, 8, 9, 10), row["Vence"]);
                Assert.Equal(1, row["Mes"]);
                // DateDiff counts day boundaries crossed from January 5 to January 10, so 5.
                Assert.Equal(5, row["Dias"]);
                // The null Monto falls back to 0 and keeps the money type, so it reads as 0m.
                Assert.Equal(0m, row["Monto"]);
                Assert.Equal("Ana Ana", row["Doble"]);
                // getdate is compared with the client's clock, so the server and the test machine
                // must agree within a minute.
                Assert.True(Math.Abs(((DateTime)row["Ahora"] - DateTime.Now).TotalMinutes) < 1);
                // COUNT(A.Id) has no alias, so DataTable.Load names it Column1. Counting the
                // select list from zero, it sits at position 16, after Ahora.
                Assert.Equal("Column1", row.Table.Columns[16].ColumnName);
                Assert.Equal(1, row[16]);
                // January 3, 2021 is a Sunday, and January 1, 2021 was a Friday, so under ISO
                // rules it belongs to week 53 of 2020.
                Assert.Equal(53, row["Semana"]);
                // January 1, 2024 was a Monday, so January 5 falls in ISO week 1.
                Assert.Equal(1, row["SemanaIso"]);
                // The source here is a string, not a date, so the style is ignored and the text is
                // cut to ten characters: "20240105 0".
                Assert.Equal("20240105 0", row["Texto"]);
                // 0 & 0 on bit columns stays bit and reads as false.
                Assert.Equal(false, row["Ambos"]);
            }
        }

        [Fact]
        public void CatalogViewsNameTheColumnsAsCreated()
        {
            using (var connection = Open())
            {
                // The view is dropped before its table is rebuilt so that CREATE VIEW below does
                // not collide with a copy left by an earlier run.
                Run(connection, "DROP VIEW IF EXISTS Stub_Catalogo_Vista");
                CreateTable(connection, "Stub_Catalogo");
                Run(connection, "CREATE VIEW Stub_Catalogo_Vista AS Select Id, Nombre From Stub_Catalogo");
                var names = new List<string>();
                // Type 'U' restricts sys.objects to user tables; the join on object_id lists that
                // table's columns.
                foreach (DataRow row in Select(connection, "select c.name Columna from sys.objects o inner join sys.columns c ON o.object_id = c.object_id where o.type='U' and o.name = 'Stub_Catalogo'").Rows)
                    names.Add((string)row["Columna"]);
                Assert.Contains("Nombre", names);
                // Ten matches the ten columns CreateTable defines.
                Assert.Equal(10, names.Count);
                // The view selects only Id and Nombre, so INFORMATION_SCHEMA reports exactly two
                // columns for it.
                Assert.Equal(2, Select(connection, "select c.COLUMN_NAME Columna from INFORMATION_SCHEMA.VIEWS v inner join INFORMATION_SCHEMA.COLUMNS c " +
                    "on c.TABLE_SCHEMA = v.TABLE_SCHEMA and c.TABLE_NAME = v.TABLE_NAME where v.TABLE_NAME = 'Stub_Catalogo_Vista'").Rows.Count);
                // A correlated = ALL subquery over the msdb job tables must parse and run, and it
                // must return no rows.
                Assert.Equal(0, Select(connection, "Select J.Job_id, H.Step_Name From msdb.dbo.sysjobhistory H, msdb.dbo.sysjobs J Where H.Job_id = J.Job_id " +
                    "and H.instance_id = All (Select Top 1 Instance_id From msdb.dbo.sysjobhistory Where msdb.dbo.sysjobhistory.Job_id = J.Job_id Order by instance_id Desc)").Rows.Count);
                // a table made without CREATE TABLE is read while its result is open
                Run(connection, "DROP TABLE IF EXISTS Stub_Catalogo_Copia");
                // Copies from the just-created, empty table, so the copy has no rows either.
                Run(connection, "Select Id, Nombre Into Stub_Catalogo_Copia From Stub_Catalogo");
                Assert.Equal(0, Select(connection, "Select * From Stub_Catalogo_Copia").Rows.Count);
            }
        }

        [Fact]
        public void RowcountTopIdentityAndCrossApply()
        {
            using (var connection = Open())
            {
                CreateTable(connection, "Stub_Filas");
                // Four inserts into a fresh table produce Ids 1 through 4.
                for (int i = 1; i <= 4; i++)
                    Run(connection, "Insert Into dbo.Stub_Filas (Nombre, Activo) Values ('N" + i + "', 1)");
                // IDENT_CURRENT returns a numeric, which arrives as decimal, so 4m and not 4.
                Assert.Equal(4m, Select(connection, "Select IDENT_CURRENT('dbo.Stub_Filas') Ultimo").Rows[0]["Ultimo"]);
                // @@IDENTITY is also numeric and reflects the last insert on this connection.
                Assert.Equal(4m, Select(connection, "Select @@IDENTITY").Rows[0][0]);
                // SET ROWCOUNT is session state: it caps every later result on this connection
                // until it is reset with 0. The padding spaces must be tolerated.
                Run(connection, " Set Rowcount 2 ");
                Assert.Equal(2, Select(connection, "Select Id From dbo.Stub_Filas").Rows.Count);
                Assert.Equal(2, Select(connection, "Select Nombre From dbo.Stub_Filas").Rows.Count);
                Run(connection, "Set Rowcount 0");
                Assert.Equal(4, Select(connection, "Select Id From dbo.Stub_Filas").Rows.Count);
                // TOP 1 limits only the outer query; the scalar subquery orders by Id descending,
                // so it picks N4.
                var top = Select(connection, "Select TOP 1 Id, (Select TOP 1 B.Nombre From dbo.Stub_Filas B Order By B.Id Desc) Ultimo From dbo.Stub_Filas Order By Id");
                Assert.Equal(1, top.Rows.Count);
                Assert.Equal("N4", top.Rows[0]["Ultimo"]);
                // For A.Id = 1, the smallest Id greater than 1 is 2, which is what the first row
                // carries.
                var applied = Select(connection, "Select A.Id, X.Siguiente From dbo.Stub_Filas A CROSS APPLY (Select MIN(B.Id) Siguiente From dbo.Stub_Filas B Where B.Id > A.Id) X Order By A.Id");
                Assert.Equal(2, applied.Rows[0]["Siguiente"]);
            }
        }

        [Fact]
        public void ParameterisedCommand()
        {
            using (var connection = Open())
            {
                CreateTable(connection, "Stub_Parametros");
                // O'Neil contains a quote, and passing it as a parameter keeps it out of the SQL
                // text.
                using (var command = new SqlCommand("Insert Into Stub_Parametros (Nombre, Activo, Fecha, Total, Foto) Values (@Nombre, @Activo, @Fecha, @Total, @Foto)", connection))
                {
                    command.Parameters.AddWithValue("@Nombre", "O'Neil");
                    command.Parameters.AddWithValue("@Activo", true);
                    command.Parameters.AddWithValue("@Fecha", new DateTime(2024, 3, 4, 5, 6, 7));
                    command.Parameters.AddWithValue("@Total", 9.75m);
                    // Size -1 declares the parameter as varbinary(max).
                    command.Parameters.Add("@Foto", SqlDbType.VarBinary, -1).Value = new byte[] { 1, 2, 3 };
                    // ExecuteNonQuery returns the affected-row count, so one inserted row gives 1.
                    Assert.Equal(1, command.ExecuteNonQuery());
                }
                // The Fecha filter only matches if the datetime parameter round-trips exactly to
                // the stored value.
                using (var command = new SqlCommand("Select Nombre, Foto From Stub_Parametros Where Activo = @Activo And Fecha = @Fecha", connection))
                {
                    command.Parameters.AddWithValue("@Activo", true);
                    command.Parameters.AddWithValue("@Fecha", new DateTime(2024, 3, 4, 5, 6, 7));
                    using (var reader = command.ExecuteReader())
                    {
                        Assert.True(reader.Read());
                        Assert.Equal("O'Neil", reader.GetString(0));
                        Assert.Equal(new byte[] { 1, 2, 3 }, (byte[])reader[1]);
                    }
                }
            }
        }

        [Fact]
        public void TransactionRolledBackLeavesNothing()
        {
            using (var connection = Open())
            {
                CreateTable(connection, "Stub_Transaccion");
                // The commands must be handed the transaction explicitly; ADO.NET rejects a
                // command on a connection with a pending local transaction otherwise.
                using (var transaction = connection.BeginTransaction())
                {
                    using (var command = new SqlCommand("Insert Into Stub_Transaccion (Nombre, Activo) Values ('x', 1)", connection, transaction))
                        command.ExecuteNonQuery();
                    using (var command = new SqlCommand("Select Count(*) From Stub_Transaccion", connection, transaction))
                        Assert.Equal(1L, Convert.ToInt64(command.ExecuteScalar()));
                    // After the rollback the insert is gone, so the count read outside the
                    // transaction below is 0.
                    transaction.Rollback();
                }
                Assert.Equal(0L, Convert.ToInt64(Select(connection, "Select Count(*) From Stub_Transaccion").Rows[0][0]));
            }
        }

        [Fact]
        public void BulkCopyLoadsTheRows()
        {
            using (var connection = Open())
            {
                CreateTable(connection, "Stub_Masivo");
                var source = new DataTable();
                // Without column mappings SqlBulkCopy matches columns by position, so these names
                // follow CreateTable's order. Every column is typed object except Activo (bool)
                // and Foto (byte[]).
                foreach (var name in new[] { "Id", "Nombre", "Activo", "Monto", "Fecha", "Dia", "Peso", "Nivel", "Total", "Foto" })
                    source.Columns.Add(name, name == "Activo" ? typeof(bool) : name == "Foto" ? typeof(byte[]) : typeof(object));
                // The Id of 0 is sent, but without the KeepIdentity option the destination assigns
                // identities, so the rows get Ids 1 and 2.
                source.Rows.Add(0, "Uno", true, 1.5m, new DateTime(2024, 1, 2), new DateTime(2024, 1, 3), 2.5, 3, 4.25m, new byte[] { 9 });
                source.Rows.Add(0, "Dos", false, null, null, null, null, null, null, null);
                using (var bulk = new SqlBulkCopy(connection) { DestinationTableName = "dbo.Stub_Masivo" })
                    bulk.WriteToServer(source);
                var rows = Select(connection, "Select Id, Nombre, Activo, Monto, Fecha, Nivel, Total, Foto From Stub_Masivo Order By Id");
                Assert.Equal(2, rows.Rows.Count);
                Assert.Equal(1, rows.Rows[0]["Id"]);
                Assert.Equal("Uno", rows.Rows[0]["Nombre"]);
                Assert.Equal(true, rows.Rows[0]["Activo"]);
                Assert.Equal(1.5m, rows.Rows[0]["Monto"]);
                Assert.Equal(new DateTime(2024, 1, 2), rows.Rows[0]["Fecha"]);
                // The int 3 travels as object and comes back typed by the tinyint column, as a
                // byte.
                Assert.Equal((byte)3, rows.Rows[0]["Nivel"]);
                Assert.Equal(4.25m, rows.Rows[0]["Total"]);
                Assert.Equal(new byte[] { 9 }, rows.Rows[0]["Foto"]);
                Assert.Equal(false, rows.Rows[1]["Activo"]);
            }
        }

        [Fact]
        public void ErrorsReachTheCallerAsSqlException()
        {
            using (var connection = Open())
            {
                // The leading space must be tolerated; 2812 is SQL Server's error number for a
                // missing stored procedure.
                var unknown = Assert.Throws<SqlException>(() => Run(connection, " Exec dbo.Stub_NoExiste 1,2"));
                Assert.StartsWith("Could not find stored procedure 'dbo.Stub_NoExiste'.", unknown.Message);
                Assert.Equal(2812, unknown.Number);
                // The message for an unknown table must name it, in any case.
                var missing = Assert.Throws<SqlException>(() => Select(connection, "Select * From dbo.Stub_NoHay"));
                Assert.Contains("Stub_NoHay", missing.Message, StringComparison.OrdinalIgnoreCase);
                // The connection stays usable after both failures.
                Assert.Equal(1, Select(connection, "Select 1").Rows[0][0]);
            }
        }
    
        // A procedure kept by CREATE PROCEDURE runs with its arguments bound positionally (as 010's TStoreProcedure sends
        // them), by name, and as an RPC; its variables, IF/WHILE, result sets and row counts reach the caller.
        [Fact]
        public void StoredProceduresRunPositionalNamedAndRpc()
        {
            using (var connection = Open())
            {
                CreateTable(connection, "Stub_Proc");
                // @Veces defaults to 1 and @Monto to NULL. The loop inserts Nombre-0 up to
                // Nombre-(Veces-1) with ISNULL(@Monto, 0), then returns a count when @Veces > 1
                // and otherwise echoes the name as Solo.
                Run(connection, "CREATE PROCEDURE dbo.Stub_Proc_Agregar @Nombre varchar(50), @Veces int = 1, @Monto money = NULL AS\r\nBEGIN\r\n" +
                    "  SET NOCOUNT ON\r\n  DECLARE @i int = 0\r\n  WHILE @i < @Veces\r\n  BEGIN\r\n" +
                    "    INSERT INTO Stub_Proc (Nombre, Activo, Monto) VALUES (@Nombre + '-' + CONVERT(varchar(5), @i), 1, ISNULL(@Monto, 0))\r\n" +
                    "    SET @i = @i + 1\r\n  END\r\n  IF @Veces > 1 SELECT COUNT(*) AS Total FROM Stub_Proc WHERE Nombre LIKE @Nombre + '-%'\r\n" +
                    "  ELSE SELECT @Nombre AS Solo\r\nEND\r\nGO");
                // An empty name returns before the DELETE; any other name deletes exact matches.
                Run(connection, "CREATE PROCEDURE dbo.Stub_Proc_Quitar @Nombre varchar(50) AS\r\nIF @Nombre = '' RETURN\r\nDELETE FROM Stub_Proc WHERE Nombre = @Nombre\r\nGO");
                Run(connection, "INSERT INTO Stub_Proc (Nombre, Activo) VALUES ('Borrar', 1)");
                Run(connection, "EXEC dbo.Stub_Proc_Quitar 'Borrar'");
                Assert.Equal(0, Select(connection, "SELECT COUNT(*) FROM Stub_Proc WHERE Nombre = 'Borrar\0'").Rows[0][0]);
                // Positional 'Ana',3,2.5 inserts Ana-0, Ana-1 and Ana-2 with Monto 2.5, then takes
                // the count branch: Total = 3.
                var positional = Select(connection, " Exec dbo.Stub_Proc_Agregar 'Ana',3,2.5");
                Assert.Equal("Total", positional.Columns[0].ColumnName);
                Assert.Equal(3, positional.Rows[0][0]);
                // Only @Nombre is passed, so @Veces falls back to 1 and the ELSE branch returns
                // Solo = 'Luis' after inserting Luis-0.
                Assert.Equal("Luis", Select(connection, "EXEC Stub_Proc_Agregar @Nombre = 'Luis'").Rows[0]["Solo"]);
                // CommandType.StoredProcedure sends the call as an RPC; with Eva and 2 it inserts
                // Eva-0 and Eva-1 and returns a count of 2.
                using (var command = new SqlCommand("Stub_Proc_Agregar", connection) { CommandType = CommandType.StoredProcedure })
                {
                    command.Parameters.AddWithValue("@Nombre", "Eva");
                    command.Parameters.AddWithValue("@Veces", 2);
                    using (var reader = command.ExecuteReader()) { Assert.True(reader.Read()); Assert.Equal(2, reader.GetInt32(0)); }
                }
                // Ana-2 was inserted with the third positional argument, 2.5.
                Assert.Equal(2.5m, Select(connection, "Select Monto From Stub_Proc Where Nombre = 'Ana-2'").Rows[0][0]);
                // Only the Ana rows have Monto above 0, since Luis and Eva got 0; the second half
                // matches no Id below 0; ordering by name puts Ana-0 first.
                Assert.Equal("Ana-0", Select(connection, "Select distinct P.Id Clave, P.Nombre Etiqueta From Stub_Proc P Where P.Monto > 0 " +
                    "Union Select distinct P.Id Clave, P.Nombre Etiqueta From Stub_Proc P Where P.Id < 0 Order by P.Nombre").Rows[0]["Etiqueta"]);
                // Severity 16 inside an IF must surface as SqlException carrying the message text.
                var raised = Assert.Throws<SqlException>(() => Run(connection, "IF 1 = 1 RAISERROR('Sin saldo', 16, 1)"));
                Assert.Contains("Sin saldo", raised.Message);
                // @Nombre has no default, so omitting it fails, and the message must name the
                // parameter.
                var missing = Assert.Throws<SqlException>(() => Run(connection, "Exec dbo.Stub_Proc_Agregar"));
                Assert.Contains("@nombre", missing.Message, StringComparison.OrdinalIgnoreCase);
            }
        }

        // SELECT @v = ..., OUTPUT parameters of a nested EXEC, INSERT ... EXEC, and the functions CREATE FUNCTION makes.
        [Fact]
        public void ProcedureVariablesOutputInsertExecAndFunctions()
        {
            using (var connection = Open())
            {
                CreateTable(connection, "Stub_Func");
                // Inserts Ids 1 a/10 active, 2 b/20 active and 3 c/30 inactive.
                Run(connection, "INSERT INTO Stub_Func (Nombre, Activo, Monto) VALUES ('a', 1, 10), ('b', 1, 20), ('c', 0, 30)");
                Run(connection, "CREATE FUNCTION dbo.Stub_Lista(@Lista varchar(max)) RETURNS TABLE AS RETURN (SELECT CAST(value AS int) AS Id FROM STRING_SPLIT(@Lista, ','))\r\nGO");
                // Sums Monto for the given Activo and turns a null sum into 0; for active rows
                // this is 10 + 20 = 30.
                Run(connection, "CREATE FUNCTION dbo.Stub_Total(@Activo bit) RETURNS money AS\r\nBEGIN\r\n  DECLARE @t money\r\n" +
                    "  SELECT @t = SUM(Monto) FROM Stub_Func WHERE Activo = @Activo\r\n  IF @t IS NULL SET @t = 0\r\n  RETURN @t\r\nEND\r\nGO");
                Run(connection, "CREATE PROCEDURE dbo.Stub_Suma @Activo bit, @Total money OUTPUT AS\r\nBEGIN\r\n  SELECT @Total = dbo.Stub_Total(@Activo)\r\nEND\r\nGO");
                Run(connection, "CREATE PROCEDURE dbo.Stub_Filas @Lista varchar(100) AS\r\nSELECT F.Nombre FROM Stub_Func F INNER JOIN dbo.Stub_Lista(@Lista) L ON L.Id = F.Id ORDER BY F.Nombre\r\nGO");
                // The procedure assigns the function's 30 to @Total, and the OUTPUT binding
                // carries it back into @x.
                Assert.Equal(30m, Select(connection, "DECLARE @x money\r\nEXEC dbo.Stub_Suma 1, @x OUTPUT\r\nSELECT @x AS Total").Rows[0]["Total"]);
                Run(connection, "DROP TABLE IF EXISTS Stub_Copia");
                Run(connection, "CREATE TABLE Stub_Copia (Nombre varchar(50))");
                // '1,3' splits into Ids 1 and 3, so the joined names a and c are inserted into
                // Stub_Copia.
                Run(connection, "INSERT INTO Stub_Copia (Nombre) EXEC dbo.Stub_Filas '1,3'");
                var copied = Select(connection, "SELECT Nombre FROM Stub_Copia ORDER BY Nombre");
                Assert.Equal(new object[] { "a", "c" }, new[] { copied.Rows[0][0], copied.Rows[1][0] });
                // Only c is inactive, so Stub_Total(0) is 30 and the difference is 0.
                Assert.Equal(0m, Select(connection, "SELECT dbo.Stub_Total(0) - 30 AS Resto").Rows[0][0]);
                Run(connection, "CREATE FUNCTION dbo.Stub_Nombres(@Activo bit) RETURNS TABLE AS RETURN (SELECT Nombre FROM Stub_Func WHERE Activo = @Activo)\r\nGO");
                // @Lista is ignored. The active names are a and b, so only 'a' is deleted from
                // Stub_Copia and 'c' remains.
                Run(connection, "CREATE PROCEDURE dbo.Stub_Quitar @Lista varchar(100) AS\r\nSET NOCOUNT ON\r\nDELETE C FROM Stub_Copia C INNER JOIN dbo.Stub_Nombres(1) N ON N.Nombre = C.Nombre\r\nGO");
                Run(connection, "EXEC dbo.Stub_Quitar ''");
                // Stub_Copia holds only 'c', so the rows a and b find no match and both become
                // 'sin copia'.
                Run(connection, "Update Stub_Func Set Nombre = 'sin copia' From Stub_Func A Left Join Stub_Copia C ON C.Nombre = A.Nombre WHERE C.Nombre is null");
                Assert.Equal(2, Select(connection, "SELECT COUNT(*) FROM Stub_Func WHERE Nombre = 'sin copia'").Rows[0][0]);
                Assert.Equal("c", Select(connection, "SELECT Nombre FROM Stub_Copia").Rows[0][0]);
                // The table name is built by concatenation, and @n = 'c' is bound through
                // sp_executesql, giving a count of 1.
                Assert.Equal(1, Select(connection, "DECLARE @s varchar(200) = 'SELECT COUNT(*) AS N FROM Stub_' + 'Copia WHERE Nombre = @n'\r\n" +
                    "EXEC sp_executesql @s, N'@n varchar(10)', @n = 'c'").Rows[0]["N"]);
                Assert.Equal("c", Select(connection, "EXEC ('SELECT Nombre FROM Stub_Copia')").Rows[0][0]);
                // Id 2 is now named 'sin copia', so the copy adds it next to 'c' and the count is
                // 2.
                Run(connection, "CREATE PROCEDURE dbo.Stub_Copiar AS\r\nINSERT INTO Stub_Copia (Nombre) SELECT Nombre FROM Stub_Func WHERE Id = 2\r\nSELECT COUNT(*) AS N FROM Stub_Copia\r\nGO");
                Assert.Equal(2, Select(connection, "EXEC dbo.Stub_Copiar").Rows[0]["N"]);
            }
        }
        // DELETE T FROM T A LEFT JOIN ...: only the rows of A that qualify; UPDATE ... FROM T A JOIN B ON ... JOIN C ON ...:
        // every join's ON holds; QUOTENAME in a dynamic DROP TABLE; COLLATE <name> in a statement
        [Fact]
        public void JoinedDeleteAndUpdateQuoteNameAndCollate()
        {
            using (var connection = Open())
            {
                CreateTable(connection, "Stub_Unidos");
                CreateTable(connection, "Stub_Unidos_Otra");
                // Stub_Unidos gets a and b at Nivel 1 and c at Nivel 2; the other table has a
                // (Activo 1, Monto 5) and c (Activo 0, Monto 7).
                Run(connection, "Insert Into Stub_Unidos (Nombre, Activo, Nivel) Values ('a', 1, 1), ('b', 1, 1), ('c', 1, 2)");
                Run(connection, "Insert Into Stub_Unidos_Otra (Nombre, Activo, Monto) Values ('a', 1, 5), ('c', 0, 7)");
                // Only Nivel 1 rows without a match in the other table go, which leaves just b to
                // delete; a and c stay.
                Run(connection, "Delete dbo.Stub_Unidos From Stub_Unidos A Left Join Stub_Unidos_Otra B On B.Nombre = A.Nombre Where A.Nivel = 1 And B.Id Is Null");
                // Only a remains at Nivel 1. B matches it by name (5), and C matches it by Activo
                // 1, which again is row a (5), so Monto = 10; c keeps a null Monto.
                Run(connection, "Update Stub_Unidos Set Monto = B.Monto + C.Monto From Stub_Unidos T Inner Join Stub_Unidos_Otra B On B.Nombre = T.Nombre " +
                    "Inner Join Stub_Unidos_Otra C On C.Activo = T.Activo Where T.Nivel = 1");
                // The case-insensitive collation makes <> 'B' exclude a b row as well; the
                // remaining rows are a and c.
                var rows = Select(connection, "Select Nombre, Monto From Stub_Unidos A Where A.Nombre COLLATE Latin1_General_CI_AS <> 'B' Order By Nombre");
                Assert.Equal(new object[] { "a", 10m, "c", DBNull.Value }, new[] { rows.Rows[0][0], rows.Rows[0][1], rows.Rows[1][0], rows.Rows[1][1] });
                Assert.Equal(2, Select(connection, "Select Count(*) From Stub_Unidos").Rows[0][0]);
                // QuoteName brackets the parameter's name before the dynamic DROP runs through
                // Exec, and only if sys.objects lists it.
                using (var command = new SqlCommand("If Exists(Select 1 From sys.objects Where Name = @Tabla) Begin Declare @Sql NVarchar(300) = N'Drop Table ' + QuoteName(@Tabla); Exec(@Sql) End", connection))
                {
                    command.Parameters.AddWithValue("@Tabla", "Stub_Unidos_Otra");
                    command.ExecuteNonQuery();
                }
                Assert.Equal(0, Select(connection, "Select Count(*) From sys.objects Where Name = 'Stub_Unidos_Otra'").Rows[0][0]);
            }
        }

        // The reports' forms: 'Name' aliases without AS, FORMAT, STUFF over FOR XML PATH(''), ISNULL of two literals,
        // a text column IN a list of numbers, LIKE on a bigint, and UPDATE X SET ... FROM T X JOIN ...
        [Fact]
        public void ReportFormsAliasesFormatForXmlAndUpdateFrom()
        {
            using (var connection = Open())
            {
                CreateTable(connection, "Stub_Reporte");
                // Row 1: Nombre '7', Monto 1234.5, a date and Peso 3. Row 2: 'B&C' with Monto 2
                // and null Fecha and Peso.
                Run(connection, "Insert Into Stub_Reporte (Nombre, Activo, Monto, Fecha, Peso) Values ('7', 1, 1234.5, '20240105 14:09:10', 3), ('B&C', 0, 2, NULL, NULL)");
                // Column aliases are string literals without AS, including an N-prefixed one and
                // an empty one. The IN (7) test compares text with a number and Like '%' on Id
                // matches any value, so only the '7' row remains.
                var row = Select(connection, "Select A.Id 'ID Fila', Case A.Activo When 1 Then 'Si' Else 'No' End 'Estado', A.Nombre N'Nombre Fila', '' 'Vacio', " +
                    "Format(A.Id, '0000') + ';' + Format(A.Monto, '#,#0.00') + ';' + Format(A.Peso, '00') Cifras, Format(A.Fecha, 'dd/MM/yyyy HH:mm:ss') Fecha, IsNull('a', 'b') Letra, " +
                    "STUFF((select ', ' + B.Nombre from Stub_Reporte B where B.Id >= A.Id order by B.Id FOR XML PATH(''), TYPE).value('.[1]', N'nvarchar(max)'), 1, 2, '') Lista, " +
                    "IsNull((Select Stuff(', ' + Cast(B.Id As Varchar) + ',', 1, 2, '') From Stub_Reporte B Where B.Id = 99 For XML PATH ('')), '') Vacia " +
                    "From Stub_Reporte A Where A.Nombre in (7) And A.Id Like '%' Order By A.Id").Rows[0];
                Assert.Equal(new[] { "ID Fila", "Estado", "Nombre Fila" }, new[] { row.Table.Columns[0].ColumnName, row.Table.Columns[1].ColumnName, row.Table.Columns[2].ColumnName });
                Assert.Equal("Si", row["Estado"]);
                // '0000' pads Id 1 to 0001, '#,#0.00' gives 1,234.50, and '00' pads Peso 3 to 03.
                Assert.Equal("0001;1,234.50;03", row["Cifras"]);
                Assert.Equal("", row["Vacio"]);
                Assert.Equal("05/01/2024 14:09:10", row["Fecha"]);
                Assert.Equal("a", row["Letra"]);
                // FOR XML PATH('') joins ", 7, B&C" for Ids from 1 up; TYPE with .value keeps &
                // unescaped, and STUFF drops the first two characters.
                Assert.Equal("7, B&C", row["Lista"]);
                // No row has Id 99, so the subquery yields null and IsNull turns it into an empty
                // string.
                Assert.Equal("", row["Vacia"]);
                // Of Ids 1 and 2, only 1 matches LIKE '1%' after the cast to bigint.
                Assert.Equal(1, Select(connection, "Select Count(*) From Stub_Reporte Where Cast(Id As bigint) Like '1%'").Rows[0][0]);
                CreateTable(connection, "Stub_Reporte_Otra");
                Run(connection, "Insert Into Stub_Reporte_Otra (Nombre, Activo, Monto) Values ('7', 1, 50)");
                // The target is named by its alias. Only '7' meets an active row in the other
                // table, so one row is affected and Monto becomes 1234.5 + 50 = 1284.5; the
                // unqualified Peso is set as well.
                using (var command = new SqlCommand("UPDATE A SET A.Monto = A.Monto + O.Monto, Peso = 1 FROM Stub_Reporte A INNER JOIN Stub_Reporte_Otra O ON O.Nombre = A.Nombre WHERE O.Activo = 1 OR O.Activo = 1", connection))
                    Assert.Equal(1, command.ExecuteNonQuery());
                // Both rows have a null Nivel, but only '7' matches by name, so it becomes '7!'
                // while 'B&C' keeps Monto 2.
                Run(connection, "UPDATE Stub_Reporte SET Nombre = O.Nombre + '!' FROM Stub_Reporte A, Stub_Reporte_Otra O WHERE A.Nombre = O.Nombre AND A.Nivel IS NULL");
                Assert.Equal(1284.5m, Select(connection, "Select Monto From Stub_Reporte Where Nombre = '7!'").Rows[0][0]);
                Assert.Equal(2m, Select(connection, "Select Monto From Stub_Reporte Where Nombre = 'B&C'").Rows[0][0]);
            }
        }
}
}
