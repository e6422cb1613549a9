' Integration tests cover seasons per article, kiosk types, links between movement types and
' branch warehouses, bank transfers, active sellers per chain, kiosk videos and video programs per
' branch. Each test creates its rows with Escalar or with the class's own Insert under a fresh
' company or kiosk number, then reads them back through ListKey, list methods or direct queries.
' The two private helpers make a season and build the season grid that SalvarTemporadasXArticulo
' takes. The season test checks that a rejected save leaves earlier rows as they were. The rename
' and modify tests check that changes reach only the row they target.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Xunit

Public Class TemporadaYVideoTests

    ''' <summary>
    ''' Inserts a season with month-day bounds written as MM-DD text and returns the Temporada_Id
    ''' that Insert fills into Col.
    ''' </summary>
    Private Function Temporada_Nueva(pEmpresa As Integer, pNombre As String, pInicia As String, pFinaliza As String) As Integer
        Dim vTemporada As New TTemporada(Conexion())
        vTemporada.Col.Emp_Id = pEmpresa
        vTemporada.Col.Descripcion = pNombre
        vTemporada.Col.Inicia = pInicia
        vTemporada.Col.Finaliza = pFinaliza
        Assert.True(vTemporada.Insert(), vTemporada.MSG_Error)
        Return vTemporada.Col.Temporada_Id
    End Function

    ''' <summary>
    ''' Builds the grid of marked seasons for one article, with one row per season id, each flagged
    ''' Activo True. Articulo_Id has no type, so it is stored as text.
    ''' </summary>
    Private Function Temporadas_Marcadas(pEmpresa As Integer, pArticulo As String, ParamArray pTemporadas() As Integer) As DataTable
        Dim vTabla As New DataTable
        vTabla.Columns.Add("Emp_Id", GetType(Integer))
        vTabla.Columns.Add("Articulo_Id")
        vTabla.Columns.Add("Temporada_Id", GetType(Integer))
        vTabla.Columns.Add("Activo", GetType(Boolean))
        For Each vTemporada In pTemporadas
            vTabla.Rows.Add(pEmpresa, pArticulo, vTemporada, True)
        Next
        Return vTabla
    End Function

    <Fact>
    Public Sub TemporadasXArticulo_ConDosQueSeTraslapan_ConservaLasAnteriores()
        Dim vEmpresa = Empresa_Nueva()
        ' The code is "T" plus 12 hex digits from a new Guid, which keeps reruns from meeting an
        ' earlier article with the same id.
        Dim vCodigo = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim vArticulo As New TArticulo(Conexion())
        vArticulo.Col.Initialize()
        With vArticulo.Col
            .Emp_Id = vEmpresa
            .Articulo_Id = vCodigo
            .Nombre = "Esfera navidena"
            .Nombre_Corto = "Esfera"
            .Articulo_Nuevo_Eco_FecInicial = #1/1/1900#
            .Articulo_Nuevo_Eco_FecFinal = #1/1/1900#
        End With
        Assert.True(vArticulo.Insert(), vArticulo.MSG_Error)
        ' June, from 06-01 to 06-30, overlaps neither December season.
        Dim vJunio = Temporada_Nueva(vEmpresa, "Junio", "06-01", "06-30")
        Dim vNavidad = Temporada_Nueva(vEmpresa, "Navidad", "12-01", "12-31")
        ' Fin de anno, from 12-15 to 12-31, lies inside Navidad, from 12-01 to 12-31, so the two
        ' overlap from the 15th to the 31st.
        Dim vFinDeAnno = Temporada_Nueva(vEmpresa, "Fin de anno", "12-15", "12-31")
        Dim vGuardar As New TTemporada(Conexion())
        ' The first save, with June alone, has nothing to clash with and must succeed.
        Assert.True(vGuardar.SalvarTemporadasXArticulo(Temporadas_Marcadas(vEmpresa, vCodigo, vJunio)), vGuardar.MSG_Error)

        vGuardar = New TTemporada(Conexion())
        ' Saving Navidad and Fin de anno together must fail because they overlap each other.
        Assert.False(vGuardar.SalvarTemporadasXArticulo(Temporadas_Marcadas(vEmpresa, vCodigo, vNavidad, vFinDeAnno)))
        ' The failed save must leave the earlier June row in place and add nothing, so exactly one
        ' row remains.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Articulo_x_Temporada Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vCodigo)))
        Assert.Equal(vJunio, CInt(Escalar("Select Temporada_Id From Articulo_x_Temporada Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vCodigo)))
    End Sub

    <Fact>
    Public Sub TipoKiosco_DosInsertados_CadaUnoSeCargaPorSuId()
        Dim vIds As New List(Of Integer)
        ' Each name carries a full Guid so it cannot collide with kiosk types left by other runs.
        For Each vNombre In {"Kiosco pared " & Guid.NewGuid().ToString("N"), "Kiosco piso " & Guid.NewGuid().ToString("N")}
            Dim vTipo As New TTipoKiosco(Conexion())
            vTipo.Col.Kiosco_Tipo_Nombre = vNombre
            Assert.True(vTipo.Insert(), vTipo.MSG_Error)
            ' Kiosco_Tipo_Id is not set before Insert, so this id is the one Insert assigned.
            vIds.Add(vTipo.Col.Kiosco_Tipo_Id)

            Dim vLeido As New TTipoKiosco(Conexion())
            vLeido.Col.Kiosco_Tipo_Id = vTipo.Col.Kiosco_Tipo_Id
            Assert.True(vLeido.ListKey(), vLeido.MSG_Error)
            Assert.Equal(vNombre, vLeido.Col.Kiosco_Tipo_Nombre)
        Next
        ' Two inserts must receive different ids.
        Assert.NotEqual(vIds(0), vIds(1))
    End Sub

    <Fact>
    Public Sub TipoMovimientoSucursalBodega_Modificar_DejaLosOtrosEnlacesComoEstaban()
        Dim vEmpresa = Empresa_Nueva()
        ' Each triple is Tipo_Id, Suc_Id and Bodega_Id; both links share branch 1 but differ in
        ' type and warehouse.
        For Each vEnlace In {({1, 1, 1}), ({2, 1, 2})}
            Dim vNuevo As New TTipoMovimientoSucursalBodega(Conexion())
            vNuevo.Col.Emp_Id = vEmpresa
            vNuevo.Col.Tipo_Id = vEnlace(0)
            vNuevo.Col.Suc_Id = vEnlace(1)
            vNuevo.Col.Bodega_Id = vEnlace(2)
            vNuevo.Col.Usuario_Id = 5
            Assert.True(vNuevo.Insert(), vNuevo.MSG_Error)
        Next
        Dim vEnlaceUno As New TTipoMovimientoSucursalBodega(Conexion())
        vEnlaceUno.Col.Emp_Id = vEmpresa
        vEnlaceUno.Col.Tipo_Id = 1
        vEnlaceUno.Col.Suc_Id = 1
        vEnlaceUno.Col.Bodega_Id = 1
        ' Only the user changes, from 5 to 9, on the link for type 1, branch 1, warehouse 1.
        vEnlaceUno.Col.Usuario_Id = 9
        Assert.True(vEnlaceUno.Modify(), vEnlaceUno.MSG_Error)
        ' The type 2 link must keep user 5, so Modify must touch only the row with the keyed type,
        ' branch and warehouse.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Tipo_Mov_Sucursal_Bodega Where Emp_Id = @p0 And Tipo_Id = 2 And Bodega_Id = 2 And Usuario_Id = 5", vEmpresa)))
        Assert.Equal(9, CInt(Escalar("Select Usuario_Id From Tipo_Mov_Sucursal_Bodega Where Emp_Id = @p0 And Tipo_Id = 1", vEmpresa)))
    End Sub

    <Fact>
    Public Sub TransferenciaBancaria_Insertada_SeListaConSuBancoYMonto()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Insert Into Banco (Emp_Id, Banco_Id, Banco_Nombre) Values (@p0, 3, 'Banco Nacional')", vEmpresa)
        ' The deposit account 1 of bank 3 gives the transfer a bank name that the list can join
        ' to.
        Escalar("Insert Into Banco_Cuenta_Deposito (Emp_Id, Banco_id, Cuenta_Id, Cuenta_Nombre, Cuenta_Numero) Values (@p0, 3, 1, 'Tienda Centro', '100-01-000123')", vEmpresa)
        Dim vTransferencia As New TTransferenciaBancaria(Conexion())
        With vTransferencia.Col
            .Emp_Id = vEmpresa
            .Id = Guid.NewGuid()
            .Consecutivo = 1
            .Orden_Id = 40
            .CC_Id = 2
            .Banco_Id = 3
            .Cuenta_Id = 1
            .Transferencia_Numero = "TRF-889"
            .Transferencia_Total = 25300.5
            .Transferencia_Fecha = Today
            .Transferencia_Estado = "PE"
            ' A three-byte receipt is enough to test that binary data makes the round trip.
            .Comprobante = New Byte() {1, 2, 3}
        End With
        Assert.True(vTransferencia.Insert(), vTransferencia.MSG_Error)

        ' The list is read with state filter "TD", bank 0 and today's dates, and the test expects
        ' the transfer inserted as "PE" to come back.
        Dim vLista = New TTransferenciaBancaria(Conexion()).Lista(New ParamFilter With {.Empresa = vEmpresa, .Estado = "TD", .Banco = 0, .FechaDesde = Today, .FechaHasta = Today})
        Assert.NotNull(vLista)
        Assert.Equal(1, vLista.Count)
        Assert.Equal(vTransferencia.Col.Id, vLista(0).Id)
        ' The bank name must come from the Banco table through Banco_Id 3.
        Assert.Equal("Banco Nacional", vLista(0).Banco)
        Assert.Equal("TRF-889", vLista(0).Transferencia_Numero)
        Assert.Equal(25300.5, vLista(0).Transferencia_Total)
        ' xUnit compares the arrays element by element, so the receipt must come back byte for
        ' byte.
        Assert.Equal(New Byte() {1, 2, 3}, vLista(0).Comprobante)
    End Sub

    <Fact>
    Public Sub Vendedores_ActivosDeUnaCadena_SeListan()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Insert Into Cadena (Emp_Id, Cadena_Id, Cadena_Nombre) Values (@p0, 2, 'Cadena Sur')", vEmpresa)
        Escalar("Insert Into Vendedor (Emp_Id, Vendedor_Id, Vendedor_Nombre_Completo, Vendedor_Activo, Cadena_Id) Values (@p0, 1, 'Ana Mora', 1, 2)", vEmpresa)
        Dim vVendedor As New TVendedor(Conexion())
        ' The filter asks for chain 2 with TipoFiltro set to TParam.Ninguno, and the single active
        ' seller of that chain must be listed.
        Assert.True(vVendedor.ListActivosxCadena(New ParamFilter With {.Empresa = vEmpresa, .Cadena = 2, .TipoFiltro = TParam.Ninguno}), vVendedor.MSG_Error)
        Assert.Equal(1, vVendedor.Data.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub VideoDeKiosco_Renombrado_SeGuardaSiNingunOtroDelKioscoTieneElNombre()
        ' A fresh number from Empresa_Nueva serves as the kiosk id, so the kiosk starts with no
        ' videos.
        Dim vKiosco = Empresa_Nueva()
        For Each vNombre In {"promo.mp4", "verano.mp4"}
            Dim vNuevo As New TVideoKioscoFS(Conexion())
            vNuevo.Col.Kiosco_Id = vKiosco
            vNuevo.Col.Nombre = vNombre
            vNuevo.Col.Video = New Byte() {1, 2, 3}
            Assert.True(vNuevo.Insert(), vNuevo.MSG_Error)
        Next
        Dim vVideo As New TVideoKioscoFS(Conexion())
        ' The consecutivo is assigned on insert, so it is read by the kiosk and the video name.
        vVideo.Col.Consecutivo = CInt(Escalar("Select Consecutivo From Kiosco_Video_FS Where Kiosco_Id = @p0 And Video_Nombre = 'promo.mp4'", vKiosco))
        Assert.True(vVideo.ListKey(), vVideo.MSG_Error)

        vVideo.Col.Nombre = "verano.mp4"
        ' Renaming to the name another video of the same kiosk already has must be refused.
        Assert.False(vVideo.Actualizar())
        vVideo.Col.Nombre = "otono.mp4"
        ' A name no other video of the kiosk uses must be accepted.
        Assert.True(vVideo.Actualizar(), vVideo.MSG_Error)
        Dim vLeido As New TVideoKioscoFS(Conexion())
        vLeido.Col.Consecutivo = vVideo.Col.Consecutivo
        Assert.True(vLeido.ListKey(), vLeido.MSG_Error)
        ' A new object read by key confirms that the new name was written to the database and not
        ' only held in Col.
        Assert.Equal("otono.mp4", vLeido.Col.Nombre)
    End Sub


    <Fact>
    Public Sub VideoProgramaXSucursal_ListKey_CargaElVideoDelPrograma()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Video_Programa Where Emp_Id = @p0", vEmpresa)
        Escalar("Delete From Video_Programa_x_Sucursal Where Emp_Id = @p0", vEmpresa)
        ' Program 4 points to video 9 and carries the start date that ListKey must bring back.
        Escalar("Insert Into Video_Programa (Emp_Id, Programa_Id, Programa_Nombre, Video_Id, Video_Fecha_Inicio, Video_Dia1) Values (@p0, 4, 'Tarde', 9, @p1, 1)", vEmpresa, #2/1/2026#)
        Escalar("Insert Into Video_Programa_x_Sucursal (Emp_Id, Programa_Id, Suc_Id) Values (@p0, 4, 3)", vEmpresa)
        Dim vEnlace As New TVideoProgramaXSucursal(Conexion())
        ' Col is replaced with a record holding only the key of the link.
        vEnlace.Col = New TRegVideoProgramaXSucursal With {.Emp_Id = vEmpresa, .Programa_Id = 4, .Suc_Id = 3}
        Assert.True(vEnlace.ListKey(), vEnlace.MSG_Error)
        ' The video id and start date live on Video_Programa, so ListKey must reach that table
        ' through the program id.
        Assert.Equal(9, vEnlace.Col.Video_Id)
        Assert.Equal(#2/1/2026#, vEnlace.Col.Fecha_Inicio)
    End Sub
End Class
