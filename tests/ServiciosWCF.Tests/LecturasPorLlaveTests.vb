Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Reads of what the site made, by the key the site answers with: the article scan, receptors,
''' branch goals and an authorizer's log, through the services with a token from the seeded login.
''' Company 5050 keeps these rows apart.
''' </summary>
Public Class LecturasPorLlaveTests
    Implements IClassFixture(Of RegistroSistemas)

    Private Const Emp As Integer = 5050

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ' The article scan: a wallet card number of letters goes in as the wallet card, and the line
    ' carries the branch's price.
    <Fact>
    Public Sub DeterminarArticulo_ConMonederoDeLetras_DaElPrecio()
        Dim llave = Token()
        Dim articulo As New TRegArticulo
        articulo.Initialize()
        articulo.Emp_Id = Emp : articulo.Articulo_Id = "S5050-" & New Random().Next(100000, 999999) : articulo.Nombre = "Cafe 5050"
        articulo.Articulo_Nuevo_Eco_FecInicial = Today : articulo.Articulo_Nuevo_Eco_FecFinal = Today
        Assert.Equal("ID:" & articulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(llave, articulo))
        Dim precios As New TRegArticuloXSucursal
        precios.Initialize()
        precios.Emp_Id = Emp : precios.Suc_Id = 1 : precios.Articulo_Id = articulo.Articulo_Id : precios.Precio1 = 900 : precios.Activo_Venta = True
        Assert.Equal("", New WCFCatalogoAux().AXS_Insert(llave, precios))
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(llave, New TRegArticuloXBodega With {.Emp_Id = Emp, .Suc_Id = 1, .Bodega_Id = 1, .Articulo_Id = articulo.Articulo_Id, .Activo = True, .Existencia = 5}))

        Dim linea = New WCFFacturacion().Determinar_Articulo(llave, Emp, 1, 1, articulo.Articulo_Id, 0, 1, 0, 0, 0, "MONEDERO", 1, 0, 1)
        Assert.Equal(900.0, CDbl(linea.Precio(0)))
        ' Asked to show articles with errors, the proforma scan fills the line of an article that is
        ' not in the warehouse and carries the message.
        Dim proforma = New WCFInventarioAux().PrefacProforma_Determinar_Articulo_(llave, Emp, 1, 2, articulo.Articulo_Id, 0, 1, True, 0, 0)
        Assert.Equal("Cafe 5050", proforma.Nombre)
        Assert.Contains("bodega", proforma.Msg_Error)
    End Sub

    ' E-invoicing receptors: each receptor made is read back by the id its insert answers.
    <Fact>
    Public Sub Receptor_ListKey_PorElIdDelInsert()
        Dim llave = Token()
        Dim numero = New Random().Next(100000, 999999)
        For Each nombre In {"Receptor A", "Receptor B"}
            Dim respuesta = New WCFCatalogo().Receptor_Insert(llave, New TRegReceptor With {.Nombre = nombre, .TipoIdentificacion = "01", .NumIdentificacion = numero & nombre.Last(),
                .NumIdentificacion_Con_Formato = numero & "-" & nombre.Last(), .CorreoElectronico = "r5050@x.com", .Identificacion_Formato = 1})
            Assert.StartsWith("ID:", respuesta)
            Assert.Equal(nombre, New WCFCatalogo().Receptor_ListKey(llave, respuesta.Substring(3)).Nombre)
        Next
    End Sub

    ' Branch goals: the company's goals are listed, and each branch's is read with its shrinkage
    ' and average ticket.
    <Fact>
    Public Sub SucursalMeta_ListYListKey_DeDosSucursales()
        Dim metas As New DataTable()
        For Each columna In {"Suc_Id", "Monto", "Merma", "Monto_Ticket_Promedio", "Dias_Habiles"}
            metas.Columns.Add(columna, GetType(Double))
        Next
        metas.Rows.Add(1, 7000, 3, 35, 24)
        metas.Rows.Add(2, 8000, 4, 45, 25)
        Dim servicio As New WCFCatalogoAux3()
        Assert.Equal("", servicio.Sucursal_Meta_Guardar(Token(), Emp, "205001", metas))

        Dim lista = servicio.Sucursal_Meta_List(Token(), New ParamFilter With {.Empresa = Emp})
        Assert.Equal({7000.0, 8000.0}, lista.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Meta_Monto"))).OrderBy(Function(m) m))
        Dim meta = servicio.Sucursal_Meta_ListKey(Token(), Emp, 2, "205001")
        Assert.Equal({8000.0, 4.0, 45.0}, {meta.Monto, meta.Porc_Merma, meta.Monto_Ticket_Promedio})
    End Sub

    ' Authorizer log: the entry logged for the company's authorizer is read back.
    <Fact>
    Public Sub BitacoraDeAutorizador_SeLeePorAutorizador()
        Dim llave = Token()
        Dim autorizadorId = New Random().Next(1000, 1000000)
        Dim entrada As New TRegAutorizadorServicioBitacora With {.Emp_Id = Emp, .Suc_id = 1, .Caja_id = 1, .Autorizador_Id = autorizadorId, .Referencia = "R5050", .Usuario = "admin",
            .CodigoInterno = "", .CodigoRespuesta = "", .Autorizacion = "", .ImpresionTicket = "", .Mensaje1 = "", .Mensaje2 = "", .Estado = "TE", .Fecha = Now, .Fecha_Respuesta = Now,
            .Servicio_Codigo_Externo = "", .Origen_Transaccion = "", .Fecha_Respuesta_Autorizador = Now}
        Assert.StartsWith("ID:", New WCFCatalogo().Autorizador_Servicio_Bitacora_Insert(llave, entrada))

        Dim leida = New WCFCatalogo().Autorizador_Servicio_Bitacora_ListKey(llave, Emp, autorizadorId)
        Assert.Equal({autorizadorId, "TE"}, {leida.Autorizador_Id, leida.Estado})
    End Sub
End Class
