' Exercises TSugeridoDetalle and TSugerido against a live SQL Server database. Each test takes a
' fresh company number from Base and seeds header, detail and related rows with parameterised SQL
' through Escalar. It then drives the class under test through an object built by Conexion and
' reads columns back to check what was written. Each test writes only under its own company, so
' within a run no test reads another's rows, and nothing is deleted afterward. Several tests check
' that a suggestion whose header is in state 'AP' refuses the change and reports the text held in
' Aplicado.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Compras
Imports Xunit

' Classes run one at a time: under MONO_IOMAP=all, Mono 6.8 can crash loading assemblies for several classes at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Connection to the SQL Server stand-in and the rows the tests prepare (companies 8000-8999).</summary>
Public Module Base
    ''' <summary>
    ''' When the SQLSTANDIN_CONNECTION environment variable is set, it replaces the built-in string.
    ''' The ADO.NET helpers below and Conexion use this same string, so seeded rows and the class
    ''' under test reach the same database.
    ''' </summary>
    Public ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    ' A random start, then one more a test: no two tests of a run share a company.
    Private _Ultima As Integer = New Random().Next(0, 900)
    ''' <summary>
    ''' The exact text the tests expect in MSG_Error when a suggestion's header is already in state
    ''' 'AP'. Assert.Equal compares it character for character, so its wording and the class's
    ''' message must change together.
    ''' </summary>
    Public Const Aplicado As String = "El sugerido ya fue aplicado, favor volver a cargarlo"

    ''' <summary>
    ''' Builds a new TTransaction over an Acceso_MSSQLServer on every call and returns its Conexion,
    ''' the data-access object the classes under test take in their constructors.
    ''' </summary>
    Public Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>
    ''' Interlocked.Increment adds one before returning, so the first company of a run falls between
    ''' 8001 and 8900. For example, a random start of 41 gives 8042, then 8043 for the next test.
    ''' Even from the highest start of 899, a hundred calls still stay within 8999.
    ''' </summary>
    Public Function Empresa_Nueva() As Integer
        Return 8000 + Threading.Interlocked.Increment(_Ultima)
    End Function

    Public Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                ' AddWithValue infers the SQL type from the .NET value, so a String is sent as
                ' nvarchar and an Integer as int.
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Seeds one suggestion header with Centro_Compras 1 and empty Sugerido_Parametros. pEstado
    ''' sets the state the tests depend on: 'CA' for a suggestion that can still be changed, 'AP'
    ''' for one that must refuse changes.
    ''' </summary>
    Public Sub Encabezado(pEmpresa As Integer, pSugerido As Integer, pEstado As String)
        Escalar("Insert Into Sugerido_Encabezado (Emp_ID, Sugerido_ID, Centro_Compras, Sugerido_Estado, Sugerido_Parametros) Values (@p0, @p1, 1, @p2, '')",
                pEmpresa, pSugerido, pEstado)
    End Sub

    ''' <summary>
    ''' Every seeded line has quantity 5, bonus 0, cost 50 and discount 0, so a test can tell a
    ''' changed line from an untouched one by comparing with these values.
    ''' </summary>
    Public Sub Linea(pEmpresa As Integer, pSugerido As Integer, pLinea As Integer, pSucursal As Integer, pArticulo As String, pProveedor As Integer)
        Escalar("Insert Into Sugerido_Detalle (Emp_ID, Sugerido_ID, Linea_ID, Suc_ID, Articulo_ID, Proveedor_ID, Cantidad, Bonificado, Costo, Descuento) Values (@p0, @p1, @p2, @p3, @p4, @p5, 5, 0, 50, 0)",
                pEmpresa, pSugerido, pLinea, pSucursal, pArticulo, pProveedor)
    End Sub

    ''' <summary>
    ''' pColumna is pasted into the SQL text rather than passed as a parameter, so it must be a
    ''' column name of Sugerido_Detalle. The line is found by company, suggestion and line number.
    ''' </summary>
    Public Function Columna(pColumna As String, pEmpresa As Integer, pSugerido As Integer, pLinea As Integer) As Object
        Return Escalar("Select " & pColumna & " From Sugerido_Detalle Where Emp_ID = @p0 And Sugerido_ID = @p1 And Linea_ID = @p2", pEmpresa, pSugerido, pLinea)
    End Function
End Module

''' <summary>
''' Each test sets the key fields of Col (company, suggestion, article), calls one method, then
''' reads the affected detail rows directly from the table.
''' </summary>
Public Class SugeridoDetalleTests

    <Fact>
    Public Sub ModificarCantidades_CambiaElArticuloEnLaSucursalDeLaFila_YNoSiElSugeridoEstaAplicado()
        Dim vEmpresa = Empresa_Nueva()
        Encabezado(vEmpresa, 1, "CA")
        Linea(vEmpresa, 1, 1, 1, "A1", 10)
        Linea(vEmpresa, 1, 2, 2, "A1", 10)
        Linea(vEmpresa, 1, 3, 2, "A2", 10)

        ' The grid row names its branch as "id-name", as List shows it.
        Dim vFilas As New DataTable()
        vFilas.Columns.Add("Suc")
        vFilas.Columns.Add("Cant")
        vFilas.Columns.Add("Bon")
        vFilas.Rows.Add("2-Norte", 12, 1)

        ' Col.Articulo_ID limits the change to one article; the grid rows then pick the branches
        ' within it.
        Dim vDetalle As New TSugeridoDetalle(Conexion())
        vDetalle.Col.Emp_ID = vEmpresa
        vDetalle.Col.Sugerido_ID = 1
        vDetalle.Col.Articulo_ID = "A1"
        Assert.True(vDetalle.ModificarCantidades(vFilas), vDetalle.MSG_Error)
        Assert.Equal(12.0, CDbl(Columna("Cantidad", vEmpresa, 1, 2)))
        Assert.Equal(1, CInt(Columna("Bonificado", vEmpresa, 1, 2)))
        ' Same article in another branch, another article in the same branch: untouched.
        Assert.Equal(5.0, CDbl(Columna("Cantidad", vEmpresa, 1, 1)))
        Assert.Equal(5.0, CDbl(Columna("Cantidad", vEmpresa, 1, 3)))

        ' Once applied, the suggestion refuses the change.
        Escalar("Update Sugerido_Encabezado Set Sugerido_Estado = 'AP' Where Emp_ID = @p0 And Sugerido_ID = 1", vEmpresa)
        vFilas.Rows(0)("Cant") = 20
        ' A new object is built for the second call, so nothing in the first object's Col or
        ' MSG_Error carries over.
        Dim vOtro As New TSugeridoDetalle(Conexion())
        vOtro.Col.Emp_ID = vEmpresa
        vOtro.Col.Sugerido_ID = 1
        vOtro.Col.Articulo_ID = "A1"
        Assert.False(vOtro.ModificarCantidades(vFilas))
        Assert.Equal(Aplicado, vOtro.MSG_Error)
        Assert.Equal(12.0, CDbl(Columna("Cantidad", vEmpresa, 1, 2)))
    End Sub

    <Fact>
    Public Sub CambiarProveedor_TomaElCostoDeLaAgencia_YLosDescuentosVigentes()
        Dim vEmpresa = Empresa_Nueva()
        Encabezado(vEmpresa, 1, "CA")
        Linea(vEmpresa, 1, 1, 1, "B1", 10)
        Linea(vEmpresa, 1, 2, 2, "B1", 10)
        ' A discount row for the old supplier 10. It must be gone afterward, because only two
        ' rows, both for supplier 20, are expected to remain.
        Escalar("Insert Into Sugerido_Descuento (Emp_Id, Sugerido_Id, Prov_Id, Articulo_Id, DefDesc_Id, Detalle_Desc_Porc, Detalle_Desc_Monto) Values (@p0, 1, 10, 'B1', 9, 1, 1)", vEmpresa)

        ' Supplier 20 has agency 3, whose cost for B1 is 200; both lines must take this cost in
        ' place of the seeded 50.
        Escalar("Insert Into Proveedor_Agencia (Emp_Id, Prov_Id, Agencia_Id, Agencia_Nombre) Values (@p0, 20, 3, 'Agencia')", vEmpresa)
        Escalar("Insert Into Articulo_x_Proveedor_Agencia (Emp_Id, Articulo_Id, Prov_Id, Agencia_Id, AxPA_Costo) Values (@p0, 'B1', 20, 3, 200)", vEmpresa)
        ' Definition 1 has DefDesc_Aplica_Fecha 0, so its dates are not considered. Definitions 2
        ' and 3 have it set to 1 and count only while today is inside their range.
        Escalar("Insert Into Prov_Def_Descuentos (Emp_Id, DefDesc_Id, DefDesc_Nombre, DefDesc_Aplica_Fecha) Values (@p0, 1, 'Sin fecha', 0)", vEmpresa)
        Escalar("Insert Into Prov_Def_Descuentos (Emp_Id, DefDesc_Id, DefDesc_Nombre, DefDesc_Aplica_Fecha) Values (@p0, 2, 'Vigente', 1)", vEmpresa)
        Escalar("Insert Into Prov_Def_Descuentos (Emp_Id, DefDesc_Id, DefDesc_Nombre, DefDesc_Aplica_Fecha) Values (@p0, 3, 'Vencido', 1)", vEmpresa)
        Dim vDescuento = "Insert Into Articulo_Prov_Agencia_Descuento (Emp_Id, Prov_Id, Agencia_Id, Articulo_Id, DefDesc_Id, Detalle_Porcentaje, Detalle_Fecha_Inicial, Detalle_Fecha_Final) Values (@p0, 20, 3, 'B1', @p1, @p2, @p3, @p4)"
        ' Dates are written as yyyyMMdd text counted from today, so the same range test holds on
        ' any day the suite runs.
        Dim vDia = Function(pDias As Integer) Date.Today.AddDays(pDias).ToString("yyyyMMdd")
        ' Definition 1 at 5% with a range long past but no date check, definition 2 at 3% whose
        ' range covers today, definition 3 at 50% whose range ended yesterday. The expected total
        ' is 5 + 3 = 8.
        Escalar(vDescuento, vEmpresa, 1, 5, vDia(-30), vDia(-20))
        Escalar(vDescuento, vEmpresa, 2, 3, vDia(-1), vDia(1))
        Escalar(vDescuento, vEmpresa, 3, 50, vDia(-30), vDia(-1))

        Dim vDetalle As New TSugeridoDetalle(Conexion())
        vDetalle.Col.Emp_ID = vEmpresa
        vDetalle.Col.Sugerido_ID = 1
        vDetalle.Col.Articulo_ID = "B1"
        vDetalle.Col.Proveedor_ID = 20
        vDetalle.Col.Suc_ID = 0
        Assert.True(vDetalle.CambiarProveedor(), vDetalle.MSG_Error)

        ' Suc_ID 0: the article's lines in every branch move to the new supplier.
        For Each vLinea In {1, 2}
            Assert.Equal(20, CInt(Columna("Proveedor_ID", vEmpresa, 1, vLinea)))
            Assert.Equal(200.0, CDbl(Columna("Costo", vEmpresa, 1, vLinea)))
            ' The undated 5% and today's 3%; the expired 50% is left out.
            Assert.Equal(8.0, CDbl(Columna("Descuento", vEmpresa, 1, vLinea)))
        Next
        ' The old discount rows are replaced by one row per definition, amount = cost * % / 100.
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Sugerido_Descuento Where Emp_Id = @p0 And Sugerido_Id = 1", vEmpresa)))
        ' Worked amounts: 200 × 5 / 100 = 10 for definition 1, and 200 × 3 / 100 = 6 for
        ' definition 2.
        Assert.Equal(10.0, CDbl(Escalar("Select Detalle_Desc_Monto From Sugerido_Descuento Where Emp_Id = @p0 And Prov_Id = 20 And DefDesc_Id = 1", vEmpresa)))
        Assert.Equal(6.0, CDbl(Escalar("Select Detalle_Desc_Monto From Sugerido_Descuento Where Emp_Id = @p0 And Prov_Id = 20 And DefDesc_Id = 2", vEmpresa)))
    End Sub

    <Fact>
    Public Sub Insert_GuardaElMinimoYElMaximo_YListKeyLosLeeSinTocarLaExistencia()
        Dim vEmpresa = Empresa_Nueva()
        Dim vDetalle As New TSugeridoDetalle(Conexion())
        vDetalle.Col.Initialize()
        vDetalle.Col.Emp_ID = vEmpresa : vDetalle.Col.Sugerido_ID = 1 : vDetalle.Col.Linea_ID = 1 : vDetalle.Col.Articulo_ID = "D1"
        vDetalle.Col.Existencia = 7 : vDetalle.Col.Minimo = 3 : vDetalle.Col.Maximo = 20
        ' No header row exists for this company; Insert is still expected to write the detail line
        ' with its minimum and maximum.
        Assert.True(vDetalle.Insert(), vDetalle.MSG_Error)
        Assert.Equal(3.0, CDbl(Columna("Minimo_Existencia", vEmpresa, 1, 1)))
        Assert.Equal(20.0, CDbl(Columna("Maximo_Existencia", vEmpresa, 1, 1)))

        ' A separate object is keyed only by company, suggestion and line, so the three values it
        ' shows must have been read from the table.
        Dim vLeido As New TSugeridoDetalle(Conexion())
        vLeido.Col.Emp_ID = vEmpresa : vLeido.Col.Sugerido_ID = 1 : vLeido.Col.Linea_ID = 1
        Assert.True(vLeido.ListKey(), vLeido.MSG_Error)
        ' Existencia 7 must come back beside Minimo 3 and Maximo 20. This proves the minimum and
        ' maximum are read into their own fields and Existencia keeps its own value.
        Assert.Equal({7.0, 3.0, 20.0}, {vLeido.Col.Existencia, vLeido.Col.Minimo, vLeido.Col.Maximo})
    End Sub
End Class

Public Class SugeridoTests

    ''' <summary>
    ''' pTabla is pasted into the SQL, so it must be one of the fixed table names the tests pass.
    ''' The function counts the rows of one suggestion of one company.
    ''' </summary>
    Private Function Contar(pTabla As String, pEmpresa As Integer, pSugerido As Integer) As Integer
        Return CInt(Escalar("Select Count(*) From " & pTabla & " Where Emp_ID = @p0 And Sugerido_ID = @p1", pEmpresa, pSugerido))
    End Function

    <Fact>
    Public Sub Remove_BorraElSugeridoYSusTablas_SalvoSiYaFueAplicado()
        Dim vEmpresa = Empresa_Nueva()
        Dim vTablas = {"Sugerido_Detalle", "Sugerido_Costo", "Sugerido_Pedido_Especial", "Sugerido_Demanda", "Sugerido_Descuento", "Sugerido_Encabezado"}
        For Each vSugerido In {1, 2, 3}
            ' Suggestions 1 and 2 are in state 'CA' and suggestion 3 is in 'AP'. Each gets exactly
            ' one row in every listed table, so a count of 0 or 1 shows whether it was deleted.
            Encabezado(vEmpresa, vSugerido, If(vSugerido = 3, "AP", "CA"))
            Linea(vEmpresa, vSugerido, 1, 1, "C1", 10)
            Escalar("Insert Into Sugerido_Costo (Emp_ID, Sugerido_ID) Values (@p0, @p1)", vEmpresa, vSugerido)
            Escalar("Insert Into Sugerido_Pedido_Especial (Emp_ID, Sugerido_ID) Values (@p0, @p1)", vEmpresa, vSugerido)
            Escalar("Insert Into Sugerido_Demanda (Emp_ID, Sugerido_ID) Values (@p0, @p1)", vEmpresa, vSugerido)
            Escalar("Insert Into Sugerido_Descuento (Emp_Id, Sugerido_Id, Prov_Id, Articulo_Id, DefDesc_Id) Values (@p0, @p1, 10, 'C1', 1)", vEmpresa, vSugerido)
        Next

        Dim vSug As New TSugerido(Conexion())
        vSug.Col.Emp_ID = vEmpresa
        vSug.Col.Sugerido_ID = 1
        Assert.True(vSug.Remove(), vSug.MSG_Error)
        For Each vTabla In vTablas
            Assert.Equal(0, Contar(vTabla, vEmpresa, 1))
            ' Suggestion 2 of the same company keeps its rows, which shows Remove deletes only the
            ' suggestion in Col.
            Assert.Equal(1, Contar(vTabla, vEmpresa, 2))
        Next

        Dim vAplicado As New TSugerido(Conexion())
        vAplicado.Col.Emp_ID = vEmpresa
        vAplicado.Col.Sugerido_ID = 3
        Assert.False(vAplicado.Remove())
        Assert.Equal(Aplicado, vAplicado.MSG_Error)
        For Each vTabla In vTablas
            ' Suggestion 3 keeps its row in all six tables: the refusal deletes nothing anywhere.
            Assert.Equal(1, Contar(vTabla, vEmpresa, 3))
        Next
    End Sub

    <Fact>
    Public Sub EnviarEmailProveedor_SinOrdenes_MarcaElSugeridoComoEnviado()
        Dim vEmpresa = Empresa_Nueva()
        ' Both suggestions start in 'AP' and have no detail lines, so no order can come out of
        ' suggestion 1. Its state must still move to 'EN', while suggestion 2 stays in 'AP'.
        Encabezado(vEmpresa, 1, "AP")
        Encabezado(vEmpresa, 2, "AP")

        Dim vSug As New TSugerido(Conexion())
        vSug.Col.Emp_ID = vEmpresa
        vSug.Col.Sugerido_ID = 1
        ' The text argument travels with the send; none of the checks depend on its value.
        Assert.True(vSug.EnviarEmailProveedor("Entregar en la mañana"), vSug.MSG_Error)
        Assert.Equal("EN", Escalar("Select Sugerido_Estado From Sugerido_Encabezado Where Emp_ID = @p0 And Sugerido_ID = 1", vEmpresa))
        Assert.Equal("AP", Escalar("Select Sugerido_Estado From Sugerido_Encabezado Where Emp_ID = @p0 And Sugerido_ID = 2", vEmpresa))
    End Sub

    <Fact>
    Public Sub ListarSugeridosXEstado_Monitoreo_PendienteSinEntrada_SeListaComoNoExisteEntrada()
        Dim vEmpresa = Empresa_Nueva()
        ' A local order 1 for branch 1, supplier 10, in state 'AP', with Prov_distribuye 1.
        Escalar("Insert Into Orden_Local_Encabezado (Emp_Id, Suc_Id, Orden_Id, Bodega_Id, Prov_Id, Orden_Estado, Prov_distribuye) Values (@p0, 1, 1, 1, 10, 'AP', 1)", vEmpresa)
        ' A monitor row ties order 1 to suggestion 1 with state 'DI', and no other row is seeded
        ' for it. The listing must still return it once, with state NoExisteEntrada and Boleta_id
        ' -1.
        Escalar("Insert Into Sugerido_Monitor_Distribucion (Emp_Id, CEDI_Id, Bodega_Id, Orden_Id, Suc_Id, Sugerido_Id, Estado) Values (@p0, 1, 1, 1, 2, 1, 'DI')", vEmpresa)

        Dim vSug As New TSugerido(Conexion())
        ' The filter selects this company, branch 1 and estado 'PEN'; the results are read from
        ' Data.Tables(0).
        Assert.True(vSug.ListarSugeridosXEstado_Monitoreo(New ParamFilter With {.Empresa = vEmpresa, .Sucursal = 1, .Estado = "PEN"}), vSug.MSG_Error)
        Dim vFilas = vSug.Data.Tables(0).Rows
        Assert.Equal(1, vFilas.Count)
        Assert.Equal(CInt(TSugerido.TEstadoSugerido.NoExisteEntrada), CInt(vFilas(0)("Estado")))
        Assert.Equal(-1, CInt(vFilas(0)("Boleta_id")))
    End Sub

    <Fact>
    Public Sub Actualizar_Descuento_Articulo_Sugerido_GuardaElMontoDelDescuentoSobreElCosto()
        Dim vEmpresa = Empresa_Nueva()
        Encabezado(vEmpresa, 1, "CA")
        Linea(vEmpresa, 1, 1, 1, "D1", 10)
        ' Supplier cost 200 and two discount definitions for D1, at 5% and 3%. The amounts must be
        ' based on this 200, not on the line's own cost of 50.
        Escalar("Insert Into Articulo_x_Proveedor (Emp_Id, Articulo_Id, Prov_Id, Prov_costo) Values (@p0, 'D1', 10, 200)", vEmpresa)
        Escalar("Insert Into Articulo_Prov_Descuento (Emp_Id, Prov_Id, Articulo_Id, DefDesc_Id, Detalle_Porcentaje) Values (@p0, 10, 'D1', 1, 5), (@p0, 10, 'D1', 2, 3)", vEmpresa)

        Dim vSug As New TSugerido(Conexion())
        Assert.True(vSug.Actualizar_Descuento_Articulo_Sugerido(vEmpresa, 1, 10, "D1"), vSug.MSG_Error)
        ' Descuento holds the sum of the percentages, 5 + 3 = 8, not a money amount.
        Assert.Equal(8.0, CDbl(Columna("Descuento", vEmpresa, 1, 1)))
        ' The amount of each discount is cost * % / 100: 200 at 5% and 3% gives 10 and 6.
        Assert.Equal(10.0, CDbl(Escalar("Select Detalle_Desc_Monto From Sugerido_Descuento Where Emp_Id = @p0 And DefDesc_Id = 1", vEmpresa)))
        Assert.Equal(6.0, CDbl(Escalar("Select Detalle_Desc_Monto From Sugerido_Descuento Where Emp_Id = @p0 And DefDesc_Id = 2", vEmpresa)))
    End Sub
End Class
