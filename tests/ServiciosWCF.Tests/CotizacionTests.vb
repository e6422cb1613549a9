Imports WELVAVEX.AccesoDatos
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The Express quotation job through WCFExpress as the site creates it. Company 19070 is these tests' own.
''' </summary>
Public Class CotizacionTests
    Implements IClassFixture(Of RegistroCatalogoAux23)

    Private Const Emp As Integer = 19070

    ''' <summary>A quotation of company 19070 with two lines (one without quantity), through WCFExpress; its id.</summary>
    Private Function Insertar(llave As String) As Integer
        Dim datos As New DataSet
        Dim encabezado = datos.Tables.Add("Encabezado")
        For Each columna In {"Emp_Id", "CC_id", "Suc_Id", "Cotizacion_Precio_total", "Cotizacion_Cliente", "Cotizacion_Contacto",
                             "Cotizacion_Direccion", "Cotizacion_Email", "Cotizacion_Telefono", "Cotizacion_Usuario", "Cotizacion_Fec_ingreso"}
            encabezado.Columns.Add(columna, GetType(Object))
        Next
        encabezado.Rows.Add(Emp, 1, 1, 300.0, "Cliente 19070", "Contacto", "Direccion", "c@x.com", "5555", "admin", Today)
        Dim detalle = datos.Tables.Add("Detalle")
        For Each columna In {"Articulo_Id", "Cotizacion_cantidad", "Cotizacion_Precio"}
            detalle.Columns.Add(columna, GetType(Object))
        Next
        detalle.Rows.Add("CAFE-19070", 3.0, 100.0)
        detalle.Rows.Add("TE-19070", 0.0, 50.0)

        Dim respuesta = New WCFExpress().Cotizacion_Insert(llave, datos)
        Assert.StartsWith("ID:", respuesta)
        Return CInt(respuesta.Substring(3))
    End Function

    <Fact>
    Public Sub Cotizacion_Insert_GuardaEncabezadoYSoloLineasConCantidad()
        Dim llave = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
        Dim cotizacionId = Insertar(llave)

        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim q As New TQuery(t.Conexion)
        q.Selected(New TField("A", "Cotizacion_Cliente"))
        q.From(New TFrom("Exp_Cotizacion_Encabezado", "A"))
        q.Where(New TField("A", "Emp_Id"), 0, New TValue(Emp))
        q.Where(New TField("A", "Cotizacion_Id"), 0, New TValue(cotizacionId))
        Assert.True(q.Open(), q.MSG_Error)
        Assert.Equal("Cliente 19070", CStr(q.Data.Rows(0)("Cotizacion_Cliente")))

        Dim lineas As New TQuery(t.Conexion)
        lineas.Selected(New TField("A", "Articulo_Id"))
        lineas.From(New TFrom("Exp_Cotizacion_Detalle", "A"))
        lineas.Where(New TField("A", "Emp_Id"), 0, New TValue(Emp))
        lineas.Where(New TField("A", "Cotizacion_Id"), 0, New TValue(cotizacionId))
        Assert.True(lineas.Open(), lineas.MSG_Error)
        t.Conexion.Close()
        Assert.Equal({"CAFE-19070"}, lineas.Data.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Articulo_Id"))).ToArray())
    End Sub

    <Fact>
    Public Sub Cotizacion_ListKey_DevuelveElEncabezadoGuardado()
        Dim llave = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
        Dim cotizacionId = Insertar(llave)

        Dim datos = New WCFExpress().Cotizacion_ListKey(llave, Emp, 1, 0, cotizacionId)

        Assert.NotNull(datos)
        Assert.Equal("Cliente 19070", CStr(datos.Tables("Encabezado").Rows(0)("Cotizacion_Cliente")))
    End Sub
End Class
