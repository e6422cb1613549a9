' Stores a credit note as a header row in Inv_Nota_Credito_Encabezado, article lines in
' Inv_Nota_Credito_Detalle and linked documents in Inv_Nota_Credito_Factura, all keyed by Emp_Id
' and Nota_Id. One TRegNotaCreditoEncabezado record in _Cols carries the data both ways. Callers
' fill it and call Insert, Modify, Remove or Aplicar, or they set its keys and call ListKey to
' load the header, lines and documents back into it. Most public methods report failure by
' returning False or an empty list, with the text left in _MsgError. Two query builders compute
' live stock and average cost per article for the documents named in a ParamFilter, so that a
' note's lines can be seeded from them or compared against them.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' Overrides the Insert, Modify, Remove, ListKey, List, Record_Load and GetNext_Identity members of
''' TManagerTable. From the base it uses _Transaccion, _Data, _Eof, _MsgError and Clear.
''' </summary>
Public Class TNotaCreditoEncabezado
    Inherits TManagerTable

    ''' <summary>
    ''' The one working record shared by every method here. Queries read Emp_Id and Nota_Id from it
    ''' as their keys, writes take every stored value from it, and loads overwrite it. Callers must
    ''' set the keys before calling any keyed method.
    ''' </summary>
    Private _Cols As New TRegNotaCreditoEncabezado

    ''' <summary>
    ''' Setting Col replaces the whole record, including its Detalle and Facturas lists, which
    ''' GuardaDetalle and GuardaDetalleFacturas later walk.
    ''' </summary>
    Public Property Col() As TRegNotaCreditoEncabezado
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegNotaCreditoEncabezado)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' The connection goes to TManagerTable, and every command in this class is then built on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Writes the header, then its article lines, then its document links, all between one
    ''' BeginTransaction and Commit. Any failed step throws into the Catch, which rolls everything
    ''' back, stores the message in _MsgError and returns False. On success _Cols.Nota_Id holds the
    ''' newly assigned number.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The transaction is opened before the next Nota_Id is read, so the MAX lookup and the
            ' inserts that use its result run on the same connection.
            _Transaccion.BeginTransaction()

            ' Any Nota_Id the caller set is overwritten. Numbering is per company, so two
            ' companies can each have a note 1.
            _Cols.Nota_Id = GetNext_Identity()

            Dim dbCmd As New TInsert(_Transaccion.Conexion)
            With dbCmd
                .Table = "Inv_Nota_Credito_Encabezado"
                .Into("Emp_Id", _Cols.Emp_Id)
                .Into("Nota_Id", _Cols.Nota_Id)
                .Into("Prov_Id", _Cols.Prov_Id)
                .Into("Nota_Comentario", _Cols.Comentario)
                .Into("Nota_Estado", _Cols.Estado)

                .Into("Nota_Usuario_Crea", _Cols.Usuario_Crea)
                ' The creation timestamp comes from Now on the machine running this code. Any
                ' Fecha_Crea value in _Cols is not used for this column.
                .Into("Nota_Fecha_Crea", Now)

                .Into("Nota_Usuario_Aplica", _Cols.Usuario_Aplica)
                .Into("Nota_Fecha_Aplica", _Cols.Fecha_Crea)

                .Into("Nota_Monto", _Cols.Monto)
                .Into("Nota_Porcentaje", _Cols.Porcentaje)
                .Into("Nota_Prorrateo", _Cols.Prorrateo)
                .Into("Nota_Total_Ajuste", _Cols.Total_Ajuste)
                .Into("Nota_Ajuste_Id", _Cols.Ajuste_Id)

                .Into("Nota_Numero", _Cols.Nota_Numero)

                .Into("Suc_Id", _Cols.Suc_Id)

                ' A failed command becomes an exception, which sends control to the Catch and so
                ' to RollBack. Without this throw, a failed header insert would still commit its
                ' lines.
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

            End With

            ' GuardaDetalle first deletes any lines under this key and then inserts _Cols.Detalle,
            ' numbering the lines from 1.
            If Not GuardaDetalle() Then
                Throw New Exception(_MsgError)
            End If

            ' The document links are only written here. Modify does not call this method, so the
            ' links set at creation stay as they are.
            If Not GuardaDetalleFacturas() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' The exception text is kept in _MsgError so that callers, who only see False, can
            ' show why the insert failed.
            _Transaccion.RollBack()
            _MsgError = ex.Message
            Metodos.Save_Msg(Me, ex.Message, "Insert")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refuses the change when the note no longer exists or its state is "AP". Otherwise it updates
    ''' the editable header columns and replaces all detail lines in one transaction. Prov_Id,
    ''' Suc_Id, Estado, Total_Ajuste, Ajuste_Id and the document links are never changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            ' ListNotaProv returns False both when no row matches and when its query fails. A
            ' query error therefore reaches the user as the "eliminada" message as well.
            If ListNotaProv() Then
                If ValidaEstado_Nota() = "AP" Then
                    Throw New Exception("La nota de Crédito " & _Cols.Nota_Id & " fue aplicada por otro usuario.")
                End If
            Else
                Throw New Exception("La nota de Crédito " & _Cols.Nota_Id & " fue eliminada por otro usuario.")
            End If

            ' The existence and state checks run before BeginTransaction. The transaction covers
            ' only the header update and the line rewrite.
            _Transaccion.BeginTransaction()

            Dim dbCmd As New TUpdate(_Transaccion.Conexion)
            With dbCmd
                .Table = "Inv_Nota_Credito_Encabezado"

                ' Only these five header columns are rewritten. Any other field the caller changes
                ' in _Cols is ignored by Modify.
                .SetValue("Nota_Comentario", New TValue(_Cols.Comentario))
                .SetValue("Nota_Monto", New TValue(_Cols.Monto))
                .SetValue("Nota_Porcentaje", New TValue(_Cols.Porcentaje))
                .SetValue("Nota_Prorrateo", New TValue(_Cols.Prorrateo))
                .SetValue("Nota_Numero", New TValue(_Cols.Nota_Numero))

                ' Both key columns are filtered, so exactly the one note identified by _Cols is
                ' updated.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' Detail lines are replaced wholesale, so their Detalle_Id values are renumbered from
            ' 1 in the current order of _Cols.Detalle. An empty list leaves the note with no
            ' lines.
            If Not GuardaDetalle() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            _MsgError = ex.Message
            Metodos.Save_Msg(Me, ex.Message, "Modify")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the note's document links, then its lines, then its header, inside one transaction.
    ''' A note that is missing or in state "AP" is refused before anything is deleted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' These checks run after BeginTransaction. Their exceptions still reach the Catch, so
            ' RollBack is called even though nothing has been written yet.
            If ListNotaProv() Then
                If ValidaEstado_Nota() = "AP" Then
                    Throw New Exception("La nota de Crédito " & _Cols.Nota_Id & " fue aplicada por otro usuario.")
                End If
            Else
                Throw New Exception("La nota de Crédito " & _Cols.Nota_Id & " fue eliminada por otro usuario.")
            End If

            Dim dbCmd As New TDelete(_Transaccion.Conexion)

            With dbCmd
                ' The same TDelete is reused for three tables. Clear resets it between uses so the
                ' previous table's Where conditions do not pile up on the next statement.
                .Clear()
                ' The child tables Inv_Nota_Credito_Factura and Inv_Nota_Credito_Detalle go first.
                ' That way no link or line is left under a key whose header has already been
                ' removed.
                .Table = "Inv_Nota_Credito_Factura"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

                .Clear()
                .Table = "Inv_Nota_Credito_Detalle"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

                .Clear()
                ' The header is deleted last. If this delete fails, the earlier child deletes are
                ' rolled back with it.
                .Table = "Inv_Nota_Credito_Encabezado"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            _MsgError = ex.Message
            Metodos.Save_Msg(Me, ex.Message, "Remove")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one note by _Cols.Emp_Id and _Cols.Nota_Id. The header row goes into _Data and then
    ''' into _Cols, and CargaDetalle and CargaDetalle_Boletas refill the lines and documents. It
    ''' returns True only when the header and both child loads succeed. A missing note returns False
    ''' with "No hay datos" and leaves _Cols initialized.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim dbQry As New TQuery(_Transaccion.Conexion)

            With dbQry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Nota_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("A", "Nota_Comentario"))
                .Selected(New TField("A", "Nota_Estado"))
                .Selected(New TField("A", "Nota_Monto"))
                .Selected(New TField("A", "Nota_Numero"))
                .Selected(New TField("A", "Nota_Porcentaje"))
                .Selected(New TField("A", "Nota_Prorrateo"))
                .Selected(New TField("A", "Nota_Total_Ajuste"))
                .Selected(New TField("A", "Nota_Ajuste_Id"))
                .Selected(New TField("A", "Nota_Fecha_Crea"))
                .Selected(New TField("A", "Suc_Id"))

                .From(New TFrom("Inv_Nota_Credito_Encabezado", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))

                ' Open reports failure by returning False with MSG_Error set, not by throwing.
                ' That case is handled in the Else branch below.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the new table is added, so _Data.Tables(0) is the
                        ' header just read. Record_Load reads only that table.
                        Clear()
                        _Data.Tables.Add(.Data)
                        ' Record_Load maps the first row of the result, which holds the single
                        ' note matching both keys.
                        Record_Load()

                        ' Both lists are reset to Nothing before each load. If a load fails, _Cols
                        ' then shows no lines, not the lines of a previously loaded note.
                        _Cols.Detalle = Nothing

                        If CargaDetalle() Then

                        Else
                            Throw New Exception("Problemas al cargar el detalle de la nota de crédito. " & _MsgError)
                        End If

                        ' A failed document load after a successful line load still throws. The
                        ' method returns False while _Cols already holds the header and its lines.
                        _Cols.Facturas = Nothing

                        If CargaDetalle_Boletas() Then
                            Return True
                        Else
                            Throw New Exception("Problemas al cargar el detalle de las facturas. " & _MsgError)
                        End If

                    Else
                        ' _Cols.Initialize clears the keys the caller set, so they must be set
                        ' again before a retry.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    ' On a failed query the previous contents of _Data and _Cols are left
                    ' untouched.
                    Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on the current _Cols.Emp_Id and _Cols.Nota_Id and leaves the rows in _Data without
    ''' loading them into _Cols. It returns True even when no rows match, with _Eof signalling
    ''' emptiness.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim dbQry As New TQuery(_Transaccion.Conexion)

            With dbQry

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Nota_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("A", "Nota_Comentario"))
                .Selected(New TField("A", "Nota_Estado"))
                .Selected(New TField("A", "Nota_Usuario_Crea"))
                .Selected(New TField("A", "Nota_Fecha_Crea"))
                .Selected(New TField("A", "Nota_Monto"))
                .Selected(New TField("A", "Nota_Porcentaje"))
                .Selected(New TField("A", "Nota_Prorrateo"))
                .Selected(New TField("A", "Nota_Total_Ajuste"))
                .Selected(New TField("A", "Nota_Ajuste_Id"))

                .From(New TFrom("Inv_Nota_Credito_Encabezado", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))

                If .Open Then
                    ' _Eof is True for zero rows, so callers must check it as well as the returned
                    ' True.
                    _Eof = (.RowCount <= 0)
                    Clear()

                    _Data.Tables.Add(.Data)
                    _MsgError = ""

                    ' _Cols is initialized after the query, so its keys are cleared. Only _Data
                    ' keeps the result.
                    _Cols.Initialize()

                    Return True
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a header with the current keys exists. It returns True for a match and False
    ''' for no match, for a failed query or for any exception. In the last two cases _MsgError holds
    ''' the reason.
    ''' </summary>
    Public Function ListNotaProv() As Boolean
        Try
            Dim dbQry As New TQuery(_Transaccion.Conexion)

            With dbQry

                .Selected(New TField("A", "Nota_Id"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("A", "Nota_Estado"))
                .Selected(New TField("A", "Nota_Ajuste_Id"))
                .Selected(New TField("A", "Nota_Total_Ajuste"))


                .From(New TFrom("Inv_Nota_Credito_Encabezado", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' The thrown exception is caught a few lines below, so the method still
                    ' returns False instead of propagating the error.
                    Throw New Exception(.MSG_Error)
                End If

            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "ListNotaProv")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored Nota_Estado for the current keys. It returns "" when no row matches, when
    ''' the query fails or when an exception occurs, so "" cannot tell these cases apart. Callers
    ''' compare the result only against "AP".
    ''' </summary>
    Private Function ValidaEstado_Nota() As String
        Try
            Dim dbQry As New TQuery(_Transaccion.Conexion)

            With dbQry
                .Selected(New TField("A", "Nota_Estado"))

                .From(New TFrom("Inv_Nota_Credito_Encabezado", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        ' Only the first row is read. Both key columns are filtered, so at most
                        ' one header is expected.
                        Return .Data.Rows(0).Item("Nota_Estado")
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If

            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "ValidaEstado_Nota")
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lists header rows for Param.Empresa within a creation-date range, optionally narrowed to one
    ''' Proveedor or one Id. Each row becomes a new TRegNotaCreditoEncabezado. On failure the list
    ''' returned is empty and _MsgError holds the reason, so an empty result alone does not mean
    ''' there are no notes.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegNotaCreditoEncabezado)
        Dim ListaNotas As New List(Of TRegNotaCreditoEncabezado)
        Try
            Dim dbQry As New TQuery(_Transaccion.Conexion)

            With dbQry

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Nota_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("A", "Nota_Comentario"))
                .Selected(New TField("A", "Nota_Estado"))
                .Selected(New TField("A", "Nota_Monto"))
                .Selected(New TField("A", "Nota_Porcentaje"))
                .Selected(New TField("A", "Nota_Prorrateo"))
                .Selected(New TField("A", "Nota_Total_Ajuste"))
                .Selected(New TField("A", "Nota_Ajuste_Id"))
                .Selected(New TField("A", "Nota_Fecha_Crea"))
                .From(New TFrom("Inv_Nota_Credito_Encabezado", "A", True))

                ' The company filter always applies. Unlike the keyed methods, this one takes its
                ' keys from Param, not from _Cols.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                ' A zero Proveedor or Id means the filter is not applied. With Param.Proveedor =
                ' 0, notes of every Prov_Id in the company are returned.
                If Param.Proveedor <> 0 Then
                    .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
                End If

                If Param.Id <> 0 Then
                    .Where(New TField("A", "Nota_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                ' The lower bound is inclusive. The upper bound is FechaHasta plus one day with a
                ' strict less-than, so a FechaHasta at midnight of day D keeps notes created at
                ' any hour of D, for example 18:30 on D.
                .Where(New TField("A", "Nota_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                .Where(New TField("A", "Nota_Fecha_Crea"), OperadoresFiltros.Menor, New TValue(Param.FechaHasta.AddDays(1)))


                If .Open Then

                    ' Rows are mapped in the order the database returns them, because the query
                    ' sets no OrdenBy. Nota_Numero, Suc_Id and the user columns are not selected,
                    ' so those fields keep their defaults.
                    ListaNotas = (From a In .Data.Rows.Cast(Of Object)()
                                  Select New TRegNotaCreditoEncabezado With {
                                      .Emp_Id = a.Item("Emp_Id"),
                                      .Nota_Id = a.Item("Nota_Id"),
                                      .Prov_Id = a.Item("Prov_Id"),
                                      .Comentario = a.Item("Nota_Comentario"),
                                      .Estado = a.Item("Nota_Estado"),
                                      .Monto = a.Item("Nota_Monto"),
                                      .Porcentaje = a.Item("Nota_Porcentaje"),
                                      .Prorrateo = a.Item("Nota_Prorrateo"),
                                      .Total_Ajuste = a.Item("Nota_Total_Ajuste"),
                                      .Ajuste_Id = a.Item("Nota_Ajuste_Id"),
                                      .Fecha_Crea = a.Item("Nota_Fecha_Crea")
                                  }).ToList

                    Return ListaNotas
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Lista")
                    _MsgError = .MSG_Error
                    Return ListaNotas
                End If

            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return ListaNotas
        End Try
    End Function

    ''' <summary>
    ''' Builds, for the documents listed in Param.Id_String, one row per article with its stock
    ''' summed over warehouses and its average current cost, taken at one branch or across a chain.
    ''' Each row becomes a TRegNotaCreditoDetalle with default adjustment values, ready to start a
    ''' new note's lines. Failures return an empty list and set _MsgError.
    ''' </summary>
    Public Function ObtenerFacturasBoletaLocal_Notas_Proveedor_Detalle(ByVal Param As ParamFilter) As List(Of TRegNotaCreditoDetalle)
        Dim Lista As New List(Of TRegNotaCreditoDetalle)
        Try

            Dim dbQuery As New TQuery(_Transaccion.Conexion)

            Dim dbUnionQueryArticulo_Padre As New TQuery(_Transaccion.Conexion)

            Dim dbUnionQueryArticulo_Hijo As New TQuery(_Transaccion.Conexion)

            Dim MiUnion As New TUnion(_Transaccion.Conexion)

            ' In the outer query, alias C is Articulo_x_Bodega. Inside the union halves, C is
            ' Articulo, which is a separate scope, so the same letter names different tables.
            Dim Join1 As New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "C", True)
            With Join1
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))

                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            End With

            ' Articulo_x_Sucursal D ties each article in B to a branch row that carries
            ' AxS_Costo_Actual. Join1 then depends on D, so it must be added after this join.
            Dim Join2 As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "D", True)
            With Join2

                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))

                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

                ' A Param.Cadena of 0 limits the result to Param.Sucursal. Any other value takes
                ' every Suc_Id of that Cadena_Id in the company, through an IN subquery built as
                ' text from Param.Empresa and Param.Cadena.
                If Param.Cadena = 0 Then
                    .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                Else
                    .Where(New TField("D", "Suc_Id"), OperadoresFiltros.En, New TConjunto("(  SELECT Suc_Id FROM Sucursal  WHERE Emp_ID = " & Param.Empresa & " and Cadena_Id = " & Param.Cadena & " )"))
                End If

            End With

            ' This join keeps only Articulo rows with a non-empty Articulo_Codigo_Hijo and
            ' Articulo_Hijo_Hereda_Precio = 1. The second union half therefore adds related codes
            ' only for such articles.
            Dim JoinArticulo_Query_Padre1 As New TJoin(TTipoJoin.Inner, "Articulo", "C", True)
            With JoinArticulo_Query_Padre1
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))

                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

                .Where(New TField("C", "Articulo_Codigo_Hijo"), OperadoresFiltros.Diferente, New TValue(""))

                .Where(New TField("C", "Articulo_Hijo_Hereda_Precio"), OperadoresFiltros.Igual, New TValue(1))
            End With

            ' Articulo A supplies Articulo_Nombre for each Articulo_Id produced by the union B.
            Dim Join3 As New TJoin(TTipoJoin.Inner, "Articulo", "A", True)
            With Join3
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With


            ' Unfiltered lookup of each document line's own article, used by the first union half
            ' to read its parent code, child code and factor.
            Dim JoinArticulo_Query_Hijo2 As New TJoin(TTipoJoin.Inner, "Articulo", "C", True)
            With JoinArticulo_Query_Hijo2
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            End With

            ' The table function is called with Param.Id_String embedded as a text literal. Single
            ' quotes in it are doubled first so that the value stays inside the literal. Joining
            ' on Emp_Id, Suc_Id, Bodega_Id and Boleta_Id restricts Boleta_Local_Fact_Det to the
            ' documents that the function returns.
            Dim Join4 As New TJoin(TTipoJoin.Inner, "FN_Tabla_Emp_Suc_Bod_Doc('" & Replace(Param.Id_String, "'", "''") & "')", "SUB", False)

            With Join4

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("SUB", "Emp_ID"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("SUB", "Suc_Id"))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("SUB", "Bod_Id"))
                .Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TField("SUB", "Doc_Id"))
            End With


            ' First union half: each article on the selected document lines as it stands, with its
            ' Articulo_Codigo_Padre, Articulo_Codigo_Hijo and Articulo_Factor_Unitario.
            With dbUnionQueryArticulo_Padre
                .Selected(New TField("A", "Emp_Id"))

                .Selected(New TField("A", "Articulo_Id"))

                .Selected(New TField("C", "Articulo_Codigo_Padre", "Articulo_Id_Padre"))

                .Selected(New TField("C", "Articulo_Codigo_Hijo", "Articulo_Id_Hijo"))

                .Selected(New TField("C", "Articulo_Factor_Unitario"))

                .From(New TFrom("Boleta_Local_Fact_Det", "A", True))

                .From(Join4)

                .From(JoinArticulo_Query_Hijo2)

            End With

            ' Second union half: for qualifying articles on those lines, the Articulo_Codigo_Hijo
            ' value becomes Articulo_Id, the original Articulo_Id becomes Articulo_Id_Padre and
            ' Articulo_Codigo_Padre becomes Articulo_Id_Hijo. The related code then also gets its
            ' own stock and cost row.
            With dbUnionQueryArticulo_Hijo

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("C", "Articulo_Codigo_Hijo", "Articulo_Id"))

                .Selected(New TField("C", "Articulo_Id", "Articulo_Id_Padre"))

                .Selected(New TField("C", "Articulo_Codigo_Padre", "Articulo_Id_Hijo"))

                .Selected(New TField("C", "Articulo_Factor_Unitario"))

                .From(New TFrom("Boleta_Local_Fact_Det", "A", True))

                .From(Join4)

                .From(JoinArticulo_Query_Padre1)

            End With

            ' The union object is cleared, then given the two halves with Aplicar_Union_All off.
            ' Any repeat rows are also folded by the GROUP BY on every B column further down.
            With MiUnion
                .Clear()
                .Aplicar_Union_All = False
                .AddSql(dbUnionQueryArticulo_Padre)
                .AddSql(dbUnionQueryArticulo_Hijo)
            End With

            With dbQuery
                .Selected(New TField("B", "Articulo_Id"))

                .Selected(New TField("A", "Articulo_Nombre", "Detalle_Art_Nombre"))

                ' Negative warehouse stock counts as zero before summing. Stocks of 5, -3 and 2
                ' give 7, and no warehouse stock at all gives 0 through isnull.
                .Selected(New TField("", "isnull(Sum(case when C.AxB_Existencia < 0 then 0 else C.AxB_Existencia end),0) Existencia"))
                ' The cost is averaged over every joined branch and warehouse row for the article.
                .Selected(New TField("", "AVG(D.AxS_Costo_Actual) CostoActual"))

                ' Total value is the clamped stock times the average cost, so 7 units at 12.5 give
                ' 87.5.
                .Selected(New TField("", "(isnull(Sum(case when C.AxB_Existencia < 0 then 0 else C.AxB_Existencia end),0)* AVG(D.AxS_Costo_Actual)) CostoTotalExistencia"))

                .Selected(New TField("B", "Articulo_Id_Padre"))
                .Selected(New TField("B", "Articulo_Id_Hijo"))
                .Selected(New TField("B", "Articulo_Factor_Unitario"))

                ' The union becomes derived table B. Join3, Join2 and Join1 follow in that order
                ' because each joins on aliases introduced before it.
                .From(New TFrom(MiUnion, "B"))

                .From(Join3)

                .From(Join2)

                .From(Join1)

                ' Grouping on the article, its name, its related codes and its factor gives one
                ' output row per distinct combination. The rows are then ordered by Articulo_Id
                ' and then by name.
                .GroupBy("B", "Articulo_Id")
                .GroupBy("A", "Articulo_Nombre")
                .GroupBy("B", "Articulo_Id_Padre")
                .GroupBy("B", "Articulo_Id_Hijo")
                .GroupBy("B", "Articulo_Factor_Unitario")
                .OrdenBy("B", "Articulo_Id", TipoOrden.Ascendente)
                .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

                If .Open Then

                    ' A fresh line has no adjustment yet: Valor_Disminuir is 0, Costo_Nuevo equals
                    ' the current cost and Modifica_Precio is False.
                    Lista = (From a In .Data.Rows.Cast(Of Object)()
                             Select New TRegNotaCreditoDetalle With {
                                 .Articulo_Id = a.Item("Articulo_Id"),
                                 .Articulo_Nombre = a.Item("Detalle_Art_Nombre"),
                                 .Existencia = a.Item("Existencia"),
                                 .Costo_Actual = a.Item("CostoActual"),
                                 .Valor_Disminuir = 0.0,
                                 .Costo_Nuevo = a.Item("CostoActual"),
                                 .Modifica_Precio = False,
                                 .Costo_Total_Existencia = a.Item("CostoTotalExistencia"),
                                 .Articulo_Id_Padre = a.Item("Articulo_Id_Padre"),
                                 .Articulo_Id_Hijo = a.Item("Articulo_Id_Hijo"),
                                 .Factor_Unitario = a.Item("Articulo_Factor_Unitario")
                             }).ToList
                    Return Lista
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Lista")
                    _MsgError = .MSG_Error
                    Return Lista
                End If

            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return Lista
        End Try
    End Function

    ''' <summary>
    ''' Compares the lines stored for the note in _Cols against pNotasActuales by Articulo_Id. It
    ''' returns "Debe refrescar los datos" at the first stored line whose Existencia or Costo_Actual
    ''' differs, and "" otherwise. Stored articles absent from pNotasActuales are not checked.
    ''' Unlike most methods here, it throws when the stored lines cannot be loaded.
    ''' </summary>
    Public Function ValidarDiferenciasBoletas_DetalleNotas(ByVal pNotasActuales As List(Of TRegNotaCreditoDetalle)) As String
        Dim strMsgValidacion As String = ""
        ' The reload replaces whatever lines _Cols.Detalle held with the stored ones. A caller's
        ' unsaved edits in _Cols must be kept elsewhere beforehand.
        _Cols.Detalle = Nothing

        If CargaDetalle() Then
            ' Each stored line is checked against the incoming list. For example, stored
            ' Existencia 10 at cost 5 against incoming 10 at cost 4.5 returns the refresh message.
            For Each reg In _Cols.Detalle
                For Each datoNuevo In pNotasActuales
                    If reg.Articulo_Id = datoNuevo.Articulo_Id Then
                        ' Both values must match exactly. A match ends the inner search for this
                        ' stored line, and the outer loop moves on to the next one.
                        If datoNuevo.Existencia = reg.Existencia And datoNuevo.Costo_Actual = reg.Costo_Actual Then
                            Exit For
                        Else
                            strMsgValidacion = "Debe refrescar los datos"
                            Return strMsgValidacion
                        End If
                    End If
                Next
            Next
        Else
            ' This exception is not caught in this method and propagates to the caller.
            Throw New Exception("Problemas al cargar el detalle de la nota de crédito. " & _MsgError)
        End If

        Return strMsgValidacion
    End Function

    ''' <summary>
    ''' Repeats the live stock and cost aggregate of
    ''' ObtenerFacturasBoletaLocal_Notas_Proveedor_Detalle and joins it to the saved lines of note
    ''' Param.Id. Stock and current cost are therefore recomputed, while Costo_Nuevo,
    ''' Valor_Disminuir and Modifica_Precio come from the stored lines. Only articles that have a
    ''' saved line on that note are returned.
    ''' </summary>
    Public Function ObtenerFacturasBoletaLocal_Notas_Proveedor_Detalle_Notas(ByVal Param As ParamFilter) As List(Of TRegNotaCreditoDetalle)
        Dim Lista As New List(Of TRegNotaCreditoDetalle)
        Try

            Dim dbQuery As New TQuery(_Transaccion.Conexion)

            Dim dbQryNotas As New TQuery(_Transaccion.Conexion)

            Dim dbUnionQueryArticulo_Padre As New TQuery(_Transaccion.Conexion)

            Dim dbUnionQueryArticulo_Hijo As New TQuery(_Transaccion.Conexion)

            Dim MiUnion As New TUnion(_Transaccion.Conexion)

            ' Matches each aggregated article E to its saved line F. The note is chosen by
            ' Param.Id, not by _Cols.Nota_Id.
            Dim Join0 As New TJoin(TTipoJoin.Inner, "Inv_Nota_Credito_Detalle", "F", True)
            With Join0
                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))

                .Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
                .Where(New TField("F", "Nota_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End With

            Dim Join1 As New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "C", True)
            With Join1
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))

                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            End With

            Dim Join2 As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "D", True)
            With Join2

                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))

                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

                If Param.Cadena = 0 Then
                    .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                Else
                    .Where(New TField("D", "Suc_Id"), OperadoresFiltros.En, New TConjunto("(  SELECT Suc_Id FROM Sucursal  WHERE Emp_ID = " & Param.Empresa & " and Cadena_Id = " & Param.Cadena & " )"))
                End If

            End With

            Dim JoinArticulo_Query_Padre1 As New TJoin(TTipoJoin.Inner, "Articulo", "C", True)
            With JoinArticulo_Query_Padre1
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))

                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

                .Where(New TField("C", "Articulo_Codigo_Hijo"), OperadoresFiltros.Diferente, New TValue(""))

                .Where(New TField("C", "Articulo_Hijo_Hereda_Precio"), OperadoresFiltros.Igual, New TValue(1))
            End With

            Dim Join3 As New TJoin(TTipoJoin.Inner, "Articulo", "A", True)
            With Join3
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With


            Dim JoinArticulo_Query_Hijo2 As New TJoin(TTipoJoin.Inner, "Articulo", "C", True)
            With JoinArticulo_Query_Hijo2
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            End With

            Dim Join4 As New TJoin(TTipoJoin.Inner, "FN_Tabla_Emp_Suc_Bod_Doc('" & Replace(Param.Id_String, "'", "''") & "')", "SUB", False)

            With Join4

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("SUB", "Emp_ID"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("SUB", "Suc_Id"))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("SUB", "Bod_Id"))
                .Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TField("SUB", "Doc_Id"))
            End With

            With dbUnionQueryArticulo_Padre
                .Selected(New TField("A", "Emp_Id"))

                .Selected(New TField("A", "Articulo_Id"))

                .Selected(New TField("C", "Articulo_Codigo_Padre", "Articulo_Id_Padre"))

                .Selected(New TField("C", "Articulo_Codigo_Hijo", "Articulo_Id_Hijo"))

                .Selected(New TField("C", "Articulo_Factor_Unitario"))

                .From(New TFrom("Boleta_Local_Fact_Det", "A", True))


                .From(Join4)

                .From(JoinArticulo_Query_Hijo2)

            End With

            With dbUnionQueryArticulo_Hijo

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("C", "Articulo_Codigo_Hijo", "Articulo_Id"))

                .Selected(New TField("C", "Articulo_Id", "Articulo_Id_Padre"))

                .Selected(New TField("C", "Articulo_Codigo_Padre", "Articulo_Id_Hijo"))

                .Selected(New TField("C", "Articulo_Factor_Unitario"))

                .From(New TFrom("Boleta_Local_Fact_Det", "A", True))

                .From(Join4)

                .From(JoinArticulo_Query_Padre1)

            End With

            With MiUnion
                .Clear()
                .Aplicar_Union_All = False
                .AddSql(dbUnionQueryArticulo_Padre)
                .AddSql(dbUnionQueryArticulo_Hijo)
            End With

            With dbQuery
                ' B.Emp_Id is selected and grouped here, unlike in the other builder, because
                ' Join0 needs E.Emp_Id to match the saved line's company.
                .Selected(New TField("B", "Emp_Id"))
                .Selected(New TField("B", "Articulo_Id"))

                .Selected(New TField("A", "Articulo_Nombre", "Detalle_Art_Nombre"))

                .Selected(New TField("", "isnull(Sum(case when C.AxB_Existencia < 0 then 0 else C.AxB_Existencia end),0) Existencia"))
                .Selected(New TField("", "AVG(D.AxS_Costo_Actual) CostoActual"))

                .Selected(New TField("", "(isnull(Sum(case when C.AxB_Existencia < 0 then 0 else C.AxB_Existencia end),0)* AVG(D.AxS_Costo_Actual)) CostoTotalExistencia"))

                .Selected(New TField("B", "Articulo_Id_Padre"))
                .Selected(New TField("B", "Articulo_Id_Hijo"))
                .Selected(New TField("B", "Articulo_Factor_Unitario"))

                .From(New TFrom(MiUnion, "B"))

                .From(Join3)

                .From(Join2)

                .From(Join1)

                .GroupBy("B", "Emp_Id")
                .GroupBy("B", "Articulo_Id")
                .GroupBy("A", "Articulo_Nombre")
                .GroupBy("B", "Articulo_Id_Padre")
                .GroupBy("B", "Articulo_Id_Hijo")
                .GroupBy("B", "Articulo_Factor_Unitario")

                ' The aggregate query is not opened on its own. It is wrapped as derived table E,
                ' and this outer query is the one that runs.
                With dbQryNotas
                    .Selected(New TField("E", "Articulo_Id"))

                    .Selected(New TField("E", "Detalle_Art_Nombre"))

                    .Selected(New TField("E", "Existencia"))
                    .Selected(New TField("E", "CostoActual"))

                    .Selected(New TField("F", "Detalle_Costo_Nuevo"))
                    .Selected(New TField("F", "Detalle_Valor_Disminuir"))
                    .Selected(New TField("F", "Detalle_Modifica_Precio"))

                    ' The total value is recomputed from E's columns. It is the same product of
                    ' clamped stock and average cost, taken after the join.
                    .Selected(New TField("", "E.Existencia * E.CostoActual CostoTotalExistencia"))

                    .Selected(New TField("E", "Articulo_Id_Padre"))
                    .Selected(New TField("E", "Articulo_Id_Hijo"))
                    .Selected(New TField("E", "Articulo_Factor_Unitario"))

                    .From(New TFrom(dbQuery, "E"))

                    .From(Join0)

                    If .Open Then
                        ' Rows come back without an explicit ordering, because neither this query
                        ' nor the inner aggregate sets OrdenBy.
                        Lista = (From a In .Data.Rows.Cast(Of Object)()
                                 Select New TRegNotaCreditoDetalle With {
                                     .Articulo_Id = a.Item("Articulo_Id"),
                                     .Articulo_Nombre = a.Item("Detalle_Art_Nombre"),
                                     .Existencia = a.Item("Existencia"),
                                     .Costo_Actual = a.Item("CostoActual"),
                                     .Costo_Nuevo = a.Item("Detalle_Costo_Nuevo"),
                                     .Valor_Disminuir = a.Item("Detalle_Valor_Disminuir"),
                                     .Modifica_Precio = a.Item("Detalle_Modifica_Precio"),
                                     .Costo_Total_Existencia = a.Item("CostoTotalExistencia"),
                                     .Articulo_Id_Padre = a.Item("Articulo_Id_Padre"),
                                     .Articulo_Id_Hijo = a.Item("Articulo_Id_Hijo"),
                                     .Factor_Unitario = a.Item("Articulo_Factor_Unitario")
                                 }).ToList
                        Return Lista
                    Else
                        Metodos.Save_Msg(Me, .MSG_Error, "Lista")
                        _MsgError = .MSG_Error
                        Return Lista
                    End If
                End With


            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return Lista
        End Try
    End Function

    ''' <summary>
    ''' Saves the note through Modify, which also refuses a note that is gone or in state "AP". It
    ''' then runs the Inv_Nota_Credito_Aplicar procedure with the company, note number and
    ''' Usuario_Aplica. A Modify failure returns False with Modify's message already in _MsgError.
    ''' </summary>
    Public Function Aplicar() As Boolean
        Try

            ' Modify commits its own transaction before returning True. The procedure call that
            ' follows is not inside that transaction.
            If Modify() Then
                Dim dbSpCmd As New TStoreProcedure(_Transaccion.Conexion)

                With dbSpCmd

                    ' The procedure receives its parameters in this order: Emp_Id, Nota_Id,
                    ' Usuario_Aplica.
                    .SpName = "Inv_Nota_Credito_Aplicar"

                    .Param(New TValue(_Cols.Emp_Id))

                    .Param(New TValue(_Cols.Nota_Id))

                    .Param(New TValue(_Cols.Usuario_Aplica))

                    If Not .Execute Then
                        Throw New Exception(.MSG_Error)
                    End If

                End With

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Aplicar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols. It needs at least one row and every
    ''' column named below, which only ListKey's select provides. Adding a field here means adding
    ''' the matching column to ListKey.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first, so fields that are not mapped, such as the user fields, start
        ' from their defaults rather than keeping values from an earlier note.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Nota_Id = .Item("Nota_Id")
            _Cols.Prov_Id = .Item("Prov_Id")
            _Cols.Comentario = .Item("Nota_Comentario")
            _Cols.Estado = .Item("Nota_Estado")
            _Cols.Monto = .Item("Nota_Monto")
            _Cols.Nota_Numero = .Item("Nota_Numero")
            _Cols.Porcentaje = .Item("Nota_Porcentaje")
            _Cols.Prorrateo = .Item("Nota_Prorrateo")
            _Cols.Total_Ajuste = .Item("Nota_Total_Ajuste")
            _Cols.Ajuste_Id = .Item("Nota_Ajuste_Id")
            _Cols.Fecha_Crea = .Item("Nota_Fecha_Crea")
            _Cols.Suc_Id = .Item("Suc_Id")
        End With
    End Sub

    ''' <summary>
    ''' The next Nota_Id for a company is its current maximum plus 1, so a maximum of 41 gives 42. A
    ''' company with no notes gets NULL from MAX and therefore 1, and a query that fails to open
    ''' throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Called from Insert after BeginTransaction, so the MAX read runs on the same connection
        ' as the insert that uses its result.
        Dim dbCmd As New TQuery(_Transaccion.Conexion)
        With dbCmd

            .Selected(New TMax(New TField("A", "Nota_Id"), "Maximo"))

            .From(New TFrom("Inv_Nota_Credito_Encabezado", "A", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If

        End With
    End Function

    ''' <summary>
    ''' Replaces all stored lines of the current note with _Cols.Detalle. It deletes by Emp_Id and
    ''' Nota_Id, then inserts one row per entry with Detalle_Id numbered 1, 2, 3 in list order.
    ''' Errors, including a Detalle of Nothing, return False with _MsgError set and leave the
    ''' rollback to the caller's transaction.
    ''' </summary>
    Private Function GuardaDetalle() As Boolean
        Try

            ' The delete comes first, so lines removed from the list since the last save disappear
            ' and renumbering cannot collide with the old Detalle_Id values.
            Dim dbCmd As New TDelete(_Transaccion.Conexion)
            With dbCmd
                .Table = "Inv_Nota_Credito_Detalle"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Dim Secuencia As Integer = 0
            ' Three entries are stored as Detalle_Id 1, 2 and 3. The derived fields,
            ' Articulo_Nombre, Costo_Total_Existencia and the related codes, are not written.
            For Each Deta In _Cols.Detalle
                Secuencia = Secuencia + 1
                Dim dbCmd1 As New TInsert(_Transaccion.Conexion)
                With dbCmd1
                    .Table = "Inv_Nota_Credito_Detalle"
                    .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    .Into("Nota_Id", New TValue(_Cols.Nota_Id))
                    .Into("Detalle_Id", New TValue(Secuencia))
                    .Into("Articulo_Id", New TValue(Deta.Articulo_Id))
                    .Into("Detalle_Existencia", New TValue(Deta.Existencia))
                    .Into("Detalle_Costo_Actual", New TValue(Deta.Costo_Actual))
                    .Into("Detalle_Costo_Nuevo", New TValue(Deta.Costo_Nuevo))
                    .Into("Detalle_Valor_Disminuir", New TValue(Deta.Valor_Disminuir))
                    .Into("Detalle_Modifica_Precio", New TValue(Deta.Modifica_Precio))

                    If Not .Execute Then
                        Throw New Exception(.MSG_Error)
                    End If
                End With
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one Inv_Nota_Credito_Factura row per entry of _Cols.Facturas under the current note,
    ''' with no prior delete, so running it twice for the same note would try to add the rows again.
    ''' A Facturas of Nothing returns False with _MsgError set.
    ''' </summary>
    Private Function GuardaDetalleFacturas() As Boolean
        Try
            Dim Secuencia As Integer = 0
            For Each Deta In _Cols.Facturas
                Secuencia = Secuencia + 1
                Dim dbCmd1 As New TInsert(_Transaccion.Conexion)
                With dbCmd1
                    .Table = "Inv_Nota_Credito_Factura"
                    .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    .Into("Nota_Id", New TValue(_Cols.Nota_Id))
                    .Into("Suc_Id", New TValue(Deta.Suc_Id))
                    .Into("Bodega_Id", New TValue(Deta.Bodega_Id))
                    .Into("Boleta_Id", New TValue(Deta.Boleta_Id))
                    .Into("Factura_Id", New TValue(Deta.Factura_Id))

                    If Not .Execute Then
                        Throw New Exception(.MSG_Error)
                    End If
                End With
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the stored lines of the current note into _Cols.Detalle, ordered by Articulo_Id,
    ''' taking the article name and related codes from Articulo. Zero matching lines give an empty
    ''' list and True. On failure _Cols.Detalle is left unchanged and False is returned with
    ''' _MsgError set.
    ''' </summary>
    Public Function CargaDetalle() As Boolean
        Try
            Dim Detalle As New List(Of TRegNotaCreditoDetalle)

            ' This is an inner join, so a stored line whose Articulo_Id has no Articulo row in the
            ' company is left out of the result.
            Dim JoinArticulo As New TJoin(TTipoJoin.Inner, "Articulo", "B", True)
            With JoinArticulo
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            Dim dbQry As New TQuery(_Transaccion.Conexion)
            With dbQry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Nota_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("A", "Detalle_Existencia"))
                .Selected(New TField("A", "Detalle_Costo_Actual"))
                .Selected(New TField("A", "Detalle_Costo_Nuevo"))
                .Selected(New TField("A", "Detalle_Valor_Disminuir"))
                .Selected(New TField("A", "Detalle_Modifica_Precio"))

                ' The total value uses the stored stock and cost, not live figures, so 4 units at
                ' 2.5 give 10.
                .Selected(New TField("", "A.Detalle_Existencia* A.Detalle_Costo_Actual CostoTotalExistencia"))

                ' Related codes come back under the same Articulo_Id_Padre and Articulo_Id_Hijo
                ' aliases used by the live builders. This lets the mappings share field names.
                .Selected(New TField("B", "Articulo_Codigo_Padre", "Articulo_Id_Padre"))
                .Selected(New TField("B", "Articulo_Codigo_Hijo", "Articulo_Id_Hijo"))
                .Selected(New TField("B", "Articulo_Factor_Unitario"))

                .From(New TFrom("Inv_Nota_Credito_Detalle", "A", True))
                .From(JoinArticulo)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))
                .OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)
                If .Open Then
                    Detalle = (From a In .Data.Rows.Cast(Of Object)()
                               Select New TRegNotaCreditoDetalle With {
                                   .Articulo_Id = a.Item("Articulo_Id"),
                                   .Articulo_Nombre = a.Item("Articulo_Nombre"),
                                   .Existencia = a.Item("Detalle_Existencia"),
                                   .Costo_Actual = a.Item("Detalle_Costo_Actual"),
                                   .Valor_Disminuir = a.Item("Detalle_Valor_Disminuir"),
                                   .Costo_Nuevo = a.Item("Detalle_Costo_Nuevo"),
                                   .Modifica_Precio = a.Item("Detalle_Modifica_Precio"),
                                   .Costo_Total_Existencia = a.Item("CostoTotalExistencia"),
                                   .Articulo_Id_Padre = a.Item("Articulo_Id_Padre"),
                                   .Articulo_Id_Hijo = a.Item("Articulo_Id_Hijo"),
                                   .Factor_Unitario = a.Item("Articulo_Factor_Unitario")
                               }).ToList

                    ' _Cols.Detalle is assigned only after the whole mapping succeeds.
                    _Cols.Detalle = Detalle

                Else

                    Throw New Exception(.MSG_Error)

                End If
            End With
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Metodos.Save_Msg(Me, ex.Message, "CargaDetalle")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the current note's document links into _Cols.Facturas, adding each branch's Cadena_Id
    ''' from Sucursal. It returns True with an empty list when the note has no links. On failure it
    ''' returns False with _MsgError set.
    ''' </summary>
    Public Function CargaDetalle_Boletas() As Boolean
        Try
            Dim DetalleFacturas As New List(Of TRegNotaCreditoFactura)

            ' This is an inner join, so a link whose Suc_Id has no Sucursal row in the company is
            ' left out.
            Dim JoinSuc As New TJoin(TTipoJoin.Inner, "Sucursal", "B", True)
            With JoinSuc
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            End With

            Dim dbQry As New TQuery(_Transaccion.Conexion)
            With dbQry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Nota_Id"))

                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("B", "Cadena_Id"))

                .From(New TFrom("Inv_Nota_Credito_Factura", "A", True))
                .From(JoinSuc)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Nota_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nota_Id))

                If .Open Then
                    If .Open Then
                        DetalleFacturas = (From a In .Data.Rows.Cast(Of Object)()
                                           Select New TRegNotaCreditoFactura With {
                                               .Emp_Id = a.Item("Emp_Id"),
                                               .Nota_Id = a.Item("Nota_Id"),
                                               .Suc_Id = a.Item("Suc_Id"),
                                               .Cadena_Id = a.Item("Cadena_Id"),
                                               .Bodega_Id = a.Item("Bodega_Id"),
                                               .Boleta_Id = a.Item("Boleta_Id"),
                                               .Factura_Id = a.Item("Factura_Id")
                                           }).ToList

                        ' Facturas is replaced only here, after the mapping completes, so a failed
                        ' load leaves the earlier value in place.
                        _Cols.Facturas = DetalleFacturas
                        Return True
                    Else
                        Metodos.Save_Msg(Me, .MSG_Error, "Lista")
                        _MsgError = .MSG_Error
                        Return False


                    End If
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "CargaDetalle_Boletas")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Metodos.Save_Msg(Me, ex.Message, "CargaDetalle")
            Return False
        End Try
    End Function

End Class
