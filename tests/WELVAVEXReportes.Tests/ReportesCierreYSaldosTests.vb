' Checks report classes against a database that the tests fill themselves. Each test first deletes
' its company's rows from the tables it touches with Borrar, writes fixture rows with Insertar,
' then runs the report through Filas and asserts on one named table of Datos. The helpers take a
' fresh connection per statement, so no state is shared between steps except the database rows.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Reportes
Imports Xunit

''' <summary>
''' Closing, sales, slip and stock reports. Each test has a company of its own (28930 on), whose rows it
''' deletes first, so a run again finds only its own data.
''' </summary>
Public Class ReportesCierreYSaldosTests
    Implements IClassFixture(Of RegistroOperacion)

    ''' <summary>
    ''' Each call builds a new TTransaction over a new Acceso_MSSQLServer and hands back its
    ''' Conexion, so every insert and delete works on its own connection object.
    ''' </summary>
    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(RegistroOperacion.Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>
    ''' pValores alternates column and value: even indexes are column names, odd indexes are values,
    ''' so ("Suc_Id", 1, "Suc_Nombre", "Centro") writes two columns. An odd count makes pValores(i +
    ''' 1) run past the end.
    ''' </summary>
    Private Shared Sub Insertar(pTabla As String, ParamArray pValores() As Object)
        Dim vInsert As New TInsert(Conexion())
        vInsert.Table = pTabla
        For i = 0 To pValores.Length - 1 Step 2
            vInsert.Into(CStr(pValores(i)), New TValue(pValores(i + 1)))
        Next
        ' A failed insert stops the test at once and shows the builder's message.
        Assert.True(vInsert.Execute(), vInsert.MSG_Error)
    End Sub

    ''' <summary>
    ''' Removes every row of the company from each listed table, so keys such as Suc_Id 1 can be
    ''' inserted again on a rerun.
    ''' </summary>
    Private Shared Sub Borrar(pEmpresa As Integer, ParamArray pTablas() As String)
        For Each vTabla In pTablas
            Dim vDelete As New TDelete(Conexion())
            vDelete.Table = vTabla
            vDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Assert.True(vDelete.Execute(), vDelete.MSG_Error)
        Next
    End Sub

    ''' <summary>
    ''' Generar must succeed before Datos is read. The named table is then returned as a list so
    ''' tests can use Single, Select and Sum on it.
    ''' </summary>
    Private Shared Function Filas(pReporte As TReporteBase, pTabla As String) As List(Of DataRow)
        Assert.True(pReporte.Generar(), pReporte.Msg_error)
        Return pReporte.Datos.Tables(pTabla).Rows.Cast(Of DataRow).ToList()
    End Function

    <Fact>
    Public Sub Cierre_por_cajero_faltante_sobrante_lista_los_turnos_cerrados_en_el_rango()
        Const Emp = 28930
        ' The branch and till rows are written beside the closings so the report has them to read
        ' along with Caja_Cierre.
        Borrar(Emp, "Sucursal", "Caja", "Caja_Cierre")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro")
        Insertar("Caja", "Emp_Id", Emp, "Suc_Id", 1, "Caja_Id", 1, "Caja_Nombre", "Caja 1")
        ' Shift 1 closes inside March 2029, shift 2 in April and shift 3 in March of the year before.
        For Each vCierre In {({1, New Date(2029, 3, 15, 18, 0, 0)}), ({2, New Date(2029, 4, 20, 18, 0, 0)}), ({3, New Date(2028, 3, 20, 18, 0, 0)})}
            Insertar("Caja_Cierre", "Emp_id", Emp, "Suc_id", 1, "Caja_id", 1, "Cierre_id", vCierre(0), "Usuario_Id", 1,
                "Cierre_Estado", "CLOSE", "Cierre_Fecha_Cierre", vCierre(1), "Cierre_Total", 100, "Cierre_FP_Efectivo", 100)
        Next

        Dim vFilas = Filas(New TRepFact_CierreXCajero_FaltanteSobrante(New TParamRep With {.Empresa = Emp, .Sucursales = "1",
            .Fecha_Inicio = New Date(2029, 3, 1), .Fecha_Fin = New Date(2029, 3, 31)}), "CIERRES")
        ' Shift 3 falls on a day inside the requested month span but in another year, so the
        ' single result also shows that the year takes part in the range check.
        Dim vFila = Assert.Single(vFilas)
        Assert.Equal(1, CInt(vFila("Cierre_Id")))
        ' The total comes back as inserted, 100, with no summing across the three closings.
        Assert.Equal(100.0, CDbl(vFila("Cierre_Total")))
    End Sub

    <Fact>
    Public Sub Ventas_por_departamento_detalle_incluye_articulos_sin_costo()
        Const Emp = 28932
        Borrar(Emp, "Sucursal", "Departamento", "Articulo_Info", "Estadistica_Vta_Dia_Articulo")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro")
        Insertar("Departamento", "Emp_Id", Emp, "Depto_Id", 1, "Depto_Nombre", "Servicios")
        ' A service with no cost and an article with a cost of 5, both sold in the range.
        For Each vArt In {({"S1", 0.0}), ({"P1", 5.0})}
            ' The first element serves as both Articulo_Id and the main code, and every article is
            ' placed in department 1, which the report filters on.
            Insertar("Articulo_Info", "Emp_Id", Emp, "Articulo_Id", vArt(0), "Articulo_Codigo_Principal", vArt(0), "Articulo_Nombre", "Articulo " & CStr(vArt(0)), "Depto_Id", 1)
            ' Both sales rows fall on the single day the report asks for, and they differ only in
            ' Estadistica_Costo, 0 against 5.
            Insertar("Estadistica_Vta_Dia_Articulo", "Emp_Id", Emp, "Suc_Id", 1, "Articulo_Id", vArt(0), "Fecha_Id", New Date(2029, 3, 10),
                "Estadistica_Costo", vArt(1), "Estadistica_Precio", 20, "Estadistica_Precio_Exento", 20, "Estadistica_Precio_Gravado", 0,
                "Estadistica_Descuento", 0, "Estadistica_Impuesto", 0, "Estadistica_Gasto", 0, "Estadistica_Cantidad_Lineas", 1)
        Next

        Dim vFilas = Filas(New TRepFact_VentasXDepartamentoDeta(New TParamRep With {.Empresa = Emp, .Sucursales = "1", .Departamentos = "1",
            .Fecha_Inicio = New Date(2029, 3, 10), .Fecha_Fin = New Date(2029, 3, 10)}), "VentasXDepartamentoDeta")
        ' Both ids must appear, so an article with zero cost is not dropped. The ids are sorted
        ' before comparing because the report's row order is not part of the check.
        Assert.Equal({"P1", "S1"}, vFilas.Select(Function(f) CStr(f("Articulo_Id"))).OrderBy(Function(a) a).ToArray())
    End Sub

    <Fact>
    Public Sub Boleta_CEDI_detalle_lista_solo_las_boletas_creadas_en_el_rango()
        Const Emp = 28933
        Borrar(Emp, "Sucursal", "Bodega", "Articulo_Info", "Boleta_CEDI_Encabezado", "Boleta_CEDI_Detalle",
            "Boleta_CEDI_Encabezado_Hist", "Boleta_CEDI_Detalle_Hist")
        ' Branch 9 is the Cedi_Id written on every slip header, so the CEDI also exists as a
        ' branch row of the company.
        For Each vSuc In {1, 9}
            Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", vSuc, "Suc_Nombre", "Sucursal " & vSuc)
        Next
        Insertar("Bodega", "Emp_Id", Emp, "Suc_Id", 1, "Bodega_Id", 1, "Bodega_Nombre", "Principal")
        Insertar("Articulo_Info", "Emp_Id", Emp, "Articulo_Id", "B1", "Articulo_Nombre", "Jabon")
        ' Slip 1 is created inside March 2029, slip 2 in April and slip 3 in March of the year before.
        For Each vBoleta In {({1, New Date(2029, 3, 15, 9, 0, 0)}), ({2, New Date(2029, 4, 10, 9, 0, 0)}), ({3, New Date(2028, 3, 20, 9, 0, 0)})}
            Insertar("Boleta_CEDI_Encabezado", "Emp_Id", Emp, "Suc_Id", 1, "Bodega_Id", 1, "Boleta_Id", vBoleta(0), "Cedi_Id", 9,
                "Pedido_Id", 1, "SubPedido_Id", 1, "Boleta_Estado", "AP", "Boleta_Fecha_Crea", vBoleta(1))
            ' Each slip gets one detail line for article B1 with a quantity of 4, and the line is
            ' keyed to its header by Boleta_Id.
            Insertar("Boleta_CEDI_Detalle", "Emp_Id", Emp, "Suc_Id", 1, "Bodega_Id", 1, "Boleta_Id", vBoleta(0), "Detalle_Id", 1,
                "Articulo_Id", "B1", "Detalle_Cantidad", 4)
        Next

        ' Estado "AP" matches the state written on all three headers, so only the creation date
        ' separates them.
        Dim vFilas = Filas(New TRepInv_BoletaCEDIDetalle(New TParamRep With {.Empresa = Emp, .Sucursales = "1", .Estado = "AP",
            .TodosArticulos = True, .Fecha_Inicio = New Date(2029, 3, 1), .Fecha_Fin = New Date(2029, 3, 31)}), "BoletaLocalDetalle")
        ' Of the three slips, only slip 1 has a creation date within the requested month and year.
        Assert.Equal(1, CInt(Assert.Single(vFilas)("Boleta_Id")))
    End Sub

    <Fact>
    Public Sub Boleta_exterior_resumen_lista_las_boletas_de_un_rango_que_cruza_el_anno()
        Const Emp = 28934
        ' Only the history header table is filled, so slips can reach the result only through that
        ' table.
        Borrar(Emp, "Sucursal", "Bodega", "Boleta_Exterior_Encabezado_Hist")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro")
        Insertar("Bodega", "Emp_Id", Emp, "Suc_Id", 1, "Bodega_Id", 1, "Bodega_Nombre", "Principal")
        ' Slips 1 and 2 fall in the range from 15 December 2028 to 31 January 2029, slip 3 in February.
        For Each vBoleta In {({1, New Date(2028, 12, 20, 9, 0, 0)}), ({2, New Date(2029, 1, 10, 9, 0, 0)}), ({3, New Date(2029, 2, 5, 9, 0, 0)})}
            Insertar("Boleta_Exterior_Encabezado_Hist", "Emp_Id", Emp, "Suc_Id", 1, "Bodega_Id", 1, "Boleta_Id", vBoleta(0), "Calculo_Id", 1,
                "Boleta_Estado", "AP", "Boleta_Fecha", vBoleta(1), "Boleta_Total", 100)
        Next

        Dim vFilas = Filas(New TRepInv_BoletaExteriorResumen(New TParamRep With {.Empresa = Emp, .Sucursales = "1", .Estado = "AP",
            .Fecha_Inicio = New Date(2028, 12, 15), .Fecha_Fin = New Date(2029, 1, 31)}), "BoletaLocalResumen")
        ' The ids are compared without sorting, so the report must return slip 1 before slip 2.
        ' Slip 3 is left out although the range spans the change of year.
        Assert.Equal({1, 2}, vFilas.Select(Function(f) CInt(f("Boleta_Id"))).ToArray())
    End Sub

    <Fact>
    Public Sub Saldos_por_marca_con_la_opcion_2_lista_solo_existencias_negativas()
        Const Emp = 28935
        Borrar(Emp, "Sucursal", "Bodega", "Marca", "Articulo_Info", "Articulo_X_Bodega", "Articulo_X_Sucursal")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro")
        Insertar("Bodega", "Emp_Id", Emp, "Suc_Id", 1, "Bodega_Id", 1, "Bodega_Nombre", "Principal")
        Insertar("Marca", "Emp_Id", Emp, "Marca_Id", 1, "Marca_Nombre", "Marca 1")
        ' N1 has a negative balance, Z1 a balance of zero.
        For Each vArt In {({"N1", -3D}), ({"Z1", 0D})}
            Insertar("Articulo_Info", "Emp_Id", Emp, "Articulo_Id", vArt(0), "Articulo_Codigo_Principal", vArt(0), "Articulo_Nombre", "Articulo " & CStr(vArt(0)), "Marca_Id", 1)
            ' AxB_Comprometido is 0 for both articles, so only AxB_Existencia, -3 against 0, tells
            ' them apart.
            Insertar("Articulo_X_Bodega", "Emp_Id", Emp, "Suc_Id", 1, "Bodega_Id", 1, "Articulo_Id", vArt(0), "AxB_Existencia", vArt(1), "AxB_Comprometido", 0D)
            ' Both articles get the same cost at branch level, so cost cannot decide which one is
            ' listed.
            Insertar("Articulo_X_Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Articulo_Id", vArt(0), "AxS_Costo_Actual", 2.0, "AxS_Ultimo_Costo", 2.0)
        Next

        ' Option 2 is "below zero" and 3 "zero or below", as in the stock by department report.
        Dim vFilas = Filas(New TRepInv_SaldosXMarca(New TParamRep With {.Empresa = Emp, .Sucursales = "1", .Bodegas = "1", .Marcas = "1",
            .TodosArticulos = True, .Cantidad_Existencia = 2}), "Saldos_Detalle")
        ' Only N1 is returned. Z1, with a balance of exactly zero, is excluded under option 2.
        Assert.Equal("N1", CStr(Assert.Single(vFilas)("Id")))
    End Sub
End Class
