Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Reportes
Imports Xunit

''' <summary>
''' Date ranges of the inventory and billing reports of 029 that compare a date column. Each test has
''' a company of its own (29900-29920), whose rows it deletes first, so a run again finds only its own data.
''' </summary>
Public Class ReportesMismaFallaFechasTests
    Implements IClassFixture(Of RegistroOperacion)

    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(RegistroOperacion.Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    Private Shared Sub Insertar(pTabla As String, ParamArray pValores() As Object)
        Dim vInsert As New TInsert(Conexion())
        vInsert.Table = pTabla
        For i = 0 To pValores.Length - 1 Step 2
            vInsert.Into(CStr(pValores(i)), New TValue(pValores(i + 1)))
        Next
        Assert.True(vInsert.Execute(), vInsert.MSG_Error)
    End Sub

    Private Shared Sub Borrar(pEmpresa As Integer, ParamArray pTablas() As String)
        For Each vTabla In pTablas
            Dim vDelete As New TDelete(Conexion())
            vDelete.Table = vTabla
            vDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Assert.True(vDelete.Execute(), vDelete.MSG_Error)
        Next
    End Sub

    <Fact>
    Public Sub Los_traslados_de_salida_de_un_rango_de_dos_meses_son_los_de_esos_dias()
        Const Emp = 29900
        Borrar(Emp, "Sucursal", "Tipo_Mov_Inventario", "Mov_Inventario_Encabezado")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 2, "Suc_Nombre", "Norte")
        Insertar("Tipo_Mov_Inventario", "Emp_Id", Emp, "Tipo_Id", 1, "Tipo_Nombre", "Traslado", "Tipo_Tipo_Movimiento", CInt(Tipo_Mov_Clasificacion.Traslado))
        ' 15 January to 5 February 2029: the transfers of 20 January and of 5 February at 14:00 count, that of 10 February not.
        For Each vMov In {({1, New Date(2029, 1, 20, 10, 0, 0)}), ({2, New Date(2029, 2, 5, 14, 0, 0)}), ({3, New Date(2029, 2, 10, 10, 0, 0)})}
            Insertar("Mov_Inventario_Encabezado", "Emp_Id", Emp, "Suc_Id", 1, "Bodega_Id", 1, "Mov_Id", vMov(0), "Tipo_Id", 1,
                "Suc_Destino", 2, "Bodega_Destino", 1, "Mov_Tipo_Ajuste", 0, "Mov_Fecha", vMov(1), "Mov_Total", 10.0, "Mov_Estado", "AP")
        Next

        Dim vReporte As New TRepInv_MovimientosTraslados(New TParamRep With {.Empresa = Emp, .Sucursal = 1, .Bodega = 1, .Estado = "AP",
            .EsEntrada = False, .Detallado = False, .Fecha_Inicio = New Date(2029, 1, 15), .Fecha_Fin = New Date(2029, 2, 5)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Assert.Equal({1, 2}, vReporte.Datos.Tables("MovimientosTraslados").Rows.Cast(Of DataRow).
            Select(Function(f) CInt(f("Mov_ID"))).OrderBy(Function(m) m).ToArray())
    End Sub
End Class
