' Integration tests cover supplier agency FTP settings, supplier file formats, route-client
' ordering and supplier discount listing. Each test works under a fresh company from
' Empresa_Nueva, inserts through the class or through Escalar, and reads back by key or with a
' direct query. The route tests check that changes for one client leave the default flag of
' another client as it was. The discount test checks that a NULL column does not stop the list.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Xunit

Public Class VolumenYProveedorTests

    <Fact>
    Public Sub AgenciaFtp_RecienInsertada_SeLeePorLlave()
        Dim vEmpresa = Empresa_Nueva()
        Dim vFtp As New TProveedorAgenciaFtp(Conexion())
        ' FTP_Id is text here, given as "1".
        vFtp.Col = New TRegProveedorAgenciaFtp With {.Emp_Id = vEmpresa, .Prov_Id = 1, .Agencia_Id = 2, .FTP_Id = "1", .Agencia_FTP_URL = "ftp.agencia"}
        Assert.True(vFtp.Insert(), vFtp.MSG_Error)

        Dim vLectura As New TProveedorAgenciaFtp(Conexion())
        ' Only the three key fields are set, so the URL can only arrive through ListKey.
        vLectura.Col = New TRegProveedorAgenciaFtp With {.Emp_Id = vEmpresa, .Prov_Id = 1, .Agencia_Id = 2}
        Assert.True(vLectura.ListKey(), vLectura.MSG_Error)
        Assert.Equal("ftp.agencia", vLectura.Col.Agencia_FTP_URL)
    End Sub

    <Fact>
    Public Sub FormatoArchivo_ListKey_LeeSiTieneEncabezado()
        Dim vEmpresa = Empresa_Nueva()
        Dim vDetalle As New DataSet
        vDetalle.Tables.Add(New DataTable)
        Dim vFormato As New TProveedor_Formato_Archivo_Encabezado(Conexion())
        ' Detalle holds one empty table, so the format header is inserted with no detail lines.
        vFormato.Col = New TRegProveedor_Formato_Archivo_Encabezado With {.Emp_Id = vEmpresa, .Formato_Archivo_Nombre = "Pedidos",
            .Formato_Archivo_Formato = "TXT", .Formato_Archivo_Tiene_Encabezado = True, .Detalle = vDetalle}
        Assert.True(vFormato.Insert(), vFormato.MSG_Error)

        Dim vLectura As New TProveedor_Formato_Archivo_Encabezado(Conexion())
        vLectura.Col.Emp_Id = vEmpresa
        ' Formato_Archivo_Id is not set before Insert, so the read uses the id Insert assigned.
        vLectura.Col.Formato_Archivo_Id = vFormato.Col.Formato_Archivo_Id
        Assert.True(vLectura.ListKey(), vLectura.MSG_Error)
        Assert.True(vLectura.Col.Formato_Archivo_Tiene_Encabezado)
    End Sub

    <Fact>
    Public Sub RutaCliente_InsertUnitario_NoQuitaElDefaultDeOtroCliente()
        Dim vEmpresa = Empresa_Nueva()
        ' Client 10 already holds the route default.
        Escalar("Insert Into INV_Ruta_Cliente (Emp_Id, Ruta_Id, Cliente_Id, Ruta_Orden, Ruta_Default) Values (@p0, 1, 10, 1, 1)", vEmpresa)
        Dim vRuta As New TRutaCliente(Conexion())
        vRuta.Col = New TRegRutaCliente With {.Emp_id = vEmpresa, .Ruta_id = 1, .Cliente_id = 20, .Ruta_Default = False}
        ' Adding client 20 without the default flag must not clear the default that client 10
        ' holds.
        Assert.True(vRuta.Insert_unitario(), vRuta.MSG_Error)
        Assert.True(CBool(Escalar("Select Ruta_Default From INV_Ruta_Cliente Where Emp_Id = @p0 And Cliente_Id = 10", vEmpresa)))
    End Sub

    <Fact>
    Public Sub RutaCliente_ActualizarClientes_ConservaElDefaultSinCambioDeOrden()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Insert Into Cliente (Emp_Id, Cliente_Id, Cliente_Nombre) Values (@p0, 10, 'Pulperia')", vEmpresa)
        Escalar("Insert Into INV_Ruta_Cliente (Emp_Id, Ruta_Id, Cliente_Id, Ruta_Orden, Ruta_Default) Values (@p0, 1, 10, 1, 1)", vEmpresa)
        Dim vDatos As New DataSet
        vDatos.Tables.Add(New DataTable)
        vDatos.Tables(0).Columns.Add("Id", GetType(Long))
        vDatos.Tables(0).Columns.Add("Orden", GetType(Long))
        vDatos.Tables(0).Columns.Add("Ruta_Default", GetType(Boolean))
        ' The grid row repeats client 10 with the same order of 1 and the default flag set, so
        ' nothing really changes.
        vDatos.Tables(0).Rows.Add(10L, 1L, True)

        Dim vRuta As New TRutaCliente(Conexion())
        vRuta.Col.Emp_id = vEmpresa
        vRuta.Col.Ruta_id = 1
        Assert.True(vRuta.Actualizar_Clientes(vDatos), vRuta.MSG_Error)
        ' Resaving a client whose order did not change must keep its default flag.
        Assert.True(CBool(Escalar("Select Ruta_Default From INV_Ruta_Cliente Where Emp_Id = @p0 And Cliente_Id = 10", vEmpresa)))
    End Sub

    <Fact>
    Public Sub DescuentoProveedor_ImpuestoNulo_NoImpideLaLista()
        Dim vEmpresa = Empresa_Nueva()
        ' Calculo_Aplica_Impuesto is stored as NULL, and the list call below must still succeed.
        Escalar("Insert Into Proveedor_Descuento_Calculo (Emp_Id, Prov_Id, DefDesc_Id, Calculo_Tipo, Calculo_Aplica_Impuesto) Values (@p0, 1, 1, 'S', NULL)", vEmpresa)
        Dim vDescuento As New TProvDefDescuento(Conexion())
        Assert.True(vDescuento.Lista_AXP_X_Fechas(vEmpresa, 1, 1, "A1", 250.0), vDescuento.MSG_Error)
    End Sub
End Class
