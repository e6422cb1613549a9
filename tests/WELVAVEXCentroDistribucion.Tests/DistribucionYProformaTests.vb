' Three database tests of the CEDI module, each on its own new company from Empresa_Nueva. Each
' test seeds rows with raw SQL, runs one method of TDistribucion, TPrefacProforma or TGuia, and
' checks the rows the method returns or writes. The tests share no state apart from the Param
' helper, which only the distribution test uses.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CentroDistribucion
Imports Xunit

''' <summary>Loading a distribution: the branches of a receipt (TDistribucion.Cargar_Distribucion).</summary>
Public Class DistribucionCargaTests

    ''' <summary>
    ''' Fixes branch, warehouse and CEDI warehouse at 1, document 50 and distribution 5, which line
    ''' up with the seeded Boleta_Id 50 and Cedi_Id 1; no line is saved for distribution 5.
    ''' </summary>
    Private Function Param(pEmpresa As Integer) As ParamFilter
        Dim vParam As New ParamFilter()
        vParam.Empresa = pEmpresa : vParam.Sucursal = 1 : vParam.Bodega = 1 : vParam.BodegaCEDI = 1 : vParam.DocId = 50 : vParam.DistribucionID = 5
        Return vParam
    End Function

    <Fact>
    Public Sub Las_sucursales_de_la_boleta_salen_con_su_articulo_aunque_no_tengan_compras()
        Dim vEmpresa = Empresa_Nueva()
        ' Receipt 50 has a single line: 8 units of A1 at branch 1, warehouse 1.
        Escalar("INSERT INTO Boleta_Exterior_Detalle_Hist (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad) VALUES (@p0, 1, 1, 50, 1, 'A1', 8)", vEmpresa)
        ' Branch 2 is the only branch linked to CEDI 1, so it is the only branch the load can
        ' list.
        Escalar("INSERT INTO Sucursal_x_Cedi (Emp_Id, Cedi_Id, Suc_Id) VALUES (@p0, 1, 2)", vEmpresa)
        Escalar("INSERT INTO Sucursal (Emp_Id, Suc_Id, Suc_Nombre) VALUES (@p0, 2, 'Centro')", vEmpresa)

        Dim vDistribucion As New TDistribucion(Conexion())
        ' Class "BOL", type 1 and state "AP" describe an approved receipt distribution, the case
        ' this test checks.
        vDistribucion.Col.Clase = "BOL"
        vDistribucion.Col.tipo = 1
        vDistribucion.Col.Estado = "AP"
        Assert.True(vDistribucion.Cargar_Distribucion(Param(vEmpresa)), vDistribucion.MSG_Error)

        ' Branch 2 has no purchase row for A1 and no saved line in distribution 5.
        Dim vSucursal = vDistribucion.Data.Tables("Sucursales").Rows(0)
        ' Exactly one row is expected: branch 2 paired with the receipt's only article, even
        ' though branch 2 has no purchases of A1.
        Assert.Equal(1, vDistribucion.Data.Tables("Sucursales").Rows.Count)
        Assert.Equal(2, CInt(vSucursal("ID")))
        Assert.Equal("A1", CStr(vSucursal("Articulo")))
    End Sub
End Class

''' <summary>Pre-invoices (TPrefacProforma): the web draft's stock check.</summary>
Public Class PrefacturaWebTests

    <Fact>
    Public Sub El_borrador_web_lista_el_articulo_cuyas_lineas_juntas_pasan_lo_disponible()
        Dim vEmpresa = Empresa_Nueva()
        Existencias(vEmpresa)
        ' The update touches every warehouse row of the company, so it runs before B2 is inserted;
        ' B2 keeps 0 committed and 50 free.
        Escalar("UPDATE Articulo_X_Bodega SET AxB_Comprometido = 4 WHERE Emp_Id = @p0", vEmpresa)
        Escalar("INSERT INTO Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido) VALUES (@p0, 1, 1, 'B2', 50, 0)", vEmpresa)
        Escalar("INSERT INTO Articulo (Emp_Id, Articulo_Id, Articulo_Nombre) VALUES (@p0, 'B2', 'Frijol')", vEmpresa)

        ' Two lines of 4 of A1 (6 free of 10 with 4 committed) and one of 5 of B2.
        Dim vPrefactura As New TPrefacProforma(Conexion())
        ' A1 lines total 4 + 4 = 8, which exceeds its 6 free units although each line fits alone;
        ' B2 needs 5 of 50, so only A1 should be listed.
        For Each vLinea In {Tuple.Create("A1", 4), Tuple.Create("A1", 4), Tuple.Create("B2", 5)}
            Dim vWeb As New TRegPrefactura_Web With {.Emp_Id = vEmpresa, .Suc_Id = 1, .Usuario_Id = 7, .Cliente_Id = 9,
                .Articulo_Id = vLinea.Item1, .Cantidad = vLinea.Item2, .Fecha_Inicio = Now}
            Assert.True(vPrefactura.Insert_PrefacturaWeb(vWeb), vPrefactura.MSG_Error)
        Next

        Dim vVerifica As New TPrefacProforma(Conexion())
        ' The check is filtered by the same company, branch, user and client as the drafts, plus
        ' warehouse 1.
        vVerifica.Col.Emp_Id = vEmpresa : vVerifica.Col.Suc_Id = 1 : vVerifica.Col.Usuario_Id = 7 : vVerifica.Col.Cliente_Id = 9 : vVerifica.Col.Bodega_Id = 1
        Assert.True(vVerifica.PrefacProformaWeb_VerificaExistencias(), vVerifica.MSG_Error)
        ' Distinct collapses the result to one A1 even if both of its lines come back.
        Dim vFaltan = vVerifica.Data.Tables("Pv_Prefactura_Web").Rows.Cast(Of DataRow).Select(Function(f) CStr(f("Articulo_Id"))).Distinct()
        Assert.Equal({"A1"}, vFaltan)
    End Sub
End Class

''' <summary>Settling a transport guide (TGuia.Guardar_Liquidacion).</summary>
Public Class GuiaLiquidacionTests

    <Fact>
    Public Sub La_liquidacion_guarda_el_estado_de_cada_despacho_en_su_linea()
        Dim vEmpresa = Empresa_Nueva()
        ' Two approved dispatch headers, orders 30 and 31, at branch 2 with no guide yet.
        For Each vPedido In {30, 31}
            Escalar("INSERT INTO Inv_Despacho_Encabezado (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Guia_id, Cliente_Id, Desp_Estado) VALUES (@p0, 1, 2, @p1, 1, 0, 9, 'AP')", vEmpresa, vPedido)
        Next
        Dim vGuia As New TGuia(Conexion())
        ' Initialize runs before the fields are set, so the values assigned after it are the ones
        ' that stay.
        vGuia.Col.Initialize()
        vGuia.Col.Emp_id = vEmpresa
        vGuia.Col.Suc_id = 1
        vGuia.Col.Estado = "GU"
        vGuia.Col.Fec_Crea = Now
        Dim vDetalle As New DataTable()
        For Each vColumna In {"Cedi_id", "Suc_id", "Tipo_id", "Documento_id", "SubDocumento_id", "Documento_Bultos", "Orden", "Cliente_Id", "Estado"}
            vDetalle.Columns.Add(vColumna)
        Next
        ' Insert saves both lines with state "E".
        vDetalle.Rows.Add(1, 2, "DES", 30, 1, 1, 1, 9, "E")
        vDetalle.Rows.Add(1, 2, "DES", 31, 1, 1, 2, 9, "E")
        vGuia.Col.Detalle = New DataSet()
        vGuia.Col.Detalle.Tables.Add(vDetalle)
        Assert.True(vGuia.Insert(), vGuia.MSG_Error)

        ' The screen sends the lines back in another order: order 31 came back pending, 30 delivered.
        Dim vLiquidacion As DataTable = vDetalle.Clone()
        ' Rows come back in reverse order with their Orden unchanged; if states were applied by
        ' position, 31 would get "E" and 30 would get "P".
        vLiquidacion.Rows.Add(1, 2, "DES", 31, 1, 1, 2, 9, "P")
        vLiquidacion.Rows.Add(1, 2, "DES", 30, 1, 1, 1, 9, "E")
        vGuia.Col.Detalle = New DataSet()
        vGuia.Col.Detalle.Tables.Add(vLiquidacion)
        Assert.True(vGuia.Guardar_Liquidacion(New DataSet()), vGuia.MSG_Error)

        Assert.Equal("P", CStr(Escalar("SELECT Estado FROM Inv_Guia_Detalle WHERE Emp_Id = @p0 AND Documento_id = 31", vEmpresa)))
        Assert.Equal("E", CStr(Escalar("SELECT Estado FROM Inv_Guia_Detalle WHERE Emp_Id = @p0 AND Documento_id = 30", vEmpresa)))
    End Sub
End Class
