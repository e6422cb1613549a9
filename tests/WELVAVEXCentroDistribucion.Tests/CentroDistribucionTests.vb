' Integration tests cover the distribution center (CEDI), from preparation states on the handheld
' through transport guides, applying or cancelling a dispatch, applying a distribution and
' checking a pre-invoice's stock. The Base module holds what every class shares: the connection
' text, the company counter, Escalar for seeding and reading, and builders for a standard dispatch
' and its stock. Each test takes a new company, seeds a dispatch for CEDI 1, branch 2, order 30,
' sub-order 1, plus its stock where needed, calls the class under test, and reads states and
' quantities back with Escalar. The worked stock numbers follow article A1, which starts with 10
' in CEDI warehouse 1 and none in transit.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CentroDistribucion
Imports Xunit

' Classes run one at a time: once, with them side by side, a pre-dispatch lookup answered as if for
' another class's dispatch (cause not found).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Connection to the SQL Server stand-in and the rows the tests prepare (companies 12000-12999).</summary>
Public Module Base
    ''' <summary>
    ''' The connection text comes from the environment variable when it is set; otherwise the fixed
    ''' local text is used.
    ''' </summary>
    Public ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    ''' <summary>
    ''' Seeds the first company number; its lock also serializes every access to _Ultima.
    ''' </summary>
    Private ReadOnly _Azar As New Random()

    Public Function Conexion() As Acceso_Generico
        ' Every call wraps a new SQL Server access in its own TTransaction, so no two objects
        ' under test share a transaction.
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ' One company per call, never the same twice in a run: tests of this project run side by side.
    Public Function Empresa_Nueva() As Integer
        SyncLock _Azar
            ' On the first call Next gives 0 to 899, so numbering starts from 12001 to 12900; for
            ' example, 37 sets 12037 and the call returns 12038. Later calls simply add one.
            If _Ultima = 0 Then _Ultima = 12000 + _Azar.Next(0, 900)
            _Ultima += 1
            Return _Ultima
        End SyncLock
    End Function
    ''' <summary>
    ''' Zero means no number has been handed out yet; the value is shared by all test classes.
    ''' </summary>
    Private _Ultima As Integer

    Public Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                ' AddWithValue infers each parameter's SQL type from the .NET value passed.
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A dispatch (CEDI 1, branch 2, order 30, sub-order 1) of one article line, in the given states.</summary>
    Public Sub Despacho(pEmpresa As Integer, pEstado As String, pEstadoDespacho As String, pPreparador As Integer)
        ' Desp_Estado takes pEstado, and every date column takes the same 1900-01-01 value @p2.
        ' Desp_Usuario_Despacha takes the preparer and Desp_Estado_Despacho the dispatch state.
        ' Guia_id starts at 0, and client 9 is the one the guide lines carry.
        Escalar("INSERT INTO Inv_Despacho_Encabezado (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Bodega_CEDI, Guia_id, Cliente_Id, Desp_Tipo, " &
                "Desp_Subtotal, Desp_Descuento, Desp_Impuesto, Desp_Total, Desp_Precio_Total, Desp_Comentario, Desp_Estado, Desp_Original_Lineas, " &
                "Desp_Original_Cantidad, Desp_Despachado_Lineas, Desp_Despachado_Cantidad, Desp_Fecha_Prepara, Desp_Usuario_Prepara, Desp_Fecha_Auditoria, " &
                "Desp_Usuario_Auditoria, Desp_Fecha_Aplicado, Desp_Usuario_Aplica, Desp_Fecha_Transporte, Desp_Fecha_Recibido, Desp_Fecha_Anulado, " &
                "Desp_Usuario_Anula, Desp_Fecha_Activado, Desp_Usuario_Activa, Desp_Impreso, Desp_Impreso_Fecha, Desp_Usuario_Despacha, " &
                "Desp_Estado_Despacho, Desp_Usuario_Conteo) VALUES (@p0, 1, 2, 30, 1, 1, 0, 9, 0, 0, 0, 0, 0, 0, '', @p1, 1, 1, 0, 0, @p2, 0, @p2, 0, " &
                "@p2, 0, @p2, @p2, @p2, 0, @p2, 0, 0, @p2, @p3, @p4, 0)",
                pEmpresa, pEstado, New Date(1900, 1, 1), pPreparador, pEstadoDespacho)
        ' The article's name comes from Articulo_Info, which the print test reads back.
        Escalar("INSERT INTO Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre, Articulo_Decimales) VALUES (@p0, 'A1', 'Arroz', 0)", pEmpresa)
        ' One detail line orders 4 units of A1.
        Escalar("INSERT INTO Inv_Despacho_Detalle (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad_Pedida) " &
                "VALUES (@p0, 1, 2, 30, 1, 1, 'A1', 4)", pEmpresa)
    End Sub

    ''' <summary>Article A1: 10 in the CEDI's warehouse 1 (branch 1), none in transit to branch 2.</summary>
    Public Sub Existencias(pEmpresa As Integer)
        ' The CEDI warehouse holds 10 units of A1 with none committed.
        Escalar("INSERT INTO Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido) VALUES (@p0, 1, 1, 'A1', 10, 0)", pEmpresa)
        ' The transit row is for branch 2, the dispatch's destination, and starts at 0.
        Escalar("INSERT INTO Articulo_x_Compra (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxC_Transito) VALUES (@p0, 2, 1, 'A1', 0)", pEmpresa)
        Escalar("INSERT INTO Articulo (Emp_Id, Articulo_Id, Articulo_Nombre) VALUES (@p0, 'A1', 'Arroz')", pEmpresa)
    End Sub

    Public Function Existencia_CEDI(pEmpresa As Integer) As Double
        Return CDbl(Escalar("SELECT AxB_Existencia FROM Articulo_X_Bodega WHERE Emp_Id = @p0 AND Suc_Id = 1 AND Bodega_Id = 1", pEmpresa))
    End Function

    Public Function Transito(pEmpresa As Integer) As Double
        ' Only branch 2 is filtered, since Existencias writes a single transit row for the
        ' company.
        Return CDbl(Escalar("SELECT AxC_Transito FROM Articulo_x_Compra WHERE Emp_Id = @p0 AND Suc_Id = 2", pEmpresa))
    End Function

    ''' <summary>
    ''' Builds a state record keyed to the dispatch that Despacho seeds, but leaves it unsaved;
    ''' callers then call Insertar_Estado_Sin_Autenticar, where an empty result means success and
    ''' any other text is the refusal message.
    ''' </summary>
    Public Function Tiempo(pEmpresa As Integer, pEstado As String, pUsuario As Integer) As TDespachoTiempo
        Dim vTiempo As New TDespachoTiempo(Conexion())
        With vTiempo.Col
            .Emp_Id = pEmpresa
            .CEDI_Id = 1
            .Suc_Id = 2
            .Pedido_Id = 30
            .SubPedido_Id = 1
            .Estado = pEstado
            .Detalle_Usuario_Id = pUsuario
        End With
        Return vTiempo
    End Function
End Module

''' <summary>The preparation states the handheld records for a sub-order (TDespachoTiempo).</summary>
Public Class PreparacionTests

    <Fact>
    Public Sub Inicio_y_relevo_dejan_historial_y_encabezado_con_el_nuevo_preparador()
        Dim vEmpresa = Empresa_Nueva()
        Despacho(vEmpresa, "AP", "NO", 0)

        ' User 5 starts preparing the sub-order.
        Assert.Equal("", Tiempo(vEmpresa, "IN", 5).Insertar_Estado_Sin_Autenticar())
        ' A CA request from user 6 hands the sub-order over from the current preparer.
        Assert.Equal("", Tiempo(vEmpresa, "CA", 6).Insertar_Estado_Sin_Autenticar())

        ' Start by 5, then the handover: CA under the outgoing preparer and IN under the incoming one.
        Dim vHistorial = String.Join(",", From i In {1, 2, 3}
                                          Select CStr(Escalar("SELECT Detalle_Estado FROM Inv_Despacho_Tiempo WHERE Emp_Id = @p0 AND Detalle_Id = @p1", vEmpresa, i)) &
                                                 CStr(Escalar("SELECT Detalle_Usuario_Id FROM Inv_Despacho_Tiempo WHERE Emp_Id = @p0 AND Detalle_Id = @p1", vEmpresa, i)))
        Assert.Equal("IN5,CA5,IN6", vHistorial)
        ' The header's preparer becomes the incoming user 6.
        Assert.Equal(6, CInt(Escalar("SELECT Desp_Usuario_Despacha FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
        ' After the handover the header shows IN again, not CA.
        Assert.Equal("IN", CStr(Escalar("SELECT Desp_Estado_Despacho FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
    End Sub

    <Fact>
    Public Sub Cambios_no_permitidos_se_rechazan_sin_escribir_historial()
        Dim vSinDespacho = Empresa_Nueva()
        ' A company with no dispatch at all yields a message ending in "No existe!".
        Assert.EndsWith("No existe!", Tiempo(vSinDespacho, "IN", 5).Insertar_Estado_Sin_Autenticar())

        Dim vPreDespacho = Empresa_Nueva()
        Despacho(vPreDespacho, "PD", "NO", 0)
        ' A dispatch whose header state is PD is refused with a pre-dispatch message.
        Assert.Contains("PRE-DESPACHO", Tiempo(vPreDespacho, "IN", 5).Insertar_Estado_Sin_Autenticar())

        Dim vEnPreparacion = Empresa_Nueva()
        ' This dispatch is already being prepared by user 5.
        Despacho(vEnPreparacion, "AP", "IN", 5)
        ' User 0 is refused before any other check.
        Assert.Equal("El Id del Usuario deber ser diferente de 0", Tiempo(vEnPreparacion, "IN", 0).Insertar_Estado_Sin_Autenticar())
        Assert.Equal("El SubPedido, ya INICIO su preparacion!", Tiempo(vEnPreparacion, "IN", 6).Insertar_Estado_Sin_Autenticar())
        ' PA from user 6 is refused because 6 is not the current preparer, who is 5.
        Assert.Equal("El usuario no corresponde al preparador del SubPedido!", Tiempo(vEnPreparacion, "PA", 6).Insertar_Estado_Sin_Autenticar())
        ' A CA handing over to user 5 is refused because 5 already prepares it.
        Assert.Equal("El nuevo usuario es el preparador actual!", Tiempo(vEnPreparacion, "CA", 5).Insertar_Estado_Sin_Autenticar())

        For Each vEmpresa In {vPreDespacho, vEnPreparacion}
            ' None of the refusals may leave history rows behind.
            Assert.Equal(0, CInt(Escalar("SELECT COUNT(*) FROM Inv_Despacho_Tiempo WHERE Emp_Id = @p0", vEmpresa)))
        Next
    End Sub

    <Fact>
    Public Sub Finalizar_la_preparacion_cierra_el_subpedido_con_su_hora_y_su_tiempo()
        Dim vEmpresa = Empresa_Nueva()
        Despacho(vEmpresa, "AP", "NO", 0)
        Assert.Equal("", Tiempo(vEmpresa, "IN", 5).Insertar_Estado_Sin_Autenticar())

        ' The same preparer who started the sub-order finishes it.
        Assert.Equal("", Tiempo(vEmpresa, "FI", 5).Insertar_Estado_Sin_Autenticar())

        Assert.Equal("FI", CStr(Escalar("SELECT Desp_Estado_Despacho FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
        Assert.Equal(Today, CDate(Escalar("SELECT Desp_Fecha_Fin_Preparado FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", vEmpresa)).Date)
        ' The preparation time may be 0 or 1, since start and finish happen moments apart.
        Assert.InRange(CInt(Escalar("SELECT Desp_Tiempo_Preparacion FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", vEmpresa)), 0, 1)
    End Sub
End Class

''' <summary>Transport guides (TGuia) and the dispatches they carry.</summary>
Public Class GuiaTests

    ''' <summary>
    ''' Builds an unsaved guide in state GU with one detail line pointing at the seeded dispatch.
    ''' Its columns are untyped text, and passing False leaves out the Cliente_Id column entirely.
    ''' </summary>
    Private Function Guia(pEmpresa As Integer, pConCliente As Boolean) As TGuia
        Dim vGuia As New TGuia(Conexion())
        vGuia.Col.Initialize()
        vGuia.Col.Emp_id = pEmpresa
        vGuia.Col.Suc_id = 1
        vGuia.Col.Estado = "GU"
        vGuia.Col.Fec_Crea = Now
        Dim vDetalle As New DataTable()
        For Each vColumna In {"Cedi_id", "Suc_id", "Tipo_id", "Documento_id", "SubDocumento_id", "Documento_Bultos", "Orden"}
            vDetalle.Columns.Add(vColumna)
        Next
        If pConCliente Then vDetalle.Columns.Add("Cliente_Id")
        Dim vFila = vDetalle.NewRow()
        ' The line names the dispatch key CEDI 1, branch 2, order 30, sub-order 1 with type DES,
        ' matching what Despacho seeds.
        vFila("Cedi_id") = 1 : vFila("Suc_id") = 2 : vFila("Tipo_id") = "DES"
        vFila("Documento_id") = 30 : vFila("SubDocumento_id") = 1 : vFila("Documento_Bultos") = 3 : vFila("Orden") = 1
        If pConCliente Then vFila("Cliente_Id") = 9
        vDetalle.Rows.Add(vFila)
        vGuia.Col.Detalle = New DataSet()
        vGuia.Col.Detalle.Tables.Add(vDetalle)
        Return vGuia
    End Function

    Private Function Estado_Despacho(pEmpresa As Integer) As String
        ' Returns the dispatch state and guide id as "state/guide", for example "CA/1".
        Return CStr(Escalar("SELECT Desp_Estado FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", pEmpresa)) & "/" &
               CStr(Escalar("SELECT Guia_id FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", pEmpresa))
    End Function

    <Fact>
    Public Sub La_guia_lleva_el_despacho_y_al_borrarla_vuelve_a_aplicado()
        Dim vEmpresa = Empresa_Nueva()
        Despacho(vEmpresa, "AP", "FI", 5)
        Dim vGuia = Guia(vEmpresa, True)

        Assert.True(vGuia.Insert(), vGuia.MSG_Error)
        ' The first guide of a fresh company gets id 1.
        Assert.Equal(1, vGuia.Col.Guia_id)
        ' Inserting the guide moves the dispatch to CA and records guide 1 on it.
        Assert.Equal("CA/1", Estado_Despacho(vEmpresa))

        Assert.True(vGuia.Remove(), vGuia.MSG_Error)
        ' Removing the guide returns the dispatch to AP with guide 0 and deletes both the detail
        ' and the header.
        Assert.Equal("AP/0", Estado_Despacho(vEmpresa))
        Assert.Equal(0, CInt(Escalar("SELECT COUNT(*) FROM Inv_Guia_Detalle WHERE Emp_Id = @p0", vEmpresa)))
        Assert.Equal(0, CInt(Escalar("SELECT COUNT(*) FROM Inv_Guia_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
    End Sub

    <Fact>
    Public Sub Un_detalle_fallido_deshace_el_encabezado()
        Dim vEmpresa = Empresa_Nueva()
        Despacho(vEmpresa, "AP", "FI", 5)
        ' A line without its client makes the detail fail after the header was written.
        Dim vGuia = Guia(vEmpresa, False)

        ' The missing client column makes the insert fail.
        Assert.False(vGuia.Insert())
        ' No guide header may remain, so the header write must be undone with the failed detail.
        Assert.Equal(0, CInt(Escalar("SELECT COUNT(*) FROM Inv_Guia_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
        ' The dispatch must not be left attached to a guide that was never written.
        Assert.Equal("AP/0", Estado_Despacho(vEmpresa))
    End Sub

    <Fact>
    Public Sub La_guia_aplicada_pone_sus_despachos_en_ruta_y_al_liquidarla_lo_devuelto_vuelve_al_CEDI()
        Dim vEmpresa = Empresa_Nueva()
        Despacho(vEmpresa, "AP", "FI", 5)
        Existencias(vEmpresa)
        ' Existence is 6 and transit 4, which is the state after the 4 ordered units left the CEDI
        ' for branch 2.
        Escalar("UPDATE Articulo_X_Bodega SET AxB_Existencia = 6 WHERE Emp_Id = @p0", vEmpresa)
        Escalar("UPDATE Articulo_x_Compra SET AxC_Transito = 4 WHERE Emp_Id = @p0", vEmpresa)
        Dim vGuia = Guia(vEmpresa, True)
        Assert.True(vGuia.Insert(), vGuia.MSG_Error)

        vGuia.Col.Usuario_Aplica = 7
        ' Applying sets the guide to AP and puts its dispatches in transit, shown as TR.
        Assert.True(vGuia.Aplicar(), vGuia.MSG_Error)
        Assert.Equal("TR/1", Estado_Despacho(vEmpresa))
        Assert.Equal("AP", CStr(Escalar("SELECT Guia_Estado FROM Inv_Guia_Encabezado WHERE Emp_Id = @p0", vEmpresa)))

        ' One unit came back on the truck.
        Escalar("INSERT INTO Inv_Guia_Devolucion (Emp_id, Guia_id, CEDI_id, Suc_id, Pedido_id, SubPedido_id, Articulo_id, Cantidad_Devuelta) " &
                "VALUES (@p0, 1, 1, 2, 30, 1, 'A1', 1)", vEmpresa)
        ' Liquidar is called with 1, 7, 1 and Nothing, after one returned unit of A1 was recorded
        ' for the guide.
        Assert.True(vGuia.Liquidar(1, 7, 1, Nothing), vGuia.MSG_Error)
        Assert.Equal("LI", CStr(Escalar("SELECT Guia_Estado FROM Inv_Guia_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
        ' The returned unit goes back to the CEDI, so 6 plus 1 gives 7.
        Assert.Equal(7.0, Existencia_CEDI(vEmpresa))
        ' The same unit leaves transit, so 4 minus 1 gives 3.
        Assert.Equal(3.0, Transito(vEmpresa))
    End Sub
End Class

''' <summary>The CEDI monitor list, applying a dispatch and its print (TDespacho over Inv_Despacho_List, _SubPed_Aplicar, _IMP).</summary>
Public Class DespachoAplicarTests

    ''' <summary>
    ''' Returns a new dispatch object keyed to the seeded dispatch with applying user 7; each step
    ''' uses a fresh one so no state carries over between calls.
    ''' </summary>
    Private Function Despacho_Clave(pEmpresa As Integer) As TDespacho
        Dim vDespacho As New TDespacho(Conexion())
        With vDespacho.Col
            .Emp_Id = pEmpresa
            .CEDI_Id = 1
            .Suc_Id = 2
            .Pedido_Id = 30
            .SubPedido_Id = 1
            .Usuario_Aplica = 7
        End With
        Return vDespacho
    End Function

    <Fact>
    Public Sub Un_despacho_se_lista_se_aplica_saliendo_del_CEDI_al_transito_y_se_imprime()
        Dim vEmpresa = Empresa_Nueva()
        Despacho(vEmpresa, "AU", "FI", 5)
        ' The preparation date is moved to today, so the monitor list filtered by today's dates
        ' finds the dispatch.
        Escalar("UPDATE Inv_Despacho_Encabezado SET Desp_Fecha_Prepara = @p1 WHERE Emp_Id = @p0", vEmpresa, Today)
        ' 3 of the 4 ordered units were audited, and the audited quantity is what gets dispatched.
        Escalar("UPDATE Inv_Despacho_Detalle SET Detalle_Cantidad_Auditada = 3, Detalle_Estado = 'AU' WHERE Emp_Id = @p0", vEmpresa)
        Existencias(vEmpresa)
        ' The 4 ordered, committed at the CEDI when the order was applied (Inv_Pedido_Aplicar).
        Escalar("UPDATE Articulo_X_Bodega SET AxB_Comprometido = 4 WHERE Emp_Id = @p0", vEmpresa)

        Dim vLista = Despacho_Clave(vEmpresa)
        Dim vParam As New ParamFilter()
        vParam.Empresa = vEmpresa : vParam.CEDI = 1 : vParam.FechaDesde = Today : vParam.FechaHasta = Today : vParam.Estado = ""
        Assert.True(vLista.List(vParam), vLista.MSG_Error)
        ' The list fills a table named Monitor, which must hold exactly this dispatch.
        Assert.Equal(1, vLista.Data.Tables("Monitor").Rows.Count)
        Assert.Equal("AU", CStr(vLista.Data.Tables("Monitor").Rows(0)("Desp_Estado")))

        Dim vAplicar = Despacho_Clave(vEmpresa)
        Assert.True(vAplicar.Aplicar(0), vAplicar.MSG_Error)
        Assert.Equal("AP", CStr(Escalar("SELECT Desp_Estado FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
        ' The dispatched quantity is the audited 3, not the ordered 4.
        Assert.Equal(3.0, CDbl(Escalar("SELECT Desp_Despachado_Cantidad FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
        ' The CEDI drops from 10 to 7 and transit rises from 0 to 3.
        Assert.Equal(7.0, Existencia_CEDI(vEmpresa))
        Assert.Equal(3.0, Transito(vEmpresa))
        ' All 4 committed units are released even though only 3 were sent.
        Assert.Equal(0.0, CDbl(Escalar("SELECT AxB_Comprometido FROM Articulo_X_Bodega WHERE Emp_Id = @p0", vEmpresa)))

        Dim vImprimir = Despacho_Clave(vEmpresa)
        Assert.True(vImprimir.Imprimir(), vImprimir.MSG_Error)
        Dim vFila = vImprimir.Data.Tables("Despacho").Rows(0)
        Assert.Equal("A1", CStr(vFila("Articulo_Id")))
        Assert.Equal("Arroz", CStr(vFila("Articulo_Nombre")))
        ' The print line shows the audited quantity of 3.
        Assert.Equal(3.0, CDbl(vFila("Detalle_Cantidad_Auditada")))

        ' A second apply finds it applied and moves nothing.
        Assert.False(Despacho_Clave(vEmpresa).Aplicar(0))
        Assert.Equal(7.0, Existencia_CEDI(vEmpresa))
    End Sub

    <Fact>
    Public Sub No_despachar_uno_aplicado_devuelve_lo_despachado_al_CEDI_y_activarlo_lo_deja_preparado()
        Dim vEmpresa = Empresa_Nueva()
        Despacho(vEmpresa, "AU", "FI", 5)
        Escalar("UPDATE Inv_Despacho_Detalle SET Detalle_Cantidad_Auditada = 3, Detalle_Estado = 'AU' WHERE Emp_Id = @p0", vEmpresa)
        Existencias(vEmpresa)
        ' After this apply, the CEDI holds 7 and transit holds 3.
        Assert.True(Despacho_Clave(vEmpresa).Aplicar(0))

        Dim vNoDespachar = Despacho_Clave(vEmpresa)
        ' Cancelling the dispatch puts its 3 units back: the CEDI returns to 10 and transit to 0.
        Assert.True(vNoDespachar.NoDespachar(7), vNoDespachar.MSG_Error)
        Assert.Equal("NO", CStr(Escalar("SELECT Desp_Estado FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
        Assert.Equal(10.0, Existencia_CEDI(vEmpresa))
        Assert.Equal(0.0, Transito(vEmpresa))

        Dim vActivar = Despacho_Clave(vEmpresa)
        vActivar.Col.Usuario_Activa = 7
        ' Activating a cancelled dispatch leaves it in state PR and records user 7 as the
        ' activating user.
        Assert.True(vActivar.Activar(), vActivar.MSG_Error)
        Assert.Equal("PR", CStr(Escalar("SELECT Desp_Estado FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
        Assert.Equal(7, CInt(Escalar("SELECT Desp_Usuario_Activa FROM Inv_Despacho_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
    End Sub
End Class

''' <summary>Applying a distribution (TDistribucion.Aplicar over Inv_Distribucion_Aplicar).</summary>
Public Class DistribucionTests

    ''' <summary>
    ''' Builds a one-table DataSet with untyped columns and exactly one row of the given values.
    ''' </summary>
    Private Function Tabla(pNombres As String(), ParamArray pValores As Object()) As DataSet
        Dim vTabla As New DataTable()
        For Each vNombre In pNombres
            vTabla.Columns.Add(vNombre)
        Next
        vTabla.Rows.Add(pValores)
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vTabla)
        Return vDatos
    End Function

    <Fact>
    Public Sub La_distribucion_aplicada_saca_del_CEDI_lo_de_cada_sucursal_y_lo_pone_en_transito()
        Dim vEmpresa = Empresa_Nueva()
        Existencias(vEmpresa)
        ' The distribution header starts in state GU.
        Escalar("INSERT INTO Inv_Dist_Encabezado (Emp_Id, Suc_Id, Dist_Id, Dist_Estado) VALUES (@p0, 1, 5, 'GU')", vEmpresa)

        Dim vDistribucion As New TDistribucion(Conexion())
        With vDistribucion.Col
            .Emp_id = vEmpresa
            .Suc_id = 1
            .Dist_id = 5
            .Estado = "AP"
            .Usuario_Aplica = 7
            .Fecha_Aplica = Now
            .Fecha_PreDistribucion = Now
            ' Article A1 has 10 units, of which 4 are to be distributed.
            .DsArtDetalle = Tabla({"Articulo_id", "Detalle_Cantidad", "Detalle_Cantidad_Dist"}, "A1", 10, 4)
            ' Branch 2 receives 4 units of A1.
            .DsPedDetalle = Tabla({"Destino", "Articulo_id", "Tipo", "Detalle_Cantidad", "Detalle_Existencia", "Detalle_PVD"}, 2, "A1", 0, 4, 0, 0)
        End With
        Assert.True(vDistribucion.Aplicar(), vDistribucion.MSG_Error)

        Assert.Equal("AP", CStr(Escalar("SELECT Dist_Estado FROM Inv_Dist_Encabezado WHERE Emp_Id = @p0", vEmpresa)))
        ' Applying takes the 4 out of the CEDI (10 minus 4 gives 6) and puts them in transit to
        ' branch 2.
        Assert.Equal(6.0, Existencia_CEDI(vEmpresa))
        Assert.Equal(4.0, Transito(vEmpresa))
        ' The detail row must hold the distributed quantity of 4.
        Assert.Equal(4.0, CDbl(Escalar("SELECT Detalle_Cantidad_Dist FROM Inv_Dist_Detalle_Art WHERE Emp_Id = @p0", vEmpresa)))

        ' Applied once, a second try is refused before anything moves.
        Assert.False(vDistribucion.Aplicar())
        ' The refused second apply leaves the CEDI at 6.
        Assert.Equal(6.0, Existencia_CEDI(vEmpresa))
    End Sub
End Class

''' <summary>Checking a pre-invoice's stock before picking (TPrefacProforma.VerificarDisponible over INV_Prefactura_Verificar_Disp).</summary>
Public Class PrefacturaTests

    <Fact>
    Public Sub Verificar_disponible_da_las_lineas_que_la_bodega_no_cubre()
        Dim vEmpresa = Empresa_Nueva()
        Existencias(vEmpresa)
        ' A1 now has 10 minus 2, which is 8 available.
        Escalar("UPDATE Articulo_X_Bodega SET AxB_Comprometido = 2 WHERE Emp_Id = @p0", vEmpresa)
        ' B2 gets 50 units with none committed, more than the 5 its line asks for.
        Escalar("INSERT INTO Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido) VALUES (@p0, 1, 1, 'B2', 50, 0)", vEmpresa)
        For Each vLinea In {"1, 'A1', 9", "2, 'B2', 5"}
            ' Each line text supplies Detalle_Id, Articulo_Id and Detalle_Cantidad after the fixed
            ' company, branch 1 and pre-invoice 40.
            Escalar("INSERT INTO PV_Prefactura_Detalle (Emp_Id, Suc_Id, Prefactura_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad) SELECT @p0, 1, 40, " & vLinea, vEmpresa)
        Next

        Dim vPrefactura As New TPrefacProforma(Conexion())
        Dim vParam As New ParamFilter()
        ' The check runs for branch 1, warehouse 1 and pre-invoice 40.
        vParam.Empresa = vEmpresa : vParam.Sucursal = 1 : vParam.Bodega = 1 : vParam.Id = 40
        Assert.True(vPrefactura.VerificarDisponible(vParam), vPrefactura.MSG_Error)

        ' A1 asks 9 where 10 exist and 2 are committed; B2 is covered.
        Dim vFaltan = vPrefactura.Data.Tables("Articulos")
        Assert.Equal(1, vFaltan.Rows.Count)
        Assert.Equal("A1", CStr(vFaltan.Rows(0)("Articulo_Id")))
        ' Disponible reports what the warehouse can give, existence less committed, rather than
        ' how many units are missing.
        Assert.Equal(8.0, CDbl(vFaltan.Rows(0)("Disponible")))
    End Sub
End Class
