' Maintains the clients assigned to a price list in table PV_Lista_Precios_Clientes, keyed by
' company, list and client, where Cliente_Estado "A" marks an active row and "I" an inactive one,
' so rows are switched off rather than deleted. The Col record holds the key that the single-row
' methods and the existence check read, so callers fill it before calling them. Query results go
' into the inherited data set, and Record_Load copies the first row back into Col. The wizard
' methods run their steps inside one transaction on the shared connection. The database methods
' catch their own errors and keep the text in _MsgError instead of letting the exception escape.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.MENSAJES.Metodos

Public Class TListaPreciosCliente
    Inherits TManagerTable

    ''' <summary>
    ''' Shared key and value record. Insert, Modify, Remove, ListKey, List, Delete_Clientes_Wizard
    ''' and ExisteCliente read their filter values from here. Record_Load overwrites it, and List
    ''' resets it after every successful open.
    ''' </summary>
    Private _Cols As New TRegListaPreciosCliente

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegListaPreciosCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegListaPreciosCliente)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one row with only the three key columns taken from Col. Cliente_Estado and
    ''' Cliente_Fec_Actualizacion are not written here, unlike the reactivation paths below.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Qry As New TInsert(_Transaccion.Conexion)

            With Qry
                .Table = "PV_Lista_Precios_Clientes"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("ListaP_Id", New TValue(_Cols.ListaP_Id))
                .Into("Cliente_Id", New TValue(_Cols.Cliente_Id))

                If .Execute Then
                    Return True
                Else
                    ' The builder's error text is both logged and kept in _MsgError, so the caller
                    ' can read why False came back.
                    Save_Msg(Me, Qry.MSG_Error, "Insert")
                    _MsgError = Qry.MSG_Error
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
    ''' Sets the row matching the full Col key to active ("A") and stamps the update date. If no row
    ''' matches the key, the update simply touches nothing.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Qry As New TUpdate(_Transaccion.Conexion)

            With Qry
                .Table = "PV_Lista_Precios_Clientes"

                ' Both values are constants or the current time. Nothing from Col is written
                ' except through the WHERE clauses that follow.
                .SetValue("Cliente_Estado", New TValue("A"))
                .SetValue("Cliente_Fec_Actualizacion", New TValue(Now))

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, Qry.MSG_Error, "Modify")
                    _MsgError = Qry.MSG_Error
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
    ''' Soft delete. The row matching the full Col key is marked inactive ("I") and dated, and it
    ''' stays in the table. This lets ExisteCliente later report it as state 2 and reactivate it.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Qry As New TUpdate(_Transaccion.Conexion)

            With Qry
                .Table = "PV_Lista_Precios_Clientes"

                .SetValue("Cliente_Estado", New TValue("I"))
                .SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, Qry.MSG_Error, "Remove")
                    _MsgError = Qry.MSG_Error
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
    ''' Loads one assignment by its full key, whatever its state. On success the first row is copied
    ''' into Col through Record_Load. With zero rows it returns False, sets _Eof, and resets Col so
    ''' no stale key remains.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            With Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "ListaP_Id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Cliente_Estado"))

                .From(New TFrom("PV_Lista_Precios_Clientes", "A", True))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))

                If .Open Then

                    If .RowCount > 0 Then

                        _Eof = False

                        ' Clear empties the inherited data set before the new table is added, so
                        ' _Data.Tables(0) read by Record_Load is this query's result.
                        Clear()
                        _Data.Tables.Add(Qry.Data)
                        Record_Load()
                        Return True

                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, Qry.MSG_Error, "ListKey")
                    _MsgError = Qry.MSG_Error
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
    ''' Lists the active clients of the list in Col.Emp_Id and Col.ListaP_Id, joined to Cliente to
    ''' get the name. It returns columns Id and Nombre. Param is not read.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            With Qry
                .Selected(New TField("A", "Cliente_Id", "Id"))
                .Selected(New TField("B", "Cliente_Nombre", "Nombre"))

                .From(New TFrom("PV_Lista_Precios_Clientes", "A", True))
                .From(New TFrom("Cliente", "B", True))


                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                .Where(New TField("A", "Cliente_Estado"), OperadoresFiltros.Igual, New TValue("A"))

                ' These two conditions join B to A on company and client, so a client with no
                ' Cliente row is left out.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))

                If .Open Then
                    ' An empty result still returns True, with only _Eof set. Callers check _Eof
                    ' or the row count rather than the return value to detect "no clients".
                    _Eof = If(.RowCount > 0, False, True)
                    Clear()
                    _Data.Tables.Add(Qry.Data)
                    _MsgError = ""
                    ' Col is reset after listing, so any key set before the call must be set again
                    ' before Insert, Modify or Remove.
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, Qry.MSG_Error, "List")
                    _MsgError = Qry.MSG_Error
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
    ''' Same update as Remove: it marks the row with the full Col key inactive and dates it. Its log
    ''' label reads "Modify".
    ''' </summary>
    Public Function Modificar() As Boolean
        Try
            Dim Qry As New TUpdate(_Transaccion.Conexion)

            With Qry
                .Table = "PV_Lista_Precios_Clientes"

                .SetValue("Cliente_Estado", New TValue("I"))
                .SetValue("Cliente_Fec_Actualizacion", New TValue(Now))

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, Qry.MSG_Error, "Modify")
                    _MsgError = Qry.MSG_Error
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
    ''' Finds assignments of Col.Cliente_Id in Col.Emp_Id across every price list and in any state,
    ''' since neither list nor Cliente_Estado is filtered. Only the first returned row is copied
    ''' into Col, so with several matches Col.ListaP_Id comes from that row.
    ''' </summary>
    Public Function Existe_Cliente() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            With Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "ListaP_Id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Cliente_Estado"))

                .From(New TFrom("PV_Lista_Precios_Clientes", "A", True))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))

                If .Open Then

                    If .RowCount > 0 Then

                        _Eof = False

                        Clear()
                        _Data.Tables.Add(Qry.Data)
                        Record_Load()
                        Return True

                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, Qry.MSG_Error, "ListKey")
                    _MsgError = Qry.MSG_Error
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
    ''' Returns the active clients of the list given by Param.Empresa and Param.Id, not by Col. Each
    ''' item carries only Cliente_Id and ListaP_Id. A query that finds nothing yields an empty list,
    ''' while a failure yields Nothing, so callers must check for Nothing before counting.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegListaPreciosCliente)
        Try
            Dim Resultado As New List(Of TRegListaPreciosCliente)
            Dim Qry As New TQuery(_Transaccion.Conexion)

            With Qry
                .Selected(New TField("A", "Cliente_Id", "Id"))
                .Selected(New TField("A", "ListaP_Id"))
                .From(New TFrom("PV_Lista_Precios_Clientes", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                .Where(New TField("A", "Cliente_Estado"), OperadoresFiltros.Igual, New TValue("A"))

                If .Open Then

                    ' row("Id") reads the alias given to Cliente_Id in the select above. Renaming
                    ' that alias breaks this mapping at run time.
                    Resultado = (From row In Qry.Data.Rows
                              Select New TRegListaPreciosCliente With {
                                .Cliente_Id = row("Id"),
                                .ListaP_Id = row("ListaP_Id")
                              }).ToList


                Else
                    Throw New Exception(Qry.MSG_Error)
                End If
            End With

            Return Resultado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the client set of the list in Col with pDatos as one unit. First every row of that
    ''' list is marked inactive, then each client in pDatos is inserted or reactivated. A failure in
    ''' either step throws and rolls back, so the list is not left half emptied. pParam and pTipo
    ''' are not read.
    ''' </summary>
    Public Function Ejecutar_Clientes_Wizard(ByVal pParam As ParamFilter, ByVal pDatos As List(Of TRegListaPreciosCliente), ByVal pTipo As String) As Boolean
        Try
            _Transaccion.BeginTransaction()

            ' Deactivating first makes every client already on this list show up as state 2 in
            ' ExisteCliente. Those clients are then reactivated instead of reported as belonging
            ' to another list.
            If Not Delete_Clientes_Wizard() Then
                ' The inner helpers return False and leave their message in _MsgError. Rethrowing
                ' it here routes every failure to the single RollBack below.
                Throw New Exception(_MsgError)
            End If

            If Not Insert_Clientes_Wizard(pDatos) Then
                Throw New Exception(_MsgError)
            End If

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
    ''' Transactional wrapper around the filter-driven bulk insert. Either both the reactivation
    ''' update and the insert-from-select are committed, or neither is.
    ''' </summary>
    Public Function Ejecutar_Clientes_Wizard(ByVal pParam As ParamFilter) As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Not Insert_Clientes_Wizard(pParam) Then
                Throw New Exception(_MsgError)
            End If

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
    ''' Copies row 0 of the first table into Col. It requires at least one row and the four key and
    ''' state columns. ListKey and Existe_Cliente call it only after checking that RowCount &gt; 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.ListaP_Id = .Item("ListaP_Id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            _Cols.Cliente_Estado = .Item("Cliente_Estado")
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1. This table's key is made of the three supplied ids, so no generated
    ''' identity is read from the database.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Max As Long = 1

        Return Max
    End Function

    ''' <summary>
    ''' Fetches clients through TCliente.Clients_X_Tipo with pParam. Each one is stamped with the
    ''' company and list from Col and passed to the list-based Insert_Clientes_Wizard. A Nothing
    ''' result uses the TCliente error text, and an empty result throws its own message. It opens no
    ''' transaction of its own.
    ''' </summary>
    Private Function Clientes_Wizard_X_Tipo(ByVal pParam As ParamFilter) As Boolean
        Dim Resultado As Boolean = True
        Dim ListaInsert As New List(Of TRegListaPreciosCliente)

        Try
            Dim Clientes As New TCliente(_Transaccion.Conexion)
            Dim Lista As List(Of TRegCliente) = Clientes.Clientes_X_Tipo(pParam)

            If Not IsNothing(Lista) Then
                If Lista.Count > 0 Then
                    ' Emp_Id and ListaP_Id come from Col, not from pParam. Col must already name
                    ' the target list.
                    ListaInsert = (From A In Lista
                                   Select New TRegListaPreciosCliente With {
                                     .Emp_Id = _Cols.Emp_Id,
                                     .ListaP_Id = _Cols.ListaP_Id,
                                     .Cliente_Id = A.Cliente_Id}).ToList()

                    If Not IsNothing(ListaInsert) Then
                        Resultado = Insert_Clientes_Wizard(ListaInsert)
                    End If

                Else
                    Throw New Exception("No hay registros para insertar.")
                End If
            Else
                Throw New Exception(Clientes.MSG_Error)
            End If
        Catch ex As Exception

            _MsgError = ex.Message
            Resultado = False
        End Try
        Return Resultado

    End Function

    ''' <summary>
    ''' Inserts or reactivates each record in pDatos. The decision comes from ExisteCliente, which
    ''' filters on Col.Emp_Id and Col.ListaP_Id rather than on the record's own values, so Col must
    ''' match the records. State 0 inserts, state 1 throws, and state 2 reactivates. An empty or
    ''' Nothing list throws. Rows handled before a failure stay written unless the caller rolls
    ''' back.
    ''' </summary>
    Private Function Insert_Clientes_Wizard(ByVal pDatos As List(Of TRegListaPreciosCliente)) As Boolean
        Dim Resultado As Boolean = True

        Try

            ' One TInsert is reused for every record. The Clear after each successful Execute
            ' drops the previous Into values so they do not pile up into the next insert.
            Dim Qry As New TInsert(_Transaccion.Conexion)

            If Not IsNothing(pDatos) AndAlso pDatos.Count > 0 Then

                For Each Registro As TRegListaPreciosCliente In pDatos

                    Dim Existe As Integer = ExisteCliente(Registro.Cliente_Id)
                    If Existe = 0 Then
                        With Qry
                            .Table = "PV_Lista_Precios_Clientes"
                            .Into("Emp_Id", New TValue(Registro.Emp_Id))
                            .Into("ListaP_Id", New TValue(Registro.ListaP_Id))
                            .Into("Cliente_Id", New TValue(Registro.Cliente_Id))

                            If .Execute Then
                                .Clear()
                            Else
                                Save_Msg(Me, Qry.MSG_Error, "Actualizar_Clientes")
                                _MsgError = Qry.MSG_Error
                                Return False
                            End If
                        End With

                    ElseIf Existe = 1 Then

                        ' The first failing client stops the loop. Later records are not
                        ' processed.
                        Throw New Exception("El cliente " & Registro.Cliente_Id & " ya existe en otra lista de precios")

                    ElseIf Existe = 2 Then

                        ' State 2 means a row for this client already exists in this list but is
                        ' not active. Updating it avoids inserting a duplicate key.
                        Dim Upd As New TUpdate(_Transaccion.Conexion)

                        ' Actualizar registro eliminado
                        With Upd

                            .Table = "PV_Lista_Precios_Clientes"

                            .SetValue("Cliente_Estado", New TValue("A"))
                            .SetValue("Cliente_Fec_Actualizacion", New TValue(Now))

                            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Registro.Emp_Id))
                            .Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(Registro.ListaP_Id))
                            .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Registro.Cliente_Id))

                            If Not .Execute Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                    End If

                Next

            Else
                Throw New Exception("No hay registros para insertar (lista).")
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Resultado = False
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Single-record version of the list-based insert. It uses the same three-way ExisteCliente
    ''' decision, keyed on Col.Emp_Id and Col.ListaP_Id, and it opens no transaction. For example, a
    ''' client that is active nowhere and has no row in the list gets a new row and returns True.
    ''' </summary>
    Public Function Inserta_Cliente(ByVal pDatos As TRegListaPreciosCliente) As Boolean
        Dim Resultado As Boolean = True

        Try

            Dim Qry As New TInsert(_Transaccion.Conexion)

            Dim Existe As Integer = ExisteCliente(pDatos.Cliente_Id)
            If Existe = 0 Then
                With Qry
                    .Table = "PV_Lista_Precios_Clientes"
                    .Into("Emp_Id", New TValue(pDatos.Emp_Id))
                    .Into("ListaP_Id", New TValue(pDatos.ListaP_Id))
                    .Into("Cliente_Id", New TValue(pDatos.Cliente_Id))

                    If .Execute Then
                        .Clear()
                    Else
                        Save_Msg(Me, Qry.MSG_Error, "Actualizar_Clientes")
                        _MsgError = Qry.MSG_Error
                        Return False
                    End If
                End With

            ElseIf Existe = 1 Then

                Throw New Exception("El cliente " & pDatos.Cliente_Id & " ya existe en otra lista de precios")

            ElseIf Existe = 2 Then

                Dim Upd As New TUpdate(_Transaccion.Conexion)

                ' Actualizar registro eliminado
                With Upd

                    .Table = "PV_Lista_Precios_Clientes"

                    .SetValue("Cliente_Estado", New TValue("A"))
                    .SetValue("Cliente_Fec_Actualizacion", New TValue(Now))

                    .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pDatos.Emp_Id))
                    .Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(pDatos.ListaP_Id))
                    .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(pDatos.Cliente_Id))

                    If Not .Execute Then
                        Throw New Exception(.MSG_Error)
                    End If
                End With

            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Resultado = False
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Filter-driven assignment for list pParam.Id in company pParam.Empresa. Step one reactivates
    ''' and dates the existing rows of that list whose clients match the client and type filters.
    ''' Step two inserts, in one insert-from-select, every matching client of the company that has
    ''' no row in any price list. The two steps touch different clients, because step two only picks
    ''' clients with no row at all.
    ''' </summary>
    Private Function Insert_Clientes_Wizard(ByVal pParam As ParamFilter) As Boolean
        Dim Resultado As Boolean = True

        Try
            Dim Qry As New TInsert(_Transaccion.Conexion)
            Dim QryUpd As New TUpdate(_Transaccion.Conexion)

            ' The join to Cliente B gives the update access to Tipo_Id. The B conditions below are
            ' added to the update before its table and list conditions.
            Dim J As New TJoin(TTipoJoin.Full, "Cliente", "B", True)

            J.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            J.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))

            If pParam.Clientes <> "Todos" Then
                QryUpd.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.En,
                               New TConjunto(pParam.Clientes))
            Else
                QryUpd.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End If

            ' A non-empty Filtro is used as an IN set of type ids. When it is empty, the condition
            ' instead requires Tipo_Id to differ from Filtro.
            If pParam.Filtro <> String.Empty Then
                QryUpd.Where(New TField("B", "Tipo_Id"), OperadoresFiltros.En,
                               New TConjunto(pParam.Filtro))
            Else
                QryUpd.Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Diferente,
                               New TValue(pParam.Filtro))
            End If

            ' Actualiza registro existente con la fecha de inserción
            With QryUpd
                .Table = "PV_Lista_Precios_Clientes"
                .SetValue("Cliente_Estado", New TValue("A"))
                .SetValue("Cliente_Fec_Actualizacion", New TValue(Now))

                .From(New TFrom("PV_Lista_Precios_Clientes", "A", True))
                .From(J)

                .Where(New TField("A", "ListaP_id"), OperadoresFiltros.Igual, New TValue(pParam.Id))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))

                If Not .Execute() Then
                    Save_Msg(Me, QryUpd.MSG_Error, "Actualizar_PV_Lista_Precios_Clientes")
                    _MsgError = QryUpd.MSG_Error
                    Return False
                Else
                    .Clear()
                End If
            End With

            ' The left join to C, with C.Emp_Id and C.ListaP_id required to be null, keeps only
            ' clients of the company with no row in PV_Lista_Precios_Clientes for any list.
            ' Clients on other lists are skipped here instead of raising the state 1 error used by
            ' the list-based path.
            Dim J2 As New TJoin(TTipoJoin.Left, "PV_Lista_Precios_Clientes", "C", True)

            J2.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            J2.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))


            Dim QryN As New TQuery(_Transaccion.Conexion)

            With QryN
                .Selected(New TField("A", "Cliente_Id", "Id"))
                .Selected(New TField("A", "Cliente_Nombre", "Nombre"))
                .From(New TFrom("Cliente", "A", True))
                .From(J2)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))
                .Where(New TField("C", "ListaP_id"), OperadoresFiltros.Es_Nulo, New TValue(""))

                If pParam.Filtro <> String.Empty Then
                    .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.En, New TConjunto(pParam.Filtro))
                Else
                    .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Diferente, New TValue(pParam.Filtro))
                End If

                If pParam.Clientes <> "Todos" Then
                    .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.En,
                               New TConjunto(pParam.Clientes))
                Else
                    .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Diferente, New TValue(0))
                End If

            End With

            ' Insertar la lista de precios para los clientes
            Qry.Clear()

            With Qry

                .Table = "PV_Lista_Precios_Clientes"
                .From(New TFrom(QryN, "tmp"))

                ' The company and list are constants for every inserted row, the client id is
                ' taken from each tmp row, and the date is stamped now. Cliente_Estado is not
                ' written, so it takes whatever the table supplies.
                .Into("Emp_id", New TValue(pParam.Empresa))
                .Into("ListaP_Id", New TValue(pParam.Id))
                .Into("Cliente_Id", New TField("tmp", "Id"))
                .Into("Cliente_Fec_Actualizacion", New TValue(Now))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Resultado = False
        End Try

        Return Resultado
    End Function


    ''' <summary>
    ''' Marks every row of the list in Col.Emp_Id and Col.ListaP_Id inactive and dates them. This is
    ''' the first half of the replace done by Ejecutar_Clientes_Wizard, and it must run before the
    ''' reinsertion so that reinsertion sees those clients as state 2.
    ''' </summary>
    Private Function Delete_Clientes_Wizard() As Boolean
        Dim Resultado As Boolean = True

        Try
            Dim Qry As New TUpdate(_Transaccion.Conexion)

            With Qry
                .Table = "PV_Lista_Precios_Clientes"
                .SetValue("Cliente_Estado", New TValue("I"))
                .SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Delete_Clientes_Wizard")
            _MsgError = ex.Message
            Resultado = False
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Returns 1 when the client has an active row in the company under any list, the current one
    ''' included. It returns 2 when it has no active row but a row exists in the list in Col.
    ''' Otherwise it returns 0. If the first query fails, the result stays 0 with the error in
    ''' _MsgError. For example, a client inactive in this list and absent elsewhere returns 2.
    ''' </summary>
    Private Function ExisteCliente(ByVal pCliente_Id As Integer) As Integer
        Dim Resultado As Integer = 0

        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            With Qry
                .Selected(New TField("A", "Emp_Id"))
                .From(New TFrom("PV_Lista_Precios_Clientes", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_Id))
                .Where(New TField("A", "Cliente_Estado"), OperadoresFiltros.Igual, New TValue("A"))

                If .Open Then
                    If .RowCount > 0 Then
                        Resultado = 1 'Existe un cliente en otra lista
                    Else
                        ' Clear resets the query before the second lookup, so the conditions of
                        ' the first lookup do not carry over into it.
                        .Clear()
                        .Selected(New TField("A", "Emp_Id"))
                        .From(New TFrom("PV_Lista_Precios_Clientes", "A", True))
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        .Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                        .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_Id))

                        If .Open Then
                            If .RowCount > 0 Then
                                Resultado = 2
                            End If
                        End If
                    End If
                Else
                    Save_Msg(Me, Qry.MSG_Error, "Existe Cliente")
                    _MsgError = Qry.MSG_Error
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

        Return Resultado
    End Function

End Class
