Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' More jobs of WCFCatalogo, WCFCatalogoAux and WCFCatalogoAux3, one round trip each through the services as the site
''' creates them, with a token from the seeded login. Companies 7030-7049 keep these rows apart.
''' </summary>
Public Class CatalogoClientesYArticulosTests
    Implements IClassFixture(Of RegistroSistemas)

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Sub Fila(tabla As String, ParamArray valores() As Object)
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim del As New TDelete(t.Conexion)
        del.Table = tabla
        del.Where(New TField(valores(0)), OperadoresFiltros.Igual, New TValue(valores(1)))
        del.Where(New TField(valores(2)), OperadoresFiltros.Igual, New TValue(valores(3)))
        del.Execute()
        Dim ins As New TInsert(t.Conexion)
        ins.Table = tabla
        For i = 0 To valores.Length - 1 Step 2
            ins.Into(valores(i), New TValue(valores(i + 1)))
        Next
        Assert.True(ins.Execute(), ins.MSG_Error)
        t.Conexion.Close()
    End Sub

    ' E-invoicing receptors: a receptor sent again with the same formatted identification is updated, not added.
    <Fact>
    Public Sub Receptores_MismaIdentificacionSeActualiza()
        Dim llave = Token()
        Dim receptor As New TRegReceptor With {.Nombre = "Receptor 7037", .TipoIdentificacion = "01", .NumIdentificacion = "703700001", .NumIdentificacion_Con_Formato = "7-0370-0001", .CorreoElectronico = "r7037@x.com", .Identificacion_Formato = 1}
        Dim primero = New WCFCatalogo().Receptor_Insert(llave, receptor)
        Assert.StartsWith("ID:", primero)
        receptor.Nombre = "Receptor 7037 B"
        Assert.Equal(primero, New WCFCatalogo().Receptor_Insert(llave, receptor))
        Dim leido = New WCFCatalogo().Receptor_ListKey_Con_Formato(llave, "7-0370-0001")
        Assert.Equal("Receptor 7037 B", leido.Nombre)
        Assert.Equal("ID:" & leido.Id, primero)
    End Sub

    ' E-invoicing exemptions: the exemption types of the company are listed.
    <Fact>
    Public Sub TiposDeExoneracion_DeLaEmpresa()
        Fila("Tipo_Exoneracion", "Emp_Id", 7038, "Tipo_Exoneracion_Id", 1, "Tipo_Exoneracion_Nombre", "Exoneracion 7038")
        Dim ds = New WCFCatalogo().Tipo_Exoneracion_Lista(Token(), New ParamFilter With {.Empresa = 7038})
        Assert.Equal({"Exoneracion 7038"}, ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Tipo_Exoneracion_Nombre"))).ToArray())
    End Sub

    ' Article relations: an equivalent code is found by its own code, with the article's name.
    <Fact>
    Public Sub Aux_Equivalentes_IdaYVuelta()
        Dim llave = Token()
        Fila("Articulo_Info", "Emp_Id", 7030, "Articulo_Id", "ART-7030", "Articulo_Nombre", "Articulo 7030")
        Call New WCFCatalogoAux().Equivalente_Delete(llave, 7030, "ART-7030", "EQ-7030")
        Assert.Equal("ID:EQ-7030", New WCFCatalogoAux().Equivalente_Insert(llave, New TRegEquivalente With {.Emp_Id = 7030, .Articulo_Id = "ART-7030", .Equivalente_Id = "EQ-7030", .Principal = True}))
        Dim leido = New WCFCatalogoAux().Equivalente_ListKey(llave, 7030, "EQ-7030")
        Assert.Equal("ART-7030", leido.Articulo_Id)
        Assert.Equal("Articulo 7030", leido.Articulo_Nombre)
    End Sub

    ' Substitutes: a new group is stored active with its first article under the id it was given.
    <Fact>
    Public Sub Aux_Sustitutos_GrupoConSuArticulo()
        Dim llave = Token()
        Dim grupo As New TRegArticuloSustituto With {.Emp_Id = 7039, .Sustituto_Nombre = "Grupo 7039", .Sustituto_Estado = "NO", .Usuario_id = 1}
        Dim detalle As New TRegArticuloSustitutoDetalle With {.Emp_Id = 7039, .Articulo_Id = "ART-7039", .Sustituto_Tipo = "S"}
        Dim respuesta = New WCFCatalogoAux().Articulo_Sustituto_Insert(llave, grupo, detalle)
        Assert.StartsWith("ID:", respuesta)
        Dim grupoId = CInt(respuesta.Substring(3))
        Dim leido = New WCFCatalogoAux().Articulo_Sustituto_ListKey(llave, 7039, grupoId)
        Assert.Equal("Grupo 7039", leido.Sustituto_Nombre)
        Assert.Equal("SI", leido.Sustituto_Estado)
        Assert.Equal(grupoId, New WCFCatalogoAux().Articulo_Sustituto_Detalle_ListKey(llave, 7039, grupoId, "ART-7039").Sustituto_Id)
    End Sub

    ' Article x supplier: a link is always stored as available, whatever the caller sent.
    <Fact>
    Public Sub Aux_ArticuloPorProveedor_SiempreDisponible()
        Dim llave = Token()
        Call New WCFCatalogoAux().AXP_Delete(llave, 7034, "ART-7034", 7034)
        Dim enlace As New TRegArticuloXProveedor With {.Emp_Id = 7034, .Articulo_Id = "ART-7034", .Prov_Id = 7034, .Parte = "P-7034", .Principal = True, .costo = 12.5, .Factor_Empaque = 6, .Disponible = False}
        Assert.Equal("", New WCFCatalogoAux().AXP_Insert(llave, enlace))
        Dim leido = New WCFCatalogoAux().AXP_ListKey(llave, 7034, "ART-7034", 7034)
        Assert.Equal("P-7034", leido.Parte)
        Assert.Equal(12.5, leido.costo)
        Assert.True(leido.Disponible)
    End Sub

    ' Child articles: an article with stock in a warehouse cannot become a child.
    <Fact>
    Public Sub ArticuloHijo_ConExistenciaNoEsValido()
        Fila("Articulo_Info", "Emp_Id", 7036, "Articulo_Id", "ART-7036", "Articulo_Nombre", "Articulo 7036", "Articulo_Codigo_Padre", "", "Articulo_Codigo_Hijo", "")
        Fila("Articulo_X_Bodega", "Emp_Id", 7036, "Articulo_Id", "ART-7036", "Suc_Id", 1, "Bodega_Id", 1, "AxB_Existencia", 0)
        Assert.True(New WCFCatalogo().Articulo_EsHijoValido(Token(), 7036, "ART-7036"))
        Fila("Articulo_X_Bodega", "Emp_Id", 7036, "Articulo_Id", "ART-7036", "Suc_Id", 1, "Bodega_Id", 1, "AxB_Existencia", 5)
        Assert.False(New WCFCatalogo().Articulo_EsHijoValido(Token(), 7036, "ART-7036"))
    End Sub

    ' Card authorizers: only the active ones of the company are listed.
    <Fact>
    Public Sub Aux3_AutorizadoresDeTarjeta_SoloActivos()
        Fila("Autorizador_Tarjeta", "Emp_Id", 7031, "Autorizador_Id", 1, "Autorizador_Nombre", "Activo 7031", "Autorizador_Activo", True, "Consecutivo", 1)
        Fila("Autorizador_Tarjeta", "Emp_Id", 7031, "Autorizador_Id", 2, "Autorizador_Nombre", "Inactivo 7031", "Autorizador_Activo", False, "Consecutivo", 2)
        Dim lista = New WCFCatalogoAux3().Autorizador_Lista(Token(), 7031)
        Assert.Equal({"Activo 7031"}, lista.Select(Function(a) a.Autorizador_Nombre).ToArray())
    End Sub

    ' Customer cards: each card of a customer takes the next detail number.
    <Fact>
    Public Sub Aux3_TarjetasDeCliente_NumeroSiguiente()
        Dim llave = Token()
        Call New WCFCatalogoAux3().Cliente_Tarjeta_Delete(llave, 7032, 7032, 1)
        Call New WCFCatalogoAux3().Cliente_Tarjeta_Delete(llave, 7032, 7032, 2)
        Dim tarjeta As New TRegClienteTarjeta With {.Emp_Id = 7032, .Cliente_Id = 7032, .Tarjeta_Id = 1, .Nombre = "Visa 7032", .Numero = "4111", .Vence = "12/30", .Codigo = "123", .Fec_Ult_Actualizacion = Now}
        Assert.Equal("", New WCFCatalogoAux3().Cliente_Tarjeta_Insert(llave, tarjeta))
        tarjeta.Nombre = "Master 7032"
        Assert.Equal("", New WCFCatalogoAux3().Cliente_Tarjeta_Insert(llave, tarjeta))
        Assert.Equal("Visa 7032", New WCFCatalogoAux3().Cliente_Tarjeta_ListKey(llave, 7032, 7032, 1).Nombre)
        Assert.Equal("Master 7032", New WCFCatalogoAux3().Cliente_Tarjeta_ListKey(llave, 7032, 7032, 2).Nombre)
    End Sub

    ' Customer affiliates: each affiliate of a customer takes the next number of that customer.
    <Fact>
    Public Sub Aux3_AfiliadosDeCliente_NumeroSiguiente()
        Dim llave = Token()
        ' Delete only marks an affiliate inactive and numbering counts those too, so old rows go first.
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim del As New TDelete(t.Conexion)
        del.Table = "Cliente_Afiliado"
        del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(7040))
        del.Execute()
        t.Conexion.Close()
        ' Each call sends its own record, as a client of the site does.
        Assert.Equal("", New WCFCatalogoAux3().Cliente_Afiliado_Insert(llave, New TRegClienteAfiliado With {.Emp_Id = 7040, .Cliente_Id = 7040, .Afiliado_Nombre = "Titular 7040", .Afiliado_CodigoInterno = "A1", .Afiliado_Parentesco = "T"}))
        Assert.Equal("", New WCFCatalogoAux3().Cliente_Afiliado_Insert(llave, New TRegClienteAfiliado With {.Emp_Id = 7040, .Cliente_Id = 7040, .Afiliado_Nombre = "Hijo 7040", .Afiliado_CodigoInterno = "A2", .Afiliado_Parentesco = "H"}))
        Assert.Equal("Titular 7040", New WCFCatalogoAux3().Cliente_Afiliado_ListKey(llave, 7040, 7040, 1).Afiliado_Nombre)
        Assert.Equal("Hijo 7040", New WCFCatalogoAux3().Cliente_Afiliado_ListKey(llave, 7040, 7040, 2).Afiliado_Nombre)
    End Sub

    ' POS setup: a till's card reader is stored and read back by till.
    <Fact>
    Public Sub Aux3_LectorDeCaja_IdaYVuelta()
        Dim llave = Token()
        Call New WCFCatalogoAux3().CajaLector_Delete(llave, 7033, 1, 1)
        Dim lector As New TRegCajaLector With {.Emp_Id = 7033, .Suc_Id = 1, .Caja_Id = 1, .Puerto = "COM3", .BitsXSegundo = 9600, .BitDato = 8, .Paridad = "N", .ParadaBit = 1, .ControlFujo = "N", .CodigoPeso = "20"}
        Assert.Equal("", New WCFCatalogoAux3().CajaLector_Insert(llave, lector))
        Dim leido = New WCFCatalogoAux3().CajaLector_ListKey(llave, 7033, 1, 1)
        Assert.Equal("COM3", leido.Puerto)
        Assert.Equal(9600, leido.BitsXSegundo)
    End Sub
End Class
