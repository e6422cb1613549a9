' Manages volume promotions stored in Promocion_Volumen and their article, branch, range, client
' and client-type child rows, building SQL with TQuery, TInsert, TUpdate and TDelete over the
' inherited _Transaccion connection. The shared _Cols record holds Emp_Id and Promocion_Id, the
' key that almost every query, update and delete filters on, so callers must load it through
' ListKey or set it before writing. Modify and the methods that change child rows end by stamping
' Promocion_Fec_Actualizacion on the header, branch and article rows with one shared time inside a
' single transaction. Before deleting, Remove, RemoveArticulo and BorrarPromocionXSucursal copy
' the Consecutivo of the rows about to go into TBitTablaBorrar. Remove and RemoveArticulo also
' record each DELETE in _Bitacora and save it in a second transaction after the deletes commit.
' Public methods report failure through their return value (False, or Nothing from Lista),
' _MsgError and Save_Msg instead of raising.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Constantes
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Torverix
Public Class TPromocionVolumen
    Inherits TManagerTable

    ''' <summary>
    ''' _Cols is both the input for writes and the output of ListKey. Its Emp_Id and Promocion_Id
    ''' are the key that Modify, Remove, RemoveArticulo and the Modificar_* helpers filter on. List,
    ''' ListArticulosXPromocion and ObtenerNiveles call Initialize on it after loading a result set.
    ''' </summary>
    Private _Cols As New TRegPromocionVolumen
    ''' <summary>
    ''' _Bitacora collects one entry per executed DELETE: the table name, the generated SQL and the
    ''' company id. This happens within a Remove or RemoveArticulo call. Concepto is set to the
    ''' class name before entries are added, and Guardar writes them out at the end.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Assigning Col replaces the whole shared record, so later calls use whatever key the new
    ''' record holds.
    ''' </summary>
    Public Property Col() As TRegPromocionVolumen
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPromocionVolumen)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds one header row only: no child rows are written and no transaction is started here.
    ''' Returns True on success. On a failed Execute or an exception, the message goes to Save_Msg
    ''' and _MsgError and the result is False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim PInsert As New TInsert(_Transaccion.Conexion)

            ' The id has to be computed after Emp_Id is set, because GetNext_Identity takes the
            ' maximum within that company. Writing it back into _Cols lets the caller read the new
            ' id after a successful insert.
            _Cols.Promocion_Id = GetNext_Identity()

            PInsert.Table = "Promocion_Volumen"
            PInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            PInsert.Into("Promocion_Id", New TValue(_Cols.Promocion_Id))
            PInsert.Into("Promocion_Nombre", New TValue(_Cols.Nombre))
            PInsert.Into("Promocion_Precio", New TValue(_Cols.Precio))
            PInsert.Into("Promocion_Activa", New TValue(_Cols.Activa))
            ' The update stamp is the local clock at insert time, not a value taken from _Cols.
            PInsert.Into("Promocion_Fec_Actualizacion", New TValue(Now))
            PInsert.Into("Promocion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            PInsert.Into("Promocion_Fecha_Final", New TValue(_Cols.Fecha_Final))
            PInsert.Into("Promocion_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            PInsert.Into("Promocion_Hora_Final", New TValue(_Cols.Hora_Final))
            PInsert.Into("Promocion_Dia1", New TValue(_Cols.Dia1))
            PInsert.Into("Promocion_Dia2", New TValue(_Cols.Dia2))
            PInsert.Into("Promocion_Dia3", New TValue(_Cols.Dia3))
            PInsert.Into("Promocion_Dia4", New TValue(_Cols.Dia4))
            PInsert.Into("Promocion_Dia5", New TValue(_Cols.Dia5))
            PInsert.Into("Promocion_Dia6", New TValue(_Cols.Dia6))
            PInsert.Into("Promocion_Dia7", New TValue(_Cols.Dia7))
            PInsert.Into("Promocion_Aplica_Cliente", New TValue(_Cols.Aplica_Cliente))
            PInsert.Into("Promocion_Aplica_Express", New TValue(_Cols.Aplica_Express))
            PInsert.Into("Promocion_Aplica_Tipo_Cliente", New TValue(_Cols.Aplica_Tipo_Cliente))
            PInsert.Into("Promocion_Aplica_Monedero", New TValue(_Cols.Aplica_Monedero))
            If PInsert.Execute Then
                Return True
            End If

            ' Reached only when Execute returns False. Insert = False sets the function's return
            ' value, and execution leaves the Try to return it.
            Save_Msg(Me, PInsert.MSG_Error, "Insert")
            _MsgError = PInsert.MSG_Error
            Insert = False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the header from _Cols, then restamps the branch and article rows of the same
    ''' promotion, all inside one transaction. Each helper returns False with _MsgError set. The
    ''' Throw turns that into a jump to the Catch, which logs the message, rolls back all three
    ''' updates and returns False.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' One timestamp, taken before the transaction starts, is shared by the three updates
            ' so the header and its child rows carry the identical value.
            Dim DtServidor As DateTime = Now()
            _Transaccion.BeginTransaction()

            ' Each helper filters on the key in _Cols, so Emp_Id and Promocion_Id must already
            ' identify an existing promotion, for example after ListKey.
            If Not Modificar_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)
            If Not Modificar_Sucursal_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)
            If Not Modificar_Detalle_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the promotion identified by _Cols and its rows in the five child tables. The
    ''' Consecutivo of the article, branch and header rows is logged first. Child tables are emptied
    ''' first and the header last. Range, client and client-type rows get no TBitTablaBorrar entry;
    ''' their removal is recorded only through the DELETE statements added to _Bitacora.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' Concepto labels the entries that _Bitacora.Add records below with this class's name.
            _Bitacora.Concepto = Me.GetType.Name

            'Insertando en la bitácora a los registros de la promoción que se van a borrar
            If Not GuardarBitacoraBorrar() Then Throw New Exception(_MsgError)


            'Borrando de las tablas
            Dim PDelete As New TDelete(_Transaccion.Conexion)
            ' Each delete is filtered by company and promotion. Its generated SQL then goes to
            ' _Bitacora.Add with the company id, so the log holds the statements that ran.
            PDelete.Table = "Promocion_Volumen_Articulo"
            PDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Not PDelete.Execute() Then Throw New Exception(PDelete.MSG_Error)
            _Bitacora.Add("Promocion_Volumen_Articulo", PDelete.SQL, _Cols.Emp_Id, 0, 0, 0, "")

            ' Clear on the reused TDelete drops the previous table and WHERE conditions, so
            ' filters from one table are not carried into the next.
            PDelete.Clear()
            PDelete.Table = "Promocion_Volumen_Sucursal"
            PDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Not PDelete.Execute() Then Throw New Exception(PDelete.MSG_Error)
            _Bitacora.Add("Promocion_Volumen_Sucursal", PDelete.SQL, _Cols.Emp_Id, 0, 0, 0, "")

            PDelete.Clear()
            PDelete.Table = "Promocion_Volumen_Rango"
            PDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Not PDelete.Execute() Then Throw New Exception(PDelete.MSG_Error)
            _Bitacora.Add("Promocion_Volumen_Rango", PDelete.SQL, _Cols.Emp_Id, 0, 0, 0, "")

            PDelete.Clear()
            PDelete.Table = "Promocion_Volumen_Cliente"
            PDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Not PDelete.Execute() Then Throw New Exception(PDelete.MSG_Error)
            _Bitacora.Add("Promocion_Volumen_Cliente", PDelete.SQL, _Cols.Emp_Id, 0, 0, 0, "")

            PDelete.Clear()
            PDelete.Table = "Promocion_Volumen_Tipo_Cliente"
            PDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Not PDelete.Execute() Then Throw New Exception(PDelete.MSG_Error)
            _Bitacora.Add("Promocion_Volumen_Tipo_Cliente", PDelete.SQL, _Cols.Emp_Id, 0, 0, 0, "")

            PDelete.Clear()
            PDelete.Table = "Promocion_Volumen"
            PDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Not PDelete.Execute() Then Throw New Exception(PDelete.MSG_Error)
            _Bitacora.Add("Promocion_Volumen", PDelete.SQL, _Cols.Emp_Id, 0, 0, 0, "")

            ' The deletions are committed before the log is written. Guardar runs in a fresh
            ' transaction, so if it fails the deletions stay in place and the Catch rolls back
            ' only that second transaction.
            _Transaccion.Commit()

            _Transaccion.BeginTransaction()
            If Not _Bitacora.Guardar() Then Throw New Exception(_Bitacora.MSG_Error)
            _Transaccion.Commit()


            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the promotion identified by _Cols.Emp_Id and _Cols.Promocion_Id into _Data and copies
    ''' its first row into _Cols through Record_Load. Rows found returns True with _Eof False. No
    ''' rows returns False with _Eof True, the message "No hay datos" and _Cols reset. A failed
    ''' query returns False with the builder's message and leaves _Eof as it was.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim PQuery As New TQuery(_Transaccion.Conexion)

            PQuery.Selected(New TField("A", "Emp_Id"))
            PQuery.Selected(New TField("A", "Promocion_Id"))
            PQuery.Selected(New TField("A", "Promocion_Nombre"))
            PQuery.Selected(New TField("A", "Promocion_Precio"))
            PQuery.Selected(New TField("A", "Promocion_Activa"))
            PQuery.Selected(New TField("A", "Promocion_Fecha_Inicio"))
            PQuery.Selected(New TField("A", "Promocion_Fecha_Final"))
            PQuery.Selected(New TField("A", "Promocion_Hora_Inicio"))
            PQuery.Selected(New TField("A", "Promocion_Hora_Final"))
            PQuery.Selected(New TField("A", "Promocion_Dia1"))
            PQuery.Selected(New TField("A", "Promocion_Dia2"))
            PQuery.Selected(New TField("A", "Promocion_Dia3"))
            PQuery.Selected(New TField("A", "Promocion_Dia4"))
            PQuery.Selected(New TField("A", "Promocion_Dia5"))
            PQuery.Selected(New TField("A", "Promocion_Dia6"))
            PQuery.Selected(New TField("A", "Promocion_Dia7"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Cliente"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Express"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Tipo_Cliente"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Monedero"))
            PQuery.From(New TFrom("Promocion_Volumen", "A", True))
            PQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If PQuery.Open Then
                ' The RowCount check guards Record_Load, which reads Rows(0) without checking.
                If PQuery.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the result table must be the one added
                    ' right after this Clear.
                    Clear()

                    _Data.Tables.Add(PQuery.Data)

                    Record_Load()

                    Return True
                End If

                ' An empty result still opens successfully. _Eof True and the fixed message let
                ' callers tell "not found" apart from a query failure, which keeps the builder's
                ' own message.
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False

            End If

            Save_Msg(Me, PQuery.MSG_Error, "ListKey")
            _MsgError = PQuery.MSG_Error
            Return False
        Catch _ex As Exception
            Save_Msg(Me, _ex.Message, _ex.Source)
            _MsgError = _ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with a short listing of the company's promotions, with Promocion_Id and
    ''' Promocion_Nombre aliased to Id and Nombre. TParam.Nombre adds a Parecido match on the name,
    ''' TParam.Codigo adds an exact id match, and any other TipoFiltro lists all promotions of
    ''' Param.Empresa. An empty result still returns True with _Eof True; only a failed query
    ''' returns False.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim PQuery As New TQuery(_Transaccion.Conexion)

            PQuery.Selected(New TField("A", "Promocion_Id", "Id"))
            PQuery.Selected(New TField("A", "Promocion_Nombre", "Nombre"))
            PQuery.Selected(New TField("A", "Promocion_Precio"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Cliente"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Tipo_Cliente"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Monedero"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Express"))
            PQuery.From(New TFrom("Promocion_Volumen", "A", True))
            PQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                PQuery.Where(New TField("A", "Promocion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                PQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If


            If PQuery.Open Then
                ' _Eof is taken from the query object before Clear, so it reflects this result
                ' even though _Data is rebuilt.
                _Eof = (PQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(PQuery.Data)
                _MsgError = ""
                ' The listing has no single current record, so _Cols is reset. Callers must load
                ' or set the key again before writing.
                _Cols.Initialize()

                Return True
            End If

            Save_Msg(Me, PQuery.MSG_Error, "List")
            _MsgError = PQuery.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same filtered query as List, plus Promocion_Activa, but returns new
    ''' TRegPromocionVolumen objects instead of filling _Data, so _Eof and _Cols are left untouched.
    ''' An empty result gives an empty list. A failed query or a conversion error gives Nothing with
    ''' the message in _MsgError, so callers must test for Nothing as well as for an empty list.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegPromocionVolumen)
        Try
            Dim PQuery As New TQuery(_Transaccion.Conexion)
            Dim LstRply As New List(Of TRegPromocionVolumen)

            PQuery.Selected(New TField("A", "Promocion_Id", "Id"))
            PQuery.Selected(New TField("A", "Promocion_Nombre", "Nombre"))
            PQuery.Selected(New TField("A", "Promocion_Precio"))
            PQuery.Selected(New TField("A", "Promocion_Activa"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Cliente"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Tipo_Cliente"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Monedero"))
            PQuery.Selected(New TField("A", "Promocion_Aplica_Express"))
            PQuery.From(New TFrom("Promocion_Volumen", "A", True))
            PQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                PQuery.Where(New TField("A", "Promocion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                PQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If


            If PQuery.Open Then
                ' Rows are read late bound by column name, so the keys must match the aliases
                ' above: Id and Nombre for the aliased columns, full names for the rest. Emp_Id,
                ' dates, hours and day flags are not selected and are not set from the query.
                LstRply = PQuery.Data.Rows.Cast(Of Object)() _
                            .Select(Function(A) New TRegPromocionVolumen With {.Promocion_Id = A("Id"), .Nombre = A("Nombre"), .Activa = A("Promocion_Activa"), .Precio = A("Promocion_Precio"), .Aplica_Cliente = A("Promocion_Aplica_Cliente"), .Aplica_Express = A("Promocion_Aplica_Express"), .Aplica_Tipo_Cliente = A("Promocion_Aplica_Tipo_Cliente"), .Aplica_Monedero = A("Promocion_Aplica_Monedero")}).ToList


            Else
                ' A failed query is raised so the Catch below logs it and returns Nothing.
                Throw New Exception(PQuery.MSG_Error)
            End If
            Return LstRply
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the branch table for Param.Empresa through ObtenerNiveles. It then sets the Activo
    ''' column to True on each branch that has a Promocion_Volumen_Sucursal row for Param.Promocion.
    ''' The marked table stays in _Data.Tables(0). False is returned only when ObtenerNiveles fails
    ''' or an exception escapes the per-branch handling.
    ''' </summary>
    Public Function ObtenerLocalizacion(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Row As DataRow
            Dim Pquery As TQuery

            If ObtenerNiveles(Param) Then
                ' With no branches (_Eof True) the loop is skipped and the method still returns
                ' True with an empty table.
                If Not _Eof Then
                    Pquery = New TQuery(_Transaccion.Conexion)
                    For Each Row In _Data.Tables(0).Rows
                        ' Each branch has its own Try. A failed lookup for one branch is logged,
                        ' that branch's Activo stays False, and the loop moves on to the next
                        ' branch.
                        Try
                            ' The single TQuery is reused. Clear drops the previous branch's
                            ' conditions so each lookup filters on just one Suc_Id.
                            Pquery.Clear()

                            Pquery.Selected(New TField("A", "Emp_Id"))
                            Pquery.From(New TFrom("Promocion_Volumen_Sucursal", "A", True))
                            Pquery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            Pquery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Row("Suc_id")))
                            Pquery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Param.Promocion))
                            If Pquery.Open Then
                                If Pquery.RowCount > 0 Then
                                    ' Activo starts as the constant False selected in
                                    ' ObtenerNiveles, and any matching row turns it True. Example:
                                    ' for branches 3 and 7 where only 7 is linked, the result is
                                    ' False for 3 and True for 7.
                                    Row("Activo") = True
                                End If
                            Else
                                Save_Msg(Me, Pquery.MSG_Error, "ObtenerLocalizacion")
                            End If
                        Catch ex As Exception
                            Save_Msg(Me, ex.Message, ex.Source)
                            _MsgError = ex.Message
                        End Try
                    Next
                End If

            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies a branch selection for one promotion. pDt must have at least one row and the columns
    ''' Emp_Id, Promocion_Id, Suc_Id and Activo. Active rows gain a link if none exists, and
    ''' inactive rows have their link logged and deleted. The branch changes and the restamping of
    ''' the header, branch and article rows run in one transaction, which is rolled back on any
    ''' failure.
    ''' </summary>
    Public Function SalvarLocalizacionGeneral(ByVal pDt As DataTable) As Boolean
        ' DtServidor is taken before the Try and is the one value all three timestamp updates
        ' receive.
        Dim DtServidor As Date = Now()

        Try
            _Transaccion.BeginTransaction()

            If Not Guardar_Sucursal_Promocion(pDt, DtServidor) Then Throw New Exception(_MsgError)
            If Not Modificar_Fecha_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)
            ' This update runs after the inserts, so branch rows just created with their own Now()
            ' also end up with DtServidor.
            If Not Modificar_Sucursal_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)
            If Not Modificar_Detalle_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lists the articles linked to Param.Promocion, with names from Articulo_Info, as Id and
    ''' Nombre. The join uses two FROM tables and an equality WHERE on Articulo_Id, so a link row
    ''' with no matching Articulo_Info row is left out. TParam.Codigo narrows the list to
    ''' Param.Articulo, TParam.Nombre applies Parecido to the article name, and other filter types
    ''' list all linked articles.
    ''' </summary>
    Public Function ListArticulosXPromocion(ByVal Param As ParamFilter) As Boolean
        Try
            Dim PQuery As New TQuery(_Transaccion.Conexion)

            PQuery.Selected(New TField("A", "Articulo_Id", "Id"))
            PQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            PQuery.From(New TFrom("Promocion_Volumen_Articulo", "A", True))
            PQuery.From(New TFrom("Articulo_Info", "B", True))

            PQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            PQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Param.Promocion))
            PQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            If Param.TipoFiltro = TParam.Codigo Then
                PQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                PQuery.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If PQuery.Open Then
                _Eof = (PQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(PQuery.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            End If

            Save_Msg(Me, PQuery.MSG_Error, "ListArticulosXPromocion")
            _MsgError = PQuery.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links a batch of articles to one promotion inside a single transaction. pData needs the
    ''' columns Id, EmpId and ArticuloId. An empty table fails at Rows(0), and the Catch reports it
    ''' as False after rolling back.
    ''' </summary>
    Public Function AsociarArticulo(ByVal pData As DataTable) As Boolean
        Try
            Dim DtServidor As DateTime
            Dim Rw As DataRow
            Dim _ArticuloId As String

            _Transaccion.BeginTransaction()

            DtServidor = Now()
            ' Only the first row supplies the promotion and the company. Id and EmpId in later
            ' rows are ignored, and these values stay in _Cols after the call.
            _Cols.Promocion_Id = pData.Rows(0)("Id")
            _Cols.Emp_Id = pData.Rows(0)("EmpId")

            For Each Rw In pData.Rows
                _ArticuloId = Rw("ArticuloId")

                ' Articles already linked are skipped. Example: with articles A and B in pData and
                ' A already linked, only B gets a new row.
                If Not EstaArticuloAsociadoPromocion(_ArticuloId) Then
                    If Not AsociarArticuloAPromocion(_ArticuloId, DtServidor) Then Throw New Exception(_MsgError)
                End If
            Next

            ' These updates run even when every article was already linked, so the header, branch
            ' and article stamps still move to DtServidor.
            If Not Modificar_Fecha_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)
            If Not Modificar_Sucursal_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)
            If Not Modificar_Detalle_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Unlinks one article from the promotion in _Cols, which must already hold Emp_Id and
    ''' Promocion_Id. The matching rows' Consecutivo values go to TBitTablaBorrar, then the delete
    ''' runs, its SQL is added to _Bitacora, and the header, branch and article rows are restamped.
    ''' All of that commits together before _Bitacora is saved in its own transaction.
    ''' </summary>
    Public Function RemoveArticulo(ByVal pArticuloId As String) As Boolean
        Try
            Dim DtServidor As DateTime = Now()

            _Transaccion.BeginTransaction()
            _Bitacora.Concepto = Me.GetType.Name

            'Insertando en la bitácora a los registros de la promoción que se van a borrar
            Dim PBorrar As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim PQ As New TQuery(_Transaccion.Conexion)
            Dim Rw As DataRow

            PQ.Selected(New TField("Consecutivo"))
            PQ.From(New TFrom("Promocion_Volumen_Articulo", "A", True))
            PQ.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PQ.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            PQ.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))
            ' If no row matches, the loop adds no log entries and the delete below removes
            ' nothing.
            If Not PQ.Open Then Throw New Exception(PQ.MSG_Error)
            For Each Rw In PQ.Data.Rows
                ' The same TBitTablaBorrar object is refilled for each row: Tabla_Nombre and
                ' Consecutivo are overwritten before every Insert.
                PBorrar.Col.Tabla_Nombre = "Promocion_Volumen_Articulo"
                PBorrar.Col.Consecutivo = Rw("Consecutivo")
                If Not PBorrar.Insert Then Throw New Exception(PBorrar.MSG_Error)
            Next


            Dim PDelete As New TDelete(_Transaccion.Conexion)
            PDelete.Table = "Promocion_Volumen_Articulo"
            PDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            PDelete.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))
            If Not PDelete.Execute() Then Throw New Exception(PDelete.MSG_Error)
            _Bitacora.Add("Promocion_Volumen_Articulo", PDelete.SQL, _Cols.Emp_Id, 0, 0, 0, "")

            If Not Modificar_Fecha_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)
            If Not Modificar_Sucursal_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)
            If Not Modificar_Detalle_Promocion_Vol(DtServidor) Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            ' As in Remove, the log is saved only after the data changes commit, so a failure here
            ' leaves those changes committed.
            _Transaccion.BeginTransaction()
            If Not _Bitacora.Guardar() Then Throw New Exception(_Bitacora.MSG_Error)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row's Emp_Id and Promocion_Id into _Cols, so the later timestamp updates in
    ''' SalvarLocalizacionGeneral target this promotion. It then reads Suc_Id and Activo by position
    ''' through the counter i, which advances once per row. The insert and delete helpers set
    ''' _MsgError and rethrow. The Catch here turns that into False, which makes the caller roll
    ''' back.
    ''' </summary>
    Private Function Guardar_Sucursal_Promocion(ByVal pDt As DataTable, ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim Rw As DataRow
            Dim i As Integer = 0

            _Cols.Emp_Id = pDt.Rows(0)("Emp_Id")
            _Cols.Promocion_Id = pDt.Rows(0)("Promocion_Id")

            For Each Rw In pDt.Rows
                Dim Suc_Id As Integer = pDt.Rows(i)("Suc_Id")
                Dim Activo As Boolean = pDt.Rows(i)("Activo")
                i += 1

                ' A branch is inserted only when no link exists, so sending the same table twice
                ' creates no duplicates. An inactive branch goes through the delete whether or not
                ' it was linked.
                If Activo Then
                    If Not EstaPromocionAsociadoSucursal(_Cols.Emp_Id, Suc_Id, _Cols.Promocion_Id) Then InsertarPromocionXSucursal(_Cols.Emp_Id, Suc_Id, _Cols.Promocion_Id)
                Else
                    ' When the branch has no link, the helper finds no Consecutivo to log and its
                    ' delete removes nothing.
                    BorrarPromocionXSucursal(_Cols.Emp_Id, Suc_Id, _Cols.Promocion_Id)
                End If
            Next

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes each editable header column from _Cols plus the given timestamp, filtered by company
    ''' and promotion; Emp_Id and Promocion_Id are not changed. On failure it returns False with
    ''' _MsgError set and does not call Save_Msg, leaving logging and rollback to Modify.
    ''' </summary>
    Private Function Modificar_Promocion_Vol(ByVal pFecha_Act As Date) As Boolean
        Try
            Dim PUpdate As New TUpdate(_Transaccion.Conexion)

            PUpdate.Table = "Promocion_Volumen"
            PUpdate.SetValue("Promocion_Nombre", New TValue(_Cols.Nombre))
            PUpdate.SetValue("Promocion_Precio", New TValue(_Cols.Precio))
            PUpdate.SetValue("Promocion_Activa", New TValue(_Cols.Activa))
            PUpdate.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            PUpdate.SetValue("Promocion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            PUpdate.SetValue("Promocion_Fecha_Final", New TValue(_Cols.Fecha_Final))
            PUpdate.SetValue("Promocion_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            PUpdate.SetValue("Promocion_Hora_Final", New TValue(_Cols.Hora_Final))
            PUpdate.SetValue("Promocion_Dia1", New TValue(_Cols.Dia1))
            PUpdate.SetValue("Promocion_Dia2", New TValue(_Cols.Dia2))
            PUpdate.SetValue("Promocion_Dia3", New TValue(_Cols.Dia3))
            PUpdate.SetValue("Promocion_Dia4", New TValue(_Cols.Dia4))
            PUpdate.SetValue("Promocion_Dia5", New TValue(_Cols.Dia5))
            PUpdate.SetValue("Promocion_Dia6", New TValue(_Cols.Dia6))
            PUpdate.SetValue("Promocion_Dia7", New TValue(_Cols.Dia7))
            PUpdate.SetValue("Promocion_Aplica_Cliente", New TValue(_Cols.Aplica_Cliente))
            PUpdate.SetValue("Promocion_Aplica_Express", New TValue(_Cols.Aplica_Express))
            PUpdate.SetValue("Promocion_Aplica_Tipo_Cliente", New TValue(_Cols.Aplica_Tipo_Cliente))
            PUpdate.SetValue("Promocion_Aplica_Monedero", New TValue(_Cols.Aplica_Monedero))
            PUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PUpdate.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If PUpdate.Execute Then Return True

            _MsgError = PUpdate.MSG_Error
            Return False

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Touches only the header's Promocion_Fec_Actualizacion, so changes to child rows move the
    ''' header's stamp without altering its other columns.
    ''' </summary>
    Private Function Modificar_Fecha_Promocion_Vol(ByVal pFecha_Act As Date) As Boolean
        Try
            Dim PUpdate As New TUpdate(_Transaccion.Conexion)

            PUpdate.Table = "Promocion_Volumen"
            PUpdate.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            PUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PUpdate.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If PUpdate.Execute Then Return True

            _MsgError = PUpdate.MSG_Error
            Return False

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps all branch links of the promotion, not only those changed in the current call.
    ''' </summary>
    Private Function Modificar_Sucursal_Promocion_Vol(ByVal pFecha_Act As Date) As Boolean
        Try
            Dim PUpdate As New TUpdate(_Transaccion.Conexion)

            PUpdate.Table = "Promocion_Volumen_Sucursal"
            PUpdate.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            PUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PUpdate.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If PUpdate.Execute Then Return True

            _MsgError = PUpdate.MSG_Error
            Return False

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps all article links of the promotion with the same time given to the header and
    ''' branches.
    ''' </summary>
    Private Function Modificar_Detalle_Promocion_Vol(ByVal pFecha_Act As Date) As Boolean
        Try
            Dim PUpdate As New TUpdate(_Transaccion.Conexion)

            PUpdate.Table = "Promocion_Volumen_Articulo"
            PUpdate.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            PUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PUpdate.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If PUpdate.Execute Then Return True

            _MsgError = PUpdate.MSG_Error
            Return False

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when the query succeeds and finds this article linked to the _Cols promotion and
    ''' company. A failed query is logged and reads as False, so AsociarArticulo goes on to attempt
    ''' the insert. Without a Try, an exception here reaches AsociarArticulo's Catch and rolls back
    ''' the batch.
    ''' </summary>
    Private Function EstaArticuloAsociadoPromocion(ByVal pArticuloId As String) As Boolean
        Dim Pquery As New TQuery(_Transaccion.Conexion)

        Pquery.Selected(New TField("A", "Articulo_Id"))
        Pquery.From(New TFrom("Promocion_Volumen_Articulo", "A", True))
        Pquery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Pquery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))
        Pquery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
        If Pquery.Open Then
            If Pquery.RowCount > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Save_Msg(Me, Pquery.MSG_Error, "EstaArticuloAsociadoPromocion")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inserts one link row with the shared timestamp. A failed Execute returns False with
    ''' _MsgError set, and an exception passes to the caller because there is no Try here.
    ''' </summary>
    Private Function AsociarArticuloAPromocion(ByVal pArticuloId As String, ByVal pFecha_Act As Date) As Boolean
        Dim PInsert As New TInsert(_Transaccion.Conexion)

        PInsert.Table = "Promocion_Volumen_Articulo"
        PInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
        PInsert.Into("Articulo_Id", New TValue(pArticuloId))
        PInsert.Into("Promocion_Id", New TValue(_Cols.Promocion_Id))
        PInsert.Into("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
        If PInsert.Execute Then Return True

        _MsgError = PInsert.MSG_Error
        Return False
    End Function


    ''' <summary>
    ''' Returns True only when the query opens and finds the link. If the query fails or raises, the
    ''' function ends without a Return and a Boolean function then yields its default False, so
    ''' Guardar_Sucursal_Promocion goes on to insert the link.
    ''' </summary>
    Private Function EstaPromocionAsociadoSucursal(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pPromId As Integer) As Boolean
        Try
            Dim PQ As New TQuery(_Transaccion.Conexion)

            PQ.Selected(New TField("A", "Promocion_Id"))
            PQ.From(New TFrom("Promocion_Volumen_Sucursal", "A", True))
            PQ.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            PQ.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
            PQ.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(pPromId))
            If PQ.Open Then
                If PQ.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates one branch link stamped with Now() at that moment. On failure it stores _MsgError
    ''' and rethrows, so Guardar_Sucursal_Promocion's Catch stops the loop and returns False.
    ''' </summary>
    Private Sub InsertarPromocionXSucursal(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pPromId As Integer)
        Try
            Dim PInsert As New TInsert(_Transaccion.Conexion)

            PInsert.Table = "Promocion_Volumen_Sucursal"
            PInsert.Into("Emp_Id", New TValue(pEmpId))
            PInsert.Into("Promocion_Id", New TValue(pPromId))
            PInsert.Into("Suc_Id", New TValue(pSucId))
            PInsert.Into("Promocion_Fec_Actualizacion", New TValue(Now()))

            If Not PInsert.Execute() Then Throw New Exception(PInsert.MSG_Error)

        Catch ex As Exception
            _MsgError = ex.Message
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The audit record and the delete run inside the caller's transaction. Errors are kept in
    ''' _MsgError and passed on to the caller.
    ''' </summary>
    Private Sub BorrarPromocionXSucursal(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pPromId As Integer)
        Try

            'Insertando en la bitácora a los registros de la promoción que se van a borrar
            Dim PBorrar As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim PQ As New TQuery(_Transaccion.Conexion)
            Dim Rw As DataRow
            PQ.Selected(New TField("Consecutivo"))
            PQ.From(New TFrom("Promocion_Volumen_Sucursal", "A", True))
            PQ.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            PQ.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(pPromId))
            PQ.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
            ' The Consecutivo values are read before the delete, while the rows still exist; in
            ' the other order there would be nothing left to log.
            If Not PQ.Open Then Throw New Exception(PQ.MSG_Error)
            For Each Rw In PQ.Data.Rows
                PBorrar.Col.Tabla_Nombre = "Promocion_Volumen_Sucursal"
                PBorrar.Col.Consecutivo = Rw("Consecutivo")
                If Not PBorrar.Insert Then Throw New Exception(PBorrar.MSG_Error)
            Next


            Dim PDelete As New TDelete(_Transaccion.Conexion)

            PDelete.Table = "Promocion_Volumen_Sucursal"
            PDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            PDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(pPromId))
            PDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
            If Not PDelete.Execute() Then Throw New Exception(PDelete.MSG_Error)
        Catch ex As Exception
            _MsgError = ex.Message
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Records in TBitTablaBorrar the Consecutivo of the _Cols promotion's article links, branch
    ''' links and header row, in that order, before Remove deletes them. One TQuery and one
    ''' TBitTablaBorrar are reused, with PQ.Clear resetting the query between tables. Any failure is
    ''' logged, stored in _MsgError and returned as False, which Remove turns into a rollback.
    ''' </summary>
    Private Function GuardarBitacoraBorrar() As Boolean
        Try

            'Insertando en la bitácora de artículos
            Dim PBorrar As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim PQ As New TQuery(_Transaccion.Conexion)
            Dim Rw As DataRow

            PQ.Selected(New TField("Consecutivo"))
            PQ.From(New TFrom("Promocion_Volumen_Articulo", "A", True))
            PQ.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PQ.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Not PQ.Open Then Throw New Exception(PQ.MSG_Error)
            For Each Rw In PQ.Data.Rows
                PBorrar.Col.Tabla_Nombre = "Promocion_Volumen_Articulo"
                PBorrar.Col.Consecutivo = Rw("Consecutivo")
                If Not PBorrar.Insert Then Throw New Exception(PBorrar.MSG_Error)
            Next

            'Insertando en la bitácora de sucursales
            PQ.Clear()
            PQ.Selected(New TField("Consecutivo"))
            PQ.From(New TFrom("Promocion_Volumen_Sucursal", "A", True))
            PQ.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PQ.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Not PQ.Open Then Throw New Exception(PQ.MSG_Error)
            For Each Rw In PQ.Data.Rows
                PBorrar.Col.Tabla_Nombre = "Promocion_Volumen_Sucursal"
                PBorrar.Col.Consecutivo = Rw("Consecutivo")
                If Not PBorrar.Insert Then Throw New Exception(PBorrar.MSG_Error)
            Next

            'Insertando en la bitácora de la Promoción_Volumen
            PQ.Clear()
            PQ.Selected(New TField("Consecutivo"))
            PQ.From(New TFrom("Promocion_Volumen", "A", True))
            PQ.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            PQ.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Not PQ.Open Then Throw New Exception(PQ.MSG_Error)
            For Each Rw In PQ.Data.Rows
                PBorrar.Col.Tabla_Nombre = "Promocion_Volumen"
                PBorrar.Col.Consecutivo = Rw("Consecutivo")
                If Not PBorrar.Insert Then Throw New Exception(PBorrar.MSG_Error)
            Next

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the branches of Param.Empresa with their three-level hierarchy by joining Empresa,
    ''' Nivel1, Nivel2, Nivel3 and Sucursal through equality conditions on Emp_Id and the level ids.
    ''' Rows with a Nivel1_Id, Nivel2_Id, Nivel3_Id or Suc_Id of 0 are excluded. Only branches whose
    ''' Suc_CEDI equals Param.EsCedi are kept, sorted by company, level names and branch name.
    ''' </summary>
    Protected Function ObtenerNiveles(ByVal Param As ParamFilter) As Boolean
        Dim Pquery As New TQuery(_Transaccion.Conexion)

        Pquery.Selected(New TField("A", "Emp_Id"))
        Pquery.Selected(New TField("A", "Emp_Nombre"))
        Pquery.Selected(New TField("B", "Nivel1_Id"))
        Pquery.Selected(New TField("B", "Nivel1_Nombre"))
        Pquery.Selected(New TField("C", "Nivel2_Id"))
        Pquery.Selected(New TField("C", "Nivel2_Nombre"))
        Pquery.Selected(New TField("D", "Nivel3_Id"))
        Pquery.Selected(New TField("D", "Nivel3_Nombre"))
        Pquery.Selected(New TField("E", "Suc_Id"))
        Pquery.Selected(New TField("E", "Suc_Nombre"))
        ' A constant False column named Activo is added to each row as the flag that
        ' ObtenerLocalizacion fills in.
        Pquery.Selected(New TValue(False, "Activo"))
        Pquery.From(New TFrom("Empresa", "A", True))
        Pquery.From(New TFrom("Nivel1", "B", True))
        Pquery.From(New TFrom("Nivel2", "C", True))
        Pquery.From(New TFrom("Nivel3", "D", True))
        Pquery.From(New TFrom("Sucursal", "E", True))
        Pquery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        Pquery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        Pquery.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))
        Pquery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Pquery.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
        Pquery.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))
        Pquery.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Pquery.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
        Pquery.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
        Pquery.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))
        Pquery.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        Pquery.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
        Pquery.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
        ' A branch is matched to its Nivel3 row on all three level ids, so a branch whose
        ' combination has no Nivel3 row with nonzero ids drops out of the list.
        Pquery.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
        Pquery.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
        Pquery.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))
        Pquery.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
        Pquery.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
        Pquery.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
        Pquery.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
        Pquery.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)
        If Pquery.Open() Then
            _Eof = (Pquery.RowCount <= 0)
            Clear()
            _Data.Tables.Add(Pquery.Data)
            ' ReadOnly is cleared so the later assignment Row("Activo") = True in
            ' ObtenerLocalizacion is accepted on this column.
            _Data.Tables(0).Columns("Activo").ReadOnly = False
            _MsgError = ""

            _Cols.Initialize()
            Return True
        End If
        Save_Msg(Me, Pquery.MSG_Error, "ObtenerNiveles")
        _MsgError = Pquery.MSG_Error
        Return False
    End Function

    ''' <summary>
    ''' Copies row 0 of _Data.Tables(0) into _Cols after Initialize, and ListKey calls it only when
    ''' at least one row exists. DBNull values are replaced as follows. Nombre, Precio, Activa, the
    ''' dates and the hours fall back to an empty string. Day and Aplica flags fall back to False,
    ''' and Aplica_Tipo_Cliente falls back to 0. Emp_Id and Promocion_Id are read without a DBNull
    ''' check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Rw As DataRow


        _Cols.Initialize()
        Rw = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = Rw("Emp_Id")
        _Cols.Promocion_Id = Rw("Promocion_Id")
        ' IIf is a function, so both branches are evaluated before one is chosen; reading the cell
        ' in the unused branch does not fail even when it holds DBNull.
        _Cols.Nombre = IIf(IsDBNull(Rw("Promocion_Nombre")) = False, Rw("Promocion_Nombre"), "")
        _Cols.Precio = IIf(IsDBNull(Rw("Promocion_Precio")) = False, Rw("Promocion_Precio"), "")
        _Cols.Activa = IIf(IsDBNull(Rw("Promocion_Activa")) = False, Rw("Promocion_Activa"), "")
        _Cols.Fecha_Inicio = IIf(IsDBNull(Rw("Promocion_Fecha_Inicio")) = False, Rw("Promocion_Fecha_Inicio"), "")
        _Cols.Fecha_Final = IIf(IsDBNull(Rw("Promocion_Fecha_Final")) = False, Rw("Promocion_Fecha_Final"), "")
        _Cols.Hora_Inicio = IIf(IsDBNull(Rw("Promocion_Hora_Inicio")) = False, Rw("Promocion_Hora_Inicio"), "")
        _Cols.Hora_Final = IIf(IsDBNull(Rw("Promocion_Hora_Final")) = False, Rw("Promocion_Hora_Final"), "")
        _Cols.Dia1 = IIf(IsDBNull(Rw("Promocion_Dia1")) = False, Rw("Promocion_Dia1"), False)
        _Cols.Dia2 = IIf(IsDBNull(Rw("Promocion_Dia2")) = False, Rw("Promocion_Dia2"), False)
        _Cols.Dia3 = IIf(IsDBNull(Rw("Promocion_Dia3")) = False, Rw("Promocion_Dia3"), False)
        _Cols.Dia4 = IIf(IsDBNull(Rw("Promocion_Dia4")) = False, Rw("Promocion_Dia4"), False)
        _Cols.Dia5 = IIf(IsDBNull(Rw("Promocion_Dia5")) = False, Rw("Promocion_Dia5"), False)
        _Cols.Dia6 = IIf(IsDBNull(Rw("Promocion_Dia6")) = False, Rw("Promocion_Dia6"), False)
        _Cols.Dia7 = IIf(IsDBNull(Rw("Promocion_Dia7")) = False, Rw("Promocion_Dia7"), False)
        _Cols.Aplica_Cliente = IIf(IsDBNull(Rw("Promocion_Aplica_Cliente")) = False, Rw("Promocion_Aplica_Cliente"), False)
        _Cols.Aplica_Express = IIf(IsDBNull(Rw("Promocion_Aplica_Express")) = False, Rw("Promocion_Aplica_Express"), False)
        _Cols.Aplica_Tipo_Cliente = IIf(IsDBNull(Rw("Promocion_Aplica_Tipo_Cliente")) = False, Rw("Promocion_Aplica_Tipo_Cliente"), 0)
        _Cols.Aplica_Monedero = IIf(IsDBNull(Rw("Promocion_Aplica_Monedero")) = False, Rw("Promocion_Aplica_Monedero"), False)

        Rw = Nothing
    End Sub

    ''' <summary>
    ''' The next id is counted per company as MAX(Promocion_Id) + 1. For example, a stored
    ''' maximum of 41 gives 42. A company with no promotions gets 1. A failed query raises its
    ''' error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Pquery As New TQuery(_Transaccion.Conexion)

        ' An aggregate without grouping yields exactly one row, so Rows(0) exists even for a
        ' company with no promotions; its Maximo is then DBNull.
        Pquery.Selected(New TMax(New TField("A", "Promocion_Id"), "Maximo"))
        Pquery.From(New TFrom("Promocion_Volumen", "A", True))
        Pquery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Pquery.Open() Then
            If IsDBNull(Pquery.Data.Rows(0)("Maximo")) Then
                Return 1
            End If
            Return Pquery.Data.Rows(0)("Maximo") + 1
        End If
        Throw New Exception(Pquery.MSG_Error)
    End Function

End Class
