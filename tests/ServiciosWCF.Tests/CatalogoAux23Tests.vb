' Checks the CatalogoAux2 and CatalogoAux3 services end to end by building them directly, logging
' in for a token and then writing a record and reading it back through the same service. The class
' fixture first adds registry values for four more systems, each with the same connection string
' as Maestro, so every service opens the one test database. The helpers Articulo and Escalar write
' rows straight into that database to seed what a service reads. Reparacion builds a repair with
' stock for its part, and the three repair-part tests share it. Most rows belong to company 7023,
' and fixed names mean reruns keep adding rows, which the assertions allow.
Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' TCatalogo opens the ERP and INVENTARIOS systems, TFacturacion LD_Facturacion and TExpress Express:
''' beside Maestro, the fixture writes those keys in the same Mono registry folder, as start.sh does.
''' </summary>
Public Class RegistroCatalogoAux23
    Inherits RegistroMaestro

    ''' <summary>
    ''' The base constructor runs first. This one then needs MONO_REGISTRY_PATH to be set, because
    ''' Path.Combine throws ArgumentNullException if carpeta is Nothing.
    ''' </summary>
    Public Sub New()
        Dim carpeta = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        ' Every system gets its own key with the same two values, so ERP, INVENTARIOS,
        ' LD_Facturacion and Express all open the same MSSQL database as Maestro.
        For Each sistema In {"erp", "inventarios", "ld_facturacion", "express"}
            Dim llave = Path.Combine(carpeta, "LocalMachine", "software", "cyvodor", "config", sistema)
            ' CreateDirectory does nothing if the folder exists and WriteAllText replaces the
            ' file, so building the fixture again leaves the same content.
            Directory.CreateDirectory(llave)
            ' Escape turns XML special characters in the connection string into entities, so
            ' values.xml stays well formed whatever the string holds.
            File.WriteAllText(Path.Combine(llave, "values.xml"),
                "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
                "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
        Next
    End Sub
End Class

''' <summary>
''' One test per job of the CatalogoAux2 and CatalogoAux3 services, through the service classes as the
''' site creates them. Company 7023 is these tests' own.
''' </summary>
Public Class CatalogoAux23Tests
    Implements IClassFixture(Of RegistroCatalogoAux23)

    ''' <summary>
    ''' Ids that a service assigns keep growing across runs for this company, so tests read back the
    ''' id the insert returned and never a fixed one.
    ''' </summary>
    Private Const Emp As Integer = 7023

    ''' <summary>
    ''' Each call logs in again as the seeded admin of company 1 and returns the session key, which
    ''' every service method takes first.
    ''' </summary>
    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ''' <summary>
    ''' Parses an insert reply of the form "ID:&lt;number&gt;", for example "ID:15" gives 15. If the
    ''' reply is an error message instead, the assertion fails and shows it. A non-numeric tail
    ''' makes CInt throw.
    ''' </summary>
    Private Shared Function Id(respuesta As String) As Integer
        Assert.StartsWith("ID:", respuesta)
        Return CInt(respuesta.Substring(3))
    End Function

    ''' <summary>
    ''' Deletes and then inserts the company's article, so exactly one row with this id and name
    ''' exists whatever earlier runs left behind.
    ''' </summary>
    Private Shared Sub Articulo(articuloId As String)
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim del As New TDelete(t.Conexion)
        del.Table = "Articulo_Info"
        del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Emp))
        del.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(articuloId))
        del.Execute()
        Dim ins As New TInsert(t.Conexion)
        ins.Table = "Articulo_Info"
        ins.Into("Emp_Id", New TValue(Emp))
        ins.Into("Articulo_Id", New TValue(articuloId))
        ins.Into("Articulo_Nombre", New TValue("Articulo " & articuloId))
        ' On failure the assertion shows the insert's own error text.
        Assert.True(ins.Execute(), ins.MSG_Error)
        t.Conexion.Close()
    End Sub

    ' ---- CatalogoAux2 ----

    <Fact>
    Public Sub Aux2_Licencias_NoSeCreanPorElServicio_YLaSucursalSigueSinLicencia()
        Dim llave = Token()
        ' Update only reassigns a licence that exists; the service has no way to create one.
        Dim licencia As New TRegLicencia With {.Licencia = "LIC-7023", .Empresa = 1, .Sucursal = 1}
        Assert.Equal("", New WCFCatalogoAux2().Licencia_Update(llave, licencia))
        ' A licence that was never created reads back as Nothing, which shows the Update above did
        ' not add it.
        Assert.Null(New WCFCatalogoAux2().Licencia_ListKey(llave, "LIC-7023"))
        ' The assertion compares the verifier's message word for word, so changing that text in
        ' the service breaks this test.
        Assert.Equal("No existe la licencia asociada a la sucursal", New WCFSeguridad().Seg_Verificar_Licencia(1, 1))
    End Sub

    <Fact>
    Public Sub Aux2_Precios_ListaDePrecios_IdaYVuelta()
        Dim llave = Token()
        Dim lista As New TRegListaPrecios With {.Emp_Id = Emp, .Nombre = "Lista 7023", .Desde = Today, .Hasta = Today.AddMonths(1), .Activa = True}
        ' The reply gives the new list's id, and ListKey then needs both the company and that id.
        Dim listaId = Id(New WCFCatalogoAux2().Lista_Precios_Insert(llave, lista))
        Dim leida = New WCFCatalogoAux2().Lista_Precios_ListKey(llave, Emp, listaId)
        Assert.Equal("Lista 7023", leida.Nombre)
        Assert.True(leida.Activa)
    End Sub

    <Fact>
    Public Sub Aux2_Monedero_Plan_IdaYVuelta()
        Dim llave = Token()
        Dim plan As New TRegMonederoPlan With {.Emp_id = Emp, .Nombre = "Monedero 7023", .Desde = Today, .Hasta = Today.AddYears(1),
            .Limite_Uso = Today.AddYears(1), .Estado = True, .Monto_Minimo = 1000, .Hora_Inicio = Today, .Hora_Final = Today.AddHours(23)}
        ' The id from the reply is the only key used to read the plan back, and Monto_Minimo
        ' proves the stored amount survives the trip.
        Dim monederoId = Id(New WCFCatalogoAux2().Monedero_Insert(llave, plan))
        Assert.Equal(1000.0, New WCFCatalogoAux2().Monedero_ListKey(llave, Emp, monederoId).Monto_Minimo)
    End Sub

    <Fact>
    Public Sub Aux2_PosicionesDeBodega_IdaYVuelta()
        Dim llave = Token()
        Dim posicion As New TRegInvPosicionX With {.Emp_Id = Emp, .Suc_Id = 1, .Bodega_Id = 1, .Posicion_X_Nombre = "Pasillo 7023"}
        ' This insert replies with an empty string instead of an id, so the position is found by
        ' its name in the list.
        Assert.Equal("", New WCFCatalogoAux2().Posicion_X_Insert(llave, posicion))
        Dim lista = New WCFCatalogoAux2().Posicion_X_List(llave, New ParamFilter With {.Empresa = Emp, .Sucursal = 1, .Bodega = 1})
        ' The list exposes the name as column Nombre, not under the record's property name.
        ' Contains still passes when reruns have left several rows with this name.
        Assert.Contains(lista.Tables(0).Rows.Cast(Of DataRow), Function(r) CStr(r("Nombre")) = "Pasillo 7023")
    End Sub

    <Fact>
    Public Sub Aux2_MinimosYMaximos_PorEmpresa()
        Dim llave = Token()
        ' Removes any range 10 to 20 left by an earlier run before inserting it again. The reply
        ' is ignored because nothing may exist yet.
        Call New WCFCatalogoAux2().Empresa_Min_Max_Delete(llave, Emp, 10, 20, False)
        Dim rango As New TRegEmpresaMinMax With {.Emp_Id = Emp, .PV_Min = 10, .PV_Max = 20, .Minimo = 3, .Maximo = 9}
        Assert.Equal("", New WCFCatalogoAux2().Empresa_Min_Max_Insert(llave, rango))
        ' The range is read back by company and its two bounds, and Maximo 9 shows the stored row
        ' is the one just sent.
        Assert.Equal(9.0, New WCFCatalogoAux2().Empresa_Min_Max_ListKey(llave, Emp, 10, 20).Maximo)
    End Sub

    <Fact>
    Public Sub Aux2_CuentaContableDeImpuesto_SeInsertaYLuegoSeActualiza()
        Dim llave = Token()
        Dim datos As New DataSet
        Dim tabla = datos.Tables.Add()
        ' The service reads these columns by name, so the names and types must match. Row values
        ' follow column order: company, cadena 1, tax 1, tax type 1, user 1, then account, account
        ' name and date.
        For Each columna In {"Emp_id", "Cadena_id", "Impuesto_id", "Impuesto_Tipo", "Usuario_Id"}
            tabla.Columns.Add(columna, GetType(Integer))
        Next
        tabla.Columns.Add("Cuenta_ID", GetType(String))
        tabla.Columns.Add("Cuenta_Nombre", GetType(String))
        tabla.Columns.Add("Fecha", GetType(Date))
        tabla.Rows.Add(Emp, 1, 1, 1, 1, "1-01", "Ventas", Today)
        Assert.Equal("", New WCFCatalogoAux2().Cadena_Impuesto_Cuenta_Conta_Insert(llave, datos))
        ' The same key a second time updates the account (upsert).
        tabla.Rows(0)("Cuenta_ID") = "1-02"
        ' The second call sends the same key with a changed account, so it must update the row in
        ' place, not fail or add another.
        Assert.Equal("", New WCFCatalogoAux2().Cadena_Impuesto_Cuenta_Conta_Insert(llave, datos))
        ' ListKey returns the stored Cuenta_ID under the property Cuenta_Conta, so "1-02" shows
        ' the second call won.
        Assert.Equal("1-02", New WCFCatalogoAux2().Cadena_Impuesto_Cuenta_Conta_ListKey(llave, Emp, 1, 1, 1).Cuenta_Conta)
    End Sub

    <Fact>
    Public Sub Aux2_Comisiones_IdaYVuelta()
        Dim llave = Token()
        Dim comision As New TRegComision With {.Emp_Id = Emp, .Nombre = "Comision 7023", .Contado = True, .Calculo = 1}
        Dim comisionId = Id(New WCFCatalogoAux2().COMI_Comision_Insert(llave, comision))
        Assert.Equal("Comision 7023", New WCFCatalogoAux2().COMI_Comision_ListKey(llave, Emp, comisionId).Nombre)
    End Sub

    <Fact>
    Public Sub Aux2_BonificacionCEDI_IdaYVuelta()
        Dim llave = Token()
        ' A bonus reads its article's name: article A7023 of the company.
        Articulo("A7023")
        Dim bonificacion As New TRegBonificacion With {.Emp_id = Emp, .Articulo_Id = "A7023", .Cantidad = 5,
            .Fecha_Inicio = Today, .Fecha_Fin = Today.AddDays(30), .Usuario_id = 1, .Fecha_Ingreso = Today,
            .Detalles = New List(Of TRegBonificacionDetalle)}
        Dim bonificacionId = Id(New WCFCatalogoAux2().BonificacionCEDI_Insert(llave, bonificacion))
        Assert.Equal(5.0, New WCFCatalogoAux2().BonificacionCEDI_ListKey(llave, Emp, bonificacionId).Cantidad)
    End Sub

    <Fact>
    Public Sub Aux2_TiposDeFactura_IdaYVuelta()
        Dim llave = Token()
        Dim tipo As New TRegFacturaTipo With {.Emp_id = Emp, .Tipo_Nombre = "Tipo 7023", .Es_Local = True}
        Dim tipoId = Id(New WCFCatalogoAux2().Factura_Tipo_Insert(llave, tipo))
        Assert.Equal("Tipo 7023", New WCFCatalogoAux2().Factura_Tipo_ListKey(llave, Emp, tipoId).Tipo_Nombre)
    End Sub

    <Fact>
    Public Sub Aux2_Incoterms_IdaYVuelta()
        Dim llave = Token()
        Dim incoterm As New TRegIncoterm With {.Emp_Id = Emp, .Nombre = "FOB 7023"}
        Dim incotermId = Id(New WCFCatalogoAux2().Incoterm_Insert(llave, incoterm))
        Assert.Equal("FOB 7023", New WCFCatalogoAux2().Incoterm_ListKey(llave, Emp, incotermId).Nombre)
        ' This is the only Aux2 round trip that removes its row afterwards. Delete replies with an
        ' empty string on success.
        Assert.Equal("", New WCFCatalogoAux2().Incoterm_Delete(llave, Emp, incotermId))
    End Sub

    <Fact>
    Public Sub Aux2_PreguntasDelPuntoDeVenta_IdaYVuelta()
        Dim llave = Token()
        Dim pregunta As New TRegPreguntas With {.Emp_id = Emp, .Descripcion = "Pregunta 7023", .Tipo = 1, .Activa = True,
            .Fecha_Inicial = Today, .Fecha_Final = Today.AddDays(10)}
        Dim preguntaId = Id(New WCFCatalogoAux2().Preguntas_Insert(llave, pregunta))
        Assert.Equal("Pregunta 7023", New WCFCatalogoAux2().Preguntas_ListKey(llave, Emp, preguntaId).Descripcion)
    End Sub
    ' ---- CatalogoAux3 ----

    <Fact>
    Public Sub Aux3_TallerYSusParametros_IdaYVuelta()
        Dim llave = Token()
        ' The workshop parameters are read joined to the company: company 1 of the seed.
        Dim taller As New TRegTaller With {.Emp_Id = 1, .Nombre = "Taller 7023", .Encargado = "Encargado"}
        ' Insert answers "ID=" and the new workshop's id.
        Dim respuesta = New WCFCatalogoAux3().Taller_Insert(llave, taller)
        ' This reply uses "ID=" instead of "ID:", so the Id helper would reject it and the prefix
        ' is checked here.
        Assert.StartsWith("ID=", respuesta)
        Dim tallerId = CInt(respuesta.Substring(3))
        ' The parameters point the new workshop at branch 1, spare-parts warehouse 2 and
        ' repaired-goods warehouse 3 of company 1.
        Dim parametros As New TRegParamTaller With {.Empresa = 1, .Taller = tallerId, .Sucursal_Base = 1, .Bodega_Repuestos = 2, .Bodega_Reparados = 3}
        Assert.Equal("", New WCFCatalogoAux3().ParametroTaller_Save(llave, parametros))
        ' Reading back by company 1 and the new workshop id, Bodega_Repuestos 2 shows the save
        ' kept the warehouses apart.
        Assert.Equal(2, New WCFCatalogoAux3().ParametroTaller_List(llave, 1, tallerId).Bodega_Repuestos)
    End Sub

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlClient.SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlClient.SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A repair of its own made through the site, with 10 units of its own part in warehouse 2 of branch 1,
    ''' and the grid of its parts: one pending line of 3 units.</summary>
    Private Function Reparacion(ByRef pDatos As TRegTallerRepuesto) As System.Data.DataSet
        ' Workshop 1 and branch 1 come from the seed, and the repair itself belongs to company
        ' 7023.
        Dim vRespuesta = New WCFCatalogoAux3().Taller_Reparacion_Insert(Token(), New TRegTallerReparacion With {.Emp_Id = Emp, .Taller_Id = 1, .Suc_Id = 1,
            .Cliente_Nombre = "Cliente", .Articulo_Id = "T1", .Articulo_Nombre = "Televisor", .Serie = "S1", .Modelo = "M1", .Fecha_Venta = Today, .Estado = 1, .Fecha = Today})
        ' The first three characters of the reply are a prefix and the rest is the new repair id.
        ' This code does not check the prefix.
        Dim vReparacion = CLng(vRespuesta.Substring(3))
        ' The part's article id is "R" followed by the repair id, so each call has its own part.
        ' It starts with 10 units and none committed in warehouse 2 of branch 1, the warehouse
        ' pDatos names.
        Escalar("Insert Into Articulo_x_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido) Values (@p0, 1, 2, @p1, 10, 0)", Emp, "R" & vReparacion)
        ' The part record goes back to the caller through ByRef, and the dataset is the return
        ' value, so tests get both from one call.
        pDatos = New TRegTallerRepuesto With {.Emp_Id = Emp, .Taller_Id = 1, .Reparacion_Id = vReparacion, .Suc_Id = 1, .Bodega_Id = 2, .Usuario_Id = 1, .Tecnico_Id = 1}
        Dim vDetalle As New System.Data.DataSet
        Dim vTabla = vDetalle.Tables.Add()
        vTabla.Columns.Add("Estado")
        vTabla.Columns.Add("Repuesto")
        vTabla.Columns.Add("Cantidad", GetType(Long))
        ' A single pending line of 3 units of the part. Estado and Repuesto are untyped columns,
        ' which makes them strings, and Cantidad is a Long.
        vTabla.Rows.Add("PENDIENTE", "R" & vReparacion, 3L)
        Return vDetalle
    End Function

    <Fact>
    Public Sub Aux3_RepuestosDeReparacion_AplicarSacaDeBodegaYDesaplicarDevuelve()
        Dim llave = Token()
        Dim datos As TRegTallerRepuesto = Nothing
        Dim detalle = Reparacion(datos)
        Dim articuloId = "R" & datos.Reparacion_Id

        ' False means not under warranty, so applying must take the 3 units from the warehouse.
        Assert.Equal("", New WCFCatalogoAux3().Taller_Reparacion_Repuesto_Aplicar(llave, datos, detalle, False))
        ' The stock is 10 minus 3 applied, which leaves 7.
        Assert.Equal(7, New WCFCatalogoAux3().Taller_Reparacion_Repuesto_Verificar_Existencia(llave, Emp, 1, 2, articuloId))
        Assert.Equal("AP", New WCFCatalogoAux3().Taller_Reparacion_Repuesto_ListKey(llave, Emp, 1, datos.Reparacion_Id, 1).Estado)

        ' Unapplying the same grid returns the 3 units, so the stock is 10 again and the line goes
        ' back to "PE". This only holds after the apply above.
        Assert.Equal("", New WCFCatalogoAux3().Taller_Reparacion_Repuesto_Desaplicar(llave, datos, detalle, False))
        Assert.Equal(10, New WCFCatalogoAux3().Taller_Reparacion_Repuesto_Verificar_Existencia(llave, Emp, 1, 2, articuloId))
        Assert.Equal("PE", New WCFCatalogoAux3().Taller_Reparacion_Repuesto_ListKey(llave, Emp, 1, datos.Reparacion_Id, 1).Estado)
        ' With no applied part left, the repair's Repuestos_Aplicados flag is cleared as well.
        Assert.False(New WCFCatalogoAux3().Taller_Reparacion_ListKey(llave, Emp, 1, datos.Reparacion_Id).Repuestos_Aplicados)
    End Sub

    <Fact>
    Public Sub Aux3_RepuestoDeReparacion_SeModifica()
        Dim llave = Token()
        Dim datos As TRegTallerRepuesto = Nothing
        Dim detalle = Reparacion(datos)
        Assert.Equal("", New WCFCatalogoAux3().Taller_Reparacion_Repuesto_Insert(llave, datos, detalle))

        ' The update targets that line by Repuesto_Id 1 and changes its quantity from 3 to 5.
        ' ListKey then reads it back by the same keys.
        datos.Repuesto_Id = 1
        datos.Articulo_Id = "R" & datos.Reparacion_Id
        datos.Cantidad = 5
        Assert.Equal("", New WCFCatalogoAux3().Taller_Reparacion_Repuesto_Update(llave, datos))
        Assert.Equal(5L, New WCFCatalogoAux3().Taller_Reparacion_Repuesto_ListKey(llave, Emp, 1, datos.Reparacion_Id, 1).Cantidad)
    End Sub

    <Fact>
    Public Sub Aux3_RepuestosEnGarantia_NoSalenDeBodegaYMarcanLaReparacion()
        Dim llave = Token()
        Dim datos As TRegTallerRepuesto = Nothing
        Dim detalle = Reparacion(datos)

        ' True means under warranty: the line is applied but no stock is taken.
        Assert.Equal("", New WCFCatalogoAux3().Taller_Reparacion_Repuesto_Aplicar(llave, datos, detalle, True))

        ' The stock is still 10, and the raw query below checks that the repair itself is flagged
        ' as a warranty one.
        Assert.Equal(10, New WCFCatalogoAux3().Taller_Reparacion_Repuesto_Verificar_Existencia(llave, Emp, 1, 2, "R" & datos.Reparacion_Id))
        Assert.True(CBool(Escalar("Select Articulo_Garantia From Taller_Reparacion Where Emp_Id = @p0 And Reparacion_Id = @p1", Emp, datos.Reparacion_Id)))
        Assert.Equal("AP", New WCFCatalogoAux3().Taller_Reparacion_Repuesto_ListKey(llave, Emp, 1, datos.Reparacion_Id, 1).Estado)
    End Sub

    <Fact>
    Public Sub Aux3_AgenciasDeProveedor_IdaYVuelta()
        Dim llave = Token()
        Dim agencia As New TRegProveedorAgencia With {.Emp_Id = Emp, .Prov_Id = 1, .Nombre = "Agencia 7023", .Dias_reposicion = 4}
        ' The agency is read back under both its supplier, 1, and the id the insert returned.
        Dim agenciaId = Id(New WCFCatalogoAux3().Sucursal_Proveedor_Insert(llave, agencia))
        Assert.Equal("Agencia 7023", New WCFCatalogoAux3().Sucursal_Proveedor_ListKey(llave, Emp, 1, agenciaId).Nombre)
    End Sub

    <Fact>
    Public Sub Aux3_EspecificacionesDeArticulo_IdaYVuelta()
        Dim llave = Token()
        Dim especificacion As New TRegEspecificacion With {.Emp_Id = Emp, .Nombre = "Espec 7023", .Tipo = "T", .Tipo_Busqueda = "L", .Orden = 1}
        ' This insert replies with an empty string, so the specification is found through a name
        ' filter on the list.
        Assert.Equal("", New WCFCatalogoAux3().Especificacion_Insert(llave, especificacion))
        Dim filtro As New ParamFilter With {.Empresa = Emp, .TipoFiltro = TParam.pNombre, .Nombre = "Espec 7023"}
        Assert.Contains(New WCFCatalogoAux3().Especificacion_List(llave, filtro), Function(e) e.Nombre = "Espec 7023")
    End Sub

    <Fact>
    Public Sub Aux3_ObservacionesDeFactura_IdaYVuelta()
        Dim llave = Token()
        ' The observation has no company, and ListKey takes only the id.
        Dim observacion As New TRegFacturaObservacion With {.Nombre = "Observ 7023", .Tipo = "T", .Tipo_Busqueda = "L", .Orden = 1, .Observ_Activa = True}
        Dim observId = Id(New WCFCatalogoAux3().FacturaObservacion_Insert(llave, observacion))
        Assert.Equal("Observ 7023", New WCFCatalogoAux3().FacturaObservacion_ListKey(llave, observId).Nombre)
    End Sub

    <Fact>
    Public Sub Aux3_Comisiones_IdaYVuelta()
        Dim llave = Token()
        Dim comision As New TRegComision_Encabezado With {.Emp_Id = Emp, .Comision_Nombre = "Comision 7023", .Comision_Fecha = Today,
            .Comision_Fecha_Inicial = Today, .Comision_Fecha_Final = Today.AddMonths(1), .Comision_Estado = "A"}
        Dim comisionId = Id(New WCFCatalogoAux3().Comision_Insert(llave, comision))
        Assert.Equal("Comision 7023", New WCFCatalogoAux3().Comision_ListKey(llave, Emp, comisionId).Comision_Nombre)
    End Sub

    <Fact>
    Public Sub Aux3_Noticias_IdaYVuelta()
        Dim llave = Token()
        Dim noticia As New TRegNoticias With {.Emp_id = Emp, .Descripcion = "Noticia 7023", .Activo = True, .Fecha_Inicial = Today, .Fecha_Final = Today.AddDays(7)}
        Dim noticiaId = Id(New WCFCatalogoAux3().Noticias_Insert(llave, noticia))
        Assert.Equal("Noticia 7023", New WCFCatalogoAux3().Noticias_ListKey(llave, Emp, noticiaId).Descripcion)
    End Sub

    <Fact>
    Public Sub Aux3_Temporadas_IdaYVuelta()
        Dim llave = Token()
        ' Inicia and Finaliza are stored as the four-character strings given.
        Dim temporada As New TRegTemporada With {.Emp_Id = Emp, .Descripcion = "Temporada 7023", .Inicia = "0101", .Finaliza = "0331"}
        Dim temporadaId = Id(New WCFCatalogoAux3().Temporada_Insert(llave, temporada))
        Assert.Equal("Temporada 7023", New WCFCatalogoAux3().Temporada_ListKey(llave, Emp, temporadaId).Descripcion)
    End Sub

    <Fact>
    Public Sub Aux3_TiposDeGasto_IdaYVuelta()
        Dim llave = Token()
        Dim tipo As New TRegTipoGasto With {.Emp_id = Emp, .Nombre = "Gasto 7023"}
        Dim tipoId = Id(New WCFCatalogoAux3().TipoGasto_Insert(llave, tipo))
        Assert.Equal("Gasto 7023", New WCFCatalogoAux3().TipoGasto_ListKey(llave, Emp, tipoId).Nombre)
    End Sub

    <Fact>
    Public Sub Aux3_DireccionesDeEntrega_IdaYVuelta()
        Dim llave = Token()
        Dim direccion As New TRegDirecciones With {.Emp_id = Emp, .Nombre = "Entrega 7023", .Direccion = "Calle 1"}
        Dim entregaId = Id(New WCFCatalogoAux3().Entrega_Direcciones_Insert(llave, direccion))
        Assert.Equal("Calle 1", New WCFCatalogoAux3().Entrega_Direcciones_ListKey(llave, Emp, entregaId).Direccion)
    End Sub

    <Fact>
    Public Sub Aux3_EspecificacionCustomNueva_SeInsertaAunqueHayaCamposCustom()
        Dim llave = Token()
        ' Adds a custom field for the company straight into the database, so the service meets an
        ' existing custom field when it saves the new specification.
        Escalar("Insert Into Campo_Custom (Emp_Id, Tabla_Id, Campo_Id, Campo_Nombre, Campo_Tipo) Values (@p0, 1, 1, 'Color', 1)", Emp)
        ' A name made from 12 hex characters of a new GUID, so the count below finds exactly this
        ' run's row even though reruns add more.
        Dim nombre = "Espec " & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim datos As New DataSet
        datos.Tables.Add().Columns.AddRange({New DataColumn("Nombre"), New DataColumn("Tipo")})
        datos.Tables(0).Rows.Add(nombre, "Texto")
        Assert.Equal("", New WCFCatalogoAux3().Especificacion_ActualizarEspecificacionCustom(llave, datos, 1, 1))
        ' Exactly one row with that name shows the new specification was inserted once and not
        ' skipped.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From articulo_especif_definicion Where Espec_Nombre = @p0", nombre)))
    End Sub

    <Fact>
    Public Sub Aux3_FacturaObservacionCustomNueva_SeInsertaAunqueHayaCamposCustom()
        Dim llave = Token()
        ' The same setup as the specification test, but with field 2, so the two tests' custom
        ' fields differ in Campo_Id.
        Escalar("Insert Into Campo_Custom (Emp_Id, Tabla_Id, Campo_Id, Campo_Nombre, Campo_Tipo) Values (@p0, 1, 2, 'Talla', 1)", Emp)
        Dim nombre = "Observ " & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim datos As New DataSet
        datos.Tables.Add().Columns.AddRange({New DataColumn("Nombre"), New DataColumn("Tipo")})
        datos.Tables(0).Rows.Add(nombre, "1")
        Assert.Equal("", New WCFCatalogoAux3().FacturaObservacion_ActualizarFacturaObservacionCustom(llave, datos, 1, 1))
        ' Counts by the unique name across the whole table, so one row means this run's
        ' observation was inserted once.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Factura_Observacion Where Observ_Nombre = @p0", nombre)))
    End Sub
End Class
