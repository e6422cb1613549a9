' Manages rows of the Monedero_Plan_Articulo_Excluido table, each linking a company, a Monedero_Id
' and an Articulo_Id, by building insert, update, delete and select statements with the query
' builder classes on the shared transaction connection inherited from TManagerTable. The Col
' record holds the key values that filter each statement and, after ListKey, the values read back
' from the one matching row. Remove runs ListKey first so that the row's Consecutivo is known when
' the deletion is recorded in TBitTablaBorrar. The data methods catch their exceptions, report
' them through Save_Msg and _MsgError, and return False or Nothing instead of rethrowing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TMonederoArticuloExcluido
    Inherits TManagerTable

    ''' <summary>
    ''' Callers fill the key fields of this record before calling Insert, Modify, Remove, ListKey,
    ''' List or Lista. ListKey and Record_Load overwrite it with database values, and List resets
    ''' it.
    ''' </summary>
    Private _Cols As New TRegMonederoPlanArticuloExcluido
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)


    End Sub

    ''' <summary>
    ''' Setting Col replaces the record object itself, so every later statement reads its keys from
    ''' the new instance.
    ''' </summary>
    Public Property Col As TRegMonederoPlanArticuloExcluido
        Get
            Return _Cols
        End Get
        Set(value As TRegMonederoPlanArticuloExcluido)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Writes only the three key columns plus an update stamp taken from the database's GetDate()
    ''' expression, and Consecutivo is not supplied. A failed Execute is turned into an exception so
    ''' that the catch block logs it and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim dml As New TInsert(_Transaccion.Conexion)
            With dml
                .Table = "Monedero_Plan_Articulo_Excluido"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Monedero_Id", New TValue(_Cols.Monedero_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Monedero_Plan_Art_Fec_Actualizacion", New TField("GetDate()"))


                If Not .Execute Then
                    Throw New Exception("Insert: " & .MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Changes no business columns: it only refreshes Monedero_Plan_Art_Fec_Actualizacion on the
    ''' row matching all three keys. Because RowAfected is not checked, a key that matches nothing
    ''' still returns True when Execute succeeds.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim ddl As New TUpdate(_Transaccion.Conexion)
            With ddl
                .Table = "Monedero_Plan_Articulo_Excluido"
                .SetValue("Monedero_Plan_Art_Fec_Actualizacion", New TField("GetDate()"))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function Remove() As Boolean
        Try
            ' Reloads the row so that _Cols.Consecutivo holds the stored value that the deletion
            ' log below needs. The return value of ListKey is not checked.
            ListKey()

            Dim _Sql As New TDelete(_Transaccion.Conexion)
            With _Sql
                .Table = "Monedero_Plan_Articulo_Excluido"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                .Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))

                If .Execute Then
                    ' The deletion is logged only when at least one row was removed, so deleting
                    ' an absent key returns True with no log entry. If the log insert fails, the
                    ' thrown exception makes Remove return False even though the delete has
                    ' already executed.
                    If .RowAfected > 0 Then
                        Dim _Bit As New TBitTablaBorrar(_Transaccion.Conexion)
                        With _Bit
                            .Col.Tabla_Nombre = "Monedero_Plan_Articulo_Excluido"
                            .Col.Consecutivo = _Cols.Consecutivo
                            If Not .Insert Then Throw New Exception("BitTablaBorrar: " & .MSG_Error)
                        End With

                    End If
                    Return True
                Else
                    Throw New Exception("Remove: " & .MSG_Error)
                End If

            End With

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Selects the row for the full key. On a match it replaces _Data with the result, clears _Eof
    ''' and copies the first row into _Cols through Record_Load. When nothing matches, it sets _Eof,
    ''' sets the message "No hay datos", resets _Cols and returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)
            With _Sql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Monedero_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Monedero_Plan_Art_Fec_Actualizacion"))
                .Selected(New TField("A", "Consecutivo"))
                .From(New TFrom("Monedero_Plan_Articulo_Excluido", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                .Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New Exception("ListKey: " & .MSG_Error)
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ignores pParam and filters only by Emp_Id and Monedero_Id, placing every excluded article of
    ''' that plan in _Data. An empty result still returns True, with _Eof set. _Cols is reset
    ''' afterwards, so its keys must be set again before the next call.
    ''' </summary>
    Public Overrides Function List(pParam As ParamFilter) As Boolean
        Try
            Dim _Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            With _Sql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Monedero_Id"))
                .Selected(New TField("A", "Articulo_Id"))

                .From(New TFrom("Monedero_Plan_Articulo_Excluido", "A", True))

                .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))

                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception


            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Left-joins Articulo on company and article to add Articulo_Nombre, then maps each row into a
    ''' new record. Emp_Id and Consecutivo are not filled in the returned items. It returns an empty
    ''' list when nothing matches and Nothing on failure, so callers must handle both cases.
    ''' </summary>
    Public Function Lista() As List(Of TRegMonederoPlanArticuloExcluido)

        Try
            Dim _Lst As New List(Of TRegMonederoPlanArticuloExcluido)
            Dim _TblDetalle As New TJoin(TTipoJoin.Left, "Articulo", "B", True)
            With _TblDetalle
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            Dim _Talba As New TQuery(_Transaccion.Conexion)
            With _Talba
                .Selected(New TField("A", "Monedero_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("A", "Monedero_Plan_Art_Fec_Actualizacion"))
                .From(New TFrom("Monedero_Plan_Articulo_Excluido", "A", True))

                .From(_TblDetalle)




                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))

                If .Open Then
                    ' Casting the rows to Object makes c late-bound, so each c("...") lookup is
                    ' resolved by column name at run time.
                    _Lst = (From c In .Data.Rows.Cast(Of Object)() Select New TRegMonederoPlanArticuloExcluido With {.Articulo_Nombre = c("Articulo_Nombre"), .Monedero_Id = c("Monedero_Id"), .Articulo_Id = c("Articulo_Id"), .Fec_Actualizacion = c("Monedero_Plan_Art_Fec_Actualizacion")}).ToList
                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With
            Return _Lst
        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Assumes ListKey has already placed a non-empty table at _Data.Tables(0), and reads only its
    ''' first row. Initialize runs first so that any field not copied here starts from its default.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Monedero_Id = .Item("Monedero_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Fec_Actualizacion = .Item("Monedero_Plan_Art_Fec_Actualizacion")
            _Cols.Consecutivo = .Item("Consecutivo")
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1 regardless of the data.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Return 1
    End Function

End Class
