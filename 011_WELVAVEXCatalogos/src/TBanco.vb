' Maps rows of the Banco table to the in-memory record held in Col, and gives the record's key and
' insert, update, delete and lookup operations against that table. Every statement is built with
' the query builder classes on the inherited transaction's connection. Callers set Col (at least
' Emp_Id, plus Banco_Id for key operations) before calling Insert, Modify, Remove or ListKey.
' ListKey fills Col from the stored row, while List leaves the result set in the inherited data
' set, and Lista returns detached records instead. Each failure path returns False or Nothing,
' records the message through Save_Msg and leaves it in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Public Class TBanco
    Inherits TManagerTable


    ''' <summary>
    ''' Current record that every method reads its key and values from; ListKey and Record_Load
    ''' overwrite it, and List and a failed ListKey reset it.
    ''' </summary>
    Private _Cols As New TRegBanco
    ''' <summary>
    ''' Audit log writer used only by Remove.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL


    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting this replaces the record object itself, so later calls work on whatever instance the
    ''' caller assigned.
    ''' </summary>
    Public Property Col() As TRegBanco
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegBanco)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim Insertar As New TInsert(_Transaccion.Conexion)
            ' The new id is computed from the current Emp_Id, so Emp_Id must be set before Insert;
            ' if the id query fails, its exception lands in the outer Catch and Insert returns
            ' False without running the insert.
            _Cols.Banco_Id = GetNext_Identity()

            Insertar.Table = "Banco"
            Insertar.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Insertar.Into("Banco_Id", New TValue(_Cols.Banco_Id))
            Insertar.Into("Banco_Nombre", New TValue(_Cols.Nombre))
            Insertar.Into("Banco_Acepta_Cheque", New TValue(_Cols.Acepta_Cheque))
            ' The update timestamp comes from the local clock at the moment of the call, not from
            ' any value in Col.
            Insertar.Into("Banco_Fec_Actualizacion", New TValue(Now))
            Insertar.Into("Banco_Activo", New TValue(_Cols.Activo))
            Insertar.Into("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))
            Insertar.Into("Moneda_Id", New TValue(_Cols.Moneda_Id))

            If Insertar.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Insertar.MSG_Error, "Insert")
                _MsgError = Insertar.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            ' Only the non-key columns are written; Emp_Id and Banco_Id are never changed here and
            ' serve solely to pick the row.
            Dim Update As New TUpdate(_Transaccion.Conexion)

            Update.Table = "Banco"
            Update.SetValue("Banco_Nombre", New TValue(_Cols.Nombre))
            Update.SetValue("Banco_Acepta_Cheque", New TValue(_Cols.Acepta_Cheque))
            Update.SetValue("Banco_Fec_Actualizacion", New TValue(Now))
            Update.SetValue("Banco_Activo", New TValue(_Cols.Activo))
            Update.SetValue("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))
            Update.SetValue("Moneda_Id", New TValue(_Cols.Moneda_Id))

            ' Both key columns are matched, so a record whose pair matches no row affects nothing;
            ' whether Execute then reports True depends on TUpdate.
            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("Banco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Banco_Id))
            If Update.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Modify")
                _MsgError = Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' The log entry is tagged with the runtime class name, here TBanco.
            _Bitacora.Concepto = Me.GetType().Name
            Dim Delete As New TDelete(_Transaccion.Conexion)

            Delete.Table = "Banco"
            Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Delete.Where(New TField("Banco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Banco_Id))

            If Delete.Execute Then

                ' The logged statement is the SQL text the delete just built, stored under the
                ' record's company with the remaining numeric arguments at zero.
                _Bitacora.Add("Banco", Delete.SQL, _Cols.Emp_Id, 0, 0, 0, "")

                Try
                    ' The transaction is opened after Delete.Execute has already returned True and
                    ' wraps only the log save, so a False from the inner Catch reports a log
                    ' failure that came after the delete ran.
                    _Transaccion.BeginTransaction()
                    If Not _Bitacora.Guardar Then
                        Throw New Exception(_Bitacora.MSG_Error)
                    End If
                    _Transaccion.Commit()

                Catch ex As Exception
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                    _MsgError = ex.Message
                    _Transaccion.Rollback()
                    Return False
                End Try

                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Delete.MSG_Error, "Remove")
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads a single bank by its Emp_Id and Banco_Id pair into Col, returning False both when the
    ''' query fails and when no row matches.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Banco_Id"))
            Query.Selected(New TField("A", "Banco_Nombre"))
            Query.Selected(New TField("A", "Banco_Acepta_Cheque"))
            Query.Selected(New TField("A", "Banco_Activo"))
            Query.Selected(New TField("A", "Codigo_Interfaz"))
            Query.Selected(New TField("A", "Moneda_Id"))

            Query.From(New TFrom("Banco", "A", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Banco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Banco_Id))
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Query.Data)
                    ' Record_Load reads the first row of the first table in _Data, which is why
                    ' the new result is added right after Clear.
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    ' A missing row is reported through _MsgError and _Eof rather than Save_Msg,
                    ' and Col is reset so no stale values remain.
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ListKey, this returns True even when no rows match; callers must test _Eof to see an
    ''' empty result, and Col is left reset rather than loaded.
    ''' </summary>
    Public Overloads Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Banco_Id", "Id"))
            Query.Selected(New TField("A", "Banco_Nombre", "Nombre"))
            Query.Selected(New TValue("", "Empresa"))
            Query.Selected(New TField("B", "Moneda_id", "Moneda"))
            Query.From(New TFrom("Banco", "A", True))
            Query.From(New TFrom("Moneda", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' These two conditions join each bank to its currency within the same company, so a
            ' bank whose Moneda_Id has no Moneda row for that company never appears in the list.
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Query.Where(New TField("A", "Moneda_Id"), OperadoresFiltros.Igual, New TField("B", "Moneda_Id"))

            ' Exactly one extra filter is applied according to TipoFiltro; any other value lists
            ' every bank of the company that has a matching currency.
            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "Banco_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "Banco_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            ElseIf Param.TipoFiltro = TParam.Acepta_Cheque Then
                ' This filter ignores any value in Param and always asks for banks that accept
                ' checks.
                Query.Where(New TField("A", "Banco_Acepta_Cheque"), OperadoresFiltros.Igual, New TValue(True))
            ElseIf Param.TipoFiltro = TParam.Activo Then
                ' The active filter also demands Acepta_Cheque, so with Param.Activo = True only
                ' banks that are both active and accept checks come back.
                Query.Where(New TField("A", "Banco_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
                Query.Where(New TField("A", "Banco_Acepta_Cheque"), OperadoresFiltros.Igual, New TValue(True))

            End If

            Query.OrdenBy(New TField("A", "Banco_Nombre"), TipoOrden.Ascendente)

            If Query.Open Then
                _Eof = (Query.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Query.Data)

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same filters and ordering as List, but maps the rows into new TRegBanco objects
    ''' instead of leaving them in _Data.
    ''' </summary>
    Public Overloads Function Lista(ByVal Param As ParamFilter) As List(Of TRegBanco)
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim _Retorno As New List(Of TRegBanco)


            Query.Selected(New TField("A", "Banco_Id", "Id"))
            Query.Selected(New TField("A", "Banco_Nombre", "Nombre"))
            Query.Selected(New TField("B", "Moneda_id", "Moneda"))
            Query.From(New TFrom("Banco", "A", True))
            Query.From(New TFrom("Moneda", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Query.Where(New TField("A", "Moneda_Id"), OperadoresFiltros.Igual, New TField("B", "Moneda_Id"))

            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "Banco_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "Banco_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            ElseIf Param.TipoFiltro = TParam.Acepta_Cheque Then
                Query.Where(New TField("A", "Banco_Acepta_Cheque"), OperadoresFiltros.Igual, New TValue(True))
            ElseIf Param.TipoFiltro = TParam.Activo Then
                Query.Where(New TField("A", "Banco_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
                Query.Where(New TField("A", "Banco_Acepta_Cheque"), OperadoresFiltros.Igual, New TValue(True))
            End If

            Query.OrdenBy(New TField("A", "Banco_Nombre"), TipoOrden.Ascendente)


            If Query.Open Then

                ' Only Banco_Id, Nombre and Moneda_Id are filled from the Id, Nombre and Moneda
                ' aliases; every other field of each record keeps whatever TRegBanco sets by
                ' default.
                _Retorno = (From A In Query.Data.Rows Select New TRegBanco With {.Banco_Id = A("Id"), .Nombre = A("Nombre"), .Moneda_Id = A("Moneda")}).ToList

            Else
                ' Throwing sends the failure to the Catch, so callers get Nothing on error but an
                ' empty list when the query simply matches no rows.
                Throw New Exception(Query.MSG_Error)
            End If

            Return _Retorno

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    Protected Overrides Sub Record_Load()

        ' Col is reset first so that any field not assigned below cannot keep values from an
        ' earlier record.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Banco_Id = .Item("Banco_Id")
            ' Nulls in name and the two flags become an empty name and False; Codigo_Interfaz and
            ' Moneda_Id are copied as stored, with no null check.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Banco_Nombre")), .Item("Banco_Nombre"), "")
            _Cols.Acepta_Cheque = IIf(Not IsDBNull(.Item("Banco_Acepta_Cheque")), .Item("Banco_Acepta_Cheque"), False)
            _Cols.Activo = IIf(Not IsDBNull(.Item("Banco_Activo")), .Item("Banco_Activo"), False)
            _Cols.Codigo_Interfaz = .Item("Codigo_Interfaz")
            _Cols.Moneda_Id = .Item("Moneda_Id")

        End With
    End Sub

    ''' <summary>
    ''' Ids are numbered per company as the highest Banco_Id plus one. For example, existing ids 1,
    ''' 2 and 5 give 6. A company with no banks gets a NULL maximum and returns 1. A failed query
    ''' throws its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Max As New TQuery(_Transaccion.Conexion)

        Max.Selected(New TMax(New TField("A", "Banco_Id"), "Maximo"))
        Max.From(New TFrom("Banco", "A", True))
        ' The maximum is taken only over the current Emp_Id, so each company's ids start from 1
        ' independently.
        Max.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Max.Open Then
            If IsDBNull(Max.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Max.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Max.MSG_Error)
        End If
    End Function
End Class
