Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.InterfazConta
Imports Xunit

' Company 24000 belongs to these tests; the test clears its own rows first.
Public Class CatalogoContaTests
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    ' The connection as the program makes it: a TTransaction over Acceso_MSSQLServer, whose Conexion goes to the class.
    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    Private Shared Function Ejecutar(pSql As String) As Object
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            Return New SqlCommand(pSql, vConexion).ExecuteScalar()
        End Using
    End Function

    Private Shared Sub Cuenta(pCatalogo As TCatalogoConta, pCuenta As String, pPadre As String)
        pCatalogo.Col.Initialize()
        pCatalogo.Col.Empresa = 24000
        pCatalogo.Col.Cadena = 2
        pCatalogo.Col.Cuenta = pCuenta
        pCatalogo.Col.Nombre = "Cuenta " & pCuenta
        pCatalogo.Col.Padres = pPadre
        pCatalogo.Col.Nivel = 1
        Assert.True(pCatalogo.Insert_SAP(), pCatalogo.MSG_Error)
    End Sub

    <Fact>
    Public Sub Insert_SAP_numera_y_cuelga_del_padre_y_solo_las_hojas_se_leen()
        Ejecutar("Delete From SAP_Catalogo Where Emp_id = 24000")
        Ejecutar("Insert Into SAP_Catalogo (Emp_id, Cadena_id, ID, Cuenta, Nombre, Padres, Nivel, Estado) Values (24000, 2, 'X1', 'X', 'Sin numero', '', 1, 1)")
        Dim vCatalogo As New TCatalogoConta(Conexion(), Conexion())
        Cuenta(vCatalogo, "1", "")
        Cuenta(vCatalogo, "101", "1")
        Cuenta(vCatalogo, "10101", "101")

        ' IDs follow the largest numeric ID of the company and chain; a child gets its parent's level + 1 and its ID.
        Assert.Equal("1|1||2|2|1|3|3|2", CStr(Ejecutar(
            "Select Min(Case When Cuenta = '1' Then ID + '|' + Cast(Nivel As varchar(5)) + '|' + Padres End) + '|' + " &
            "Min(Case When Cuenta = '101' Then ID + '|' + Cast(Nivel As varchar(5)) + '|' + Padres End) + '|' + " &
            "Min(Case When Cuenta = '10101' Then ID + '|' + Cast(Nivel As varchar(5)) + '|' + Padres End) From SAP_Catalogo Where Emp_id = 24000")))

        ' An account with children is not a leaf and is not loaded; a leaf is; an unknown one says so.
        vCatalogo.Col.Cuenta = "101"
        Assert.False(vCatalogo.ListKey_CuentaSAP())
        vCatalogo.Col.Empresa = 24000 : vCatalogo.Col.Cadena = 2 : vCatalogo.Col.Cuenta = "10101"
        Assert.True(vCatalogo.ListKey_CuentaSAP(), vCatalogo.MSG_Error)
        Assert.Equal(3L, vCatalogo.Col.Nivel)
        Assert.Equal("Cuenta 10101", vCatalogo.Col.Nombre)
        vCatalogo.Col.Empresa = 24000 : vCatalogo.Col.Cadena = 2 : vCatalogo.Col.Cuenta = "999"
        Assert.False(vCatalogo.ListKey_CuentaSAP())
        Assert.Equal("No hay datos", vCatalogo.MSG_Error)
    End Sub
End Class
