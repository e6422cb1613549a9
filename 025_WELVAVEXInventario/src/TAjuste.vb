' Creates, loads, edits, removes and applies production adjustments. Each adjustment records the
' finished goods of one warehouse, the components they consumed and the component lots used.
' ListKey, List and ListaXFechas load header and detail rows into _Data. Insert, Modify, Remove
' and Aplicar write those rows back, keying every table by the company, branch, warehouse and
' adjustment number held in _Cols. Modify, Remove and Aplicar first re-read the stored state
' through ValidaEstadoAjuste, and every detail write first loads currency data through
' Cargar_Moneda. Aplicar also queues an inventory inflow per finished good and outflows per
' component and lot through TColaInventario. Option Strict Off lets the many DataRow items be
' assigned to typed fields and used in arithmetic without explicit casts.
Option Strict Off

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports Welvavex.Parametros
Imports WELVAVEX.Seguridad
''' <summary>
''' A production inventory adjustment. It has one header row in Ajuste_Produccion_Encabezado plus
''' detail, composition and lot rows, all keyed by Emp_Id, Suc_Id, Bodega_Id and Ajuste_Id. Modify
''' and Aplicar work on the "Encabezado" and "Detalle" tables held in _Data.
''' </summary>
Public Class TAjuste : Inherits TManagerTable
#Region "Variables"

    ''' <summary>
    ''' Holds the key that every query, update and delete here filters on, plus the header values
    ''' Record_Load copies in. Several read methods call Initialize on it when they find no rows,
    ''' which also wipes the key the caller set.
    ''' </summary>
    Private _Cols As New TRegAjuste
    Private _GenerarDetalle As Boolean = False
    ''' <summary>
    ''' Company parameters holding the local and dollar currency codes. Only Cargar_Moneda assigns
    ''' it, and each detail, composition and queue-time insert reads it when it converts
    ''' Ajuste_Costo.
    ''' </summary>
    Private _ParamEmpresa As TRegParamEmpresa
    ''' <summary>
    ''' Exchange-rate helper, recreated by every Cargar_Moneda call. Its Col.Monto is both passed to
    ''' Aplica_Cambio and stored as Ajuste_Tipo_Cambio, so each row's stored rate is the one its
    ''' dollar cost was computed with.
    ''' </summary>
    Private _Moneda_Tipo_Cambio As TMonedaCambio
#End Region

    ''' <summary>
    ''' The connection goes to TManagerTable, which supplies the _Transaccion, _Data, _MsgError and
    ''' _Eof members this class uses throughout.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "Propiedades"
    ''' <summary>
    ''' Callers set Emp_Id, Suc_Id, Bodega_Id and Ajuste_Id here before ListKey, List, ListaXFechas
    ''' or Remove, because those methods read their filter from _Cols and not from _Data.
    ''' </summary>
    Public Property Col() As TRegAjuste
        Get
            Return _Cols
        End Get
        Set(value As TRegAjuste)
            _Cols = value
        End Set
    End Property

    Public Property GenerarDetalle() As Boolean
        Get
            Return _GenerarDetalle
        End Get
        Set(value As Boolean)
            _GenerarDetalle = value
        End Set
    End Property
#End Region

#Region "Mantenimiento"

    ''' <summary>
    ''' Creates a new adjustment from the tables in _Data. The header's own Ajuste_Id is replaced by
    ''' the next number for its warehouse. Any failing step makes Insert return False with _MsgError
    ''' set, after RollBack has been called on the transaction.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try
            ' Every step runs in one transaction. A failing step leaves its message in _MsgError,
            ' and the throw carries that message to the rollback below.
            _Transaccion.BeginTransaction()

            ' The header goes first because it assigns Ajuste_Id, which the detail, composition
            ' and lot rows all take from _Cols.
            If Not Insertar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If

            ' Runs with the Ajuste_Id just assigned and numbers the detail lines from 1 in row
            ' order.
            If Not Insertar_Detalle() Then
                Throw New Exception(_MsgError)
            End If

            ' Composition rows take Detalle_Id from their source rows, so those values must match
            ' the 1..n numbers that Insertar_Detalle has just written.
            If Not Insertar_Detalle_Composicion() Then
                Throw New Exception(_MsgError)
            End If

            ' The lot table is read as the fourth table of _Data. If that table is not there, the
            ' step throws inside the helper, returns False, and the whole insert is rolled back.
            If Not Insert_DS_Composicion_Lote() Then
                Throw New Exception(_MsgError)
            End If

            ' Reached only when all four steps returned True.
            _Transaccion.Commit()

            Insert = True
        Catch ex As Exception
            ' Logs with ex.Source as the location, while Modify and Remove pass their own method
            ' name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Insert = False
        End Try

    End Function

    ''' <summary>
    ''' Saves edits to an existing adjustment. It reads the key from the first "Encabezado" row and
    ''' refuses an adjustment that is already "AP" or no longer exists. It then replaces all detail,
    ''' composition and lot rows and updates the header columns from that same row. The key columns
    ''' are used only in the WHERE clause and are not changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim dr As DataRow
            Dim qUpdate As TUpdate
            Dim vEstado As String
            ' The transaction begins before the state check, so a rejected state ends in the Catch
            ' block's RollBack.
            _Transaccion.BeginTransaction()

            ' Expects a loaded "Encabezado" table. The key for every following step comes from its
            ' first row.
            If IsNothing(_Data.Tables("Encabezado").Rows(0)) = False Then
                dr = _Data.Tables("Encabezado").Rows(0)

                ' Copying the key into _Cols lets ValidaEstadoAjuste, BorrarDetalle and the insert
                ' helpers target this adjustment, since all of them read _Cols.
                _Cols.Emp_Id = dr.Item("Emp_Id")
                _Cols.Suc_Id = dr.Item("Suc_Id")
                _Cols.Bodega_Id = dr.Item("Bodega_Id")
                _Cols.Ajuste_Id = dr.Item("Ajuste_Id")
                _Cols.Usuario_Id = dr.Item("Usuario_Id")

                ' The state is checked inside the transaction, after the key is set. A non-empty
                ' result becomes the exception message, which the caller then sees in _MsgError.
                vEstado = ValidaEstadoAjuste()
                If vEstado <> "" Then
                    Throw New Exception(vEstado)
                End If

                ' Loaded before the detail is rewritten, because each detail row stores a dollar
                ' cost and a rate taken from it.
                Cargar_Moneda()

                ' The whole detail set is deleted and written again, not updated row by row.
                If BorrarDetalle() Then

                    ' Detalle_Id restarts at 1 here, so lines removed or reordered in the Detalle
                    ' table get new consecutive numbers.
                    If Not Insertar_Detalle() Then
                        ' The message left by Insertar_Detalle is carried to the rollback below.
                        Throw New Exception(_MsgError)
                    End If

                    ' The composition set was removed by BorrarDetalle, so every row of the source
                    ' table is inserted again rather than matched to an old row.
                    If Not Insertar_Detalle_Composicion(dr, False) Then
                        Throw New Exception(_MsgError)
                    End If

                    ' The lots removed by BorrarDetalle are written again from the fourth table of
                    ' _Data.
                    If Not Insert_DS_Composicion_Lote() Then
                        Throw New Exception(_MsgError)
                    End If

                    ' The header update runs on the same connection as the detail writes, so it
                    ' belongs to the same transaction.
                    qUpdate = New TUpdate(_Transaccion.Conexion)

                    With qUpdate
                        .Table = "Ajuste_Produccion_Encabezado"
                        .SetValue("Usuario_Id", New TValue(dr.Item("Usuario_Id")))
                        .SetValue("Ajuste_Fecha", New TValue(dr.Item("Ajuste_Fecha")))
                        ' The applied and voided dates and users are copied from the row
                        ' unchanged, so Modify does not itself mark an adjustment as applied or
                        ' voided.
                        .SetValue("Ajuste_Fecha_Aplicado", New TValue(dr.Item("Ajuste_Fecha_Aplicado")))
                        .SetValue("Ajuste_Fecha_Anulado", New TValue(dr.Item("Ajuste_Fecha_Anulado")))
                        .SetValue("Ajuste_Fecha_Ingreso", New TValue(dr.Item("Ajuste_Fecha_Ingreso")))
                        .SetValue("Ajuste_Comentario", New TValue(dr.Item("Ajuste_Comentario")))
                        .SetValue("Ajuste_Estado", New TValue(dr.Item("Ajuste_Estado")))
                        .SetValue("Ajuste_Usuario_Anula", New TValue(dr.Item("Ajuste_Usuario_Anula")))
                        .SetValue("Ajuste_Usuario_Aplica", New TValue(dr.Item("Ajuste_Usuario_Aplica")))

                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                        .Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))

                        ' This is the only Commit in Modify. Any earlier failure has already
                        ' thrown into the Catch block.
                        If .Execute() Then
                            _Transaccion.Commit()
                            Modify = True
                        Else
                            Save_Msg(Me, qUpdate.MSG_Error, "Modify")
                            _MsgError = qUpdate.MSG_Error
                            _Transaccion.RollBack()
                            Modify = False
                        End If
                    End With
                Else
                    _MsgError = "No hay Encabezado"
                    _Transaccion.RollBack()
                    Modify = False
                End If
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the adjustment whose key is already in _Cols, detail tables first and header last.
    ''' An applied adjustment, or one that no longer exists, is not removed, and the reason is
    ''' returned through _MsgError.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim qDelete As TDelete
            Dim vEstado As String
            ' Unlike Modify, Remove does not read the key from _Data. The caller must have set the
            ' four key fields in Col, or loaded them with List.
            vEstado = ValidaEstadoAjuste()
            If vEstado <> "" Then
                Throw New Exception(vEstado)
            End If
            ' When BorrarDetalle fails it leaves its message in _MsgError, and Remove returns
            ' False without touching the header.
            If BorrarDetalle() Then
                ' The header is deleted only after its composition, lot and detail rows are gone.
                qDelete = New TDelete(_Transaccion.Conexion)
                With qDelete
                    .Table = "Ajuste_Produccion_Encabezado"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                    .Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                    If .Execute() Then
                        Remove = True
                    Else
                        ' A failed header delete is raised as an exception so that the Catch block
                        ' logs it and copies it to _MsgError.
                        Throw New Exception(qDelete.MSG_Error)
                    End If
                End With
            Else
                Remove = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one adjustment by the key in _Cols for editing. The header becomes table "Encabezado"
    ''' and the detail is added after it. Unlike List, it does not call Record_Load, so _Cols keeps
    ''' the caller's key and is not refreshed from the row.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim qQuery As New TQuery(_Transaccion.Conexion)

            With qQuery
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Ajuste_Id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Ajuste_Fecha"))
                .Selected(New TField("A", "Ajuste_Fecha_Aplicado"))
                .Selected(New TField("A", "Ajuste_Fecha_Anulado"))
                .Selected(New TField("A", "Ajuste_Fecha_Ingreso"))
                .Selected(New TField("A", "Ajuste_Comentario"))
                .Selected(New TField("A", "Ajuste_Estado"))
                .Selected(New TField("A", "Ajuste_Usuario_Anula"))
                .Selected(New TField("A", "Ajuste_Usuario_Aplica"))

                .From(New TFrom("Ajuste_Produccion_Encabezado", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False

                        ' Clear runs only after a successful query that found rows. A lookup that
                        ' finds nothing, or fails, never reaches it.
                        Clear()

                        ' The query data is copied and renamed to "Encabezado", the name Modify,
                        ' Aplicar and Insertar_Encabezado use to look it up.
                        Dim qData As DataTable = qQuery.Data.Copy
                        qData.TableName = "Encabezado"
                        _Data.Tables.Add(qData)

                        ' The detail is added as the next table after the header.
                        _Data.Tables.Add(ListarDetalle)

                        ListKey = True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' When no header row is found, _Cols is also reset, so the key the caller
                        ' set is lost.
                        _Cols.Initialize()
                        ' A missing adjustment returns False with "No hay datos" in _MsgError and
                        ' _Eof set to True, so callers can tell "not found" apart from a query
                        ' error.
                        ListKey = False
                    End If
                Else
                    ' A query failure leaves _Eof and _Cols unchanged and reports the query's own
                    ' error text.
                    Save_Msg(Me, qQuery.MSG_Error, "ListKey")
                    _MsgError = qQuery.MSG_Error
                    ListKey = False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Loads the adjustment whose key is in _Cols, as ListKey does. Here, though, the header table
    ''' is added without a copy or a rename, and _Cols is refreshed from it through Record_Load.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim qQuery As New TQuery(_Transaccion.Conexion)
            With qQuery
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Ajuste_Id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Ajuste_Fecha"))
                .Selected(New TField("A", "Ajuste_Fecha_Aplicado"))
                .Selected(New TField("A", "Ajuste_Fecha_Anulado"))
                .Selected(New TField("A", "Ajuste_Fecha_Ingreso"))
                .Selected(New TField("A", "Ajuste_Comentario"))
                .Selected(New TField("A", "Ajuste_Estado"))
                .Selected(New TField("A", "Ajuste_Usuario_Anula"))
                .Selected(New TField("A", "Ajuste_Usuario_Aplica"))

                .From(New TFrom("Ajuste_Produccion_Encabezado", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))


                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False

                        Clear()
                        _Data.Tables.Add(qQuery.Data)
                        _Data.Tables.Add(ListarDetalle)
                        ' Record_Load reads the first table, which here is the header query
                        ' result.
                        Record_Load()

                        List = True
                    Else
                        _Eof = True
                        ' An empty result clears _MsgError instead of setting a message, so an
                        ' empty message together with False means the adjustment was not found.
                        _MsgError = ""
                        _Cols.Initialize()
                        List = False
                    End If
                Else
                    Save_Msg(Me, qQuery.MSG_Error, "List")
                    _MsgError = qQuery.MSG_Error
                    List = False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per component of each finished good in the given adjustment, with the names
    ''' of both articles. The key comes from the parameters, not _Cols. The method calls Clear and
    ''' adds its result to this instance's _Data, the same DataSet that ListKey fills.
    ''' </summary>
    Public Function ComposicionList(pEmpresa As Integer, pSucId As Integer, pBodegaId As Integer, pAjuste As Integer) As DataSet
        Try
            Dim qQuery As New TQuery(_Transaccion.Conexion)
            With qQuery
                .Selected(New TField("D", "Emp_ID"))
                .Selected(New TField("D", "Suc_ID"))
                .Selected(New TField("D", "Bodega_ID"))
                .Selected(New TField("D", "Ajuste_ID"))
                .Selected(New TField("D", "Ajuste_Costo"))
                .Selected(New TField("D", "Articulo_ID"))
                .Selected(New TField("D", "Ajuste_Cantidad"))
                .Selected(New TField("AC", "Articulo_Nombre"))
                .Selected(New TField("C", "Articulo_Id_Primario"))
                .Selected(New TField("AP", "Articulo_Nombre", "Articulo_Primario"))
                .Selected(New TField("C", "Ajuste_Composicion_Cantidad"))
                .Selected(New TField("AC", "Articulo_Codigo_Principal"))
                .Selected(New TField("AP", "Articulo_Codigo_Principal", "Primario_Codigo_Principal"))

                ' The four sources are joined through the Where conditions below. A detail row
                ' with no composition row, or with no matching article, therefore does not appear.
                .From(New TFrom("Ajuste_Produccion_Detalle", "D", True))
                .From(New TFrom("Ajuste_Produccion_Detalle_Composicion", "C", True))
                .From(New TFrom("Articulo", "AC", True))
                .From(New TFrom("Articulo", "AP", True))

                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
                .Where(New TField("D", "Bodega_ID"), OperadoresFiltros.Igual, New TValue(pBodegaId))
                .Where(New TField("D", "Ajuste_ID"), OperadoresFiltros.Igual, New TValue(pAjuste))

                ' Composition rows match the detail by company, branch, warehouse, article and adjustment. AP
                ' resolves the component article, and its name and code come back as
                ' Articulo_Primario and Primario_Codigo_Principal.
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
                .Where(New TField("D", "Bodega_Id"), OperadoresFiltros.Igual, New TField("C", "Bodega_Id"))
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("AC", "Emp_Id"))
                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AC", "Articulo_Id"))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("AP", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id_Primario"), OperadoresFiltros.Igual, New TField("AP", "Articulo_Id"))

                ' Without this condition, a composition row would pair with detail rows of every
                ' adjustment in the same warehouse that used the same article.
                .Where(New TField("C", "Ajuste_ID"), OperadoresFiltros.Igual, New TField("D", "Ajuste_ID"))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False

                        Clear()
                        _Data.Tables.Add(qQuery.Data)

                        ' Returns this instance's own DataSet. Each detail row appears once per
                        ' component.
                        ComposicionList = _Data
                    Else
                        _Eof = True
                        _MsgError = ""
                        ' An empty result also resets _Cols, even though this method takes its key
                        ' from the parameters.
                        _Cols.Initialize()
                        ComposicionList = Nothing
                    End If
                Else
                    Save_Msg(Me, qQuery.MSG_Error, "ComposicionList")
                    _MsgError = qQuery.MSG_Error
                    ComposicionList = Nothing
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ComposicionList = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Lists the adjustment headers of the warehouse in _Cols whose Ajuste_Fecha falls in the given
    ''' range, with the warehouse name joined from Bodega. _Cols.Estado acts as a filter, so the
    ''' caller must set it before calling.
    ''' </summary>
    Public Function ListaXFechas(ByVal pFechaDesde As Date, ByVal pFechaHasta As Date) As Boolean
        Try
            Dim qQuery As New TQuery(_Transaccion.Conexion)
            With qQuery
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("B", "Bodega_Nombre"))
                ' Ajuste_Id and Ajuste_Fecha come back under the aliases Id and Fecha.
                .Selected(New TField("A", "Ajuste_Id", "Id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Ajuste_Fecha", "Fecha"))
                .Selected(New TField("A", "Ajuste_Fecha_Aplicado"))
                .Selected(New TField("A", "Ajuste_Fecha_Anulado"))
                .Selected(New TField("A", "Ajuste_Fecha_Ingreso"))
                .Selected(New TField("A", "Ajuste_Comentario"))
                .Selected(New TField("A", "Ajuste_Estado"))
                .Selected(New TField("A", "Ajuste_Usuario_Anula"))
                .Selected(New TField("A", "Ajuste_Usuario_Aplica"))

                .From(New TFrom("Ajuste_Produccion_Encabezado", "A", True))
                ' Bodega is matched on company, branch and warehouse below, so an adjustment with
                ' no matching Bodega row is not listed.
                .From(New TFrom("Bodega", "B", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                ' "TO" lists every state. Any other value filters by that state.
                If _Cols.Estado <> "TO" Then
                    .Where(New TField("A", "Ajuste_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
                End If
                ' Both date bounds are inclusive. If Ajuste_Fecha holds a time later than
                ' pFechaHasta on the same day, that row is left out.
                .Where(New TField("A", "Ajuste_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
                .Where(New TField("A", "Ajuste_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFechaHasta))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
                ' Highest adjustment number first.
                .OrdenBy("A", "Ajuste_Id", TipoOrden.Descendente)

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False

                        Clear()
                        ' The table keeps the aliased column names, so code reading this list
                        ' finds Id and Fecha rather than Ajuste_Id and Ajuste_Fecha.
                        _Data.Tables.Add(qQuery.Data)
                        ListaXFechas = True
                    Else
                        _Eof = True
                        _MsgError = ""
                        ' An empty range resets _Cols, including Estado and the warehouse key, so
                        ' the caller must set them again before the next call.
                        _Cols.Initialize()
                        ListaXFechas = False
                    End If
                Else
                    Save_Msg(Me, qQuery.MSG_Error, "ListaXFechas")
                    ListaXFechas = False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListaXFechas = False
        End Try
    End Function

    ''' <summary>
    ''' Applies an adjustment loaded into the "Encabezado" and "Detalle" tables. After the state
    ''' check, it deletes the detail and rewrites it through Insertar_Detalle_Cola, which also
    ''' queues every stock movement. It then stamps the application time on the header. The header
    ''' update leaves out Ajuste_Fecha_Anulado, Ajuste_Fecha_Ingreso and Ajuste_Usuario_Anula, so
    ''' those keep their stored values.
    ''' </summary>
    Public Function Aplicar() As Boolean
        Dim qUpdate As TUpdate
        Dim dr As DataRow
        Dim vEstado As String
        Try
            If IsNothing(_Data.Tables("Encabezado").Rows(0)) = False Then
                dr = _Data.Tables("Encabezado").Rows(0)

                ' The key comes from the loaded header row, so _Cols does not need to be set
                ' beforehand.
                _Cols.Emp_Id = dr.Item("Emp_Id")
                _Cols.Suc_Id = dr.Item("Suc_Id")
                _Cols.Bodega_Id = dr.Item("Bodega_Id")
                _Cols.Ajuste_Id = dr.Item("Ajuste_Id")
                ' A null applying user falls back to 3 in _Cols. The inventory queue entries
                ' receive that value, but the header update below writes the row's own value.
                _Cols.Usuario_Aplica = IIf(IsDBNull(dr.Item("Ajuste_Usuario_Aplica")), 3, dr.Item("Ajuste_Usuario_Aplica"))

                ' An adjustment already in state "AP" stops here, before any row is deleted or
                ' queued.
                vEstado = ValidaEstadoAjuste()
                If vEstado <> "" Then
                    Throw New Exception(vEstado)
                End If
                Cargar_Moneda()
                ' If BorrarDetalle fails, Aplicar returns False with the message BorrarDetalle
                ' left.
                If BorrarDetalle() Then
                    ' Rewrites the detail and, in the same pass, queues the stock movements for
                    ' the finished goods, components and lots.
                    If Insertar_Detalle_Cola() Then
                        qUpdate = New TUpdate(_Transaccion.Conexion)
                        With qUpdate
                            .Table = "Ajuste_Produccion_Encabezado"

                            .SetValue("Usuario_Id", New TValue(dr.Item("Usuario_Id")))
                            .SetValue("Ajuste_Fecha", New TValue(dr.Item("Ajuste_Fecha")))
                            ' The application time is the local clock at this call.
                            .SetValue("Ajuste_Fecha_Aplicado", New TValue(Now))
                            .SetValue("Ajuste_Comentario", New TValue(dr.Item("Ajuste_Comentario")))
                            ' The state is written exactly as it is in the row. This method does
                            ' not change it.
                            .SetValue("Ajuste_Estado", New TValue(dr.Item("Ajuste_Estado")))
                            .SetValue("Ajuste_Usuario_Aplica", New TValue(dr.Item("Ajuste_Usuario_Aplica")))

                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                            .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                            .Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))

                            ' Aplicar returns True once this update succeeds. The detail rows and
                            ' queue entries were written before it, on the same connection.
                            If .Execute() Then
                                Aplicar = True
                            Else
                                Save_Msg(Me, qUpdate.MSG_Error, "Aplicar")
                                _MsgError = qUpdate.MSG_Error
                                Aplicar = False
                            End If
                        End With
                    Else
                        ' Returns False with the message left by Insertar_Detalle_Cola.
                        Exit Function
                    End If
                End If
            Else
                _MsgError = "No hay Encabezado"
                Aplicar = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Aplicar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#Region "Metodos privados"
    ''' <summary>
    ''' Fills _Cols from the first row of the first table in _Data, so that table needs at least one
    ''' row. Initialize runs first, so no value from an earlier adjustment survives in fields this
    ''' method does not assign.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        ' Nulls in the optional columns become empty strings. The key columns are read without a
        ' null check.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id() = .Item("Emp_Id")
            _Cols.Suc_Id() = .Item("Suc_Id")
            _Cols.Bodega_Id() = .Item("Bodega_Id")
            _Cols.Ajuste_Id() = .Item("Ajuste_Id")
            _Cols.Usuario_Id() = .Item("Usuario_Id")
            ' IIf evaluates both branches whatever the null test gives. Here each branch is only a
            ' column read, so evaluating both has no side effect.
            _Cols.Fecha() = IIf(Not IsDBNull(.Item("Ajuste_Fecha")), .Item("Ajuste_Fecha"), "")
            _Cols.Fecha_Aplicado() = IIf(Not IsDBNull(.Item("Ajuste_Fecha_Aplicado")), .Item("Ajuste_Fecha_Aplicado"), "")
            _Cols.Fecha_Anulado() = IIf(Not IsDBNull(.Item("Ajuste_Fecha_Anulado")), .Item("Ajuste_Fecha_Anulado"), "")
            _Cols.Fecha_Ingreso() = IIf(Not IsDBNull(.Item("Ajuste_Fecha_Ingreso")), .Item("Ajuste_Fecha_Ingreso"), "")
            _Cols.Comentario() = IIf(Not IsDBNull(.Item("Ajuste_Comentario")), .Item("Ajuste_Comentario"), "")
            _Cols.Estado() = IIf(Not IsDBNull(.Item("Ajuste_Estado")), .Item("Ajuste_Estado"), "")
            _Cols.Usuario_Anula() = IIf(Not IsDBNull(.Item("Ajuste_Usuario_Anula")), .Item("Ajuste_Usuario_Anula"), "")
            _Cols.Usuario_Aplica() = IIf(Not IsDBNull(.Item("Ajuste_Usuario_Aplica")), .Item("Ajuste_Usuario_Aplica"), "")
        End With
    End Sub

    ''' <summary>
    ''' Computes the next adjustment number as MAX(Ajuste_Id) + 1 within the company, branch and
    ''' warehouse in _Cols. It runs on Insert's transaction connection, so the number is read and
    ''' the header is written in the same unit of work.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim qQuery As New TQuery(_Transaccion.Conexion)

        With qQuery
            .Selected(New TMax(New TField("A", "Ajuste_Id"), "Maximo"))
            .From(New TFrom("Ajuste_Produccion_Encabezado", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

            If .Open Then
                ' MAX over no rows is null, so the first adjustment of a warehouse gets 1. An
                ' existing maximum of 41 gives 42.
                If IsDBNull(qQuery.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return (qQuery.Data.Rows(0).Item("Maximo") + 1)
                End If
            Else
                ' A failed query throws. Insertar_Encabezado catches this and returns False, and
                ' Insert then rolls back.
                Throw New Exception(qQuery.MSG_Error)
            End If
        End With
    End Function

    ''' <summary>
    ''' Deletes every composition, lot and detail row of the adjustment keyed in _Cols and leaves
    ''' the header in place. Modify, Remove and Aplicar call it before rewriting or removing, and
    ''' each treats False as a stop with _MsgError already set.
    ''' </summary>
    Private Function BorrarDetalle() As Boolean
        ' Child tables are deleted before the detail table: composition first, then lot, then
        ' detail. Each Clear resets the table and filters before the next delete.
        Try
            Dim qDelete_Det_Comp As TDelete

            qDelete_Det_Comp = New TDelete(_Transaccion.Conexion)

            With qDelete_Det_Comp
                .Table = "Ajuste_Produccion_Detalle_Composicion"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                ' Each later delete runs only if the one before it succeeded, so a failure stops
                ' the sequence partway.
                If .Execute Then
                    .Clear()
                    .Table = "Ajuste_Produccion_Detalle_Composicion_Lote"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                    .Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                    If .Execute Then
                        .Clear()
                        .Table = "Ajuste_Produccion_Detalle"
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                        .Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                        If .Execute Then
                            BorrarDetalle = True
                        Else
                            ' All three failure branches log under the same name and copy the
                            ' error text of the same reused TDelete.
                            Save_Msg(Me, qDelete_Det_Comp.MSG_Error, "BorrarDetalle")
                            _MsgError = qDelete_Det_Comp.MSG_Error
                            BorrarDetalle = False
                        End If
                    Else
                        Save_Msg(Me, qDelete_Det_Comp.MSG_Error, "BorrarDetalle")
                        _MsgError = qDelete_Det_Comp.MSG_Error
                        BorrarDetalle = False
                    End If
                Else
                    Save_Msg(Me, qDelete_Det_Comp.MSG_Error, "BorrarDetalle")
                    _MsgError = qDelete_Det_Comp.MSG_Error
                    BorrarDetalle = False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            BorrarDetalle = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail lines of the adjustment in _Cols, with article name and main code from
    ''' Articulo_Info. It returns Nothing when there are no lines or the query fails. ListKey and
    ''' List add its result directly to _Data.
    ''' </summary>
    Private Function ListarDetalle() As DataTable
        Dim qCompuesto As TQuery
        Try
            qCompuesto = New TQuery(_Transaccion.Conexion)
            With qCompuesto
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Ajuste_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("B", "Articulo_Codigo_Principal"))
                .Selected(New TField("A", "Ajuste_Cantidad"))
                .Selected(New TField("A", "Ajuste_Existencia"))
                .Selected(New TField("A", "Ajuste_Costo"))

                .From(New TFrom("Ajuste_Produccion_Detalle", "A", True))
                .From(New TFrom("Articulo_Info", "B", True))

                ' The company filter is placed on Articulo_Info and reaches the detail through the
                ' join condition that follows it.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False

                        ' The returned table is the query's own Data, not a copy.
                        ListarDetalle = .Data
                    Else
                        _Eof = True
                        ' When there are no detail rows, _Cols is also reset and _Eof is set, and
                        ' the function returns Nothing.
                        _MsgError = "No hay detalle"
                        _Cols.Initialize()
                        ListarDetalle = Nothing
                    End If
                Else
                    Save_Msg(Me, qCompuesto.MSG_Error, "ListarDetalle")
                    ListarDetalle = Nothing
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListarDetalle = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the header from the first "Encabezado" row, replacing that row's Ajuste_Id with a
    ''' newly computed number kept in _Cols. It also loads currency data, so the rate is ready
    ''' before Insert writes any detail.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try
            Dim qInsert As New TInsert(_Transaccion.Conexion)
            If IsNothing(_Data.Tables("Encabezado").Rows(0)) = False Then
                Dim dr As DataRow = _Data.Tables("Encabezado").Rows(0)

                ' The key fields are copied to _Cols before GetNext_Identity, because that query
                ' filters on company, branch and warehouse from _Cols.
                _Cols.Emp_Id = dr.Item("Emp_Id")
                _Cols.Suc_Id = dr.Item("Suc_Id")
                _Cols.Bodega_Id = dr.Item("Bodega_Id")
                _Cols.Usuario_Id = dr.Item("Usuario_Id")
                ' The next number is counted per company, branch and warehouse, so the same
                ' Ajuste_Id can exist in other warehouses.
                _Cols.Ajuste_Id = GetNext_Identity()

                ' Loaded here because Insert does not call Cargar_Moneda itself. The composition
                ' and lot steps call it again later.
                Cargar_Moneda()

                With qInsert
                    .Table = "Ajuste_Produccion_Encabezado"
                    .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                    .Into("Ajuste_Id", New TValue(_Cols.Ajuste_Id))
                    ' Every other column, including state and the applied and voided values, is
                    ' taken from the row as given.
                    .Into("Usuario_Id", New TValue(dr.Item("Usuario_Id")))
                    .Into("Ajuste_Fecha", New TValue(dr.Item("Ajuste_Fecha")))
                    .Into("Ajuste_Fecha_Aplicado", New TValue(dr.Item("Ajuste_Fecha_Aplicado")))
                    .Into("Ajuste_Fecha_Anulado", New TValue(dr.Item("Ajuste_Fecha_Anulado")))
                    .Into("Ajuste_Fecha_Ingreso", New TValue(dr.Item("Ajuste_Fecha_Ingreso")))
                    .Into("Ajuste_Comentario", New TValue(dr.Item("Ajuste_Comentario")))
                    .Into("Ajuste_Estado", New TValue(dr.Item("Ajuste_Estado")))
                    .Into("Ajuste_Usuario_Anula", New TValue(dr.Item("Ajuste_Usuario_Anula")))
                    .Into("Ajuste_Usuario_Aplica", New TValue(dr.Item("Ajuste_Usuario_Aplica")))

                    If .Execute Then
                        Insertar_Encabezado = True
                    Else
                        Save_Msg(Me, .MSG_Error, "Insertar_Encabezado")
                        _MsgError = .MSG_Error
                        Insertar_Encabezado = False
                    End If
                End With
            Else
                _MsgError = "No hay Encabezado"
                Return (False)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insertar_Encabezado = False
        End Try
    End Function

    ''' <summary>
    ''' Writes one Ajuste_Produccion_Detalle row for each row of the "Detalle" table, under the key
    ''' in _Cols. It stops at the first failed insert, leaving that insert's message in _MsgError.
    ''' It queues no inventory entries; Insertar_Detalle_Cola is the variant used on apply.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            If Not IsNothing(_Data) Then
                Dim qInsert As New TInsert(_Transaccion.Conexion)
                ' Detalle_Id is renumbered 1..n in row order on every save. Ids in the incoming
                ' rows are not used.
                Dim vDetalleId = 1
                ' An empty Detalle table inserts nothing and still returns True.
                For Each dr As DataRow In _Data.Tables("Detalle").Rows
                    ' Clear resets the reused TInsert before each row's table and columns are set.
                    qInsert.Clear()
                    With qInsert
                        .Table = "Ajuste_Produccion_Detalle"
                        .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                        .Into("Ajuste_Id", New TValue(_Cols.Ajuste_Id))
                        .Into("Detalle_Id", New TValue(vDetalleId))
                        .Into("Articulo_Id", New TValue(dr.Item("Articulo_Id")))
                        .Into("Ajuste_Cantidad", New TValue(dr.Item("Ajuste_Cantidad")))
                        ' The incoming column is named Existencia, not Ajuste_Existencia.
                        .Into("Ajuste_Existencia", New TValue(dr.Item("Existencia")))
                        .Into("Ajuste_Costo", New TValue(dr.Item("Ajuste_Costo")))
                        ' The dollar cost uses the rate loaded by Cargar_Moneda, and that same
                        ' rate is stored in Ajuste_Tipo_Cambio.
                        .Into("Ajuste_Costo_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, dr.Item("Ajuste_Costo"))))
                        .Into("Ajuste_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))

                        If .Execute Then
                            ' The counter advances only after a successful insert, and a failure
                            ' exits the method, so the stored numbers have no gaps.
                            vDetalleId += 1
                            _MsgError = ""
                        Else
                            Save_Msg(Me, qInsert.MSG_Error, "Insertar_Detalle")
                            _MsgError = .MSG_Error
                            Insertar_Detalle = False
                            Exit Function
                        End If
                    End With
                Next
            Else
                _MsgError = "No hay Detalle"
                Insertar_Detalle = False
                Exit Function
            End If

            Insertar_Detalle = True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insertar_Detalle = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the first table of _Data by position, and its rows must carry the detail key and
    ''' composition columns used below. Emp, Suc and Bodega come from each row, while Ajuste_Id
    ''' comes from _Cols, so a newly assigned id is applied.
    ''' </summary>
    Public Function Insertar_Detalle_Composicion(Optional Dr As DataRow = Nothing, Optional Aplicar As Boolean = False) As Boolean
        Dim dr_Detalle As DataRow
        Try
            ' Currency data is reloaded on every call, so this method works even when called on
            ' its own, outside Insert or Modify.
            Cargar_Moneda()
            Dim qInsert As New TInsert(_Transaccion.Conexion)
            Dim vDetalleId = 1
            For Each dr_Detalle In _Data.Tables(0).Rows()
                qInsert.Clear()
                With qInsert
                    .Table = "Ajuste_Produccion_Detalle_Composicion"
                    .Into("Emp_Id", New TValue(dr_Detalle.Item("Emp_Id")))
                    .Into("Suc_Id", New TValue(dr_Detalle.Item("Suc_Id")))
                    .Into("Bodega_Id", New TValue(dr_Detalle.Item("Bodega_Id")))
                    .Into("Ajuste_Id", New TValue(_Cols.Ajuste_Id))
                    .Into("Detalle_Id", New TValue(dr_Detalle.Item("Detalle_Id")))
                    ' Composicion_Id runs 1..n across all rows of the table, not per detail line.
                    .Into("Composicion_Id", New TValue(vDetalleId))
                    .Into("Articulo_Id", New TValue(dr_Detalle.Item("Articulo_Id")))
                    .Into("Articulo_Id_Primario", New TValue(dr_Detalle.Item("Articulo_Id_Primario")))
                    .Into("Ajuste_Composicion_Cantidad", New TValue(dr_Detalle.Item("Ajuste_Composicion_Cantidad")))
                    ' The detail line's produced quantity and stock are repeated on every
                    ' composition row that belongs to it.
                    .Into("Ajuste_Cantidad", New TValue(dr_Detalle.Item("Ajuste_Cantidad")))
                    .Into("Ajuste_Existencia", New TValue(dr_Detalle.Item("Ajuste_Existencia")))
                    .Into("Ajuste_Costo", New TValue(dr_Detalle.Item("Ajuste_Costo")))
                    .Into("Ajuste_Costo_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, dr_Detalle.Item("Ajuste_Costo"))))
                    .Into("Ajuste_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))

                    If .Execute() Then
                        vDetalleId = vDetalleId + 1
                    Else
                        ' Unlike Insertar_Detalle, a failure here is not written to the log; only
                        ' _MsgError carries it.
                        _MsgError = qInsert.MSG_Error
                        Return (False)
                    End If
                End With
            Next dr_Detalle

            Insertar_Detalle_Composicion = True
        Catch ex As Exception
            _MsgError = ex.Message
            Insertar_Detalle_Composicion = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the fourth table of _Data by position. Each row is one lot taken from a component:
    ''' Codigo_Padre is the finished good and Articulo_Id is the component.
    ''' </summary>
    Public Function Insert_DS_Composicion_Lote(Optional Dr As DataRow = Nothing, Optional Aplicar As Boolean = False) As Boolean
        Try
            Cargar_Moneda()
            Dim qInsert As New TInsert(_Transaccion.Conexion)
            Dim vComposicion = 1
            Dim dr_Lote As DataRow
            Dim vFecha_Vencimiento As Date

            For Each dr_Lote In _Data.Tables(3).Rows
                ' Vence must convert to the text True or False. Any other value makes
                ' Boolean.Parse throw, and the method then returns False.
                If Not Boolean.Parse(dr_Lote("Vence")) Then
                    ' Lots that do not expire are stored with the fixed date 1900-01-01.
                    vFecha_Vencimiento = Date.Parse("1900-01-01")
                Else
                    ' ToShortDateString drops the time part. The text is converted back to Date on
                    ' assignment, so the stored date is at midnight.
                    vFecha_Vencimiento = Date.Parse(dr_Lote("Fecha_Vencimiento").ToString).ToShortDateString
                End If
                qInsert.Clear()
                With qInsert
                    .Table = "Ajuste_Produccion_Detalle_Composicion_Lote"
                    .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                    .Into("Ajuste_Id", New TValue(_Cols.Ajuste_Id))
                    ' Detalle_Id and Composicion_Id both get the same running position of the lot
                    ' row, 1..n.
                    .Into("Detalle_Id", New TValue(vComposicion))
                    .Into("Composicion_Id", New TValue(vComposicion))
                    ' DecrementarComponentes_Lotes later selects lot rows whose Articulo_Id equals
                    ' a detail line's article, so Codigo_Padre must hold the finished good's
                    ' article id.
                    .Into("Articulo_Id", New TValue(dr_Lote("Codigo_Padre")))
                    .Into("Articulo_Id_Primario", New TValue(dr_Lote("Articulo_Id")))
                    .Into("Lote_Numero", New TValue(dr_Lote("Lote")))
                    .Into("Lote_Cantidad", New TValue(dr_Lote("Cantidad")))
                    .Into("Lote_Fecha_Vencimiento", New TValue(vFecha_Vencimiento))
                    ' Each lot row is stamped with the user from _Cols and the local time of the
                    ' insert.
                    .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                    .Into("Fecha_Actualizacion", New TValue(Now))
                    If .Execute Then
                        vComposicion = vComposicion + 1
                    Else
                        _MsgError = qInsert.MSG_Error
                        Return (False)
                    End If

                End With
            Next
            Insert_DS_Composicion_Lote = True
        Catch ex As Exception
            _MsgError = ex.Message
            Insert_DS_Composicion_Lote = False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the detail at apply time. It inserts each "Detalle" row and queues a stock inflow
    ''' for it, then writes composition and lot rows through TProduccion_Detalle_Composicion, and
    ''' finally queues component and lot outflows line by line. A failure before the final loop
    ''' returns False at once with _MsgError set.
    ''' </summary>
    Private Function Insertar_Detalle_Cola() As Boolean

        Dim dr_Detalle As DataRow
        Try

            If Not IsNothing(_Data) Then
                ' One queue object is reused for every inflow, and its Col fields are reassigned
                ' before each Insert.
                Dim qColaInventario As New TColaInventario(_Transaccion.Conexion)
                Dim qInsert As New TInsert(_Transaccion.Conexion)
                Dim vDetalleId = 1
                For Each dr_Detalle In _Data.Tables("Detalle").Rows
                    qInsert.Clear()
                    With qInsert
                        .Table = "Ajuste_Produccion_Detalle"
                        .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                        .Into("Ajuste_Id", New TValue(_Cols.Ajuste_Id))
                        .Into("Detalle_Id", New TValue(vDetalleId))
                        .Into("Articulo_Id", New TValue(dr_Detalle.Item("Articulo_Id")))
                        .Into("Ajuste_Cantidad", New TValue(dr_Detalle.Item("Ajuste_Cantidad")))
                        ' On apply, the stored stock snapshot is 0 rather than the incoming value.
                        .Into("Ajuste_Existencia", New TValue(0))
                        .Into("Ajuste_Costo", New TValue(dr_Detalle.Item("Ajuste_Costo")))
                        .Into("Ajuste_Costo_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, dr_Detalle.Item("Ajuste_Costo"))))
                        .Into("Ajuste_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))

                        ' Once its detail row is written, each finished good is queued as an
                        ' inventory inflow of type "AJP", with gross and net cost both set to
                        ' Ajuste_Costo.
                        If .Execute Then
                            With qColaInventario.Col
                                .Emp_id = _Cols.Emp_Id
                                .Suc_id = _Cols.Suc_Id
                                .Bodega_id = _Cols.Bodega_Id
                                .Articulo_id = dr_Detalle.Item("Articulo_Id")
                                .Cantidad = dr_Detalle.Item("Ajuste_Cantidad")
                                .Costo_Bruto = dr_Detalle.Item("Ajuste_Costo")
                                .Costo_Neto = dr_Detalle.Item("Ajuste_Costo")
                                ' Every queue entry of this adjustment, inflow or outflow, carries
                                ' the same document number and the type "AJP".
                                .Documento_id = _Cols.Ajuste_Id
                                .Documento_Tipo = "AJP"
                                .Operacion = TTipo_Operacion.Ingreso
                                .Usuario_Id_Aplica = _Cols.Usuario_Aplica
                                If Not qColaInventario.Insert() Then
                                    _MsgError = qColaInventario.MSG_Error
                                    Insertar_Detalle_Cola = False
                                    Exit Function
                                End If
                            End With
                            vDetalleId = vDetalleId + 1
                            _MsgError = ""
                        Else
                            Save_Msg(Me, qInsert.MSG_Error, "Insertar_Detalle_Cola")
                            _MsgError = .MSG_Error
                            Insertar_Detalle_Cola = False
                            Exit Function
                        End If
                    End With

                Next dr_Detalle
            Else
                _MsgError = "No hay Detalle"
                Insertar_Detalle_Cola = False
                Exit Function
            End If

            ' Here the composition and lot rows are written by TProduccion_Detalle_Composicion
            ' from the whole _Data set, not by this class's own Insertar_Detalle_Composicion and
            ' Insert_DS_Composicion_Lote.
            With New TProduccion_Detalle_Composicion(_Transaccion.Conexion)
                .Col.Ajuste_Id = _Cols.Ajuste_Id
                .Col.Emp_Id = _Cols.Emp_Id
                .Col.Suc_Id = _Cols.Suc_Id
                ' A failed composition or lot insert keeps its message and stops the apply.
                If Not .Insert_DS(_Data, Nothing, False) Then
                    _MsgError = .MSG_Error
                    Return (False)
                End If
                ' Bodega_Id is assigned only here, after the composition insert and before the lot
                ' insert.
                .Col.Bodega_Id = _Cols.Bodega_Id
                ' The applying user from _Cols, including its fallback value when the row had
                ' none, is passed for the lot rows.
                If Not .Insert_DS_Composicion_Lote(_Data, _Cols.Usuario_Aplica, Nothing, False) Then
                    _MsgError = .MSG_Error
                    Return (False)
                End If

            End With

            ' Components and lots are decremented only after the composition and lot rows above
            ' are written, because both methods read those rows back from the database by article
            ' and adjustment.
            For Each dr_Detalle In _Data.Tables("Detalle").Rows
                ' A failed component outflow ends the loop and returns False, with _MsgError
                ' already set by DecrementarComponentes.
                If Not DecrementarComponentes(dr_Detalle) Then
                    Return (False)
                End If
                DecrementarComponentes_Lotes(dr_Detalle)
            Next

            Insertar_Detalle_Cola = True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insertar_Detalle_Cola = False
        End Try
    End Function

    ''' <summary>
    ''' Queues one stock outflow for each composition row of the given finished good, reading the
    ''' rows back from Ajuste_Produccion_Detalle_Composicion for this adjustment. A finished good
    ''' with no composition rows queues nothing and returns True.
    ''' </summary>
    Private Function DecrementarComponentes(pDr As DataRow) As Boolean
        Try
            Dim qColaInventario As New TColaInventario(_Transaccion.Conexion)

            Dim qCompuesto As New TQuery(_Transaccion.Conexion)

            With qCompuesto
                .Selected(New TField("A", "Articulo_Id_Primario"))
                .Selected(New TField("A", "Ajuste_Composicion_Cantidad"))
                .Selected(New TField("A", "Ajuste_Cantidad"))
                .From(New TFrom("Ajuste_Produccion_Detalle_Composicion", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pDr("Articulo_Id")))
                .Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                If .Open AndAlso .RowCount > 0 Then
                    ' Outflows set only company, branch, warehouse, article, quantity, operation,
                    ' document and user. No cost field is assigned here.
                    With qColaInventario.Col
                        For Each dr As DataRow In qCompuesto.Data.Rows
                            .Emp_id = _Cols.Emp_Id
                            .Suc_id = _Cols.Suc_Id
                            .Bodega_id = _Cols.Bodega_Id
                            .Articulo_id = dr("Articulo_Id_Primario")
                            ' Consumed quantity is the per-unit composition quantity times the
                            ' produced quantity, negated for an outflow. For example, 2.5 per unit
                            ' with 4 produced gives -10.
                            .Cantidad = dr("Ajuste_Composicion_Cantidad") * pDr("Ajuste_Cantidad") * (-1)
                            .Operacion = TTipo_Operacion.Egreso
                            .Documento_id = _Cols.Ajuste_Id
                            .Documento_Tipo = "AJP"
                            .Usuario_Id_Aplica = _Cols.Usuario_Aplica
                            If Not qColaInventario.Insert() Then
                                ' Raised so the Catch block logs it and returns False, which ends
                                ' Insertar_Detalle_Cola.
                                Throw New Exception(qColaInventario.MSG_Error)
                            End If
                        Next
                    End With
                End If

            End With
            Return True
        Catch ex As Exception
            ' Errors here are logged and stop the apply.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Queues a lot-level outflow for each stored lot row of the given finished good. It uses
    ''' Insert_Cola_Existencias_Lote rather than Insert and carries the lot number and expiry date.
    ''' </summary>
    Private Function DecrementarComponentes_Lotes(pDr As DataRow) As Boolean
        Try
            Dim qColaInventario As New TColaInventario(_Transaccion.Conexion)

            Dim qCompuesto As New TQuery(_Transaccion.Conexion)

            With qCompuesto
                .Selected(New TField("A", "Articulo_Id_Primario"))
                .Selected(New TField("A", "Lote_Cantidad"))
                .Selected(New TField("A", "Lote_Numero"))
                .Selected(New TField("A", "Lote_Fecha_Vencimiento"))
                .From(New TFrom("Ajuste_Produccion_Detalle_Composicion_Lote", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pDr("Articulo_Id")))
                .Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                ' Only the lots of this finished good in this adjustment are read.
                If .Open AndAlso .RowCount > 0 Then
                    With qColaInventario.Col
                        For Each dr As DataRow In qCompuesto.Data.Rows
                            .Emp_id = _Cols.Emp_Id
                            .Suc_id = _Cols.Suc_Id
                            .Bodega_id = _Cols.Bodega_Id
                            .Lote_Numero = dr("Lote_Numero")
                            .Articulo_id = dr("Articulo_Id_Primario")
                            ' The stored value is turned into text and parsed back with Date.Parse
                            ' under the current culture. A lot that does not expire carries the
                            ' fixed date written by the lot insert.
                            .Articulo_Fecha_Vence = Date.Parse(dr("Lote_Fecha_Vencimiento"))
                            ' The lot quantity is queued as stored, negated, and is not multiplied
                            ' by the produced quantity.
                            .Cantidad = dr("Lote_Cantidad") * (-1)
                            .Operacion = TTipo_Operacion.Egreso
                            .Documento_id = _Cols.Ajuste_Id
                            .Documento_Tipo = "AJP"
                            .Usuario_Id_Aplica = _Cols.Usuario_Aplica
                            ' The entry authorization date gets the same fixed date used for lots
                            ' that do not expire.
                            .Fecha_Autoriza_Entrada = Date.Parse("1900-01-01")
                            ' Its Boolean result is not read, so one failed lot entry does not
                            ' stop the remaining rows.
                            qColaInventario.Insert_Cola_Existencias_Lote()
                        Next
                    End With
                End If

            End With

        Catch ex As Exception
            ' Errors here are only logged. The apply continues with the next detail line.
            Save_Msg(Me, ex.Message, ex.Source)
        End Try

    End Function

    ''' <summary>
    ''' Loads the company currencies and the exchange rate for Now, not for Ajuste_Fecha. It must
    ''' run before any detail insert, because those inserts read _ParamEmpresa and
    ''' _Moneda_Tipo_Cambio.
    ''' </summary>
    Private Function Cargar_Moneda() As Boolean
        Dim qParamEmpresa As New TParametrosEmpresa(_Transaccion.Conexion)
        ' If Load fails, _ParamEmpresa keeps the value from an earlier call. If nothing was loaded
        ' before, reading Moneda_Dolar below throws.
        If qParamEmpresa.Load(_Cols.Emp_Id) Then
            _ParamEmpresa = qParamEmpresa.Param
        End If
        ' A new rate object is made on each call. Within one Modify, the detail, composition and
        ' lot steps each call Cargar_Moneda, so their rates come from separate lookups made at
        ' slightly different moments.
        _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar)
    End Function


    ''' <summary>
    ''' Returns an empty string when the adjustment can still be changed, and otherwise the message
    ''' to show. The state is read again from the database, so changes other users made after
    ''' loading are seen.
    ''' </summary>
    Private Function ValidaEstadoAjuste() As String
        Dim vEstado As String
        Try
            ' Starts empty, so a header found with any state other than "AP" passes the check.
            vEstado = ""
            If ListAjuste(vEstado) Then
                ' "AP" is the applied state. An applied adjustment is not modified, removed or
                ' applied again.
                If vEstado = "AP" Then
                    Throw New Exception("El Ajuste de Producción " & _Cols.Ajuste_Id & " ya fue aplicado por otro usuario.")
                End If
            Else
                ' ListAjuste also returns False when its query fails, so a read error is reported
                ' with this same message.
                Throw New Exception("El Ajuste de Producción " & _Cols.Ajuste_Id & " fue eliminado por otro usuario.")
            End If
            Return ""
        Catch ex As Exception
            ' Exceptions become the return value, so callers only compare the result against the
            ' empty string and do not see this method throw.
            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Reads only Ajuste_Estado for the key in _Cols. Returns True when the header exists, and
    ''' False when it does not or when the query fails; in the failure case the error is also logged
    ''' and placed in _MsgError.
    ''' </summary>
    Private Function ListAjuste(ByRef pEstado As String) As Boolean

        Try
            Dim qQuery As New TQuery(_Transaccion.Conexion)

            With qQuery
                .Selected(New TField("A", "Ajuste_Estado"))

                .From(New TFrom("Ajuste_Produccion_Encabezado", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        ' pEstado is set only when the header row exists.
                        pEstado = .Data.Rows(0).Item("Ajuste_Estado")
                        ListAjuste = True
                    Else
                        ListAjuste = False
                    End If
                Else
                    ' Raised so the Catch block logs and records the query error before returning
                    ' False.
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListAjuste")
            _MsgError = ex.Message
            Return False
        End Try


    End Function

#End Region

End Class
