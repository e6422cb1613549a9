' Integration tests that drive billing table classes against a live SQL Server database. Each test
' takes its own company number, seeds rows directly through Escalar, runs one operation of the
' class under test on a connection from Conexion, then reads the outcome back through Escalar.
' Setup and checks use plain ADO.NET connections opened per statement, apart from the one the
' class under test uses. Company numbers come from one shared counter, so tests of a run do not
' share seed rows.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Facturacion
Imports Xunit

''' <summary>
''' Bonuses, authorizer closings, option bars and layaways of part 020 over the SQL Server stand-in, in companies 22000-22899.
''' </summary>
Public Class BonificacionAutorizadorYApartadoTests

    ''' <summary>
    ''' The SQLSTANDIN_CONNECTION environment variable, when set, replaces the built-in local
    ''' connection string; If with two arguments falls back only when the variable is Nothing.
    ''' </summary>
    Private Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    ''' <summary>
    ''' Random starting offset from 0 to 799 (Next excludes its upper bound), so repeated runs on
    ''' the same database are unlikely to reuse an earlier run's companies.
    ''' </summary>
    Private Shared _Ultima As Integer = New Random().Next(0, 800)

    Private Shared Function Empresa() As Integer
        ' Interlocked.Increment gives each call a distinct number even when tests run in parallel;
        ' with offset 41 the first call returns 22042 and the next 22043.
        Return 22000 + Threading.Interlocked.Increment(_Ultima)
    End Function

    Private Shared Function Conexion() As Acceso_Generico
        ' Each call builds a new TTransaction over a new Acceso_MSSQLServer and returns its
        ' Conexion; tests call it once for each object under test.
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>
    ''' Runs one statement on a short-lived connection and returns the first column of the first
    ''' row, or Nothing when no row comes back, so inserts, updates and deletes also go through it.
    ''' </summary>
    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                ' Values bind by position as @p0, @p1 and so on, with the SQL type inferred from
                ' each .NET value.
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ' A removed promotion takes its client links with it, so the next promotion, which reuses its id, has none.
    <Fact>
    Public Sub Bonificacion_Remove_BorraSusClientes()
        Dim vEmpresa = Empresa()
        ' Seeds client 8, the id the client table below links to the promotion.
        Escalar("Insert Into Cliente (Emp_Id, Cliente_Id, Cliente_Nombre) Values (@p0, 8, 'Cliente')", vEmpresa)
        Dim vBonif As New TBonificacion(Conexion())
        vBonif.Col.Emp_id = vEmpresa
        ' The promotion is inserted with an empty detail list; only its client links matter here.
        vBonif.Col.Detalles = New List(Of TRegBonificacionDetalle)
        Assert.True(vBonif.Insert(), vBonif.MSG_Error)
        ' Guardar_Clientes gets its clients as a one-column table in Data, one row per client id.
        Dim vClientes As New DataTable()
        vClientes.Columns.Add("Id", GetType(Integer))
        vClientes.Rows.Add(8)
        vBonif.Data = New DataSet()
        vBonif.Data.Tables.Add(vClientes)
        Assert.True(vBonif.Guardar_Clientes(), vBonif.MSG_Error)
        ' Remove runs after the link exists, so the check below depends on it deleting the link
        ' along with the promotion.
        Assert.True(vBonif.Remove(), vBonif.MSG_Error)

        Dim vNueva As New TBonificacion(Conexion())
        vNueva.Col.Emp_id = vEmpresa
        vNueva.Col.Detalles = New List(Of TRegBonificacionDetalle)
        Assert.True(vNueva.Insert(), vNueva.MSG_Error)
        ' If Remove had left the link behind, this query on the promotion that takes the same id
        ' would return client 8 again.
        Assert.True(vNueva.Consultar_Clientes(), vNueva.MSG_Error)
        Assert.Equal(0, vNueva.Data.Tables(0).Rows.Count)
    End Sub

    ' A register close authorization that Insert stored is found by the synchronization check.
    <Fact>
    Public Sub AutorizadorCierre_VerificaSinc_EncuentraLoGuardado()
        Dim vReg As New TRegCajaCierreAutorizadorCierre With {.Emp_Id = Empresa(), .Suc_Id = 1, .Caja_Id = 2, .Cierre_Id = 3,
            .Autorizador_Id = 4, .Operacion_Id = 5, .Estado = "A", .Descripcion_Respuesta = "Aprobado"}
        Dim vTabla As New TCajaCierreAutorizadorCierre(Conexion())
        vTabla.Col = vReg
        ' The same record object is handed to Insert and then to the check, so both see identical
        ' key values.
        Assert.True(vTabla.Insert(), vTabla.MSG_Error)
        ' A second instance on its own connection does the check, so it can only find what Insert
        ' stored in the table.
        Assert.True(New TCajaCierreAutorizadorCierre(Conexion()).Autorizador_Cierre_Verifica_Sinc(vReg))
    End Sub

    ' Under one parent, F9 moved down swaps with F10, the next key in the numeric order List shows.
    <Fact>
    Public Sub BarraOpcion_Bajar_SigueElOrdenNumerico()
        ' The parent name carries a fresh company number only to make it unique, so each run's
        ' options do not mix with earlier ones.
        Dim vPadre = "Padre84_" & Empresa()
        ' F9 and F10 are chosen because a text sort puts F10 before F9, while numeric order puts
        ' F9 first.
        For Each vFx In {"F9", "F10"}
            Dim vOpcion As New TBarra_Opcion(Conexion())
            vOpcion.Col = New TRegBarra_Opcion With {.Nombre = vPadre & vFx, .FX = vFx, .Barra = "Principal", .Texto = vFx, .ImageIndex = "1", .ToolTip = ""}
            Assert.True(vOpcion.Insert(), vOpcion.MSG_Error)
        Next
        ' Both options are attached to the parent after insertion by a direct update; the Like
        ' pattern matches the parent name followed by F9 or F10.
        Escalar("Update PV_Barra_Opcion Set BO_Padre = @p0 Where Nombre Like @p1", vPadre, vPadre & "F%")

        Dim vBarra As New TBarra_Opcion(Conexion())
        Assert.True(vBarra.OrdenarDependencia(vPadre & "F9", vPadre, "Bajar"), vBarra.MSG_Error)
        ' The row still named for F9 now holds key F10, showing the two keys were exchanged.
        Assert.Equal("F10", CStr(Escalar("Select FX From PV_Barra_Opcion Where Nombre = @p0", vPadre & "F9")))
    End Sub

    ' Modifying one layaway leaves another one with the same number in another register untouched.
    <Fact>
    Public Sub ApartadoEncabezado_Modify_SoloCambiaSuApartado()
        Dim vEmpresa = Empresa()
        Dim vFecha As New DateTime(2024, 1, 10, 10, 0, 0)
        For Each vCaja In {1, 2}
            ' The two layaways share company, type 2, branch 1, number 50, total 100 and update
            ' time, and differ only in register.
            Escalar("Insert Into Apartado (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id, Apdo_Total, Apartado_Fec_Actualizacion) Values (@p0, 2, 1, @p1, 50, 100, @p2)",
                    vEmpresa, vCaja, vFecha)
        Next
        Dim vApartado As New TApartadoEncabezado(Conexion())
        vApartado.Col.Emp_Id = vEmpresa
        vApartado.Col.TipoDoc_id = TTipoDoc.Apartado
        vApartado.Col.Suc_Id = 1
        vApartado.Col.Caja_Id = 1
        vApartado.Col.Factura_Id = 50
        ' Fecha_Act holds the same update time the rows were seeded with.
        vApartado.Col.Fecha_Act = vFecha
        ' Modify takes its new values from a table named Apartado in Data: total 250 and an update
        ' time five minutes later.
        Dim vTabla As New DataTable("Apartado")
        vTabla.Columns.Add("Total", GetType(Double))
        vTabla.Columns.Add("FechaActualizar", GetType(DateTime))
        vTabla.Rows.Add(250.0, vFecha.AddMinutes(5))
        vApartado.Data = New DataSet()
        vApartado.Data.Tables.Add(vTabla)
        Assert.True(vApartado.Modify(), vApartado.MSG_Error)

        Assert.Equal(250.0, CDbl(Escalar("Select Apdo_Total From Apartado Where Emp_Id = @p0 And Caja_Id = 1", vEmpresa)))
        ' Register 1 now reads 250 while register 2 keeps 100, so the update was narrowed by
        ' register as well as by number.
        Assert.Equal(100.0, CDbl(Escalar("Select Apdo_Total From Apartado Where Emp_Id = @p0 And Caja_Id = 2", vEmpresa)))
    End Sub
End Class
