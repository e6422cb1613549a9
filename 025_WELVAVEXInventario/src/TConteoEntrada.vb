' Maintains inventory entry counts stored in three tables: a header keyed by Emp_id, Suc_id,
' Conteo_Tipo, Conteo_Documento and Conteo_id, per-article detail rows, and per-article lot rows,
' with some writers also creating a missing Articulo_Lote row. Callers set the key on Col, or on
' ColDetalle for Detalle_Insertar and Scaneo, before each call. Most readers call Clear and then
' add their result table to the shared _Data dataset, and many call _Cols.Initialize afterwards,
' so the key must be set again before the next keyed call. Lot data comes in through a table named
' DataMatrix that the caller places in _Data, and goes out as a table named ConteoDetalleLote.
' Remove and Detalle_Actualizar_Cantidad open and commit their own transaction on _Transaccion;
' the other writers run under whatever transaction state it already has. Failures are reported by
' a False or 0 result with the text in _MsgError, usually also passed to Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES.Metodos
''' <summary>
''' _Transaccion, _Data, _MsgError and _Eof are shared by the methods below: _Transaccion supplies
''' the connection for every query builder, _Data holds result tables and the caller's DataMatrix
''' lot table, _MsgError holds the last error text, and _Eof is set by the readers.
''' </summary>
Public Class TConteoEntrada
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Header record whose Emp_id, Suc_id, Conteo_Tipo, Conteo_Documento and Conteo_id form the key
    ''' most statements filter on. Conteo_id alone is not unique, because GetNext_Identity numbers
    ''' it separately within each combination of the other four.
    ''' </summary>
    Private _Cols As New TRegConteoEntrada
    ''' <summary>
    ''' Detail record read by Detalle_Insertar for its key and values and filled by Scaneo through
    ''' Record_Load_Detalle. It is separate from _Cols, so setting one does not set the other;
    ''' Detalle_Insertar copies only Emp_id across, for the lot lookup.
    ''' </summary>
    Private _ColsDetalle As New TRegConteoEntradaDetalle
    Private _Moneda_Tipo_Cambio As TMonedaCambio
    Private _ParamEmpresa As TRegParamEmpresa
#Region "Constructor"
    ''' <summary>
    ''' Only hands the connection to the base constructor, so _Cols and _ColsDetalle start as the
    ''' new records created by their field initializers.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Returns the header record object itself. The setter replaces the whole object, and methods
    ''' such as List, Lista and Detalle_Lista call Initialize on it after reading, so callers set
    ''' the key again before each keyed call.
    ''' </summary>
    Public Property Col As TRegConteoEntrada
        Get
            Return _Cols
        End Get
        Set(value As TRegConteoEntrada)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the detail record used by Detalle_Insertar and Scaneo. Scaneo overwrites its
    ''' Articulo_id with the resolved equivalent and, on a hit, reloads it from the found row.
    ''' </summary>
    Public Property ColDetalle As TRegConteoEntradaDetalle
        Get
            Return _ColsDetalle
        End Get
        Set(value As TRegConteoEntradaDetalle)
            _ColsDetalle = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Creates one header row. Conteo_id is computed before the insert and written back into _Cols,
    ''' so the caller can read the new id afterwards; the other fields come from _Cols as the caller
    ''' set them. Conteo_Fecha_Aplica and Conteo_Usuario_Aplica are not written here; Modify and
    ''' Aplicar set them later. An exception from GetNext_Identity lands in the catch and yields
    ''' False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try


            Dim _Tabla As New TInsert(_Transaccion.Conexion)
            With _Tabla

                ' Example: with existing counts 1, 2 and 4 for this company, branch, document and
                ' type, GetNext_Identity returns 5, so this header is stored with Conteo_id 5.
                _Cols.Conteo_id = GetNext_Identity()
                .Table = "INV_Conteo_Entrada_Encabezado"
                .Into("Emp_id", _Cols.Emp_id)
                .Into("Suc_id", _Cols.Suc_id)
                .Into("Conteo_Tipo", _Cols.Conteo_Tipo)
                .Into("Conteo_id", _Cols.Conteo_id)
                .Into("Conteo_Documento", _Cols.Conteo_Documento)
                .Into("Conteo_Fecha", _Cols.Conteo_Fecha)
                .Into("Conteo_Estado", _Cols.Conteo_Estado)
                .Into("Conteo_Usuario_Crea", _Cols.Conteo_Usuario_Crea)

                If .Execute() Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Rewrites the editable header fields of one count, identified by the full five-part key.
    ''' Before writing, it re-reads the stored row. A missing row or a state of "AP" raises an
    ''' exception whose message is returned through _MsgError, and the update is skipped. Key
    ''' columns and Conteo_Usuario_Aplica are not changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' The id is copied before the checks only to build the not-found message.
            Dim pConteoId As Integer = _Cols.Conteo_id
            ' ExisteConteo also returns False when its query fails, so a database error here is
            ' reported with the not-found message.
            If ExisteConteo() Then
                ' ValidaEstado_Conteo yields "" when no row is found or its query fails, so only a
                ' stored "AP" blocks the update and any other state passes.
                If ValidaEstado_Conteo() = "AP" Then
                    Throw New Exception("El Conteo de Entrada de Productos " & _Cols.Conteo_id & " fue aplicado por otro usuario.")
                End If
            Else
                Throw New Exception("El Conteo de Entrada de Productos " & pConteoId & " fue eliminado por otro usuario.")
            End If
            'actuallizo el encabezado
            Dim _Tabla As New TUpdate(_Transaccion.Conexion)
            With _Tabla
                .Table = "INV_Conteo_Entrada_Encabezado"
                .SetValue("Conteo_Fecha", _Cols.Conteo_Fecha)
                .SetValue("Conteo_Estado", _Cols.Conteo_Estado)
                .SetValue("Conteo_Fecha_Aplica", _Cols.Conteo_Fecha_Aplica)
                .SetValue("Conteo_Usuario_Crea", _Cols.Conteo_Usuario_Crea)

                ' Matching all five key columns limits the update to the single row checked above,
                ' since the same Conteo_id repeats across documents and types.
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)
                .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)

                If .Execute() Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Modify")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes one count with its lots and details inside a transaction it opens itself. The
    ''' existence and "AP" checks run inside that transaction, then lots, details and header are
    ''' removed child-first. Any failure throws, which rolls everything back and returns False with
    ''' the message in _MsgError.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim pConteoId As Integer = _Cols.Conteo_id()
            If ExisteConteo() Then
                If ValidaEstado_Conteo() = "AP" Then
                    Throw New Exception("El Conteo de Entrada de Productos " & _Cols.Conteo_id & " fue aplicado por otro usuario.")
                End If
            Else
                Throw New Exception("El Conteo de Entrada de Productos " & pConteoId & " fue eliminado por otro usuario.")
            End If

            ' Called without an article id, this removes the lot rows of every article in the
            ' count. Each helper stores its error in _MsgError before returning False, which is
            ' why that text is rethrown here.
            If Not Eliminar_ConteoEntrada_Detalle_Lote() Then
                Throw New Exception(_MsgError)
            End If

            If Not Eliminar_Detalle() Then
                Throw New Exception(_MsgError)
            End If

            ' The header goes last, after every row that shares its key has been removed.
            If Not Eliminar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If

            ' Commit is reached only after all three deletes succeed.
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            ' RollBack runs on every failure path, including the state checks, because all of them
            ' throw into this catch.
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one header by the full key for display, joined to Seg_Usuario for the creator name,
    ''' with both dates returned as day-month-year text. On a hit the header table is added to
    ''' _Data, and Determinar_Detalle loads the detail lines into _Cols.Detalle; its result becomes
    ''' the return value. Record_Load is not called, so _Cols keeps the caller's key, which
    ''' Determinar_Detalle needs.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            ' Inner join: a header whose Conteo_Usuario_Crea has no Seg_Usuario row is not
            ' returned, and TIsNull below only covers a null Usuario_Nombre on a matched user.
            Dim _Join As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "U", True)
            _Join.Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Conteo_Usuario_Crea"))
            Dim _Exp As New TQuery(_Transaccion.Conexion)
            With _Exp
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Conteo_Documento"))
                .Selected(New TField("A", "Conteo_Tipo"))
                .Selected(New TField("A", "Conteo_id"))
                .Selected(New TDateTOString(New TField("A", "Conteo_Fecha"), FormatoFechas.ddMMYYYY, "Conteo_Fecha"))
                .Selected(New TField("A", "Conteo_Estado"))
                .Selected(New TDateTOString(New TField("A", "Conteo_Fecha_Aplica"), FormatoFechas.ddMMYYYY, "Conteo_Fecha_Aplica"))
                .Selected(New TField("A", "Conteo_Usuario_Crea"))
                .Selected(New TIsNull(New TField("U", "Usuario_Nombre"), New TValue(""), "Nombre_Usuario_Crea"))

                .From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))
                .From(_Join)

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Return Determinar_Detalle()
                    Else
                        ' No rows: _Eof is set, the message is fixed text, and Initialize clears
                        ' _Cols, so the key must be set again before retrying.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Lists every count of one document and type, with no Conteo_id filter, and returns the dates
    ''' as stored rather than formatted.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            With _Tabla
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Conteo_Documento"))
                .Selected(New TField("A", "Conteo_Tipo"))
                .Selected(New TField("A", "Conteo_id"))
                .Selected(New TField("A", "Conteo_Fecha"))
                .Selected(New TField("A", "Conteo_Estado"))
                .Selected(New TField("A", "Conteo_Fecha_Aplica"))
                .Selected(New TField("A", "Conteo_Usuario_Crea"))

                .From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                If .Open Then
                    ' An empty document still returns True, and _Eof becomes True so the caller
                    ' can tell it found nothing.
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' Initialize after reading clears the key, so a following keyed call such as
                    ' ListKey needs Col set again.
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Marks a count as applied. First Detalle_Aplicar sets every detail not in state "BO" to "AP";
    ''' then the header gets state "AP", with the applying user and date taken from _Cols. Neither
    ''' update opens a transaction here, so both run under whatever state _Transaccion is in. No
    ''' existence or state check is made before writing. Errors are stored as ex.ToString, which
    ''' includes the stack trace, and Save_Msg is not called.
    ''' </summary>
    Public Function Aplicar() As Boolean
        Try

            ' Details go first; if that update fails, the header keeps its old state.
            If Not Detalle_Aplicar() Then
                Throw New Exception(_MsgError)
            End If

            Dim _Tabla As New TUpdate(_Transaccion.Conexion)
            With _Tabla
                .Table = "INV_Conteo_Entrada_Encabezado"
                .SetValue("Conteo_Estado", "AP")
                .SetValue("Conteo_Usuario_Aplica", _Cols.Conteo_Usuario_Aplica)
                .SetValue("Conteo_Fecha_Aplica", _Cols.Conteo_Fecha_Aplica)

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Return True
        Catch ex As Exception
            _MsgError = ex.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the counted quantity of one article in the current count and returns the quantity
    ''' written, or 0 on any failure. When pEfecto is "Sumar", the stored quantity is read first and
    ''' added to pCantidad; any other value writes pCantidad as given. If _Data holds a non-empty
    ''' DataMatrix table, the article's lot rows are replaced in the same transaction before the
    ''' quantity is written.
    ''' </summary>
    Public Function Detalle_Actualizar_Cantidad(pArticulo_Id As String, pCantidad As Double, pEfecto As String, pSumaAutomatica As Boolean, pUsuarioId As Integer) As Double


        Try
            ' Assigning the function name sets a default result of 0, which stands on every path
            ' that does not reach the success branch.
            Detalle_Actualizar_Cantidad = 0
            Dim _Tabla As New TUpdate(_Transaccion.Conexion)
            Dim _Query As New TQuery(_Transaccion.Conexion)

            ' Example: the stored Detalle_Cantidad_Conteo is 5 and the scanner sends pCantidad 3
            ' with "Sumar", so 3 + 5 = 8 is written and returned. With any other pEfecto the row
            ' becomes 3. With no detail row, nothing is added. A null stored quantity makes CDbl
            ' throw, which lands in the catch and returns 0.
            If pEfecto = "Sumar" Then
                _Query.Selected(New TField("Detalle_Cantidad_Conteo"))
                _Query.From(New TFrom("INV_Conteo_Entrada_Detalle", True))
                _Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                _Query.Where(New TField("Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                _Query.Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                _Query.Where(New TField("Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)
                _Query.Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                _Query.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, pArticulo_Id)
                If _Query.Open() Then
                    If _Query.RowCount > 0 Then
                        pCantidad += CDbl(_Query.Data.Rows(0)("Detalle_Cantidad_Conteo"))
                    End If
                Else
                    Save_Msg(Me, _Query.MSG_Error, "Detalle_Update")
                    _MsgError = _Query.MSG_Error
                    Return 0
                End If
            End If

            ' The transaction starts only after the read, so the "Sumar" read is outside it, while
            ' the lot rewrite and the quantity update commit or roll back together.
            _Transaccion.BeginTransaction()
            ' DataMatrix is a table the caller adds to _Data, with columns Articulo_id, Lote,
            ' Cantidad, Vence and Fecha_Vencimiento. Only this article's old lots are deleted, but
            ' every DataMatrix row is inserted under its own Articulo_id, so rows for another
            ' article would be inserted without that article's old lots being removed.
            If _Data.Tables.Contains("DataMatrix") AndAlso _Data.Tables("DataMatrix").Rows.Count > 0 Then
                ' OrElse stops at the first failure, so the insert is not attempted when the
                ' delete fails; either helper leaves its error text in _MsgError.
                If Not Eliminar_ConteoEntrada_Detalle_Lote(pArticulo_Id) OrElse Not Insertar_ConteoEntrada_Detalle_Lote(pUsuarioId) Then
                    _Transaccion.RollBack()
                    Return 0
                End If
            End If

            With _Tabla
                .Table = "INV_Conteo_Entrada_Detalle"
                .SetValue("Detalle_Cantidad_Conteo", New TValue(pCantidad))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("Articulo_id"), OperadoresFiltros.Igual, pArticulo_Id)
                ' Commit happens only on a successful update. The return value is the quantity
                ' written, 8 in the "Sumar" example.
                If .Execute Then
                    _Transaccion.Commit()
                    Detalle_Actualizar_Cantidad = pCantidad
                Else
                    Save_Msg(Me, .MSG_Error, "Detalle_Update")
                    _MsgError = .MSG_Error
                    _Transaccion.RollBack()
                    Detalle_Actualizar_Cantidad = 0
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' 0 is returned when an exception is raised, and also when a read or update above
            ' fails.
            _Transaccion.RollBack()
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Reads the detail line of one scanned article in the current count, after mapping the scanned
    ''' code through Articulo_Equivalente. Besides the counted quantity it returns Total_Orden, the
    ''' number of lines for that article in the order-detail table chosen by Conteo_Tipo, and
    ''' Total_Catalogo, the number of Articulo rows for the article. The count's lot rows are
    ''' appended to _Data as a second table, and _Cols is cleared at the end.
    ''' </summary>
    Public Function Detalle_Escanear(pArticulo_Id As String) As Boolean
        Try
            Dim pOrden As String = ""
            Dim pOrdenId As String = ""

            ' Conteo_Tipo picks the source table and its id column: Local uses Orden_Local_Detalle
            ' with Orden_Id, Cedi uses Pedido_Detalle with Pedido_Id, and Extranjero uses
            ' Orden_Exterior_Detalle with Orden_Id. Any other value leaves both names empty, and
            ' the subquery is built from those empty names.
            Select Case _Cols.Conteo_Tipo
                Case TConteoEntrada.Tipo_Conteo.Local
                    pOrden = "Orden_Local_Detalle"
                    pOrdenId = "Orden_Id"
                Case TConteoEntrada.Tipo_Conteo.Cedi
                    pOrden = "Pedido_Detalle"
                    pOrdenId = "Pedido_Id"
                Case TConteoEntrada.Tipo_Conteo.Extranjero
                    pOrden = "Orden_Exterior_Detalle"
                    pOrdenId = "Orden_Id"
            End Select

            ' Grouped subquery with one row per company, branch, article and order id, where Total
            ' is the number of detail lines. Example: if an order lists the same article on two
            ' lines, Total is 2 for that article.
            Dim oCon As New TQuery(_Transaccion.Conexion)
            With oCon
                .Selected(New TField("D", "Emp_id"))
                .Selected(New TField("D", "Suc_id"))
                .Selected(New TField("D", "Articulo_id"))
                .Selected(New TField("D", pOrdenId))
                .Selected(New TCount(New TValue(1), "Total"))
                .From(New TFrom(pOrden, "D", True))
                .GroupBy("D", "Articulo_id")
                .GroupBy("D", "Suc_id")
                .GroupBy("D", "Emp_Id")
                .GroupBy("D", pOrdenId)

            End With

            ' C is matched on its order id column equal to the count's Conteo_Documento, so the
            ' document number is compared with the order or pedido id of the chosen table.
            Dim oJoin As New TJoin(TTipoJoin.Inner, oCon, "C")
            With oJoin
                .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                .Where(New TField("C", pOrdenId), OperadoresFiltros.Igual, New TField("A", "Conteo_Documento"))

            End With

            ' Counts Articulo rows per company and article; joined as F, this count becomes
            ' Total_Catalogo.
            Dim oCon2 As New TQuery(_Transaccion.Conexion)
            With oCon2
                .Selected(New TField("E", "Emp_id"))
                .Selected(New TField("E", "Articulo_id"))
                .Selected(New TCount(New TValue(1), "Total"))
                .From(New TFrom("Articulo", "E", True))
                .GroupBy("E", "Articulo_id")
                .GroupBy("E", "Emp_Id")
            End With

            Dim oJoin2 As New TJoin(TTipoJoin.Inner, oCon2, "F")
            With oJoin2
                .Where(New TField("F", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("F", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            End With

            ' Joined with TTipoJoin.Inner on Imagen_Principal = 1, so an article without a
            ' principal image row yields no result line; the TIsNull on the path only handles a
            ' null path on a matched row.
            Dim _JoinImagen As New TJoin(TTipoJoin.Inner, "Articulo_Imagenes", "I", True)
            With _JoinImagen
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("I", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                .Where(New TField("I", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))
            End With
            ' The equivalence lookup runs before the final filter is built, so the detail row is
            ' searched under the main article id. A code with no equivalent entry, or a failed
            ' lookup, is used unchanged.
            pArticulo_Id = Obtener_Equivalente(pArticulo_Id, _Cols.Emp_id)
            Dim oJoin3 As New TJoin(TTipoJoin.Inner, "Articulo_Info", "B", True)
            With oJoin3
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            End With

            Dim pConFac As New TQuery(_Transaccion.Conexion)
            With pConFac

                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("A", "Detalle_Art_Nombre"))
                .Selected(New TIsNull(New TField("B", "Articulo_Nombre"), New TValue(""), "Articulo_Nombre"))
                .Selected(New TField("A", "Detalle_Cantidad_Conteo"))
                .Selected(New TIsNull(New TField("B", "Articulo_Decimales"), New TValue(0), "Articulo_Decimales"))
                .Selected(New TField("A", "Detalle_Estado"))
                .Selected(New TIsNull(New TField("I", "Imagen_Path", "Imagen_Url"), New TValue(""), "Imagen_Url"))
                .Selected(New TIsNull(New TField("C", "Total"), New TValue(0), "Total_Orden"))
                .Selected(New TIsNull(New TField("F", "Total"), New TValue(0), "Total_Catalogo"))
                .From(New TFrom("INV_Conteo_Entrada_Detalle", "A", True))
                .From(oJoin)
                .From(oJoin2)
                .From(_JoinImagen)
                .From(oJoin3)

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, pArticulo_Id)
                ' Lines soft-deleted by Detalle_Borrar carry state "BO" and are left out.
                .Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Diferente, "BO")

                ' A successful query sets _Eof to False and returns True even when no row matched,
                ' so callers check the row count of the first _Data table.
                If .Open Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' The lot query filters by the count key only, not by article, so it returns
                    ' the lots of every article in the count. It must run before _Cols.Initialize
                    ' below, which clears the key it filters on. A failed lot query returns
                    ' Nothing, and the table is simply not added.
                    Dim pDetalleLote As DataTable = Consultar_Conteo_Entrada_Detalle_Lote()
                    If Not IsNothing(pDetalleLote) Then _Data.Tables.Add(pDetalleLote)
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Detalle_Escanear")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Lists every detail line of the current count except those in state "BO". Each line carries
    ''' article settings for decimals, lots and expiry, Detalle_Factura and Detalle_Costo, branch
    ''' price and cost, the summed sale tax percentage, the tax-inclusive price and, for local
    ''' orders, the quantities still pending on the order. Lots of the count are added as a second
    ''' table named ConteoDetalleLote, and _Cols is cleared at the end.
    ''' </summary>
    Public Function Detalle_Lista() As Boolean
        Try

            Dim pOrden As String = ""
            Dim pOrdenId As String = ""

            Select Case _Cols.Conteo_Tipo
                Case TConteoEntrada.Tipo_Conteo.Local
                    pOrden = "Orden_Local_Detalle"
                    pOrdenId = "Orden_Id"
                Case TConteoEntrada.Tipo_Conteo.Cedi
                    pOrden = "Pedido_Detalle"
                    pOrdenId = "Pedido_Id"
                Case TConteoEntrada.Tipo_Conteo.Extranjero
                    pOrden = "Orden_Exterior_Detalle"
                    pOrdenId = "Orden_Id"
            End Select

            ' Inner join to the branch article row: a counted article with no Articulo_x_Sucursal
            ' row for this branch is not listed.
            Dim oJoinxs As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AxS", True)
            With oJoinxs
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxS", "Suc_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_id"))
            End With

            ' The left join keeps only sale taxes (Impuesto_Aplica_Venta = 1). The B.Suc_Id filter
            ' sits in the outer Where of oSp, so tax ids without a row for this branch drop out
            ' there.
            Dim oJoinISc As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "B", True)
            With oJoinISc
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_Id"))
                .Where(New TField("B", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End With

            ' Sums the percentages per article. Example: an article with two sale taxes of 13 and
            ' 2 gets Porcentaje 15. The Impuesto_Id > 0 condition skips rows with a zero or
            ' negative id.
            Dim oSp As New TQuery(_Transaccion.Conexion)
            With oSp
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("", "sum (b.Impuesto_Porcentaje)Porcentaje"))
                .From(New TFrom("Impuesto_Articulo", "A", True))
                .From(oJoinISc)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .GroupBy("A", "Articulo_Id")

            End With

            ' Inner join on the tax subquery: an article with no sale tax for this branch has no
            ' temp row and is left out of the list.
            Dim oJoinTemp As New TJoin(TTipoJoin.Inner, oSp, "temp")
            With oJoinTemp
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("temp", "Articulo_id"))
            End With


            Dim oCon As New TQuery(_Transaccion.Conexion)
            With oCon
                .Selected(New TField("D", "Emp_id"))
                .Selected(New TField("D", "Suc_id"))
                .Selected(New TField("D", "Articulo_id"))
                .Selected(New TField("D", pOrdenId))
                .Selected(New TCount(New TValue(1), "Total"))
                ' Only local orders provide pending quantities; Pedido_Detalle and
                ' Orden_Exterior_Detalle give constant zeros. Example: a line ordered 10 with 4
                ' received and 1 cancelled adds 5 to Cantidad_Orden, and a bonus of 3 with 1
                ' received adds 2 to Bonificacion_Orden. Lines of the same article in the same
                ' order are summed.
                If pOrden = "Orden_Local_Detalle" Then
                    .Selected(New TField("", "sum(D.Detalle_Cantidad - D.Detalle_Recibido - D.Detalle_Cancelado) Cantidad_Orden"))
                    .Selected(New TField("", "sum(D.Detalle_Bonifica - D.Detalle_Recibido_Bonifica) Bonificacion_Orden"))
                Else
                    .Selected(New TValue(0, "Cantidad_Orden"))
                    .Selected(New TValue(0, "Bonificacion_Orden"))
                End If
                .From(New TFrom(pOrden, "D", True))

                .GroupBy("D", "Articulo_id")
                .GroupBy("D", "Suc_id")
                .GroupBy("D", "Emp_Id")
                .GroupBy("D", pOrdenId)

            End With

            Dim oJoin As New TJoin(TTipoJoin.Inner, oCon, "C")
            With oJoin
                .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                .Where(New TField("C", pOrdenId), OperadoresFiltros.Igual, New TField("A", "Conteo_Documento"))

            End With

            Dim oCon2 As New TQuery(_Transaccion.Conexion)
            With oCon2
                .Selected(New TField("E", "Emp_id"))
                .Selected(New TField("E", "Articulo_id"))
                .Selected(New TCount(New TValue(1), "Total"))
                .From(New TFrom("Articulo", "E", True))
                .GroupBy("E", "Articulo_id")
                .GroupBy("E", "Emp_Id")
            End With

            Dim oJoin2 As New TJoin(TTipoJoin.Inner, oCon2, "F")
            With oJoin2
                .Where(New TField("F", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("F", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            End With

            Dim _JoinImagen As New TJoin(TTipoJoin.Inner, "Articulo_Imagenes", "I", True)
            With _JoinImagen
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("I", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                .Where(New TField("I", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))
            End With

            Dim oJoin3 As New TJoin(TTipoJoin.Inner, "Articulo_Info", "B", True)
            With oJoin3
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            End With

            Dim pConFac As New TQuery(_Transaccion.Conexion)
            With pConFac

                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("A", "Detalle_Art_Nombre"))
                .Selected(New TIsNull(New TField("B", "Articulo_Nombre"), New TValue(""), "Articulo_Nombre"))
                .Selected(New TField("A", "Detalle_Cantidad_Conteo"))
                .Selected(New TIsNull(New TField("B", "Articulo_Decimales"), New TValue(0), "Articulo_Decimales"))
                .Selected(New TIsNull(New TField("B", "Articulo_Aplica_Lote"), New TValue(0), "Articulo_Aplica_Lote"))
                .Selected(New TIsNull(New TField("B", "Articulo_Vence"), New TValue(0), "Articulo_Vence"))
                .Selected(New TIsNull(New TField("B", "Articulo_Dias_Vence"), New TValue(0), "Articulo_Dias_Vence"))
                .Selected(New TField("A", "Detalle_Estado"))
                .Selected(New TField("A", "Detalle_Factura"))
                .Selected(New TField("A", "Detalle_Costo"))
                .Selected(New TField("A", "Detalle_Cantidad_Conteo_Bonificacion"))
                .Selected(New TIsNull(New TField("I", "Imagen_Path", "Imagen_Url"), New TValue(""), "Imagen_Url"))
                .Selected(New TIsNull(New TField("C", "Total"), New TValue(0), "Total_Orden"))
                .Selected(New TIsNull(New TField("F", "Total"), New TValue(0), "Total_Catalogo"))
                .Selected(New TField("AxS", "AxS_Precio1"))
                .Selected(New TField("", "isnull( AxS.AxS_Costo_Actual,0) AxS_Costo_Actual"))
                .Selected(New TField("temp", "Porcentaje"))
                ' Price with tax, rounded to two places. Example: Porcentaje 15 on AxS_Precio1 100
                ' gives (15/100)*100 + 100 = 115.00. A null Porcentaje counts as 0, and a null
                ' price makes the whole value 0 through the outer isnull.
                .Selected(New TField("", "round(isnull ( ((ISNULL( temp.Porcentaje,0)/100)* AxS. AxS_Precio1+AxS. AxS_Precio1),0),2) Precio "))
                ' These two columns come from subquery C and are referenced without an alias;
                ' TIsNull turns a null sum into 0.
                .Selected(New TIsNull(New TField("Cantidad_Orden"), New TValue(0), "Cantidad_Orden"))
                .Selected(New TIsNull(New TField("Bonificacion_Orden"), New TValue(0), "Bonificacion_Orden"))
                .From(New TFrom("INV_Conteo_Entrada_Detalle", "A", True))
                .From(oJoinxs)
                .From(oJoinTemp)
                .From(oJoin)
                .From(oJoin2)
                .From(_JoinImagen)
                .From(oJoin3)

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Diferente, "BO")

                If .Open Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(.Data)
                    Dim pDetalleLote As DataTable = Consultar_Conteo_Entrada_Detalle_Lote()
                    If Not IsNothing(pDetalleLote) Then _Data.Tables.Add(pDetalleLote)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Detalle_Lista")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns every lot row of the current count, across all articles, in a table named
    ''' ConteoDetalleLote. The columns are renamed to Lote, Cantidad, Vence and Fecha_Vencimiento,
    ''' the same names the insert methods read from DataMatrix rows. On failure it returns Nothing
    ''' and only logs through Save_Msg, leaving _MsgError as it was.
    ''' </summary>
    Private Function Consultar_Conteo_Entrada_Detalle_Lote() As DataTable

        Try

            Dim pConsultaLote As New TQuery(_Transaccion.Conexion)
            With pConsultaLote
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Lote_Numero", "Lote"))
                .Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
                .Selected(New TField("A", "Lote_Vence", "Vence"))
                .Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
                .From(New TFrom("INV_Conteo_Entrada_Detalle_lote", "A", True))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Tipo))
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Documento))
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                If .Open Then
                    ' The name keeps this table apart from the main result already in _Data, so
                    ' callers can find it by name.
                    .Data.TableName = "ConteoDetalleLote"
                    Return .Data
                Else
                    Save_Msg(Me, .MSG_Error, "Consultar_Conteo_Entrada_Detalle_Lote")
                    Return Nothing
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Consultar_Conteo_Entrada_Detalle_Lote")
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Searches articles of company pEmpresa by a pattern on id or name for branch pSucId, taking
    ''' the filter from the parameters rather than from _Cols. It returns name, decimals, lot and
    ''' expiry settings, principal image, branch price and cost, summed sale tax and the
    ''' tax-inclusive price, computed as in Detalle_Lista. Articles with Articulo_Servicio_Externo
    ''' other than 0 are excluded, and the inner joins drop an article lacking a branch row, a sale
    ''' tax for the branch or a principal image. _Cols is still cleared after a successful search.
    ''' </summary>
    Public Function Detalle_Busqueda(pEmpresa As Integer, pSucId As Integer, pArticulo As String) As Boolean
        Try

            Dim _JoinSXA As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AxS", True)
            With _JoinSXA
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
                .Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_id"))
            End With

            Dim oJoinISc As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "B", True)
            With oJoinISc
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_Id"))
                .Where(New TField("B", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End With

            Dim oSp As New TQuery(_Transaccion.Conexion)
            With oSp
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("", "sum (b.Impuesto_Porcentaje)Porcentaje"))
                .From(New TFrom("Impuesto_Articulo", "A", True))
                .From(oJoinISc)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
                .Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
                .GroupBy("A", "Articulo_Id")

            End With

            Dim oJoinTemp As New TJoin(TTipoJoin.Inner, oSp, "temp")
            With oJoinTemp
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("temp", "Articulo_id"))
            End With

            Dim _JoinImagen As New TJoin(TTipoJoin.Inner, "Articulo_Imagenes", "I", True)
            With _JoinImagen
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("I", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                .Where(New TField("I", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))
            End With

            Dim pConFac As New TQuery(_Transaccion.Conexion)
            With pConFac
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TIsNull(New TField("A", "Articulo_Decimales"), New TValue(0), "Articulo_Decimales"))
                .Selected(New TField("A", "Articulo_Aplica_Lote"))
                .Selected(New TField("A", "Articulo_Vence"))
                .Selected(New TField("A", "Articulo_Dias_Vence"))
                .Selected(New TIsNull(New TField("I", "Imagen_Path", "Imagen_Url"), New TValue(""), "Imagen_Url"))
                .Selected(New TField("AxS", "AxS_Precio1"))
                .Selected(New TField("", "isnull( AxS.AxS_Costo_Actual,0) AxS_Costo_Actual"))
                .Selected(New TField("temp", "Porcentaje"))
                .Selected(New TField("", "round(isnull ( ((ISNULL( temp.Porcentaje,0)/100)* AxS. AxS_Precio1+AxS. AxS_Precio1),0),2) Precio "))
                .From(New TFrom("Articulo", "A", True))
                .From(_JoinSXA)
                .From(oJoinTemp)
                .From(_JoinImagen)

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, pEmpresa)
                ' The two WhereOR calls compare pArticulo with Parecido against the article id and
                ' the article name, each through a TConjunto built from the same text.
                .WhereOR(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(pArticulo))
                .WhereOR(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pArticulo))
                .Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(0))

                If .Open Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    ' Errors are logged under the tag "Detalle_Lista", the same tag Detalle_Lista
                    ' uses.
                    Save_Msg(Me, .MSG_Error, "Detalle_Lista")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Saves one detail line from _ColsDetalle. If a row with the same six-part key exists, its
    ''' quantity and state are overwritten; otherwise a new row is inserted together with the
    ''' article name. Only the insert path processes DataMatrix lots, creating a missing
    ''' Articulo_Lote row before each count lot row. No transaction is opened here.
    ''' </summary>
    Public Function Detalle_Insertar(pUsuarioId As Integer) As Boolean
        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
            With _Q
                .Selected(New TField("Detalle_Cantidad_Conteo"))
                .From(New TFrom("INV_Conteo_Entrada_Detalle", True))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, _ColsDetalle.Emp_id)
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, _ColsDetalle.Suc_id)
                .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, _ColsDetalle.Conteo_Documento)
                .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, _ColsDetalle.Conteo_id)
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, _ColsDetalle.Conteo_Tipo)
                .Where(New TField("Articulo_id"), OperadoresFiltros.Igual, _ColsDetalle.Articulo_id)
                If .Open Then
                    ' Existing row: the update changes Detalle_Cantidad_Conteo and Detalle_Estado
                    ' only, and DataMatrix is not read on this path.
                    If .RowCount > 0 Then
                        'update
                        With oUpdate
                            .Table = "INV_Conteo_Entrada_Detalle"
                            .SetValue("Detalle_Cantidad_Conteo", New TValue(_ColsDetalle.Detalle_Cantidad_Conteo))
                            .SetValue("Detalle_Estado", New TValue(_ColsDetalle.Detalle_Estado))
                            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, _ColsDetalle.Emp_id)
                            .Where(New TField("Suc_id"), OperadoresFiltros.Igual, _ColsDetalle.Suc_id)
                            .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, _ColsDetalle.Conteo_Documento)
                            .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, _ColsDetalle.Conteo_id)
                            .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, _ColsDetalle.Conteo_Tipo)
                            .Where(New TField("Articulo_id"), OperadoresFiltros.Igual, _ColsDetalle.Articulo_id)
                            If .Execute Then
                                Return True
                            Else
                                Save_Msg(Me, .MSG_Error, "Detalle_Update")
                                _MsgError = .MSG_Error
                                Return False
                            End If
                        End With
                    Else
                        Dim oInsert As New TInsert(_Transaccion.Conexion)
                        With oInsert

                            .Table = "INV_Conteo_Entrada_Detalle"
                            .Into("Emp_id", _ColsDetalle.Emp_id)
                            .Into("Suc_id", _ColsDetalle.Suc_id)
                            .Into("Conteo_Documento", _ColsDetalle.Conteo_Documento)
                            .Into("Conteo_Tipo", _ColsDetalle.Conteo_Tipo)
                            .Into("Conteo_id", _ColsDetalle.Conteo_id)
                            .Into("Articulo_id", _ColsDetalle.Articulo_id)
                            .Into("Detalle_Cantidad_Conteo", _ColsDetalle.Detalle_Cantidad_Conteo)
                            .Into("Detalle_Estado", _ColsDetalle.Detalle_Estado)
                            .Into("Detalle_Art_Nombre", _ColsDetalle.Detalle_Art_Nombre)
                            If .Execute Then

                                If _Data.Tables.Contains("DataMatrix") AndAlso _Data.Tables("DataMatrix").Rows.Count > 0 Then

                                    ' Each DataMatrix row adds one lot line to the count; the
                                    ' columns Articulo_id, Lote, Cantidad, Vence and
                                    ' Fecha_Vencimiento must be present.
                                    For Each _Elem As DataRow In _Data.Tables("DataMatrix").Rows
                                        ' Existe_Articulo_Lote filters on _Cols.Emp_id, so the
                                        ' detail's company is copied into the header record first.
                                        _Cols.Emp_id = _ColsDetalle.Emp_id
                                        If Not Existe_Articulo_Lote(_Elem("Articulo_id").ToString, _Elem("Lote").ToString) Then
                                            'insertar el articulo_lote
                                            .Clear()
                                            .Table = "Articulo_Lote"
                                            .Into("Emp_Id", _ColsDetalle.Emp_id)
                                            .Into("Articulo_Id", _Elem("Articulo_id"))
                                            .Into("Lote_Numero", _Elem("Lote"))
                                            .Into("Lote_Estado", 1)
                                            ' Fecha_Vencimiento is parsed from its text form and
                                            ' reduced to the date part. Text that Date.Parse
                                            ' cannot read throws, which ends the loop in the catch
                                            ' and returns False.
                                            Dim _FechaVenceLote As Date = Date.Parse(_Elem("Fecha_Vencimiento").ToString()).ToShortDateString()
                                            .Into("Lote_Fecha_Vencimiento", _FechaVenceLote)
                                            .Into("Lote_Fecha_Ingreso", Now)
                                            If Not .Execute() Then
                                                Throw New Exception("Insertar_Articulo_Lote " & .MSG_Error & " " & .SQL)
                                            End If

                                        End If

                                        ' The same TInsert is reused, so Clear resets it before
                                        ' the count lot insert, whether or not the Articulo_Lote
                                        ' row was added above.
                                        .Clear()
                                        'insertar
                                        .Table = "INV_Conteo_Entrada_Detalle_lote"
                                        .Into("Emp_Id", _ColsDetalle.Emp_id)
                                        .Into("Suc_id", _ColsDetalle.Suc_id)
                                        .Into("Conteo_Tipo", _ColsDetalle.Conteo_Tipo)
                                        .Into("Conteo_Documento", _ColsDetalle.Conteo_Documento)
                                        .Into("Conteo_id", _ColsDetalle.Conteo_id)
                                        .Into("Articulo_id", _Elem("Articulo_id"))
                                        .Into("Lote_Numero", _Elem("Lote"))
                                        .Into("Lote_Cantidad", _Elem("Cantidad"))
                                        .Into("Lote_Vence", _Elem("Vence"))
                                        Dim _FechaVence As Date = Date.Parse(_Elem("Fecha_Vencimiento").ToString()).ToShortDateString()
                                        .Into("Lote_Fecha_Vencimiento", _FechaVence)
                                        .Into("Usuario_Id", pUsuarioId)
                                        .Into("Fecha_Actualizacion", Now)
                                        If Not .Execute() Then
                                            Throw New Exception("Detalle_Insertar Lote" & .MSG_Error & " " & .SQL)
                                        End If
                                    Next
                                End If
                                ' True is returned once the detail insert and every lot insert
                                ' succeeded, or when there is no non-empty DataMatrix table.
                                Return True
                            Else
                                Save_Msg(Me, .MSG_Error, "Detalle_Insertar")
                                _MsgError = .MSG_Error
                                Return False
                            End If
                        End With

                    End If

                Else
                    ' A failed read logs the error but does not return, so the function ends with
                    ' its default value False.
                    Save_Msg(Me, .MSG_Error, "Detalle_Update")
                    _MsgError = .MSG_Error
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same filters as List, covering all counts of one document and type, but joins
    ''' Seg_Usuario for the creator name and formats the dates as day-month-year text, like ListKey.
    ''' An empty result returns True with _Eof set.
    ''' </summary>
    Public Function Lista() As Boolean
        Try

            Dim _Join As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "U", True)
            _Join.Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Conteo_Usuario_Crea"))
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            With _Tabla
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Conteo_Documento"))
                .Selected(New TField("A", "Conteo_Tipo"))
                .Selected(New TField("A", "Conteo_id"))
                .Selected(New TDateTOString(New TField("A", "Conteo_Fecha"), FormatoFechas.ddMMYYYY, "Conteo_Fecha"))
                .Selected(New TField("A", "Conteo_Estado"))
                .Selected(New TDateTOString(New TField("A", "Conteo_Fecha_Aplica"), FormatoFechas.ddMMYYYY, "Conteo_Fecha_Aplica"))
                .Selected(New TField("A", "Conteo_Usuario_Crea"))
                .Selected(New TIsNull(New TField("U", "Usuario_Nombre"), New TValue(""), "Nombre_Usuario_Crea"))

                .From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))
                .From(_Join)
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Lista")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reports whether a header with the full five-part key exists. A failed query also returns
    ''' False, with the error in _MsgError, so False alone does not tell the two cases apart.
    ''' </summary>
    Public Function Existe() As Boolean
        Try

            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            With _Tabla
                .Selected(New TValue(1))
                .From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)
                If .Open Then
                    If .RowCount > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "Existe")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reports whether the document and type already have a count in state "GU", whatever its
    ''' Conteo_id. A failed query also returns False.
    ''' </summary>
    Public Function Existe_Sin_Aplicar() As Boolean
        Try

            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            With _Tabla
                .Selected(New TValue(1))
                .From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("A", "Conteo_Estado"), OperadoresFiltros.Igual, "GU")
                If .Open Then
                    If .RowCount > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "Existe_Sin_Aplicar")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the scanned article in the count described by _ColsDetalle. The article id is first
    ''' replaced by its main article through TArticulo.Determina_Equivalente, and only detail lines
    ''' in state "GU" match. On a hit, Record_Load_Detalle copies the row into _ColsDetalle;
    ''' otherwise False is returned with "No hay datos".
    ''' </summary>
    Public Function Scaneo() As Boolean

        Try

            Dim pQuery As TQuery = New TQuery(_Transaccion.Conexion)
            Dim oArticulo As New TArticulo(_Transaccion.Conexion)

            'Determinar

            _ColsDetalle.Articulo_id = oArticulo.Determina_Equivalente(_ColsDetalle.Emp_id, _ColsDetalle.Articulo_id)

            With pQuery
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Conteo_Documento"))
                .Selected(New TField("A", "Conteo_Tipo"))
                .Selected(New TField("A", "Conteo_id"))
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("A", "Detalle_Cantidad_Conteo"))
                .Selected(New TField("A", "Detalle_Estado"))
                .Selected(New TField("B", "Articulo_Decimales"))

                ' Articulo_Info and the detail table are listed as two sources and tied together
                ' by the A = B conditions on Emp_id and Articulo_id below.
                .From(New TFrom("Articulo_Info", "B", True))
                .From(New TFrom("INV_Conteo_Entrada_Detalle", "A", True))
                .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, _ColsDetalle.Emp_id)
                .Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, _ColsDetalle.Articulo_id)
                '-- Se pasan el Where en un orden menor al de los filtros
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _ColsDetalle.Suc_id)
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _ColsDetalle.Conteo_Documento)
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _ColsDetalle.Conteo_Tipo)
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, _ColsDetalle.Conteo_id)
                .Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
                .Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, "GU")

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load_Detalle()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' With no match, _ColsDetalle is cleared, including the article id
                        ' resolved above.
                        _ColsDetalle.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "Scaneo")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Soft-deletes one article line of the current count by setting its state to "BO", which the
    ''' list and scan queries and Detalle_Aplicar exclude, then removes that article's lot rows. The
    ''' lot deletion result is not checked, so True is returned once the state update succeeds. The
    ''' detail row itself stays in the table until Remove deletes the whole count.
    ''' </summary>
    Public Function Detalle_Borrar(pArticulo_Id As String) As Boolean
        Try

            Dim _Tabla As New TUpdate(_Transaccion.Conexion)
            With _Tabla
                .Table = "INV_Conteo_Entrada_Detalle"
                .SetValue("Detalle_Estado", New TValue("BO"))

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("Articulo_id"), OperadoresFiltros.Igual, pArticulo_Id)
                If .Execute() Then
                    Eliminar_ConteoEntrada_Detalle_Lote(pArticulo_Id)
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Conteo_Entrada_Borrar_Detalle")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Maps a scanned code to its main article through Articulo_Equivalente, where the code is
    ''' stored as Equivalente_Id; with no match or a failed query the input comes back unchanged.
    ''' There is no Try here, so an exception reaches the caller's handler, as in Detalle_Escanear.
    ''' Example: if Equivalente_Id "X" belongs to Articulo_Id "Y", input "X" returns "Y", while a
    ''' code "Z" with no entry returns "Z".
    ''' </summary>
    Protected Function Obtener_Equivalente(articulo As String, empresa As Integer) As String

        Dim _Tabla As New TQuery(_Transaccion.Conexion)
        With _Tabla

            .Selected(New TField("A", "Articulo_Id"))
            .From(New TFrom("Articulo_Equivalente", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresa))
            .Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(articulo))
            If .Open Then
                If .Data.Rows.Count > 0 Then
                    ' With several matches, the first row returned is used, since no order is
                    ' requested.
                    Return .Data.Rows(0)("Articulo_Id")
                Else
                    Return articulo
                End If

            Else
                Save_Msg(Me, .MSG_Error, "ScaneaArticuloWeb")
                Return articulo

            End If


        End With

    End Function
    ''' <summary>
    ''' Loads the applied ("AP") header of one document and type, whatever its Conteo_id, into _Data
    ''' under the name Conteo_Entrada_Encabezado. It copies the first row into _Cols through
    ''' Record_Load, then loads the detail lines into _Cols.Detalle. Record_Load overwrites
    ''' Conteo_id with the found row's value, so Determinar_Detalle reads the lines of that count.
    ''' If several applied counts exist, the first row the query returns is the one used.
    ''' </summary>
    Public Function ListKey_X_Documento() As Boolean

        Try
            Dim pQuery As New TQuery(_Transaccion.Conexion)
            With pQuery

                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Conteo_Tipo"))
                .Selected(New TField("A", "Conteo_Documento"))
                .Selected(New TField("A", "Conteo_id"))
                .Selected(New TField("A", "Conteo_Fecha"))
                .Selected(New TField("A", "Conteo_Estado"))
                .Selected(New TField("A", "Conteo_Fecha_Aplica"))
                .Selected(New TField("A", "Conteo_Usuario_Aplica"))
                .Selected(New TField("A", "Conteo_Usuario_Crea"))

                .From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("A", "Conteo_Estado"), OperadoresFiltros.Igual, "AP")

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        ' Record_Load reads the first table of _Data, so this table is added right
                        ' after Clear.
                        .Data.TableName = "Conteo_Entrada_Encabezado"
                        _Data.Tables.Add(.Data)
                        Record_Load()

                        Return Determinar_Detalle()
                    Else
                        _Eof = True
                        _MsgError = "No hay datos para la orden " & _Cols.Conteo_Documento().ToString() & ""
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds an empty table with the header's column names and types, matching the columns
    ''' ListKey_X_Documento selects. The local _Data shadows the shared field, so the instance's
    ''' data is not touched.
    ''' </summary>
    Public Function GenerarTablaEncabezado() As DataTable

        Dim _Data As New DataTable("INV_Conteo_Entrada_Encabezado")
        With _Data
            .Columns.Add(New DataColumn("Emp_id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Suc_id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Conteo_Tipo", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Conteo_Documento", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Conteo_id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Conteo_Fecha", System.Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Conteo_Estado", System.Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Conteo_Fecha_Aplica", System.Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Conteo_Usuario_Aplica", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Conteo_Usuario_Crea", System.Type.GetType("System.Int32")))
        End With

        Return _Data
    End Function
    ''' <summary>
    ''' Builds an empty detail table with columns for the key, article, counted quantity, state,
    ''' article name, Detalle_Factura and Detalle_Costo. The local _Data shadows the shared field,
    ''' so no instance state changes.
    ''' </summary>
    Public Function GenerarTablaDetalle() As DataTable
        Dim _Data As New DataTable("INV_Conteo_Entrada_Detalle")
        With _Data
            .Columns.Add(New DataColumn("Emp_id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Suc_id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Conteo_Tipo", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Conteo_Documento", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Conteo_id", System.Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Articulo_id", System.Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Cantidad_Conteo", System.Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Estado", System.Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Art_Nombre", System.Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Factura", System.Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Costo", System.Type.GetType("System.Decimal")))
        End With
        Return _Data
    End Function
    ''' <summary>
    ''' Sets state "AP" on every detail line of the current count that is not "BO", so soft-deleted
    ''' lines keep their state. Errors are turned into an exception and stored as ex.ToString for
    ''' Aplicar to rethrow.
    ''' </summary>
    Private Function Detalle_Aplicar() As Boolean
        Try


            Dim _Tabla As New TUpdate(_Transaccion.Conexion)
            With _Tabla
                .Table = "INV_Conteo_Entrada_Detalle"
                .SetValue("Detalle_Estado", New TValue("AP"))

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)
                .Where(New TField("Detalle_Estado"), OperadoresFiltros.Diferente, "BO")

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Return True

        Catch ex As Exception
            _MsgError = ex.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same key test as Existe for the Modify and Remove checks. Selecting key columns
    ''' instead of a constant does not change the result, since only RowCount is read.
    ''' </summary>
    Private Function ExisteConteo() As Boolean
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            With _Tabla

                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Conteo_Documento"))
                .Selected(New TField("A", "Conteo_Tipo"))
                .Selected(New TField("A", "Conteo_id"))

                .From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)

                If .Open Then
                    If .RowCount > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ExisteConteo")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of the first _Data table into _Cols after resetting it, so any field
    ''' not listed keeps the value Initialize gives it. It expects the columns selected by
    ''' ListKey_X_Documento, including Conteo_Usuario_Aplica; Conteo_Usuario_Crea is selected there
    ''' but not copied.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Conteo_Documento = .Item("Conteo_Documento")
            _Cols.Conteo_Tipo = .Item("Conteo_Tipo")
            _Cols.Conteo_id = .Item("Conteo_id")
            _Cols.Conteo_Fecha = .Item("Conteo_Fecha")
            _Cols.Conteo_Estado = .Item("Conteo_Estado")
            _Cols.Conteo_Fecha_Aplica = .Item("Conteo_Fecha_Aplica")
            _Cols.Conteo_Usuario_Aplica = .Item("Conteo_Usuario_Aplica")

        End With

    End Sub
    ''' <summary>
    ''' Returns the next Conteo_id within one company, branch, document and type: the stored maximum
    ''' plus 1, or 1 when none exists. Example: ids 1, 2 and 4 give 5, and a document with no count
    ''' yet gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long


        Dim pConsultaMaximo As New TQuery(_Transaccion.Conexion)

        With pConsultaMaximo
            .Selected(New TMax(New TField("A", "Conteo_id"), "Maximo"))
            .From(New TFrom("Inv_Conteo_Entrada_Encabezado", "A", True))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Documento))
            .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Tipo))

            If .Open Then

                ' MAX over no rows still returns one row whose value is NULL, which is why the
                ' empty case is tested with IsDBNull rather than by row count.
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0)("Maximo") + 1
                End If

            End If
        End With

        ' A failed query raises an error instead of returning an id.
        _MsgError = pConsultaMaximo.MSG_Error
        Throw New Exception(pConsultaMaximo.MSG_Error)

    End Function
#Region "Eliminar detalles de Conteo"

    ''' <summary>
    ''' Deletes the header row with the full key. On an exception the catch records the message but
    ''' has no Return, so the function yields its default False, which Remove treats as a failure.
    ''' </summary>
    Private Function Eliminar_Encabezado() As Boolean
        Try

            Dim pTable As New TDelete(_Transaccion.Conexion)
            With pTable

                .Table = "INV_Conteo_Entrada_Encabezado"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Documento))
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Tipo))
                .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Eliminar_Encabezado")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Save_Msg(Me, ex.Message, "Eliminar_Encabezado")
        End Try


    End Function
    ''' <summary>
    ''' Deletes every detail line of the count, including those in state "BO"; on an exception it
    ''' yields the default False, as Eliminar_Encabezado does.
    ''' </summary>
    Private Function Eliminar_Detalle() As Boolean
        Try

            Dim pTable As New TDelete(_Transaccion.Conexion)
            With pTable
                .Table = "INV_Conteo_Entrada_Detalle"

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Documento))
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Tipo))
                .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Eliminar_Detalle")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Save_Msg(Me, ex.Message, "Eliminar_Detalle")
        End Try


    End Function

#End Region
#Region "Detalle Lote"

    ''' <summary>
    ''' Inserts every DataMatrix row as a lot line of the count in _Cols, keeping each row's own
    ''' Articulo_id. With no DataMatrix table, or an empty one, nothing is written and True is
    ''' returned. This method does not create missing Articulo_Lote rows. A failed insert throws
    ''' with the SQL text, and rows already inserted are undone only by the caller's RollBack, as in
    ''' Detalle_Actualizar_Cantidad.
    ''' </summary>
    Private Function Insertar_ConteoEntrada_Detalle_Lote(pUsuarioId As Integer) As Boolean
        Try

            If _Data.Tables.Contains("DataMatrix") AndAlso _Data.Tables("DataMatrix").Rows.Count > 0 Then
                Dim pInsertLote As New TInsert(_Transaccion.Conexion)
                For Each Item As DataRow In _Data.Tables("DataMatrix").Rows
                    With pInsertLote
                        .Clear()
                        .Table = "INV_Conteo_Entrada_Detalle_lote"
                        .Into("Emp_Id", _Cols.Emp_id)
                        .Into("Suc_id", _Cols.Suc_id)
                        .Into("Conteo_Tipo", _Cols.Conteo_Tipo)
                        .Into("Conteo_Documento", _Cols.Conteo_Documento)
                        .Into("Conteo_id", _Cols.Conteo_id)
                        .Into("Articulo_id", Item("Articulo_id"))
                        .Into("Lote_Numero", Item("Lote"))
                        .Into("Lote_Cantidad", Item("Cantidad"))
                        .Into("Lote_Vence", Item("Vence"))
                        Dim _FechaVence As Date = Date.Parse(Item("Fecha_Vencimiento").ToString()).ToShortDateString()
                        .Into("Lote_Fecha_Vencimiento", _FechaVence)
                        .Into("Usuario_Id", pUsuarioId)
                        .Into("Fecha_Actualizacion", Now)
                        If Not .Execute() Then
                            Throw New Exception("Insertar_ConteoEntrada_Detalle_Lote " & .MSG_Error & " " & .SQL)
                        End If
                    End With
                Next

            End If
            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes lot lines of the current count. An empty pArticulo_Id, the default, removes the lots
    ''' of every article; a non-empty one removes only that article's. Failures are thrown with the
    ''' SQL text and end as False with the message in _MsgError.
    ''' </summary>
    Private Function Eliminar_ConteoEntrada_Detalle_Lote(Optional pArticulo_Id As String = "") As Boolean
        Try
            Dim pDelete As New TDelete(_Transaccion.Conexion)
            With pDelete
                .Table = "INV_Conteo_Entrada_Detalle_lote"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Documento))
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Tipo))
                .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                If pArticulo_Id <> "" Then
                    .Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
                End If
                If .Execute() Then
                    Return True
                Else
                    Throw New Exception("Eliminar_ConteoEntrada_Detalle_Lote " & .MSG_Error & " " & .SQL)
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Replaces the lots of one article with the rows of DataMatrix. When _Data has no DataMatrix
    ''' table, nothing happens and True is returned; an existing but empty table still deletes the
    ''' article's lots and inserts none. Each row first gets an Articulo_Lote row if
    ''' Existe_Articulo_Lote finds none. No transaction is opened here.
    ''' </summary>
    Public Function ConteoEntrada_Actualiza_Detalle_Lote(pArticulo_Id As String, pUsuarioId As Integer) As Boolean
        Try
            If _Data.Tables.Contains("DataMatrix") Then
                Dim pTabla As New TDelete(_Transaccion.Conexion)
                With pTabla
                    .Table = "INV_Conteo_Entrada_Detalle_lote"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                    .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Tipo))
                    .Where(New TField("Conteo_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Documento))
                    .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                    .Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

                    If .Execute() Then
                        'insertar
                        Dim pInsert As New TInsert(_Transaccion.Conexion)
                        For Each Elem As DataRow In _Data.Tables("DataMatrix").Rows

                            ' Existe_Articulo_Lote also returns False when its query fails, so a
                            ' failed check leads to an insert attempt, whose error then ends the
                            ' method.
                            If Not Existe_Articulo_Lote(Elem("Articulo_id").ToString, Elem("Lote").ToString) Then
                                'insertar el articulo_lote
                                pInsert.Clear()
                                pInsert.Table = "Articulo_Lote"
                                pInsert.Into("Emp_Id", _Cols.Emp_id)
                                pInsert.Into("Articulo_Id", Elem("Articulo_id"))
                                pInsert.Into("Lote_Numero", Elem("Lote"))
                                pInsert.Into("Lote_Estado", 1)
                                Dim _FechaVenceLote As Date = Date.Parse(Elem("Fecha_Vencimiento").ToString()).ToShortDateString()
                                pInsert.Into("Lote_Fecha_Vencimiento", _FechaVenceLote)
                                pInsert.Into("Lote_Fecha_Ingreso", Now)
                                If Not pInsert.Execute() Then
                                    Throw New Exception("Insertar_Articulo_Lote " & pInsert.MSG_Error & " " & pInsert.SQL)
                                End If
                            End If


                            pInsert.Clear()
                            pInsert.Table = "INV_Conteo_Entrada_Detalle_lote"
                            pInsert.Into("Emp_Id", _Cols.Emp_id)
                            pInsert.Into("Suc_id", _Cols.Suc_id)
                            pInsert.Into("Conteo_Tipo", _Cols.Conteo_Tipo)
                            pInsert.Into("Conteo_Documento", _Cols.Conteo_Documento)
                            pInsert.Into("Conteo_id", _Cols.Conteo_id)
                            pInsert.Into("Articulo_id", Elem("Articulo_id"))
                            pInsert.Into("Lote_Numero", Elem("Lote"))
                            pInsert.Into("Lote_Cantidad", Elem("Cantidad"))
                            pInsert.Into("Lote_Vence", Elem("Vence"))
                            Dim _FechaVence As Date = Date.Parse(Elem("Fecha_Vencimiento").ToString()).ToShortDateString()
                            pInsert.Into("Lote_Fecha_Vencimiento", _FechaVence)
                            pInsert.Into("Usuario_Id", pUsuarioId)
                            pInsert.Into("Fecha_Actualizacion", Now)
                            If Not pInsert.Execute() Then
                                Throw New Exception("ConteoEntrada_Actualiza_Detalle_Lote " & pInsert.MSG_Error & " " & pInsert.SQL)
                            End If
                        Next
                    Else
                        Throw New Exception("ConteoEntrada_Actualiza_Detalle_Lote " & pTabla.MSG_Error & " " & pTabla.SQL)
                    End If
                End With
            End If

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Funciones Auxiliares"

    ''' <summary>
    ''' Performs the same equivalence lookup as Obtener_Equivalente but catches its own errors;
    ''' every failure path returns pArt_id unchanged. Its company filter uses the Emp_Id column
    ''' without a table alias.
    ''' </summary>
    Private Function Determina_Equivalente(pEmp_id As Integer, pArt_id As String) As String
        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            With _Q
                .Selected(New TField("A", "Articulo_Id"))
                .From(New TFrom("Articulo_Equivalente", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                .Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

                If .Open Then
                    If .RowCount > 0 Then
                        Return .Data.Rows(0)("Articulo_Id")
                    Else
                        ' Assigning to the function name sets the result; execution then reaches
                        ' End Function and returns pArt_id.
                        Determina_Equivalente = pArt_id
                    End If
                Else
                    Me._MsgError = .MSG_Error
                    Return pArt_id

                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return pArt_id
        End Try

    End Function
    ''' <summary>
    ''' Copies the first row of the first _Data table, as produced by Scaneo, into _ColsDetalle
    ''' after resetting it. It copies the key fields other than Conteo_Tipo, plus article name,
    ''' quantity, state and decimals, so Conteo_Tipo keeps the value Initialize gives it.
    ''' </summary>
    Protected Sub Record_Load_Detalle()
        _ColsDetalle.Initialize()

        With _Data.Tables(0).Rows(0)
            _ColsDetalle.Emp_id = .Item("Emp_id")
            _ColsDetalle.Suc_id = .Item("Suc_id")
            _ColsDetalle.Conteo_Documento = .Item("Conteo_Documento")
            _ColsDetalle.Conteo_id = .Item("Conteo_id")
            _ColsDetalle.Articulo_id = .Item("Articulo_id")
            _ColsDetalle.Articulo_Nombre = .Item("Articulo_Nombre")
            _ColsDetalle.Detalle_Cantidad_Conteo = .Item("Detalle_Cantidad_Conteo")
            _ColsDetalle.Detalle_Estado = .Item("Detalle_Estado")
            _ColsDetalle.Articulo_Decimales = .Item("Articulo_Decimales")
        End With
        Return

    End Sub
    ''' <summary>
    ''' Loads the detail lines of the count in _Cols into _Cols.Detalle, not into _Data, with
    ''' article name and decimals from Articulo_Info and the three position columns from
    ''' Articulo_X_Bodega. Rows are sorted by positions A1, A2 and A3, then by name. There is no
    ''' state filter, so "BO" lines are included, and a line whose article has no Articulo_X_Bodega
    ''' row for the branch is dropped by the join conditions.
    ''' </summary>
    Protected Function Determinar_Detalle() As Boolean

        Dim _Query As New TQuery(_Transaccion.Conexion)
        With _Query
            .Selected(New TField("A", "Emp_id"))
            .Selected(New TField("A", "Suc_id"))
            .Selected(New TField("A", "Conteo_Documento"))
            .Selected(New TField("A", "Conteo_Tipo"))
            .Selected(New TField("A", "Conteo_id"))
            .Selected(New TField("A", "Articulo_id"))
            .Selected(New TField("B", "Articulo_Nombre"))
            .Selected(New TField("A", "Detalle_Cantidad_Conteo", "Detalle_Cantidad_Conteo"))
            .Selected(New TField("A", "Detalle_Estado", "Detalle_Estado"))
            .Selected(New TField("B", "Articulo_Decimales"))
            .Selected(New TField("C", "AxB_Posicion_A1"))
            .Selected(New TField("C", "AxB_Posicion_A2"))
            .Selected(New TField("C", "AxB_Posicion_A3"))

            .From(New TFrom("Articulo_Info", "B", True))
            .From(New TFrom("INV_Conteo_Entrada_Detalle", "A", True))
            .From(New TFrom("Articulo_X_Bodega", "C", True))

            .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, _Cols.Emp_id)
            '-- Se pasan el Where en un orden menor al de los filtros
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, _Cols.Suc_id)
            .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, _Cols.Conteo_Documento)
            .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, _Cols.Conteo_Tipo)
            .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, _Cols.Conteo_id)
            .Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            '-- Se utiliza un alias de tablas para que sean menos de 6 caracteres
            .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            .Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            .Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

            .OrdenBy(New TField("C", "AxB_Posicion_A1"), TipoOrden.Ascendente)
            .OrdenBy(New TField("C", "AxB_Posicion_A2"), TipoOrden.Ascendente)
            .OrdenBy(New TField("C", "AxB_Posicion_A3"), TipoOrden.Ascendente)
            .OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)


            If .Open Then

                ' The dataset is created on first use, and its tables are cleared on later calls,
                ' so _Cols.Detalle holds only the latest result.
                If _Cols.Detalle Is Nothing Then
                    _Cols.Detalle = New DataSet
                End If
                _Cols.Detalle.Tables.Clear()
                _Cols.Detalle.Tables.Add(.Data)
                Return True
            Else
                Save_Msg(Me, .MSG_Error, "Determinar_Detalle")
                _MsgError = .MSG_Error
                Return False
            End If
        End With
    End Function
    ''' <summary>
    ''' Returns the stored Conteo_Estado of the count in _Cols, or "" when the row is missing or the
    ''' query fails. A failed query is not logged here; only an exception is.
    ''' </summary>
    Private Function ValidaEstado_Conteo() As String
        Try
            Dim odtsos As New TQuery(_Transaccion.Conexion)
            With odtsos
                .Selected(New TField("A", "Conteo_Estado"))
                .From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Conteo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                .Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Documento))
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_Tipo))

                If .Open Then
                    If .RowCount > 0 Then
                        ' A null Conteo_Estado cannot convert to String, so it throws and ends in
                        ' the catch, which returns "".
                        Return .Data.Rows(0)("Conteo_Estado")
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Reports whether Articulo_Lote already holds the lot for the article in company _Cols.Emp_id,
    ''' which is why Detalle_Insertar sets _Cols.Emp_id before calling it. A failed query also
    ''' returns False.
    ''' </summary>
    Private Function Existe_Articulo_Lote(pArticulo As String, pLoteNumero As String) As Boolean


        Try
            Dim pTable As New TQuery(_Transaccion.Conexion)
            With pTable
                .Selected(New TField("A", "Articulo_Id", "Id"))
                .From(New TFrom("Articulo_Lote", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))
                .Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TValue(pLoteNumero))

                If .Open Then
                    Return .RowCount > 0
                Else
                    Save_Msg(Me, .MSG_Error, "Existe_Articulo_Lote")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Existe_Articulo_Lote")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Values stored in Conteo_Tipo. Detalle_Escanear and Detalle_Lista use them to choose the
    ''' order-detail table that is joined as C.
    ''' </summary>
    Public Structure Tipo_Conteo
        Public Const Local As Integer = 0
        Public Const Cedi As Integer = 1
        Public Const Extranjero As Integer = 2
    End Structure

End Class
