' Integration tests for tax links to expenses, articles, services and branches, for kiosk deletion
' and for invoice remark records, run against the database through Conexion and checked with
' Escalar queries. Impuesto_Nuevo seeds tax rows directly. Most tests combine such seeded rows
' with one call on the class under test, then assert on the returned data or on the rows left
' behind. Some tests cover rejection and cascade paths: a refused article tax save must leave the
' earlier links intact, and removing remark 47 must also drop its menu and role rows.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Xunit

Public Class ImpuestoYKioscoTests

    ''' <summary>
    ''' Seeds a tax named "Impuesto " plus its id, at 13 percent and never applying to purchases;
    ''' pVenta sets only the sale flag, which is what the tax-type checks in the tests below react
    ''' to.
    ''' </summary>
    Private Sub Impuesto_Nuevo(pEmpresa As Integer, pImpuesto As Integer, pVenta As Boolean)
        Escalar("Insert Into Impuesto (Emp_Id, Impuesto_Id, Impuesto_Nombre, Impuesto_Porcentaje, Impuesto_Aplica_Venta, Impuesto_Aplica_Compra) " &
                "Values (@p0, @p1, @p2, 13, @p3, 0)", pEmpresa, pImpuesto, "Impuesto " & pImpuesto, pVenta)
    End Sub

    <Fact>
    Public Sub ListaXGasto_ConUnSoloImpuestoEnlazado_ListaTambienLosDemas()
        Dim vEmpresa = Empresa_Nueva()
        Impuesto_Nuevo(vEmpresa, 1, True)
        Impuesto_Nuevo(vEmpresa, 2, True)
        ' Only tax 1 is linked to expense 7; tax 2 stays unlinked, so the listing must still show
        ' it, with Activo false.
        Escalar("Insert Into Gasto_Impuesto (Emp_Id, Impuesto_Id, Gasto_Id) Values (@p0, 1, 7)", vEmpresa)
        Dim vImpuesto As New TImpuesto(Conexion())
        Assert.True(vImpuesto.ObtenerListaImpuestosXGasto(New ParamFilter With {.Empresa = vEmpresa, .Gasto = 7, .TipoFiltro = TParam.Ninguno}), vImpuesto.MSG_Error)
        Dim vFilas = vImpuesto.Data.Tables(0).Rows
        Assert.Equal(2, vFilas.Count)
        ' Tax 2 is picked out of the two rows by its Id column; the row for the linked tax 1 is
        ' not checked.
        Assert.False(CBool(vFilas.Cast(Of DataRow).First(Function(f) CInt(f("Id")) = 2)("Activo")))
    End Sub

    <Fact>
    Public Sub SalvarXArticulo_ConUnImpuestoRechazado_ConservaLosImpuestosAnteriores()
        Dim vEmpresa = Empresa_Nueva()
        ' "I" plus the first 12 hex characters of a new Guid gives a 13-character article code
        ' that is unlikely to repeat between runs.
        Dim vCodigo = "I" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim vArticulo As New TArticulo(Conexion())
        vArticulo.Col.Initialize()
        With vArticulo.Col
            .Emp_Id = vEmpresa
            .Articulo_Id = vCodigo
            .Nombre = "Cafe 500g"
            .Nombre_Corto = "Cafe 500g"
            ' Both Nuevo_Eco dates get the same fixed value, filled only so that Insert receives
            ' them.
            .Articulo_Nuevo_Eco_FecInicial = #1/1/1900#
            .Articulo_Nuevo_Eco_FecFinal = #1/1/1900#
        End With
        Assert.True(vArticulo.Insert(), vArticulo.MSG_Error)
        Impuesto_Nuevo(vEmpresa, 1, True)
        Impuesto_Nuevo(vEmpresa, 2, True)
        Impuesto_Nuevo(vEmpresa, 3, True)
        ' This existing link to tax 1 is what the refused save below must leave in place.
        Escalar("Insert Into Impuesto_Articulo (Emp_Id, Articulo_Id, Impuesto_Id, Impuesto_Monto) Values (@p0, @p1, 1, 13)", vEmpresa, vCodigo)

        ' Two sales taxes: the second one is refused by the tax-type check.
        Dim vTabla As New DataTable
        vTabla.Columns.Add("Emp_Id", GetType(Integer))
        vTabla.Columns.Add("Articulo_Id")
        vTabla.Columns.Add("Impuesto_Id", GetType(Integer))
        vTabla.Columns.Add("Porcentaje", GetType(Double))
        vTabla.Columns.Add("Activo", GetType(Boolean))
        vTabla.Rows.Add(vEmpresa, vCodigo, 2, 13.0, True)
        vTabla.Rows.Add(vEmpresa, vCodigo, 3, 13.0, True)
        Dim vImpuesto As New TImpuesto(Conexion())
        ' The save must return False. The asserts after it require the stored links to be exactly
        ' as before, one row holding tax 1, so neither tax 2 nor a deletion of tax 1 may persist.
        Assert.False(vImpuesto.SalvarImpuestosXArticulo(vTabla))
        Assert.Equal(1, CInt(Escalar("Select Impuesto_Id From Impuesto_Articulo Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vCodigo)))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Impuesto_Articulo Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vCodigo)))
    End Sub

    <Fact>
    Public Sub ImpuestoServicio_NoVentaConOtroNoVenta_LoAgrega()
        Dim vEmpresa = Empresa_Nueva()
        Impuesto_Nuevo(vEmpresa, 1, False)
        Impuesto_Nuevo(vEmpresa, 2, False)
        ' Service 5 already carries non-sale tax 1; adding non-sale tax 2 must be accepted, and a
        ' count of 2 confirms the new row sits next to the first.
        Escalar("Insert Into PV_Servicio_Impuesto (Emp_Id, Servicio_Id, Impuesto_Id) Values (@p0, 5, 1)", vEmpresa)
        Dim vServicio As New TImpuestoServicio(Conexion())
        vServicio.Col.Emp_Id = vEmpresa
        ' Col.Servicio_Id is text here, while the SQL below compares Servicio_Id with the number
        ' 5.
        vServicio.Col.Servicio_Id = "5"
        vServicio.Col.Impuesto_Id = 2
        Assert.True(vServicio.Insert(), vServicio.MSG_Error)
        Assert.Equal(2, CInt(Escalar("Select Count(*) From PV_Servicio_Impuesto Where Emp_Id = @p0 And Servicio_Id = 5", vEmpresa)))
    End Sub

    <Fact>
    Public Sub ImpuestoSucursal_List_IncluyeLasSucursalesSinEnlace()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre) Values (@p0, 1, 'Centro')", vEmpresa)
        Escalar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre) Values (@p0, 2, 'Norte')", vEmpresa)
        ' Only branch 1 is linked to tax 4; branch 2 has no row in Impuesto_Sucursal.
        Escalar("Insert Into Impuesto_Sucursal (Emp_Id, Impuesto_Id, Suc_Id, Impuesto_Porcentaje, Impuesto_Aplica_Venta, Impuesto_Aplica_Compra) " &
                "Values (@p0, 4, 1, 13, 1, 1)", vEmpresa)
        Dim vSucursal As New TImpuestoSucursal(Conexion())
        ' Id selects tax 4 and Valor passes the same 13 stored as its percentage; both branches
        ' must come back, the unlinked one with Asociado 0.
        Assert.True(vSucursal.List(New ParamFilter With {.Empresa = vEmpresa, .Id = 4, .Valor = 13}), vSucursal.MSG_Error)
        Dim vFilas = vSucursal.Data.Tables(0).Rows
        Assert.Equal(2, vFilas.Count)
        Assert.Equal(0, CInt(vFilas.Cast(Of DataRow).First(Function(f) CInt(f("Id")) = 2)("Asociado")))
    End Sub

    <Fact>
    Public Sub Kiosco_Eliminar_BorraSusImagenesVideosYSucursales()
        ' The integer from Empresa_Nueva is reused here as the kiosk key.
        Dim vKiosco = Empresa_Nueva()
        Escalar("Insert Into Kiosco (Kiosco_Id, Kiosco_Nombre) Values (@p0, 'Entrada')", vKiosco)
        Escalar("Insert Into Kiosco_Imagenes (Kiosco_Id, Imagen_Path, Imagen_Uso) Values (@p0, 'fondo.png', 'FONDO1')", vKiosco)
        Escalar("Insert Into Kiosco_Video_FS (Kiosco_Id, Id, Video_Nombre) Values (@p0, 1, 'promo.mp4')", vKiosco)
        Escalar("Insert Into Kiosco_x_Sucursal (Kiosco_Id, Emp_Id, Suc_Id) Values (@p0, 1, 1)", vKiosco)
        Dim vTabla As New TKiosco(Conexion())
        vTabla.Col.Id = vKiosco
        Assert.True(vTabla.Eliminar(), vTabla.MSG_Error)
        ' The three counts are summed, so any leftover image, video or branch row makes the total
        ' nonzero.
        Assert.Equal(0, CInt(Escalar("Select (Select Count(*) From Kiosco_Imagenes Where Kiosco_Id = @p0) + (Select Count(*) From Kiosco_Video_FS Where Kiosco_Id = @p0) " &
                                     "+ (Select Count(*) From Kiosco_x_Sucursal Where Kiosco_Id = @p0)", vKiosco)))
    End Sub

    <Fact>
    Public Sub ObservacionArchivo_Remove_BorraSoloEseArchivo()
        Dim vEmpresa = Empresa_Nueva()
        ' Archivo_Orden is left unset on insert; the removal by order 1 below expects the first
        ' file inserted, orden.pdf, to hold that order.
        For Each vNombre In {"orden.pdf", "factura.xml"}
            Dim vArchivo As New TFacturaObservacionArchivo(Conexion())
            vArchivo.Col.Emp_id = vEmpresa
            vArchivo.Col.Archivo_Tipo = 1
            vArchivo.Col.Archivo_Valor = vNombre
            vArchivo.Col.Archivo_Tamano = 10
            Assert.True(vArchivo.Insert(), vArchivo.MSG_Error)
        Next
        Dim vBorrar As New TFacturaObservacionArchivo(Conexion())
        vBorrar.Col.Emp_id = vEmpresa
        vBorrar.Col.Archivo_Orden = 1
        Assert.True(vBorrar.Remove(), vBorrar.MSG_Error)
        ' Only factura.xml remaining shows that Remove matched on the order within the company
        ' instead of deleting every file of the company.
        Assert.Equal("factura.xml", Escalar("Select Archivo_Valor From Factura_Observacion_Archivo Where Emp_Id = @p0", vEmpresa))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Factura_Observacion_Archivo Where Emp_Id = @p0", vEmpresa)))
    End Sub

    ' Remark 47 has menu 2046 (VerificarMenu): removing the remark removes that menu and its rights.
    <Fact>
    Public Sub FacturaObservacion_Remove_DelId47_BorraSuMenu2046()
        ' Clears menu 2046 and its role rows first, so the inserts below start from a known state.
        Escalar("Delete From Seg_Menu_x_Rol Where Modulo_Id = 1 And Menu_Id = 2046")
        Escalar("Delete From Seg_Menu Where Modulo_Id = 1 And Menu_Id = 2046")
        ' Builds menu 2046 with a single role row; the parent and role values only serve to make
        ' the rows complete.
        Escalar("Insert Into Seg_Menu (Modulo_Id, Menu_Id, Menu_Padre, Menu_Nombre) Values (1, 2046, 294, 'Observacion 47')")
        Escalar("Insert Into Seg_Menu_x_Rol (Modulo_Id, Menu_Id, Rol_Id) Values (1, 2046, 9470)")
        Dim vObservacion As New TFacturaObservacion(Conexion())
        vObservacion.Col.Observ_Id = 47
        Assert.True(vObservacion.Remove(), vObservacion.MSG_Error)
        ' After Remove of remark 47, both the menu row and its role row must be gone.
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Seg_Menu Where Modulo_Id = 1 And Menu_Id = 2046")))
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Seg_Menu_x_Rol Where Modulo_Id = 1 And Menu_Id = 2046")))
    End Sub
End Class
