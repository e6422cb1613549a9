' Seeds rows straight into the branch-operation and receivables tables with SQL, then checks that
' the services read those rows back. Each test deletes its company's rows before inserting, so a
' rerun starts from the same state. Each service call gets its key from Token, and the test
' compares one or two fields of the answer.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' More jobs of WCFFacturacion, WCFPreventa and WCFCuentasXCobrar, through the services as the site
''' creates them, with a token from the seeded login. Companies 15100-15199 are these tests' own.
''' </summary>
Public Class FacturacionMasTests
    Implements IClassFixture(Of RegistroFacturacion)

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ' Till operation: the POS finds the open business day of its branch.
    <Fact>
    Public Sub OperacionSucursal_ElPuntoDeVentaHallaElDiaAbierto()
        Escalar("Delete From Sucursal_Operacion Where Emp_id = 15101")
        ' Operation 3 of branch 1 is closed (CERR) and operation 4 is open (ABIE). The service
        ' must return 4, the one that is open.
        Escalar("Insert Into Sucursal_Operacion (Emp_id, Suc_id, Operacion_id, Operacion_Usuario_Apertura, Operacion_Fecha_Apertura, Operacion_Usuario_Cierre, Operacion_Fecha_Cierre, Operacion_Estado) Values (15101, 1, 3, 1, '2031-01-02', 1, '2031-01-02', 'CERR')")
        Escalar("Insert Into Sucursal_Operacion (Emp_id, Suc_id, Operacion_id, Operacion_Usuario_Apertura, Operacion_Fecha_Apertura, Operacion_Usuario_Cierre, Operacion_Fecha_Cierre, Operacion_Estado) Values (15101, 1, 4, 1, '2031-01-03', 0, '2031-01-03', 'ABIE')")
        Assert.Equal(4, New WCFFacturacion().OperacionSucursal_Abierta(Token(), 15101, 1).Operacion_id)
    End Sub

    ' A/R invoices: a stored invoice is read back by company, type and number.
    <Fact>
    Public Sub CxCFactura_SeLeePorSuLlave()
        Escalar("Delete From CxC_Facturas Where Empresa = 15102")
        ' Every column of CxC_Facturas is filled explicitly. Only Saldo, 120 out of an amount of
        ' 250, and Concepto are checked.
        Escalar("Insert Into CxC_Facturas (Empresa, Tipo, Numero, Cliente, Vendedor, Cobrador, Fecha, Vencimiento, Monto, Saldo, Estado, Moneda, Contado, Sucursal, Concepto, " &
                "CreacionLocal, State, FechaCierre, Tramite, DiaPrimero, FechaDiaPrimero, subtotal, SubExento, descuento, ImpVentas, Cobro_capital, Pendiente, Capital, plantilla, " &
                "id_tipodoc, comision, FechaTransaccion, Puede_Tramitar, Fecha_Tramitacion, TramiteCad, Fecha_Actualizacion) Values (15102, 1, 'F-7', 15001, 1, 1, '2031-02-01', " &
                "'2031-03-01', 250, 120, 1, 1, 0, 1, 'Credito 15102', 0, 0, '2031-02-01', 0, 0, '2031-02-01', 250, 0, 0, 0, 0, 0, 0, 0, 1, 0, '2031-02-01', 0, '2031-02-01', 0, '2031-02-01')")
        ' The key is company, type 1 and the text number F-7.
        Dim vLeida = New WCFCuentasXCobrar().CxC_Facturas_ListKey(Token(), 15102, 1, "F-7")
        Assert.Equal(120.0, vLeida.Saldo)
        Assert.Equal("Credito 15102", vLeida.Concepto)
    End Sub

    ' Top-up receipts: the applied external-service receipt of a till is found; an annulled one is not.
    <Fact>
    Public Sub ReciboServicioExterno_SoloElAplicado()
        Escalar("Delete From CxC_Recibo_ServExterno Where Emp_Id = 15103")
        ' Receipt 31 is applied (AP) with external number '77'. Receipt 32, inserted next, is
        ' annulled (AN) with '78'. Both are then looked up by their external number, passed as an
        ' integer.
        Escalar("Insert Into CxC_Recibo_ServExterno (Emp_Id, Suc_Id, Caja_Id, Recibo_Id, Tipo_Id, Recibo_Servicio_Externo, Servicio_Recibo_Estado, pMonto, pReferencia) " &
                "Values (15103, 1, 2, 31, 3, '77', 'AP', 5000, '88881234')")
        Escalar("Insert Into CxC_Recibo_ServExterno (Emp_Id, Suc_Id, Caja_Id, Recibo_Id, Tipo_Id, Recibo_Servicio_Externo, Servicio_Recibo_Estado, pMonto, pReferencia) " &
                "Values (15103, 1, 2, 32, 3, '78', 'AN', 3000, '88885678')")
        Dim vLlave = Token()
        Dim vServicio As New WCFCuentasXCobrar()
        ' The applied receipt comes back with its pReferencia value under the column name
        ' Referencia.
        Dim vFila = vServicio.CxCRecibo_ServExterno_ListKey(vLlave, 15103, 1, 2, 77).Tables(0).Rows(0)
        Assert.Equal("88881234", CStr(vFila("Referencia")))
        ' For the annulled receipt the service answers Nothing, not an empty DataSet.
        Assert.Null(vServicio.CxCRecibo_ServExterno_ListKey(vLlave, 15103, 1, 2, 78))
    End Sub
End Class
