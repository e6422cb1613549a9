' Keeps the Dum14 rows that attach codes (Dum_Id) and a quantity (Dum_Cantidad) to one product
' (Articulo_Id) within a company (Emp_Id), and checks whether a code is already in use anywhere in
' that company. Col holds the current record: its key fields filter the writes and the key
' lookups, and those lookups copy the first row they find back into it through Record_Load. List
' fills _Data with a table whose columns are named DUN14 and Factor, which is the shape Insert
' reads when it rewrites the product's whole list of codes. Failures come back as False or
' Nothing, with _MsgError set and the message logged through Save_Msg. GetNext_Identity throws
' instead.
Imports WELVAVEX.AccesoDatos

''' <summary>
''' _Transaccion, _Data, _Eof and _MsgError are used here but not declared here, so they come from
''' TManagerTable.
''' </summary>
Public Class TDum14
        Inherits WELVAVEX.AccesoTablas.TManagerTable

        ''' <summary>
        ''' Current record. The write methods take their key values from it, ListKey and
        ''' Consultar_DUN overwrite it with the row they find, and Verificar_Codigo reuses its
        ''' Articulo_Id to report a result.
        ''' </summary>
        Private _Cols As AccesoTablas.TRegDum14


        Sub New(pConexion As Acceso_Generico)
                MyBase.New(pConexion)
                ' Col exists from construction on, so callers can set its key fields before the
                ' first query.
                _Cols = New AccesoTablas.TRegDum14
        End Sub

        Public Property Col() As AccesoTablas.TRegDum14
                Get
                        Return _Cols
                End Get
                Set(ByVal value As AccesoTablas.TRegDum14)
                        _Cols = value
                End Set
        End Property

        ''' <summary>
        ''' Replaces every code of the product named by Col with the rows in _Data.Tables(0). For
        ''' example, if that table holds three rows, the product's old codes are deleted and three
        ''' new rows are written, each with Col's Emp_id and Articulo_Id. An empty table leaves the
        ''' product with no codes and still returns True.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
                Try
                        Dim Sql As TInsert
                        Dim dr As DataRow

                        Sql = New TInsert(_Transaccion.Conexion)

                        ' Remove filters only on Emp_Id and Articulo_Id, so it clears the
                        ' product's full list before the loop writes it again. Its result is not
                        ' used to stop the insert.
                        Remove()
                        ' If a row fails, the method returns at once. Rows already written and the
                        ' delete above are not undone here.
                        For Each dr In _Data.Tables(0).Rows
                                ' The same TInsert is reused for every row, so it is cleared
                                ' first.
                                Sql.Clear()
                                Sql.Table = "Dum14"
                                Sql.Into("Emp_Id", New TValue(_Cols.Emp_id))
                                Sql.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                                ' The values are read by the names DUN14 and Factor, which are the
                                ' aliases List selects. A table loaded by ListKey or Consultar_DUN
                                ' has only Dum_Id and Dum_Cantidad, so reading it this way throws,
                                ' and the Catch below turns that into False.
                                Sql.Into("Dum_Id", New TValue(dr.Item("DUN14").ToString))
                                Sql.Into("Dum_Cantidad", New TValue(dr.Item("Factor").ToString))
                                ' Now is the local clock of the machine running this code, not the
                                ' database server's clock.
                                Sql.Into("Dum_Fec_Actualizacion", New TValue(Now))

                                ' A rejected row is logged and ends the write, and the method
                                ' returns False with MsgError set.
                                If Not Sql.Execute Then
                                        MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
                                        _MsgError = Sql.MSG_Error
                                        Return False
                                End If

                        Next

                        Return True

                Catch ex As Exception
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        _MsgError = ex.Message
                        Return False
                End Try

        End Function

        ''' <summary>
        ''' Writes the single row held in Col without touching the product's other codes. Like
        ''' Insert, it reports False when the statement is rejected or an exception is thrown.
        ''' </summary>
        Public Function Insert_Unitario() As Boolean
                Try
                        Dim Sql As TInsert

                        Sql = New TInsert(_Transaccion.Conexion)

                        Sql.Clear()
                        Sql.Table = "Dum14"
                        Sql.Into("Emp_Id", New TValue(_Cols.Emp_id))
                        Sql.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                        ' Unlike Insert, the code and quantity come from Col, not from _Data, and
                        ' no delete runs first.
                        Sql.Into("Dum_Id", New TValue(_Cols.Dum_Id))
                        Sql.Into("Dum_Cantidad", New TValue(_Cols.Cantidad))
                        Sql.Into("Dum_Fec_Actualizacion", New TValue(Now))


                        If Not Sql.Execute Then
                                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
                                _MsgError = Sql.MSG_Error
                                Return False
                        End If

                        Return True

                Catch ex As Exception
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        _MsgError = ex.Message
                        Return False
                End Try

        End Function

        ''' <summary>
        ''' Changes only the quantity and the timestamp of the row matching all three key fields
        ''' from Col. To change a code itself, delete the row and insert a new one.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
                Try
                        Dim Sql As New TUpdate(_Transaccion.Conexion)

                        Sql.Table = "Dum14"
                        Sql.SetValue("Dum_Cantidad", New TValue(_Cols.Cantidad))
                        Sql.SetValue("Dum_Fec_Actualizacion", New TValue(Now))

                        Sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_id))
                        Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Articulo_Id))
                        Sql.Where(New TField("Dum_Id"), OperadoresFiltros.igual, New TValue(_Cols.Dum_Id))

                        If Sql.Execute Then
                                Return True
                        Else
                                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")
                                _MsgError = Sql.MSG_Error
                                Return False
                        End If

                Catch ex As Exception
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        _MsgError = ex.Message
                        Return False

                End Try
        End Function

        ''' <summary>
        ''' Deletes by company and product only, so every code of the product goes, whatever
        ''' Col.Dum_Id holds. Insert relies on this to clear the list before writing it again.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
                Try
                        Dim Sql As New TDelete(_Transaccion.Conexion)

                        Sql.Table = "Dum14"

                        Sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_id))
                        Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Articulo_Id))

                        If Sql.Execute Then
                                Return True
                        Else
                                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")
                                _MsgError = Sql.MSG_Error
                                Return False
                        End If

                Catch ex As Exception
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        _MsgError = ex.Message
                        Return False

                End Try
        End Function

        ''' <summary>
        ''' Adds Dum_Id to the filter of Remove, so only the single code held in Col is deleted.
        ''' </summary>
        Public Function Remove_Unitario() As Boolean
                Try
                        Dim Sql As New TDelete(_Transaccion.Conexion)

                        Sql.Table = "Dum14"

                        Sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_id))
                        Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Articulo_Id))
                        Sql.Where(New TField("Dum_Id"), OperadoresFiltros.igual, New TValue(_Cols.Dum_Id))

                        If Sql.Execute Then
                                Return True
                        Else
                                ' Logged under the label "Remove", the same label Remove uses, so
                                ' log entries from both delete methods look alike.
                                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")
                                _MsgError = Sql.MSG_Error
                                Return False
                        End If

                Catch ex As Exception
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        _MsgError = ex.Message
                        Return False

                End Try
        End Function

        ''' <summary>
        ''' Looks up one code by the full key in Col. On a hit, it keeps the result table in _Data
        ''' and loads the first row into Col.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean
                Try
                        Dim Sql As New TQuery(_Transaccion.Conexion)

                        Sql.Selected(New TField("A", "Emp_Id"))
                        Sql.Selected(New TField("A", "Articulo_Id"))
                        Sql.Selected(New TField("A", "Dum_Id"))
                        Sql.Selected(New TField("A", "Dum_Cantidad"))

                        Sql.From(New TFrom("Dum14", "A", True))

                        Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_id))
                        Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Articulo_Id))
                        Sql.Where(New TField("A", "Dum_Id"), OperadoresFiltros.igual, New TValue(_Cols.Dum_Id))

                        If Sql.Open Then
                                If Sql.RowCount > 0 Then
                                        _Eof = False
                                        ' Record_Load reads Tables(0), so the new result has to be
                                        ' the first table in _Data once it is added.
                                        Clear()
                                        _Data.Tables.Add(Sql.Data)
                                        Record_Load()
                                        Return True
                                Else
                                        ' On a miss, Col is reinitialized, so the key values the
                                        ' caller set on it are gone after this call.
                                        _Eof = True
                                        _MsgError = "No hay datos"
                                        _Cols.Initialize()
                                        Return False
                                End If
                        Else
                                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                                _MsgError = Sql.MSG_Error
                                Return False
                        End If
                Catch ex As Exception
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        _MsgError = ex.Message
                        Return False
                End Try

        End Function

        ''' <summary>
        ''' Lists the product's codes, with Dum_Id renamed to DUN14 and Dum_Cantidad renamed to
        ''' Factor. These are the column names Insert reads back. TipoFiltro Id narrows the list to
        ''' one code, Nombre filters on Dum_Nombre, and any other value returns every code of the
        ''' product.
        ''' </summary>
        Public Overloads Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
                Try
                        Dim Sql As New TQuery(_Transaccion.Conexion)

                        Sql.Selected(New TField("A", "Dum_Id", "DUN14"))
                        Sql.Selected(New TField("A", "Dum_Cantidad", "Factor"))

                        Sql.From(New TFrom("Dum14", "A", True))
                        Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
                        Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TValue(Param.Articulo))
                        If Param.TipoFiltro = AccesoTablas.TParam.Id Then
                                Sql.Where(New TField("A", "Dum_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
                        ElseIf Param.TipoFiltro = AccesoTablas.TParam.Nombre Then
                                Sql.Where(New TField("A", "Dum_Nombre"), OperadoresFiltros.igual, New TValue(Param.Nombre))
                        End If

                        If Sql.Open Then

                                ' An empty result still returns True. _Eof is what tells it apart:
                                ' zero rows give True.
                                _Eof = Sql.RowCount <= 0
                                Clear()
                                _Data.Tables.Add(Sql.Data)
                                _MsgError = ""
                                ' Col is reinitialized even when rows were found. Emp_id and
                                ' Articulo_Id must be set on Col again before Insert uses them.
                                _Cols.Initialize()
                                Return True

                        Else
                                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                                _MsgError = Sql.MSG_Error
                                Return False
                        End If


                Catch ex As Exception
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        _MsgError = ex.Message
                        Return False
                End Try

        End Function

        ''' <summary>
        ''' Runs the same query as List but returns the rows as new TRegDum14 objects, with only
        ''' Dum_Id and Cantidad filled in. _Data, Col and _Eof stay untouched.
        ''' </summary>
        Public Overloads Function Lista(ByVal Param As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegDum14)
                Try
                        Dim Sql As New TQuery(_Transaccion.Conexion)
                        ' Starting with an empty list means no matches return an empty list, while
                        ' a failed query or an exception returns Nothing.
                        Dim Leer As New List(Of AccesoTablas.TRegDum14)

                        Sql.Selected(New TField("A", "Dum_Id", "DUN14"))
                        Sql.Selected(New TField("A", "Dum_Cantidad", "Factor"))

                        Sql.From(New TFrom("Dum14", "A", True))
                        Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
                        Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TValue(Param.Articulo))
                        If Param.TipoFiltro = AccesoTablas.TParam.Id Then
                                Sql.Where(New TField("A", "Dum_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
                        ElseIf Param.TipoFiltro = AccesoTablas.TParam.Nombre Then
                                Sql.Where(New TField("A", "Dum_Nombre"), OperadoresFiltros.igual, New TValue(Param.Nombre))
                        End If

                        If Sql.Open Then
                                If Sql.RowCount > 0 Then
                                        ' Each row is read by the aliases DUN14 and Factor
                                        ' selected above.
                                        Leer = (From A In Sql.Data.Rows
                                                Select New AccesoTablas.TRegDum14 With {.Dum_Id = A("DUN14"), .Cantidad = A("Factor")}).ToList
                                End If
                        Else
                                Leer = Nothing
                        End If


                        Return Leer

                Catch ex As Exception
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        _MsgError = ex.Message
                        Return Nothing
                End Try

        End Function

        ''' <summary>
        ''' Este metodo verifica si el codigo ya fue añadido
        ''' </summary>
        Public Function Verificar_Codigo() As Boolean

                ' Searches three tables in turn for Col.Dum_Id within Col.Emp_id and stops at the
                ' first hit. It checks Articulo_Id in Articulo, then Equivalente_Id in
                ' Articulo_Equivalente, then Dum_Id in Dum14. True only means the lookups ran. The
                ' outcome is in Col.Articulo_Id, which holds the name of the table where the code
                ' was found, or stays empty if it was found nowhere.
                Try

                        ' Clearing the field first is what leaves it empty when none of the three
                        ' tables holds the code. It also discards whatever product id the caller
                        ' had set.
                        _Cols.Articulo_Id = ""

                        Dim oSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

                        oSql.Selected(New TField("Articulo_Id"))
                        oSql.From(New TFrom("Articulo", True))
                        oSql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_id))
                        ' The candidate code is compared against product ids, so a code that
                        ' equals an existing product id counts as used.
                        oSql.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Dum_Id))

                        If oSql.Open Then

                                If oSql.RowCount > 0 Then
                                        _Cols.Articulo_Id = "Artículo"
                                        Return True
                                Else
                                        ' oSql is reused, so it is cleared before each new query
                                        ' is built.
                                        oSql.Clear()
                                        oSql.Selected(New TField("Articulo_Id"))
                                        oSql.From(New TFrom("Articulo_Equivalente", True))
                                        oSql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_id))
                                        oSql.Where(New TField("Equivalente_Id"), OperadoresFiltros.igual, New TValue(_Cols.Dum_Id))

                                        If oSql.Open Then
                                                If oSql.RowCount > 0 Then
                                                        _Cols.Articulo_Id = "Código Equivalente"
                                                        Return True
                                                Else

                                                        oSql.Clear()
                                                        oSql.Selected(New TField("Articulo_Id"))
                                                        oSql.From(New TFrom("Dum14", True))
                                                        oSql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_id))
                                                        ' Unlike ListKey, this check does not filter on
                                                        ' Articulo_Id. A code already attached to any
                                                        ' product of the company is reported.
                                                        oSql.Where(New TField("Dum_Id"), OperadoresFiltros.igual, New TValue(_Cols.Dum_Id))

                                                        If oSql.Open Then
                                                                If oSql.RowCount > 0 Then
                                                                        _Cols.Articulo_Id = "DUN14"
                                                                        Return True
                                                                End If
                                                        Else
                                                                MENSAJES.Metodos.Save_Msg(Me, oSql.MSG_Error, "Verificar_Codigo")
                                                                _MsgError = oSql.MSG_Error
                                                                Return False

                                                        End If

                                                End If
                                        Else
                                                MENSAJES.Metodos.Save_Msg(Me, oSql.MSG_Error, "Verificar_Codigo")
                                                _MsgError = oSql.MSG_Error
                                                Return False
                                        End If

                                End If

                        Else
                                MENSAJES.Metodos.Save_Msg(Me, oSql.MSG_Error, "Verificar_Codigo")
                                _MsgError = oSql.MSG_Error
                                Return False

                        End If

                        ' Reached only when the third query opens and finds zero rows. In that
                        ' case Articulo_Id is still empty.
                        Return True

                Catch ex As Exception
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        _MsgError = ex.Message
                        Return False
                End Try


        End Function

        ''' <summary>
        ''' Like ListKey but without the Articulo_Id filter, so it finds which product owns a code.
        ''' If several rows match, Record_Load loads whichever row comes first, because the query
        ''' sets no order.
        ''' </summary>
        Public Function Consultar_DUN() As Boolean
                Try
                        Dim Sql As New TQuery(_Transaccion.Conexion)

                        Sql.Selected(New TField("A", "Emp_Id"))
                        Sql.Selected(New TField("A", "Articulo_Id"))
                        Sql.Selected(New TField("A", "Dum_Id"))
                        Sql.Selected(New TField("A", "Dum_Cantidad"))

                        Sql.From(New TFrom("Dum14", "A", True))

                        Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_id))
                        Sql.Where(New TField("A", "Dum_Id"), OperadoresFiltros.igual, New TValue(_Cols.Dum_Id))

                        If Sql.Open Then
                                If Sql.RowCount > 0 Then
                                        _Eof = False
                                        Clear()
                                        _Data.Tables.Add(Sql.Data)
                                        Record_Load()
                                        Return True
                                Else
                                        _Eof = True
                                        _MsgError = "No hay datos"
                                        _Cols.Initialize()
                                        Return False
                                End If
                        Else
                                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Consultar_DUN")
                                _MsgError = Sql.MSG_Error
                                Return False
                        End If
                Catch ex As Exception
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        _MsgError = ex.Message
                        Return False
                End Try

        End Function

        ''' <summary>
        ''' Copies the first row of _Data.Tables(0) into Col. It needs the columns Emp_Id,
        ''' Articulo_Id, Dum_Id and Dum_Cantidad, which ListKey and Consultar_DUN select and List
        ''' does not. Both callers run it only after RowCount &gt; 0, so Rows(0) exists.
        ''' </summary>
        Protected Overrides Sub Record_Load()

                Dim dr As DataRow

                _Cols.Initialize()
                dr = _Data.Tables(0).Rows(0)
                _Cols.Emp_id = dr.Item("Emp_Id")
                _Cols.Articulo_Id = dr.Item("Articulo_Id")
                _Cols.Dum_Id = dr.Item("Dum_Id")
                ' A NULL quantity becomes "0". IIf evaluates both branches every time, which does
                ' no harm here because both branches only read the row.
                _Cols.Cantidad = IIf(Not IsDBNull(dr.Item("Dum_Cantidad")), dr.Item("Dum_Cantidad"), "0")

                dr = Nothing

        End Sub

        ''' <summary>
        ''' Returns the highest Dum_Id of the product plus one. For example, a maximum of 25 gives
        ''' 26. With no rows, MAX yields NULL and the result is 1. If the query fails, its error is
        ''' raised.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long

                Dim Sql As New TQuery(_Transaccion.Conexion)

                ' The maximum is taken per company and product, so the numbering starts again for
                ' each product.
                Sql.Selected(New TMax(New TField("A", "Dum_Id"), "Maximo"))
                Sql.From(New TFrom("Dum14", "A", True))
                Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_id))
                Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Articulo_Id))

                If Sql.Open Then
                        If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                                Return 1
                        Else
                                Return Sql.Data.Rows(0).Item("Maximo") + 1
                        End If

                End If
                ' Reached only when Open fails, because both successful branches above return.
                Throw New Exception(Sql.MSG_Error)


        End Function

End Class
