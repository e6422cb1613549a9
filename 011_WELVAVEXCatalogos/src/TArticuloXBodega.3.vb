' Position queries over the Articulo_X_Bodega table for one company, branch and warehouse. Each
' query method builds a TQuery or TUnion on the current transaction's connection and opens it. On
' success the result table replaces this object's data, the error text is cleared and the columns
' are reinitialised. On failure the method records the message through Save_Msg, keeps it in
' _MsgError and returns False, so callers must test the Boolean before reading rows.
' Actualiza_Posicion_Articulo_Nodo runs the two node updates in a fixed order and stops at the
' first one that fails.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TArticuloXBodega
    Inherits TManagerTable

#Region "Consultas"
    ''' <summary>
    ''' Returns the positions of the same articles in two warehouses as one result set. ParamS1
    ''' describes the origin warehouse and ParamS2 the destination, each with its own article set.
    ''' </summary>
    Public Function ObtenerPosConjArt_DistSuc(ByVal ParamS1 As ParamFilter, ByVal ParamS2 As ParamFilter) As Boolean
        Try
            ' Both queries are built on the same transaction connection so the union can run them
            ' as one statement.
            Dim Unions As New TUnion(_Transaccion.Conexion)
            Dim Query1 As New TQuery(_Transaccion.Conexion)
            Dim Query2 As New TQuery(_Transaccion.Conexion)

            Query1.Selected(New TField("B", "Articulo_Id"))
            ' The TConcat calls are nested, so A1 and A2 are joined first and the result is then
            ' joined with A3, each step passing "-". Values 4, C and 2 come out as one Posicion1
            ' text of 4-C-2.
            Query1.Selected(New TConcat(New TConcat(New TField("B", "AxB_Posicion_A1", "A1"), New TField("B", "AxB_Posicion_A2", "A2"), "A12", "-"), New TField("B", "AxB_Posicion_A3", "A3"), "Posicion1", "-"))
            Query1.Selected(New TConcat(New TConcat(New TField("B", "AxB_Posicion_B1", "B1"), New TField("B", "AxB_Posicion_B2", "B2"), "B12", "-"), New TField("B", "AxB_Posicion_B3", "B3"), "Posicion2", "-"))
            ' The literal Tipo column is the only thing that tells origin rows from destination
            ' rows once the two queries are merged.
            Query1.Selected(New TValue("Origen:", "Tipo"))
            Query1.From(New TFrom("Articulo_X_Bodega", "B", True))
            Query1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(ParamS1.Empresa))
            Query1.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(ParamS1.Sucursal))
            Query1.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(ParamS1.Bodega))
            ' The article filter is an IN over ParamS1.Articulos, so only the listed articles are
            ' returned for the origin warehouse.
            Query1.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(ParamS1.Articulos))

            Query2.Selected(New TField("B", "Articulo_Id"))
            Query2.Selected(New TConcat(New TConcat(New TField("B", "AxB_Posicion_A1", "A1"), New TField("B", "AxB_Posicion_A2", "A2"), "A12", "-"), New TField("B", "AxB_Posicion_A3", "A3"), "Posicion1", "-"))
            Query2.Selected(New TConcat(New TConcat(New TField("B", "AxB_Posicion_B1", "B1"), New TField("B", "AxB_Posicion_B2", "B2"), "B12", "-"), New TField("B", "AxB_Posicion_B3", "B3"), "Posicion2", "-"))
            ' Same shape as Query1 so the union columns line up, but tagged "Destino:" and
            ' filtered by ParamS2.
            Query2.Selected(New TValue("Destino:", "Tipo"))
            Query2.From(New TFrom("Articulo_X_Bodega", "B", True))
            Query2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(ParamS2.Empresa))
            Query2.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(ParamS2.Sucursal))
            Query2.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(ParamS2.Bodega))
            Query2.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(ParamS2.Articulos))

            ' Query1 is added before Query2, so the origin query comes first in the union.
            Unions.AddSql(Query1)
            Unions.AddSql(Query2)

            If Unions.Open Then
                ' _Eof is set from the row count before Clear is called, so an empty but
                ' successful result still returns True with _Eof set.
                _Eof = Unions.RowCount <= 0
                Clear()
                _Data.Tables.Add(Unions.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If

            ' A failed open logs under this method's name, while the catch below logs under the
            ' exception source instead.
            Save_Msg(Me, Unions.MSG_Error, "ObtenerPosConjArt_DistSuc")
            _MsgError = Unions.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists the articles stored at a main position (the A1 to A3 columns), together with the
    ''' article name and stock, sorted by name.
    ''' </summary>
    Public Function List_Posicion_Articulo(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Articulo_Id", "Id"))
            Query.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            ' Ids and names of the three position levels are returned under the generic X, Y and Z
            ' aliases, which the overflow listing reuses.
            Query.Selected(New TField("A", "AxB_Posicion_A1_Id ", "X_Id"))
            Query.Selected(New TField("A", "AxB_Posicion_A2_Id ", "Y_Id"))
            Query.Selected(New TField("A", "AxB_Posicion_A3_Id ", "Z_Id"))
            Query.Selected(New TField("A", "AxB_Posicion_A1", "X_Nombre"))
            Query.Selected(New TField("A", "AxB_Posicion_A2", "Y_Nombre"))
            Query.Selected(New TField("A", "AxB_Posicion_A3", "Z_Nombre"))
            Query.Selected(New TField("A", "AxB_Existencia", "Existencia"))
            Query.From(New TFrom("Articulo_X_Bodega", "A", True))
            ' Articulo_Info is a second FROM table; it is joined to Articulo_X_Bodega only by the
            ' two Where conditions further down.
            Query.From(New TFrom("Articulo_Info", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))

            ' All three at zero filters for rows whose three position ids are all 0. X alone
            ' filters level 1, X and Y filter levels 1 and 2, and all three filter every level.
            ' Any other mix, such as X=0 with Y=5, matches no branch and adds no position filter,
            ' so every article in the warehouse is listed.
            If Param.PosicionX = 0 And Param.PosicionY = 0 And Param.PosicionZ = 0 Then
                Query.Where(New TField("A", "AxB_Posicion_A1_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionX))
                Query.Where(New TField("A", "AxB_Posicion_A2_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionY))
                Query.Where(New TField("A", "AxB_Posicion_A3_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionZ))
            ElseIf Param.PosicionX > 0 And Param.PosicionY = 0 And Param.PosicionZ = 0 Then
                Query.Where(New TField("A", "AxB_Posicion_A1_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionX))
            ElseIf Param.PosicionX > 0 And Param.PosicionY > 0 And Param.PosicionZ = 0 Then
                Query.Where(New TField("A", "AxB_Posicion_A1_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionX))
                Query.Where(New TField("A", "AxB_Posicion_A2_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionY))
            ElseIf Param.PosicionX > 0 And Param.PosicionY > 0 And Param.PosicionZ > 0 Then
                Query.Where(New TField("A", "AxB_Posicion_A1_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionX))
                Query.Where(New TField("A", "AxB_Posicion_A2_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionY))
                Query.Where(New TField("A", "AxB_Posicion_A3_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionZ))
            End If
            ' These conditions join article info to the warehouse row by company and article;
            ' without them every row would pair with every article.
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' Rows are sorted by article name ascending, which is the order callers receive.
            Query.OrdenBy("B", "Articulo_Nombre", TipoOrden.Ascendente)

            If Query.Open Then
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, Query.MSG_Error, "List_Posicion_Articulo")
            _MsgError = Query.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors List_Posicion_Articulo but reads the overflow position columns B1 to B3 and returns
    ''' no stock column.
    ''' </summary>
    Public Function List_Posicion_Articulo_OverFlow(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Articulo_Id", "Id"))
            Query.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            ' The overflow ids and names are aliased to the same X, Y and Z names as the main
            ' listing, so one reader can handle both results.
            Query.Selected(New TField("A", "AxB_Posicion_B1_Id ", "X_Id"))
            Query.Selected(New TField("A", "AxB_Posicion_B2_Id ", "Y_Id"))
            Query.Selected(New TField("A", "AxB_Posicion_B3_Id ", "Z_Id"))
            Query.Selected(New TField("A", "AxB_Posicion_B1", "X_Nombre"))
            Query.Selected(New TField("A", "AxB_Posicion_B2", "Y_Nombre"))
            Query.Selected(New TField("A", "AxB_Posicion_B3", "Z_Nombre"))
            Query.From(New TFrom("Articulo_X_Bodega", "A", True))
            Query.From(New TFrom("Articulo_Info", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))

            ' Uses the same branch rules as the main listing: all zero selects rows with no
            ' overflow position, and a partial or mixed set of values adds no position filter at
            ' all.
            If Param.PosicionX = 0 And Param.PosicionY = 0 And Param.PosicionZ = 0 Then
                Query.Where(New TField("A", "AxB_Posicion_B1_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionX))
                Query.Where(New TField("A", "AxB_Posicion_B2_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionY))
                Query.Where(New TField("A", "AxB_Posicion_B3_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionZ))
            ElseIf Param.PosicionX > 0 And Param.PosicionY = 0 And Param.PosicionZ = 0 Then
                Query.Where(New TField("A", "AxB_Posicion_B1_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionX))
            ElseIf Param.PosicionX > 0 And Param.PosicionY > 0 And Param.PosicionZ = 0 Then
                Query.Where(New TField("A", "AxB_Posicion_B1_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionX))
                Query.Where(New TField("A", "AxB_Posicion_B2_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionY))
            ElseIf Param.PosicionX > 0 And Param.PosicionY > 0 And Param.PosicionZ > 0 Then
                Query.Where(New TField("A", "AxB_Posicion_B1_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionX))
                Query.Where(New TField("A", "AxB_Posicion_B2_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionY))
                Query.Where(New TField("A", "AxB_Posicion_B3_Id "), OperadoresFiltros.Igual, New TValue(Param.PosicionZ))
            End If
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Query.OrdenBy("B", "Articulo_Nombre", TipoOrden.Ascendente)

            If Query.Open Then
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, Query.MSG_Error, "List_Posicion_Articulo_OverFlow")
            _MsgError = Query.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates both position sets of an article; it returns True only when both steps succeed.
    ''' </summary>
    Public Function Actualiza_Posicion_Articulo_Nodo() As Boolean
        Try

            ' A failed step already leaves its text in _MsgError, so rethrowing it sends that
            ' message to the catch, which logs it and keeps it.
            If Not Actualiza_AXB_Nodo() Then
                Throw New Exception(_MsgError)
            End If

            ' Runs only after the main-node update has succeeded, so a failure in the first step
            ' skips the overflow update.
            If Not Actualiza_AXB_Nodo_Overflow() Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches a single article's main and overflow position ids in the given warehouse. It reads
    ''' no names and has no join.
    ''' </summary>
    Public Function Busca_Posicion_Articulo(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Articulo_Id", "Id"))
            Query.Selected(New TField("A", "AxB_Posicion_A1_Id ", "X_Id"))
            Query.Selected(New TField("A", "AxB_Posicion_A2_Id ", "Y_Id"))
            Query.Selected(New TField("A", "AxB_Posicion_A3_Id ", "Z_Id"))
            ' The overflow ids get an overflow_ prefix so they do not clash with the main X_Id,
            ' Y_Id and Z_Id columns in the same row.
            Query.Selected(New TField("A", "AxB_Posicion_B1_Id ", "overflow_X_Id"))
            Query.Selected(New TField("A", "AxB_Posicion_B2_Id ", "overflow_Y_Id"))
            Query.Selected(New TField("A", "AxB_Posicion_B3_Id ", "overflow_Z_Id"))
            Query.From(New TFrom("Articulo_X_Bodega", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            ' The article is matched by equality, so at most the rows for that one article are
            ' returned, and an unknown id yields an empty result with True.
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

            If Query.Open Then
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If

            Save_Msg(Me, Query.MSG_Error, "Busca_Posicion_Articulo")
            _MsgError = Query.MSG_Error
            Return False
        Catch ex As Exception
            ' Exceptions from building or opening the query are turned into a False return with
            ' the message kept in _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
