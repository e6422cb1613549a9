' Integration tests, each run against the live database under a fresh company number from
' Empresa_Nueva, cover service taxes with client exemptions, external-service commission bands,
' external services and their update log, and the category tree. Each test first deletes and
' inserts its own rows through Escalar, then drives one catalog class built over Conexion(),
' checking the Boolean result with MSG_Error as the failure text. It then reads back either the
' class's Data tables or the stored rows. The tests rely on no order among themselves, because
' every company number is new.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Xunit

Public Class ServicioYSubCategoriaTests

    <Fact>
    Public Sub Servicio_ClienteExento_NoLlevaElImpuesto_YElServicioQueda()
        Dim vEmpresa = Empresa_Nueva()
        ' Stale rows for this company are cleared in every table the test seeds, so the counts
        ' below see only what the test inserts.
        For Each vTabla In {"PV_Servicio", "PV_Servicio_Impuesto", "Impuesto_Sucursal", "Impuesto_Exento_Cliente", "Impuesto_Exento_Tipo_Cliente", "Cliente"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = @p0", vEmpresa)
        Next
        Escalar("Insert Into PV_Servicio (Emp_Id, Servicio_Id, Servicio_Nombre, Tipo_Express, Tipo_Punto_Venta) Values (@p0, 1, 'Envío', 0, 1), (@p0, 2, 'Instalación', 0, 1)", vEmpresa)
        Escalar("Insert Into PV_Servicio_Impuesto (Emp_Id, Servicio_Id, Impuesto_Id) Values (@p0, 1, 1), (@p0, 2, 2)", vEmpresa)
        ' Tax 1 is set at 13 and tax 2 at 2 for branch 1, and both apply to sales; service 1
        ' carries tax 1 and service 2 carries tax 2.
        Escalar("Insert Into Impuesto_Sucursal (Emp_id, Impuesto_id, Suc_Id, Impuesto_Aplica_Venta, Impuesto_Porcentaje) Values (@p0, 1, 1, 1, 13), (@p0, 2, 1, 1, 2)", vEmpresa)
        Escalar("Insert Into Cliente (Emp_Id, Cliente_Id, Cliente_Nombre, Tipo_Id) Values (@p0, 7, 'Escuela', 3)", vEmpresa)
        ' Client 7 is exempt from tax 1 only, so tax 1 should drop out of the list while tax 2
        ' stays.
        Escalar("Insert Into Impuesto_Exento_Cliente (Emp_id, Impuesto_id, Cliente_id) Values (@p0, 1, 7)", vEmpresa)
        Dim vServicio As New TServicio(Conexion())
        ' The call takes the company, 1 and client 7, and must succeed before its Data tables are
        ' inspected.
        Assert.True(vServicio.ListaImpuesto(vEmpresa, 1, 7), vServicio.MSG_Error)
        ' Both services must still be listed even though one of them lost its only tax to the
        ' exemption.
        Assert.Equal(2, vServicio.Data.Tables(0).Rows.Count)
        ' Select() with no filter returns every row of the tax table, and Assert.Single demands
        ' exactly one, which must be tax 2.
        Assert.Equal(2, CInt(Assert.Single(vServicio.Data.Tables(1).Select()).Item("Impuesto_Id")))
    End Sub

    ''' <summary>
    ''' Stores one band from 100 to 500 for service 1 and authorizer 1, after wiping the company's
    ''' earlier bands, and returns the object so Choca can reuse it.
    ''' </summary>
    Private Function Comision_Nueva(pEmpresa As Integer) As TServicioExternoComision
        Escalar("Delete From Servicio_Externo_Comision Where Emp_Id = @p0", pEmpresa)
        Dim vComision As New TServicioExternoComision(Conexion())
        vComision.Col.Emp_Id = pEmpresa
        vComision.Col.Servicio_Id = 1
        vComision.Col.Autorizador_Id = 1
        vComision.Col.Comision_Monto_Minimo = 100
        vComision.Col.Comision_Monto_Maximo = 500
        vComision.Col.Comision_Nombre = "Media"
        Assert.True(vComision.Insert(), vComision.MSG_Error)
        Return vComision
    End Function

    ''' <summary>
    ''' Runs ValidarRango for a candidate band and reports a clash when the call leaves a current
    ''' row, which it does when a stored band matches the candidate.
    ''' </summary>
    Private Function Choca(pComision As TServicioExternoComision, pEmpresa As Integer, pMinimo As Double, pMaximo As Double) As Boolean
        ' Servicio is given as the text "1" while the stored band used the number 1.
        Dim vParam As New ParamFilter With {.Empresa = pEmpresa, .Servicio = "1", .Autorizador = 1, .ValorMinimo = pMinimo, .ValorMaximo = pMaximo}
        Assert.True(pComision.ValidarRango(vParam), pComision.MSG_Error)
        Return Not pComision.Eof
    End Function

    <Fact>
    Public Sub Comision_BandasContiguas_NoChocan()
        Dim vEmpresa = Empresa_Nueva()
        Dim vComision = Comision_Nueva(vEmpresa)
        ' A band from 500 to 900 only shares the endpoint 500 with the stored 100 to 500 band, and
        ' a shared endpoint must not count as a clash.
        Assert.False(Choca(vComision, vEmpresa, 500, 900))
        ' Likewise, a band from 0 to 100 touches the stored band only at 100.
        Assert.False(Choca(vComision, vEmpresa, 0, 100))
    End Sub

    <Fact>
    Public Sub Comision_BandaQueContieneOtra_Choca()
        Dim vEmpresa = Empresa_Nueva()
        Dim vComision = Comision_Nueva(vEmpresa)
        ' A band from 50 to 1000 holds the stored 100 to 500 band entirely within it, and it must
        ' still clash even though neither of its endpoints falls inside the stored band.
        Assert.True(Choca(vComision, vEmpresa, 50, 1000))
    End Sub

    <Fact>
    Public Sub ServicioExterno_ManualCambiado_ConservaElNombreDelProveedor()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Servicio_Externo Where Emp_Id = @p0", vEmpresa)
        Dim vServicio As New TServicioExterno(Conexion())
        vServicio.Col.Emp_Id = vEmpresa
        vServicio.Col.Autorizador_Id = 1
        vServicio.Col.Servicio_Nombre = "Luz"
        vServicio.Col.Servicio_Empresa_Servicio_Nombre = "Compañía Eléctrica"
        vServicio.Col.Servicio_Nombre_Proveedor = "Red de Pagos"
        Assert.True(vServicio.Insert(), vServicio.MSG_Error)
        ' The service is flagged as created by hand before it is modified.
        vServicio.Col.Servicio_Creacion_Manual = True
        vServicio.Col.Servicio_Nombre = "Electricidad"
        Assert.True(vServicio.Modify(), vServicio.MSG_Error)
        ' After the manual edit, the provider name stored at insert must survive the Modify.
        Assert.Equal("Red de Pagos", Escalar("Select Servicio_Nombre_Proveedor From Servicio_Externo Where Emp_Id = @p0", vEmpresa))
    End Sub

    <Fact>
    Public Sub BitacoraDeServicioExterno_LeidaYCambiada_CambiaSuFila_YGuardaSuFecha()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Servicio_Externo_Bitacora_Actualizacion Where Emp_Id = @p0", vEmpresa)
        Dim vBitacora As New TServicioExternoBitacoraActualizacion(Conexion())
        vBitacora.Col.Emp_Id = vEmpresa
        vBitacora.Col.Proceso_Nombre = "Tarifas"
        vBitacora.Col.Proceso_Estado = "PE"
        vBitacora.Col.Proceso_Mensaje = ""
        Assert.True(vBitacora.Insert(), vBitacora.MSG_Error)
        ' Bitacora_Id is assigned on insert, so it is read back from the company's single log row.
        Dim vId = CLng(Escalar("Select Bitacora_Id From Servicio_Externo_Bitacora_Actualizacion Where Emp_Id = @p0", vEmpresa))
        Dim vFecha = CDate(Escalar("Select Proceso_Fec_Insercion From Servicio_Externo_Bitacora_Actualizacion Where Bitacora_Id = @p0", vId))
        ' The pause makes the clock move, so a Modify that rewrote the insertion date with the
        ' current time would fail the exact equality check at the end.
        Threading.Thread.Sleep(20)
        Dim vLeida As New TServicioExternoBitacoraActualizacion(Conexion())
        vLeida.Col.Bitacora_Id = vId
        ' A second object loads the row by key alone, so Modify works from what ListKey filled in
        ' rather than from the inserting object.
        Assert.True(vLeida.ListKey(), vLeida.MSG_Error)
        vLeida.Col.Proceso_Estado = "TE"
        Assert.True(vLeida.Modify(), vLeida.MSG_Error)
        Assert.Equal("TE", Escalar("Select Proceso_Estado From Servicio_Externo_Bitacora_Actualizacion Where Bitacora_Id = @p0", vId))
        ' The insertion date must stay as it was when the row was first written.
        Assert.Equal(vFecha, CDate(Escalar("Select Proceso_Fec_Insercion From Servicio_Externo_Bitacora_Actualizacion Where Bitacora_Id = @p0", vId)))
    End Sub

    <Fact>
    Public Sub CategoriaSinSubcategorias_SaleUnaVezEnElArbol()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Categoria_Articulo Where Emp_Id = @p0", vEmpresa)
        Escalar("Delete From SubCategoria_Articulo Where Emp_Id = @p0", vEmpresa)
        Escalar("Insert Into Categoria_Articulo (Emp_Id, Categoria_Id, Categoria_Nombre) Values (@p0, 1, 'Bebidas'), (@p0, 2, 'Limpieza')", vEmpresa)
        Escalar("Insert Into SubCategoria_Articulo (Emp_Id, Categoria_Id, SubCategoria_Id, SubCategoria_Nombre) Values (@p0, 1, 1, 'Jugos'), (@p0, 1, 2, 'Gaseosas')", vEmpresa)
        Dim vSubCategoria As New TSubCategoriaArt(Conexion())
        Assert.True(vSubCategoria.ListCategoriaSubCategoria_CA(vEmpresa), vSubCategoria.MSG_Error)
        ' Rows with Padre 0 are the top-level categories, so exactly the two categories must
        ' appear there.
        Dim vFilas = vSubCategoria.Data.Tables(0).Select("Padre = 0")
        Assert.Equal(2, vFilas.Length)
        ' The total of 4 is the 2 categories plus the 2 subcategories, so the category with no
        ' subcategories appears once and is not repeated.
        Assert.Equal(4, vSubCategoria.Data.Tables(0).Rows.Count)
    End Sub
End Class
