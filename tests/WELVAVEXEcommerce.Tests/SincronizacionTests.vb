Imports WELVAVEX.Ecommerce
Imports Xunit

''' <summary>TEcoSincronizacion copies the configured Articulo table into Eco_Articulo, per branch. One class, so the tests that set the Articulo configuration row run one after another.</summary>
Public Class SincronizacionTests

    Private Sub Configurar_Articulo(pFiltro As String, pMaximo As Integer)
        Escalar("Delete From Eco_Sincroniza_Tablas Where Tabla_Origen_Nombre = 'Articulo'")
        Escalar("Insert Into Eco_Sincroniza_Tablas (Tabla_Origen_Nombre, Tabla_Orden, Tabla_Origen_Filtro, Tabla_Maximo, Tabla_Nombre_Consecutivo, Tabla_Destino_Nombre) Values ('Articulo', 1, @p0, @p1, 'Consecutivo', 'Eco_Articulo')", pFiltro, pMaximo)
    End Sub

    Private Sub Articulo(pEmpresa As Integer, pCodigo As String, pActivoVenta As Boolean, pVentaEcommerce As Boolean)
        Escalar("Insert Into Articulo (Emp_Id, Articulo_Id, Articulo_Nombre, Articulo_Activo_Venta, Articulo_Venta_Ecommerce) Values (@p0, @p1, @p2, @p3, @p4)", pEmpresa, pCodigo, "Nombre " & pCodigo, pActivoVenta, pVentaEcommerce)
        Escalar("Update Articulo Set Casa_Id = 1, Categoria_Id = 1, SubCategoria_Id = 1, Depto_Id = 1, Marca_Id = 1, Articulo_Nombre_Corto = 'c', Articulo_Codigo_Principal = 'p', Articulo_Precio1 = 1.5, Articulo_Sugerencia = 's', Articulo_Peso_Empaque = 2, Articulo_Precio_Maximo = 3, Articulo_Visibilidad = 'v', Articulo_Descripcion_Completa = 'd', Articulo_Nuevo_Eco = 1, Articulo_Nuevo_Eco_FecInicial = '20240101', Articulo_Nuevo_Eco_FecFinal = '20240102 10:00', Articulo_TopVentas_Mostrar = 0, Articulo_Variable = 0, Articulo_Variable_Conjunto = 'x' Where Emp_Id = @p0 And Articulo_Id = @p1", pEmpresa, pCodigo)
    End Sub

    ''' <summary>A first copy takes only articles active for sale and sold online, marks them "A", in batches of Tabla_Maximo, and records the date and last sequence of the branch.</summary>
    <Fact>
    Public Sub Sincronizar_CopiaArticulosEnLotes()
        Dim vEmpresa = Empresa_Nueva()
        Configurar_Articulo("Emp_Id", 2)
        Articulo(vEmpresa, "S1", True, True)
        Articulo(vEmpresa, "S2", True, True)
        Articulo(vEmpresa, "S3", True, True)
        Articulo(vEmpresa, "S4", True, False)
        Dim vFecha As New DateTime(2026, 3, 4, 10, 30, 0)

        Dim vSinc As New TEcoSincronizacion(Conexion(), Conexion())
        vSinc.Sincronizar_ServerToEcommerce("ARTICULO", vEmpresa, "1", vFecha)
        Assert.Equal("", vSinc.MSG_Error)

        Assert.Equal(3, CInt(Escalar("Select Count(*) From Eco_Articulo Where Emp_Id = @p0 And Articulo_Estado = 'A'", vEmpresa)))
        Assert.Equal("Nombre S3", Escalar("Select Articulo_Nombre From Eco_Articulo Where Emp_Id = @p0 And Articulo_Id = 'S3'", vEmpresa))
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Eco_Articulo Where Emp_Id = @p0 And Articulo_Id = 'S4'", vEmpresa)))
        Assert.Equal(vFecha, CDate(Escalar("Select Tabla_Fec_Sincroniza From Eco_Sincroniza_Tablas_Sucursal Where Emp_Id = @p0 And Suc_Id = 1 And Tabla_Nombre = 'Articulo'", vEmpresa)))
        Assert.Equal(CLng(Escalar("Select Consecutivo From Articulo Where Emp_Id = @p0 And Articulo_Id = 'S3'", vEmpresa)),
                     CLng(Escalar("Select Tabla_Consecutivo From Eco_Sincroniza_Tablas_Sucursal Where Emp_Id = @p0 And Suc_Id = 1 And Tabla_Nombre = 'Articulo'", vEmpresa)))
    End Sub

    ''' <summary>A CC_Id filter with no Call_Center setting for the branch copies nothing, leaves the date unstamped and records the reason on the configuration row.</summary>
    <Fact>
    Public Sub Sincronizar_SinCallCenter_RegistraElError()
        Dim vEmpresa = Empresa_Nueva()
        Configurar_Articulo("Emp_Id,CC_Id", 0)
        Articulo(vEmpresa, "C1", True, True)

        Dim vSinc As New TEcoSincronizacion(Conexion(), Conexion())
        vSinc.Sincronizar_ServerToEcommerce("ARTICULO", vEmpresa, "1", Now)

        Assert.Equal("Es requerido un CC_Id en parámetros de sucursal.", Escalar("Select Error_Mensaje From Eco_Sincroniza_Tablas Where Tabla_Origen_Nombre = 'Articulo'"))
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Eco_Articulo Where Emp_Id = @p0", vEmpresa)))
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Eco_Sincroniza_Tablas_Sucursal Where Emp_Id = @p0", vEmpresa)))
    End Sub
End Class
