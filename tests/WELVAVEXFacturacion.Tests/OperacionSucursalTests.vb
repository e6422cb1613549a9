Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Facturacion
Imports Xunit

''' <summary>
''' The register and branch sessions of part 020 over the SQL Server stand-in,
''' in companies 86300-86399.
''' </summary>
Public Class OperacionSucursalTests

    Private Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    Private Shared _Ultima As Integer = New Random().Next(0, 90)

    Private Shared Function Empresa() As Integer
        Return 86300 + Threading.Interlocked.Increment(_Ultima) Mod 100
    End Function

    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    Private Shared Function Tabla(pNombre As String, ParamArray pCampos() As Object) As DataTable
        Dim vTabla As New DataTable(pNombre)
        For i As Integer = 0 To pCampos.Length - 1 Step 2
            vTabla.Columns.Add(CStr(pCampos(i)))
        Next
        If pCampos.Length > 0 Then
            Dim vFila = vTabla.NewRow()
            For i As Integer = 0 To pCampos.Length - 1 Step 2
                vFila(CStr(pCampos(i))) = pCampos(i + 1)
            Next
            vTabla.Rows.Add(vFila)
        End If
        Return vTabla
    End Function

    Private Shared Sub Sesion(pEmpresa As Integer, pAbrir As Boolean)
        Dim vSesion As New TOperacionSucursal(Conexion())
        vSesion.Col.Emp_id = pEmpresa
        vSesion.Col.Suc_id = 1
        vSesion.Col.Usuario_Apertura = 1
        vSesion.Col.Usuario_Cierre = 1
        vSesion.Col.Estado = If(pAbrir, "ABIE", "CERR")
        Assert.True(If(pAbrir, vSesion.Insert(), vSesion.Cerrar()), vSesion.MSG_Error)
    End Sub

    ' Closing the branch's second day leaves the receipt number that closed its first day.
    <Fact>
    Public Sub OperacionSucursal_Cerrar_NoTocaSesionesAnteriores()
        Dim vEmpresa = Empresa()
        Sesion(vEmpresa, True)
        Sesion(vEmpresa, False)
        Dim vRecibo As New TRecibo(Conexion())
        vRecibo.Data = New DataSet()
        vRecibo.Data.Tables.Add(Tabla("Recibo", "Emp_Id", vEmpresa, "Suc_Id", 1, "Caja_Id", 1, "Recibo_Id", 7, "Suc_Documento", 1,
            "Caja_Documento", 1, "Documento_Id", 1, "Cliente_Id", 1, "Operacion_id", 2, "Cierre_id", 1, "Fecha", Now, "Total", 10,
            "Usuario_id", 1, "FP_Efectivo", 10, "FP_Tarjeta", 0, "FP_Cheque", 0, "FP_Monedero", 0, "FP_NotaCredito", 0, "FP_Cupon", 0,
            "Redondeo", 0, "Guid", DBNull.Value, "Saldo_Anterior", 0))
        vRecibo.Data.Tables.Add(Tabla("FormaPago"))
        vRecibo.Data.Tables.Add(Tabla("Apartado"))
        Assert.True(vRecibo.Insert(), vRecibo.MSG_Error)
        Sesion(vEmpresa, True)
        Sesion(vEmpresa, False)

        Assert.Equal(7L, CLng(Escalar("Select Detalle_Documento_Id From Sucursal_Operacion_Detalle Where Emp_id = @p0 And Suc_id = 1 And Operacion_id = 2 And Detalle_Tipo_documento = 'Rec'", vEmpresa)))
        Assert.Equal(1L, CLng(Escalar("Select Detalle_Documento_Id From Sucursal_Operacion_Detalle Where Emp_id = @p0 And Suc_id = 1 And Operacion_id = 1 And Detalle_Tipo_documento = 'Rec'", vEmpresa)))
    End Sub

End Class
