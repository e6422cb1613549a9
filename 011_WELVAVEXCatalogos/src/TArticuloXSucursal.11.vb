' Works on a work table of imported articles for one branch: it checks the imported lines against
' branch and stock data, builds a table of per-line errors and reads a pricing setting.
' Validacion_Articulos first fills pTablaAxB with summed warehouse stock, then reads it back in a
' two-part UNION joined with the import table, so both inserts must run before the union.
' Inicializa_DataTable_Errores must create the error table before Genera_Error adds rows to it.
' All queries share the _Transaccion connection, and failures go to Save_Msg and _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.BitacoraSql
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.PRECIO
Partial Public Class TArticuloXSucursal
    Inherits TManagerTable

#Region "Importar"


    ''' <summary>
    ''' pTabla must hold the imported lines with Emp_Id, Articulo_Id, Articulo_Codigo_Hijo,
    ''' MsgError, Costo and Linea columns. pTablaSuc supplies the Emp_Id/Suc_Id pairs of the branch,
    ''' and pTablaAxB receives the stock sums. Returns a table named Articulos_Validos, or Nothing
    ''' when there are no rows or when something fails.
    ''' </summary>
    Private Function Validacion_Articulos(ByVal pTabla As String, ByVal pTablaSuc As String, ByVal pTablaAxB As String) As DataTable

        Try
            'Tabla temporal que va guardar los productos de la sucursal
            Dim _Join_suc As TJoin = New TJoin(TTipoJoin.Inner, pTablaSuc, "B", True)
            ' The inner join keeps only warehouse stock rows whose company and branch appear in
            ' pTablaSuc.
            With _Join_suc
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            End With
            '
            Dim _Join_art_Axb As TJoin = New TJoin(TTipoJoin.Left, pTabla, "C", True)
            With _Join_art_Axb
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            End With
            '
            Dim _Join_art_Axb_Padre As TJoin = New TJoin(TTipoJoin.Left, pTabla, "C", True)
            ' This join uses the same alias and table as the one above, but matches the stock
            ' article against the line's child code. That way the second pass sums the stock of
            ' the child article.
            With _Join_art_Axb_Padre
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Codigo_Hijo"))
            End With
            '
            Dim _ModInsert As TInsert = New TInsert(_Transaccion.Conexion)
            ' First pass: one row per company and article with its summed stock. For example,
            ' article 100 with 5 units in one warehouse of the branch and 7 in another yields a
            ' single row with Existencia 12.
            With _ModInsert
                .Table = pTablaAxB
                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Articulo_Id", New TField("A", "Articulo_Id"))
                .Into("Existencia", New TField("sum(AxB_Existencia)"))
                .From(New TFrom("Articulo_X_Bodega", "A", True))
                .From(_Join_suc)
                .From(_Join_art_Axb)
                ' The GROUP BY clause rides inside the literal text of the comparison value, so
                ' this must stay the last condition added. Articles with no match in pTabla have a
                ' null MsgError, and SQL's = is never true for null, so those articles are left
                ' out.
                .Where(New TField("C", "MsgError"), OperadoresFiltros.Igual, New TField("'' Group by A.Emp_Id, A.Articulo_Id"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            '
            _ModInsert.Clear()
            With _ModInsert
                .Table = pTablaAxB
                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Articulo_Id", New TField("A", "Articulo_Id"))
                .Into("Existencia", New TField("sum(AxB_Existencia)"))
                .From(New TFrom("Articulo_X_Bodega", "A", True))
                .From(_Join_suc)
                .From(_Join_art_Axb_Padre)
                .Where(New TField("C", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
                ' This uses the same GROUP BY-in-value device as the first insert, so it must
                ' remain the last Where. Only lines with a non-empty child code contribute stock
                ' here.
                .Where(New TField("C", "Articulo_Codigo_Hijo"), OperadoresFiltros.Diferente, New TField("'' Group by A.Emp_Id, A.Articulo_Id"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            'Campos comunes en las 2 consultas
            Dim _Join_Articulo_2 As TJoin = New TJoin(TTipoJoin.Left, "Articulo", "A", True)
            ' In the first UNION part, A is the article named directly on the imported line.
            With _Join_Articulo_2
                .Where(New TField("TAAC", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("TAAC", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With
            '
            Dim _Join_Articulo_Hijo As TJoin = New TJoin(TTipoJoin.Left, "Articulo", "F", True)
            ' In the second part, F is the article named on the imported line. Its factor and its
            ' price-inheritance flag are selected.
            With _Join_Articulo_Hijo
                .Where(New TField("TAAC", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                .Where(New TField("TAAC", "Articulo_Id"), OperadoresFiltros.Igual, New TField("F", "Articulo_Id"))
            End With
            '
            Dim _Join_Articulo_Codigo_Hijo As TJoin = New TJoin(TTipoJoin.Left, "Articulo", "A", True)
            ' In the second part, A is instead the article given by the line's
            ' Articulo_Codigo_Hijo. Its name and codes are the ones selected.
            With _Join_Articulo_Codigo_Hijo
                .Where(New TField("TAAC", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("TAAC", "Articulo_Codigo_Hijo"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With
            '
            Dim _Join_Articulo_x_sucursal As TJoin = New TJoin(TTipoJoin.Left, "Articulo_x_Sucursal", "AxS", True)
            ' AxS is a left join, but the Where on AxS.Emp_Id and AxS.Suc_Id rejects nulls. As a
            ' result, articles with no Articulo_x_Sucursal row for the current branch drop out.
            With _Join_Articulo_x_sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))
            End With
            '
            Dim _Join_Axb As TJoin = New TJoin(TTipoJoin.Inner, pTablaAxB, "E", True)
            ' The inner join drops articles that got no row in pTablaAxB, that is, articles
            ' without stock records in the branch's warehouses.
            With _Join_Axb
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
            End With
            '
            Dim _Case_Factor_Unitario As TCase = New TCase(New TField("F", "Articulo_Factor_Unitario"), New TField("F", "Articulo_Factor_Unitario"), "Factor_Unitario")
            _Case_Factor_Unitario.AddWhen(New TValue(0), New TValue(1))
            '
            Dim _Union As New TUnion(_Transaccion.Conexion)
            Dim _qryUnion1 As New TQuery(_Transaccion.Conexion)
            Dim _qryUnion2 As New TQuery(_Transaccion.Conexion)
            '
            With _qryUnion1
                .Selected(New TField("AxS", "Emp_Id"))
                .Selected(New TField("AxS", "Suc_Id"))
                .Selected(New TValue("", "Suc_Nombre")) ' controla el pint del combo sucursal
                .Selected(New TField("AxS", "Articulo_Id"))
                .Selected(New TField("TAAC", "Costo"))
                .Selected(New TField("TAAC", "Linea", "Consecutivo"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("A", "Articulo_Factor_Unitario"))
                .Selected(New TField("AxS", "AxS_Costo_Actual"))
                .Selected(New TField("AxS", "AxS_Precio1"))
                .Selected(New TField("A", "Articulo_Codigo_Principal"))
                .Selected(New TField("A", "Articulo_Codigo_Padre"))
                .Selected(New TField("A", "Articulo_Codigo_Hijo"))
                .Selected(New TField("A", "Articulo_Hijo_Hereda_Precio"))
                ' 1 marks rows from the article itself. The second part returns 0 for rows reached
                ' through the child code.
                .Selected(New TValue(1, "Considera_Existencia"))
                ' The null check makes Existencia 0 rather than null.
                .Selected(New TIsNull(New TField("E", "Existencia"), New TValue(0), "Existencia"))
                .From(New TFrom(pTabla, "TAAC", True))
                .From(_Join_Articulo_2)
                .From(_Join_Articulo_x_sucursal)
                .From(_Join_Axb)
                .Where(New TField("AxS", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' Lines that already carry an error message are excluded.
                .Where(New TField("TAAC", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
            End With
            '
            With _qryUnion2
                .Selected(New TField("AxS", "Emp_Id"))
                .Selected(New TField("AxS", "Suc_Id"))
                .Selected(New TValue("", "Suc_Nombre")) ' controla el pint del combo sucursal
                .Selected(New TField("AxS", "Articulo_Id"))
                .Selected(New TField("TAAC", "Costo"))
                .Selected(New TField("TAAC", "Linea", "Consecutivo"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("F", "Articulo_Factor_Unitario"))
                .Selected(New TField("AxS", "AxS_Costo_Actual"))
                .Selected(New TField("AxS", "AxS_Precio1"))
                .Selected(New TField("A", "Articulo_Codigo_Principal"))
                .Selected(New TField("A", "Articulo_Codigo_Padre"))
                .Selected(New TField("A", "Articulo_Codigo_Hijo"))
                .Selected(New TField("F", "Articulo_Hijo_Hereda_Precio"))
                .Selected(New TValue(0, "Considera_Existencia"))
                .Selected(New TIsNull(New TField("E", "Existencia"), New TValue(0), "Existencia"))
                .From(New TFrom(pTabla, "TAAC", True))
                .From(_Join_Articulo_Codigo_Hijo)
                .From(_Join_Articulo_Hijo)
                .From(_Join_Articulo_x_sucursal)
                .From(_Join_Axb)
                .Where(New TField("AxS", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("TAAC", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .OrdenBy(New TField("TAAC", "Linea"), TipoOrden.Ascendente)
            End With
            '
            _Union.AddSql(_qryUnion1)
            _Union.AddSql(_qryUnion2)
            ' A run with no rows returns Nothing without setting _MsgError. A failed run throws
            ' into the Catch, which sets _MsgError, so _MsgError is what tells the two Nothing
            ' results apart.
            If _Union.Open Then
                If _Union.RowCount > 0 Then
                    _Union.Data.TableName = "Articulos_Validos"
                    Return _Union.Data
                Else
                    Return Nothing
                End If
            Else
                Throw New Exception(_Union.MSG_Error)
            End If

        Catch ex As Exception
            ' The error is logged under the method's own name, and Nothing is returned to the
            ' caller.
            Save_Msg(Me, ex.Message, "Validacion_Articulos")
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' ByRef lets this replace the caller's variable with a new empty table. Any table passed in is
    ''' discarded, not cleared. It must run before Genera_Error, which writes into these four
    ''' columns.
    ''' </summary>
    Private Sub Inicializa_DataTable_Errores(ByRef pDtErrores As DataTable)
        pDtErrores = New DataTable("Errores")
        With pDtErrores.Columns
            .Add("Linea", Type.GetType("System.Int32"))
            .Add("Articulo", Type.GetType("System.String"))
            .Add("Nombre", Type.GetType("System.String"))
            .Add("Descripcion_Error", Type.GetType("System.String"))
        End With
    End Sub
    '
    Private Sub Genera_Error(ByRef pDtErrores As DataTable, pLinea As Integer, pArticulo As String, pNombre As String, pDetalle As String)

        ' Each call appends one row, with no check for duplicate lines or articles.
        Dim rowError As DataRow = pDtErrores.NewRow
        With rowError
            .Item("Linea") = pLinea
            .Item("Articulo") = pArticulo
            .Item("Nombre") = pNombre
            .Item("Descripcion_Error") = pDetalle
        End With
        pDtErrores.Rows.Add(rowError)
    End Sub
    '
    Private Function Obtener_Parametro() As Boolean

        ' False is the result whenever the query fails, finds no row or throws.
        Obtener_Parametro = False

        Try
            'Obtener parametro.
            'Parametro que indica si se utilizara el costo actual del articulo o el ultimo costo.
            'SI = cuando se ejecute el proceso de actualizar precios, el precio se calcula con el ultimo costo.
            'NO = cuando se ejecute el proceso de actualizar precios el precio se calcula con el costo actual.
            Dim _Cmd As New TQuery(_Transaccion.Conexion)
            '
            With _Cmd
                .Selected(New TField("A", "Parametro_Valor"))
                .From(New TFrom("Parametro", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Empresa))
                .Where(New TField("A", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Forma_Precio_Ult_Costo"))
                If .Open Then
                    If .RowCount > 0 Then
                        ' The comparison ignores case. "si" becomes "SI" and gives True, while
                        ' "No", an empty value or a null (ToString of DBNull gives an empty
                        ' string) gives False.
                        Obtener_Parametro = IIf(.Data.Rows(0).Item("Parametro_Valor").ToString.ToUpper = "SI", True, False)
                    End If
                End If
            End With

        Catch ex As Exception
            ' Unlike Validacion_Articulos, this logs under ex.Source rather than the method name.
            ' The function still returns False.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

    End Function
#End Region

End Class
