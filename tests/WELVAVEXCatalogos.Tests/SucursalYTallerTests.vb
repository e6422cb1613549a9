' Integration tests cover branch settings and related catalogs: min/max ranges saved from a grid,
' card prefix ranges, document resolution ranges, workshop repairs to invoice, card accounting
' accounts and dispatch-center warehouses. Each test seeds its rows with Escalar under a fresh
' company from Empresa_Nueva, calls one method of a class built over Conexion(), and checks the
' result in the database or in the class's Data. Several tests pin down edge cases: a save
' repeated twice, a range lying inside another, an upper date bound that falls on the same day,
' and rows linked to a different parent.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Xunit

Public Class SucursalYTallerTests

    <Fact>
    Public Sub MinMaxSucursal_GuardarDosVeces_NoDuplicaLosRangos()
        Dim vEmpresa = Empresa_Nueva()
        Dim vGrilla As New DataTable
        ' The grid imitates the screen's columns, whose names carry accents, and SalvarRangos
        ' reads them by those names.
        For Each vColumna In {"PV_Mín", "PV_Máx", "Mínimo", "Máximo"}
            vGrilla.Columns.Add(vColumna, GetType(Double))
        Next
        vGrilla.Columns.Add("Rotación", GetType(String))
        vGrilla.Rows.Add(0.0, 100.0, 2.0, 5.0, "Días")
        vGrilla.Rows.Add(100.0, 500.0, 1.0, 3.0, "Cantidad")
        ' Saving twice with new objects checks that a second save replaces the branch's ranges
        ' instead of adding to them.
        For i = 1 To 2
            Dim vMinMax As New TSucursalMinMax(Conexion())
            vMinMax.Col.Emp_Id = vEmpresa
            vMinMax.Col.Suc_Id = 1
            vMinMax.Data = New DataSet
            ' A copy is added each time because a DataTable can belong to only one DataSet at a
            ' time.
            vMinMax.Data.Tables.Add(vGrilla.Copy())
            Assert.True(vMinMax.SalvarRangos(), vMinMax.MSG_Error)
        Next
        ' The two grid rows must yield two stored rows after two saves, not four.
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Sucursal_Min_Max Where Emp_Id = @p0 And Suc_Id = 1", vEmpresa)))
    End Sub

    <Fact>
    Public Sub RangoTarjeta_DentroDeOtroRango_SeRechaza()
        Dim vEmpresa = Empresa_Nueva()
        ' An existing range from 400000 to 499999 belongs to card 1.
        Escalar("Insert Into Tarjeta_Rango (Emp_Id, Tarjeta_Id, Rango_Inicial, Rango_Final) Values (@p0, 1, '400000', '499999')", vEmpresa)
        Dim vRango As New TTarjetaRango(Conexion())
        vRango.Col.Emp_Id = vEmpresa
        vRango.Col.Tarjeta_Id = 2
        vRango.Col.Rango_Inicial = "450000"
        vRango.Col.Rango_Final = "459999"
        ' The range from 450000 to 459999 lies wholly inside the stored one, so the insert for
        ' card 2 must be refused.
        Assert.False(vRango.Insert())
        ' Only the seeded range is left, so the refused insert wrote nothing.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Tarjeta_Rango Where Emp_Id = @p0", vEmpresa)))
    End Sub

    <Fact>
    Public Sub Resolucion_RangoQueEnvuelveOtro_CuentaComoTraslape()
        Dim vEmpresa = Empresa_Nueva()
        ' The stored resolution covers documents 50 to 100 for branch 1, type FAC, series A.
        Escalar("Insert Into Sucursal_Resolucion (Emp_Id, Suc_Id, SubDoc_Tipo_Consecutivo, Detalle_Id, Serie_Id, Resolucion_Id, Resolucion_Doc_Inicio, Resolucion_Doc_Final) " &
                "Values (@p0, 1, 'FAC', 1, 'A', 'R-1', 50, 100)", vEmpresa)
        Dim vResolucion As New TSucursalResolucion(Conexion())
        With vResolucion.Col
            .Emp_Id = vEmpresa
            .Suc_Id = 1
            .SubDoc_Tipo_Consecutivo = "FAC"
            .Serie_Id = "A"
            .Resolucion_Id = "R-1"
            .Resolucion_Doc_Inicio = 1
            .Resolucion_Doc_Final = 200
        End With
        ' A new range from 1 to 200 wraps around the stored 50 to 100 range, and the check must
        ' count it as 1 overlap even though neither stored endpoint is crossed from inside.
        Assert.Equal(1, vResolucion.ValidarRangoDocumentosResolucion())
    End Sub

    <Fact>
    Public Sub ReparacionesPorFacturar_IncluyenLasDelUltimoDia()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Insert Into Taller_Reparacion (Emp_Id, Taller_Id, Reparacion_Id, Prefactura_Id, Articulo_Garantia, Reparacion_Estado, Reparacion_Fecha) " &
                "Values (@p0, 1, 1, 0, 0, 2, @p1)", vEmpresa, Today.AddHours(15))
        Dim vReparacion As New TTallerReparacion(Conexion())
        ' FechaHasta is Today at midnight, so the list must treat the upper date as covering the
        ' whole day to include the 15:00 repair.
        Dim vFiltro As New ParamFilter With {.Empresa = vEmpresa, .Taller = 1, .FechaDesde = Today, .FechaHasta = Today,
                                             .TipoElemento = 1, .Estado = "2", .Nombre = "", .Articulo = ""}
        Assert.True(vReparacion.Lista_Facturar(vFiltro), vReparacion.MSG_Error)
        Assert.Equal(1, vReparacion.Data.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub CuentaContableDeTarjeta_SinModificar_SeCargaPorSuLlave()
        Dim vEmpresa = Empresa_Nueva()
        ' The account is stored in the Tarjeta_Cuenta_Conta column for chain 1 and card 3.
        Escalar("Insert Into Cadena_Tarjeta_Cuenta_Conta (Emp_id, Cadena_id, Tarjeta_id, Tarjeta_Cuenta_Conta, Tarjeta_Cuenta_Nombre, Tarjeta_Fecha_Crea, Tarjeta_Usuario_Crea) " &
                "Values (@p0, 1, 3, '1-01-05', 'Bancos', @p1, 1)", vEmpresa, Today)
        Dim vCuenta As New TTarjeta_Cuenta_Conta(Conexion())
        vCuenta.Col.Emp_id = vEmpresa
        vCuenta.Col.Cadena_id = 1
        vCuenta.Col.Tarjeta_id = 3
        Assert.True(vCuenta.ListKey(), vCuenta.MSG_Error)
        ' ListKey maps that column onto Col.Cuenta_Conta.
        Assert.Equal("1-01-05", vCuenta.Col.Cuenta_Conta)
    End Sub

    <Fact>
    Public Sub BodegasSinRelacionar_DejaFueraLasLigadasAUnCentro()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Insert Into Bodega (Emp_Id, Suc_Id, Bodega_Id, Bodega_Nombre) Values (@p0, 7, 1, 'Principal'), (@p0, 7, 2, 'Patio')", vEmpresa)
        ' Warehouse 1 is linked to center 1, while the listing below is for center 2.
        Escalar("Insert Into Centro_Despacho_Bodega (Emp_Id, Suc_Id, Centro_Id, Bodega_Id) Values (@p0, 7, 1, 1)", vEmpresa)
        Dim vCentro As New TCentroDespacho(Conexion())
        vCentro.Col.Emp_Id = vEmpresa
        vCentro.Col.Suc_Id = 7
        vCentro.Col.Centro_Id = 2
        Assert.True(vCentro.Lista_Bodegas_Sin_Relacionar(), vCentro.MSG_Error)
        ' A warehouse linked to any center is left out, not just one linked to the center asked
        ' about, so only warehouse 2 remains under the column Id.
        Assert.Equal(1, vCentro.Data.Tables(0).Rows.Count)
        Assert.Equal(2, CInt(vCentro.Data.Tables(0).Rows(0)("Id")))
    End Sub

End Class
