' Maintains a per-company catalogue of cards in the Tarjeta table. A TTarjeta object holds one
' current record in _Cols. Insert, Modify and Remove write that record, and ListKey reads it back
' through Record_Load. Modify, Remove and ListKey all address a row by Emp_Id plus Tarjeta_Id,
' while Insert assigns Tarjeta_Id itself through GetNext_Identity. List, ListaXAutorizador and
' ListaTarjetaActivaxAutorizador put their result table into the inherited _Data and set _Eof;
' Lista returns objects instead. Errors are not thrown to the caller: each public method that runs
' SQL logs with Save_Msg, stores the text in _MsgError and returns False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL

Public Class TTarjeta
    Inherits TManagerTable
    ''' <summary>
    ''' Current record. Insert, Modify, Remove, ListKey and GetNext_Identity take their key values
    ''' from here, so Emp_Id (and Tarjeta_Id for an existing row) must be set before calling them.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegTarjeta
    ''' <summary>
    ''' Audit log writer, used only by Remove.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    '---------------------------------------------------------------
    ' Propiedades
    '---------------------------------------------------------------

    Public Property Col As WELVAVEX.AccesoTablas.TRegTarjeta
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegTarjeta)
            ' Replacing the record here changes which row the next Modify, Remove or ListKey call
            ' targets.
            _Cols = value
        End Set
    End Property

    '---------------------------------------------------------------
    ' Insertar un registro
    '--------------------------------------------------------------- 
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)

            Sql.Table = "Tarjeta"

            ' The id is computed from the highest id already stored for _Cols.Emp_Id, so Emp_Id
            ' must be set first. The id is written back into _Cols, which lets the caller read the
            ' new key after a successful Insert; if the lookup throws, the catch below returns
            ' False and Tarjeta_Id keeps its old value.
            _Cols.Tarjeta_Id = CInt(GetNext_Identity())

            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("Tarjeta_Id", New TValue(_Cols.Tarjeta_Id))
            Sql.Into("Tarjeta_Nombre", New TValue(_Cols.Nombre))
            ' The update timestamp is the local clock of the machine running this code, not a
            ' database-side time.
            Sql.Into("Tarjeta_Fec_Actualizacion", New TValue(Now))
            Sql.Into("Tarjeta_Activa", New TValue(_Cols.Activa))
            Sql.Into("Tarjeta_Porcentaje", New TValue(_Cols.Porcentaje))
            Sql.Into("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))

            If Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '---------------------------------------------------------------
    ' Modificar un registro
    '--------------------------------------------------------------- 
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Tarjeta"

            ' Only the non-key columns are set; Emp_Id and Tarjeta_Id identify the row and cannot
            ' be changed through Modify.
            Sql.SetValue("Tarjeta_Nombre", New TValue(_Cols.Nombre))
            Sql.SetValue("Tarjeta_Fec_Actualizacion", New TValue(Now))
            Sql.SetValue("Tarjeta_Activa", New TValue(_Cols.Activa))
            Sql.SetValue("Tarjeta_Porcentaje", New TValue(_Cols.Porcentaje))
            Sql.SetValue("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Id))

            ' The number of rows changed is not checked here, so the result rests only on what
            ' Execute reports.
            If Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '---------------------------------------------------------------
    ' Remover un registro
    '--------------------------------------------------------------- 
    Public Overrides Function Remove() As Boolean
        Try
            ' The log concept is the runtime type name, so a subclass would log under its own
            ' name.
            _Bitacora.Concepto = Me.[GetType]().Name

            Dim Sql As New TDelete(_Transaccion.Conexion)

            Sql.Table = "Tarjeta"
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Id))

            ' The delete runs on its own before BeginTransaction. Only the two log writes that
            ' follow share the transaction.
            If Sql.Execute Then
                ' When the key matches no row, nothing is logged and Remove still returns True.
                If Sql.RowAfected > 0 Then
                    ' The log entry stores the generated DELETE text and the company id. The zeros
                    ' and the empty string are passed as given.
                    _Bitacora.Add("Tarjeta", Sql.SQL, _Cols.Emp_Id, 0, 0, 0, "")
                    Try
                        _Transaccion.BeginTransaction()
                        If Not _Bitacora.Guardar() Then
                            Throw New Exception(_Bitacora.MSG_Error)
                        End If

                        ' Records the table name and the deleted Tarjeta_Id in a separate table of
                        ' deleted rows, inside the same transaction as the log entry.
                        With New TBitTablaBorrar(_Transaccion.Conexion)
                            .Col.Tabla_Nombre = "Tarjeta"
                            .Col.Consecutivo = _Cols.Tarjeta_Id
                            If Not .Insert Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        _Transaccion.Commit()
                    Catch sqlex As Exception
                        ' Either log write failing rolls back both writes and rethrows. The outer
                        ' catch then turns this into a False return with the message in _MsgError.
                        _Transaccion.Rollback()
                        Throw
                    End Try

                End If
                Return True
            Else
                Throw New Exception(Sql.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '---------------------------------------------------------------
    ' Obtener una consulta x su Key 
    '--------------------------------------------------------------- 
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Tarjeta_Id"))
            Sql.Selected(New TField("A", "Tarjeta_Nombre"))
            Sql.Selected(New TField("A", "Tarjeta_Activa"))
            Sql.Selected(New TField("A", "Tarjeta_Porcentaje"))
            Sql.Selected(New TField("A", "Codigo_Interfaz"))

            Sql.From(New TFrom("Tarjeta", "A", True))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Id))

            If Sql.Open Then
                ' A missing key is not logged as an error: _Eof becomes True, _MsgError is set to
                ' "No hay datos" and the record is reset, so the caller gets False with an empty
                ' _Cols.
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    ' Record_Load reads Tables(0).Rows(0), so the table added here has to be the
                    ' first one in _Data.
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
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '---------------------------------------------------------------
    ' Obtienr una consulta General
    '--------------------------------------------------------------- 
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Tarjeta_Id", "Id"))
            Sql.Selected(New TField("A", "Tarjeta_Nombre", "Nombre"))

            Sql.From(New TFrom("Tarjeta", "A", True))

            ' Results are always limited to Param.Empresa. Any TipoFiltro other than Nombre, Id or
            ' Activo adds no further condition and lists all of the company's cards.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                ' The name filter uses the Parecido operator with a TConjunto value, not an
                ' equality test.
                Sql.Where(New TField("A", "Tarjeta_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Sql.Where(New TField("A", "Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Activo Then
                Sql.Where(New TField("A", "Tarjeta_Activa"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            End If

            Sql.OrdenBy(New TField("A", "Tarjeta_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then
                ' An empty result still returns True; callers detect it through _Eof.
                _Eof = (Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' The columns are aliased Id and Nombre, which Record_Load does not read, so the
                ' current record is reset instead of loaded.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegTarjeta)
        Try
            Dim Lt As New List(Of WELVAVEX.AccesoTablas.TRegTarjeta)
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Tarjeta_Id", "Id"))
            Sql.Selected(New TField("A", "Tarjeta_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Tarjeta_Activa", "Activo"))
            Sql.From(New TFrom("Tarjeta", "A", True))

            ' Same filters and order as List, but this method also selects Tarjeta_Activa under
            ' the alias Activo.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Sql.Where(New TField("A", "Tarjeta_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Sql.Where(New TField("A", "Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Activo Then
                Sql.Where(New TField("A", "Tarjeta_Activa"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            End If
            Sql.OrdenBy(New TField("A", "Tarjeta_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then

                ' Each row becomes a new record with only Tarjeta_Id, Nombre and Activa filled.
                ' The other fields keep whatever the record type starts with. An empty result
                ' gives an empty list, while a failure gives Nothing.
                Lt = (From A In Sql.Data.Rows Select New WELVAVEX.AccesoTablas.TRegTarjeta With {.Tarjeta_Id = A("Id"), .Nombre = A("Nombre"), .Activa = A("Activo")}).ToList()

            Else
                Throw New Exception(Sql.MSG_Error)
            End If

            Return Lt
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function ListaXAutorizador(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal Autorizador_id As Integer) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Tarjeta_Id", "Id"))
            Sql.Selected(New TField("A", "Tarjeta_Nombre", "Nombre"))

            Sql.From(New TFrom("Tarjeta", "A", True))
            ' The three tables are joined through the Where conditions below: card to
            ' authorizer-card link by company and card id, and that link to authorizer-branch by
            ' company and authorizer.
            Sql.From(New TFrom("Autorizador_X_tarjeta", "B", True))
            Sql.From(New TFrom("Autorizador_X_Sucursal", "C", True))

            Sql.Where(New TField("B", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Autorizador_id))
            ' Company and branch are filtered on the branch link C. The card table A is tied to
            ' the company only through B and C.
            Sql.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Sql.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))


            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("A", "Tarjeta_Id"), OperadoresFiltros.Igual, New TField("B", "Tarjeta_id"))

            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql.Where(New TField("B", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("C", "Autorizador_Id"))

            ' Only active cards are returned, with no ORDER BY and no DISTINCT, so the row order
            ' is whatever the database yields.
            Sql.Where(New TField("A", "Tarjeta_Activa"), OperadoresFiltros.Igual, New TValue(1))

            If Sql.Open Then
                _Eof = (Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListaXAutorizador")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function ListaTarjetaActivaxAutorizador(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            ' The joins fan out per authorizer, so a card linked to several authorizers of the
            ' same cash register would otherwise repeat. For example, two active authorizers at
            ' caja 3 who both hold card 5 yield two join rows, and Distinct keeps one.
            Sql.Distinct = True
            Sql.Selected(New TField("T", "Tarjeta_Id", "Id"))
            Sql.Selected(New TField("T", "Tarjeta_Nombre", "Nombre"))

            Sql.From(New TFrom("Tarjeta", "T", True))
            Sql.From(New TFrom("Autorizador_Tarjeta", "A", True))
            Sql.From(New TFrom("Autorizador_X_tarjeta", "B", True))
            Sql.From(New TFrom("Autorizador_X_Sucursal", "C", True))
            Sql.From(New TFrom("Autorizador_X_Caja", "D", True))

            ' Join chain: cash-register link D to branch link C by company, authorizer and branch;
            ' C to authorizer A by company and authorizer; A to card link B; B to card T by
            ' company and card id.
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("B", "Autorizador_Id"))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("C", "Autorizador_Id"))

            Sql.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sql.Where(New TField("C", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("D", "Autorizador_Id"))
            Sql.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))

            Sql.Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("T", "Tarjeta_Id"), OperadoresFiltros.Igual, New TField("B", "Tarjeta_Id"))

            ' The starting point is one cash register, identified by Param.Empresa, Param.Sucursal
            ' and Param.Caja.
            Sql.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Sql.Where(New TField("D", "Caja_id"), OperadoresFiltros.Igual, New TValue(Param.Caja))

            ' Card activity comes from Param.Activo, so the caller chooses it; authorizer activity
            ' is fixed to 1.
            Sql.Where(New TField("T", "Tarjeta_Activa"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            Sql.Where(New TField("A", "Autorizador_Activo"), OperadoresFiltros.Igual, New TValue(1))

            Sql.OrdenBy(New TField("T", "Tarjeta_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then
                _Eof = (Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListaTarjetaActivaxAutorizador")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '--------------------------------------------------------------- 
    ' Carga los datos a las columnas
    '---------------------------------------------------------------   
    Protected Overrides Sub Record_Load()
        ' Loads only the first row. It expects the columns that ListKey selects, under their real
        ' names.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Tarjeta_Id = .Item("Tarjeta_Id")
            ' A NULL name becomes "" and a NULL Activa becomes False. Porcentaje and
            ' Codigo_Interfaz are assigned without any NULL check.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Tarjeta_Nombre")), .Item("Tarjeta_Nombre"), "")
            _Cols.Activa = IIf(Not IsDBNull(.Item("Tarjeta_Activa")), .Item("Tarjeta_Activa"), False)
            _Cols.Porcentaje = .Item("Tarjeta_Porcentaje")
            _Cols.Codigo_Interfaz = .Item("Codigo_Interfaz")
        End With
    End Sub

    '---------------------------------------------------------------
    ' Obtine el proximo numerador
    '--------------------------------------------------------------- 
    Protected Overrides Function GetNext_Identity() As Long
        ' The next id is the highest Tarjeta_Id within the same Emp_Id plus one. For example, if a
        ' company's cards go up to 7, the next id is 8. It is 1 when the company has no cards; a
        ' query that fails to open raises its error.
        Dim Sql As New TQuery(_Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "Tarjeta_id"), "Maximo"))
        Sql.From(New TFrom("Tarjeta", "A", True))
        Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Sql.Open Then
            ' MAX over no rows still returns one row, holding NULL, so Rows(0) is always present
            ' when the query opens.
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function
End Class
