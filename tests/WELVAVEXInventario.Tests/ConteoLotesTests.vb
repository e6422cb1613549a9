' Tests inventory counts and directed purchases against SQL Server, using Conexion and Escalar
' from the Base module for connections and direct SQL checks. Each test takes a random company
' from 86600 to 86699. It fills the Col or ColDetalle record and the Data DataSet of the class
' under test, calls the method, then reads or counts rows straight from the tables. Lotes builds
' the one-lot DataMatrix table that the counting classes take from Data.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports Xunit

''' <summary>Counts of goods: companies 86600-86699.</summary>
Public Class ConteoLotesTests
    ''' <summary>
    ''' One Random is shared by the class, and the SyncLock keeps concurrent callers off it at the
    ''' same time, since Random is not thread-safe.
    ''' </summary>
    Private Shared ReadOnly _Azar As New Random()

    Private Function Empresa_Nueva() As Integer
        SyncLock _Azar
            Return 86600 + _Azar.Next(0, 100)
        End SyncLock
    End Function

    ''' <summary>The DataMatrix table the handheld sends: one lot of the article.</summary>
    Private Function Lotes(pArticulo As String, pLote As String) As DataSet
        Dim vTabla As New DataTable("DataMatrix")
        vTabla.Columns.Add("Articulo_id", GetType(String))
        vTabla.Columns.Add("Lote", GetType(String))
        vTabla.Columns.Add("Cantidad", GetType(Double))
        vTabla.Columns.Add("Vence", GetType(Integer))
        vTabla.Columns.Add("Fecha_Vencimiento", GetType(Date))
        ' One row holds five units of pArticulo in lot pLote, with Vence 1 and a fixed expiration
        ' date.
        vTabla.Rows.Add(pArticulo, pLote, 5.0, 1, New Date(2027, 6, 30))
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vTabla)
        Return vDatos
    End Function

    <Fact>
    Public Sub SubConteo_ActualizaDetalle_LoteTF_DejaLosLotesDeOtroConteoConElMismoSubconteo()
        Dim vEmpresa = Empresa_Nueva()
        ' Two main counts of the same warehouse, each with its sub-count 1, save lots of the same article.
        For vConteo As Integer = 1 To 2
            Dim vSub As New TConteoProductoDistribucion(Conexion())
            With vSub.ColDetalle
                .Emp_id = vEmpresa
                .Suc_id = 1
                .Bodega_id = 1
                .Tipo = 0
                .Conteo_id = vConteo
                .SubConteo_id = 1
                .Articulo_id = "A86"
            End With
            vSub.Data = Lotes("A86", "L" & vConteo)
            Assert.True(vSub.SubConteo_ActualizaDetalle_LoteTF(7), vSub.MSG_Error)
        Next

        ' L1 is still stored under count 1, and there are two lot rows in all, which shows the
        ' second save left the first count's lots in place.
        Assert.Equal("L1", Escalar("Select Lote_Numero From INV_SubConteo_Detalle_Lote Where Emp_Id = @p0 And Conteo_Id = 1", vEmpresa))
        Assert.Equal(2, CInt(Escalar("Select Count(*) From INV_SubConteo_Detalle_Lote Where Emp_Id = @p0", vEmpresa)))
    End Sub

    <Fact>
    Public Sub ConteoEntrada_Remove_BorraTambienLosLotesDelConteo()
        Dim vEmpresa = Empresa_Nueva()
        Dim vConteo As New TConteoEntrada(Conexion())
        With vConteo.Col
            .Emp_id = vEmpresa
            .Suc_id = 1
            .Conteo_Tipo = 1
            .Conteo_Documento = 86
            .Conteo_Fecha = Now
            .Conteo_Estado = "GU"
            .Conteo_Usuario_Crea = 7
        End With
        Assert.True(vConteo.Insert(), vConteo.MSG_Error)

        With vConteo.ColDetalle
            .Emp_id = vEmpresa
            .Suc_id = 1
            .Conteo_Tipo = 1
            .Conteo_Documento = 86
            ' Insert leaves the new count id in Col.Conteo_id, and the detail row reuses it so its
            ' lot hangs from this count.
            .Conteo_id = vConteo.Col.Conteo_id
            .Articulo_id = "A86"
            .Detalle_Cantidad_Conteo = 5
            .Detalle_Estado = "GU"
            .Detalle_Art_Nombre = "Articulo 86"
        End With
        vConteo.Data = Lotes("A86", "L1")
        Assert.True(vConteo.Detalle_Insertar(7), vConteo.MSG_Error)
        ' One lot row must exist before Remove, so the zero counts afterwards prove the lots were
        ' deleted along with the detail.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From INV_Conteo_Entrada_Detalle_lote Where Emp_Id = @p0", vEmpresa)))

        Assert.True(vConteo.Remove(), vConteo.MSG_Error)

        Assert.Equal(0, CInt(Escalar("Select Count(*) From INV_Conteo_Entrada_Detalle Where Emp_Id = @p0", vEmpresa)))
        Assert.Equal(0, CInt(Escalar("Select Count(*) From INV_Conteo_Entrada_Detalle_lote Where Emp_Id = @p0", vEmpresa)))
    End Sub

    <Fact>
    Public Sub CompraDirigida_List_MuestraLaOrdenGuardadaQueNadieAplicoNiAnulo()
        Dim vEmpresa = Empresa_Nueva()
        ' The supplier: 025 has no insert of its own for it.
        Escalar("Insert Into Proveedor (Emp_Id, Prov_Id, Prov_Nombre) Values (@p0, @p0, 'Proveedor 86')", vEmpresa)

        Dim vOrden As New TCompraDirigida(Conexion())
        With vOrden.Col
            .Emp_Id = vEmpresa
            .Suc_Id = 1
            .Bodega_Id = 1
            .Prov_Id = vEmpresa
            .Agencia_Id = 1
            .Usuario_Crea = 1
            .Observacion = "prueba"
            .Detalle = New DataSet()
            ' An empty Detalle table gives the order a header with no lines.
            .Detalle.Tables.Add(New DataTable("Detalle"))
        End With
        Assert.True(vOrden.Insert(), vOrden.MSG_Error)

        Dim vParam As New ParamFilter()
        vParam.Empresa = vEmpresa
        vParam.Sucursal = 1
        ' Listing by state GU finds the saved order. The expected empty Usuario_Aplica means List
        ' gives an empty string, not DBNull, when nobody has applied it.
        vParam.Estado = "GU"
        Dim vLista As New TCompraDirigida(Conexion())
        Assert.True(vLista.List(vParam), vLista.MSG_Error)
        Assert.Equal(1, vLista.Data.Tables(0).Rows.Count)
        Assert.Equal("Proveedor 86", vLista.Data.Tables(0).Rows(0)("Proveedor"))
        Assert.Equal("", vLista.Data.Tables(0).Rows(0)("Usuario_Aplica"))
    End Sub
End Class
