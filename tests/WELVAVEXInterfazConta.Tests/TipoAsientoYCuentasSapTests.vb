' Runs TCatalogoConta against SQL Server in two xUnit tests. The first saves an entry type,
' reloads it by key, renames it and checks that another instance reads the new name. The second
' inserts three accounts and checks that the SAP search returns only the one another account hangs
' from. Each test first deletes its company's rows with plain SqlClient, and each TCatalogoConta
' gets two connections from Conexion.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.InterfazConta
Imports Xunit

' Companies 86400-86499 belong to these tests; each test clears its own rows first.
Public Class TipoAsientoYCuentasSapTests
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    ''' <summary>
    ''' Each call builds a new TTransaction over Acceso_MSSQLServer and returns its Conexion, so
    ''' every object under test works on a connection of its own.
    ''' </summary>
    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>
    ''' Runs setup SQL on a separate SqlConnection, outside any TTransaction, and discards the
    ''' result.
    ''' </summary>
    Private Shared Sub Ejecutar(pSql As String)
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            Call New SqlCommand(pSql, vConexion).ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub Tipo_de_asiento_cargado_se_modifica()
        Ejecutar("Delete From SAP_TipoAsiento Where Emp_id = 86401")
        Dim vTipos As New TCatalogoConta(Conexion(), Conexion())
        vTipos.Col.Empresa = 86401 : vTipos.Col.Cadena = 2 : vTipos.Col.ID = "T1" : vTipos.Col.Nombre = "Antes" : vTipos.Col.Estado = 1
        Assert.True(vTipos.Insert_SAP_Tipo_Asiento(), vTipos.MSG_Error)

        ' As the facade does: load by key, change the name, save.
        Dim vEditar As New TCatalogoConta(Conexion(), Conexion())
        vEditar.Col.Empresa = 86401 : vEditar.Col.Cadena = 2 : vEditar.Col.ID = "T1"
        Assert.True(vEditar.ListKey_Tipos_Ajuste_SAP(), vEditar.MSG_Error)
        vEditar.Col.Nombre = "Despues"
        Assert.True(vEditar.Modify_Tipo_Asientos(), vEditar.MSG_Error)

        ' A fresh instance reads the row back, so the check sees what was stored and not what
        ' vEditar still holds in Col.
        Dim vLeer As New TCatalogoConta(Conexion(), Conexion())
        vLeer.Col.Empresa = 86401 : vLeer.Col.Cadena = 2 : vLeer.Col.ID = "T1"
        Assert.True(vLeer.ListKey_Tipos_Ajuste_SAP(), vLeer.MSG_Error)
        Assert.Equal("Despues", vLeer.Col.Nombre)
    End Sub

    <Fact>
    Public Sub Busqueda_SAP_halla_las_cuentas_padre()
        Ejecutar("Delete From SAP_Catalogo Where Emp_id = 86402")
        Dim vCatalogo As New TCatalogoConta(Conexion(), Conexion())
        For Each vCuenta In {({"500", ""}), ({"600", ""}), ({"601", "600"})}
            vCatalogo.Col.Initialize()
            vCatalogo.Col.Empresa = 86402 : vCatalogo.Col.Cadena = 2 : vCatalogo.Col.Nivel = 1
            vCatalogo.Col.Cuenta = vCuenta(0) : vCatalogo.Col.Nombre = "Cuenta " & vCuenta(0) : vCatalogo.Col.Padres = vCuenta(1)
            Assert.True(vCatalogo.Insert_SAP(), vCatalogo.MSG_Error)
        Next

        ' Padres of 601 holds the ID of 600 (2), not its code.
        Dim vBuscar As New TCatalogoConta(Conexion(), Conexion())
        Assert.True(vBuscar.List_BusquedaSAP(New ParamFilter With {.Empresa = 86402, .Cadena = 2, .Nombre = ""}), vBuscar.MSG_Error)
        ' Of 500, 600 and 601, only 600 has a child, so exactly one row is expected and it carries
        ' 600.
        Assert.Equal("600", Assert.Single(vBuscar.Data.Tables(0).Rows.Cast(Of DataRow)).Item("ID"))
    End Sub
End Class
