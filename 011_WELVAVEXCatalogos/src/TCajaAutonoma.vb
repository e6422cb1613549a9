' Maps the Caja_Autonoma table onto the TManagerTable pattern. A single TRegCajaAutonoma record
' held in _Cols supplies the key and column values for the insert, update, delete and select
' statements, which are built with the TInsert, TUpdate, TDelete and TQuery builders on the
' inherited transaction's connection. Reads place their result table in the inherited _Data set:
' ListKey then copies the first row back into _Cols, while List leaves the rows in _Data and
' resets _Cols. Each public operation reports failure by returning False, with the message stored
' in _MsgError and passed to Metodos.Save_Msg. Callers fill Emp_Id and Suc_Id in Col first, plus
' Caja_Id for keyed operations.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TCajaAutonoma
    Inherits TManagerTable
    Public Sub New(pConexion As Acceso_Generico)

        MyBase.New(pConexion)

    End Sub
    ''' <summary>
    ''' Shared state for every method: queries read their filter and column values from it, and
    ''' ListKey writes fetched values back into it. Assigning Col replaces the instance, so later
    ''' calls use the caller's object.
    ''' </summary>
    Dim _Cols As New TRegCajaAutonoma
    Public Property Col As TRegCajaAutonoma
        Get
            Return _Cols
        End Get
        Set(value As TRegCajaAutonoma)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Builds an insert whose Caja_Id is not taken from _Cols but numbered by GetNext_Identity
    ''' within the Emp_Id/Suc_Id pair. The assigned number is not written back into _Cols.Caja_Id,
    ''' so Col does not show it afterwards.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim myQuery As TInsert
        Try
            myQuery = New TInsert(_Transaccion.Conexion)

            With myQuery
                .Table = "Caja_Autonoma"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                ' Runs a separate MAX query on the same connection before the insert executes. Any
                ' exception it throws lands in the Catch below and turns into a False result.
                .Into("Caja_Id", New TValue(GetNext_Identity))
                .Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                .Into("Tarjeta_Operacion_Id", New TValue(_Cols.Tarjeta_Operacion_Id))
                .Into("Tarjeta_Id", New TValue(_Cols.Tarjeta_Id))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .Into("Usuario_Password", New TValue(_Cols.Password))
                .Into("Caja_Autonoma_Facturacion_Pago", New TValue(_Cols.Autonoma_Facturacion_Pago))
                .Into("Caja_Autonoma_Fec_Actualizacion", New TValue(_Cols.Autonoma_Fec_Actualizacion))

                If .Execute() Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, myQuery.MSG_Error, "Insert")
                    _MsgError = myQuery.MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rewrites every non-key column of one row. Emp_Id, Suc_Id and Caja_Id appear only in the
    ''' WHERE clause, so they cannot be changed here. Failures are logged under the tag "Update",
    ''' not "Modify".
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Dim Myquery As TUpdate

        Try
            Myquery = New TUpdate(_Transaccion.Conexion)

            With Myquery
                .Table = "Caja_Autonoma"
                .SetValue("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                .SetValue("Tarjeta_Operacion_Id", New TValue(_Cols.Tarjeta_Operacion_Id))
                .SetValue("Tarjeta_Id", New TValue(_Cols.Tarjeta_Id))
                .SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .SetValue("Usuario_Password", New TValue(_Cols.Password))
                .SetValue("Caja_Autonoma_Facturacion_Pago", New TValue(_Cols.Autonoma_Facturacion_Pago))
                .SetValue("Caja_Autonoma_Fec_Actualizacion", New TValue(_Cols.Autonoma_Fec_Actualizacion))

                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), , New TValue(_Cols.Caja_Id))

                If .Execute() Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, Myquery.MSG_Error, "Update")
                    _MsgError = Myquery.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Deletes by the full three-part key, so all three key fields in _Cols must be set. With only
    ''' Emp_Id and Suc_Id filled, the Caja_Id filter would compare against whatever value the record
    ''' holds.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Dim Myquery As TDelete
        Try

            Myquery = New TDelete(_Transaccion.Conexion)
            With Myquery

                .Table = "Caja_Autonoma"

                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), , New TValue(_Cols.Caja_Id))


                If .Execute() Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, Myquery.MSG_Error, "Remove")
                    _MsgError = Myquery.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Exact-key lookup that loads the matched row into _Cols through Record_Load. Record_Load
    ''' reads _Data.Tables(0).Rows(0), so it depends on this query's table being the first one in
    ''' _Data after Clear.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim myQuery As TQuery

        Try

            myQuery = New TQuery(_Transaccion.Conexion)

            With myQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Tarjeta_Operacion_Id"))
                .Selected(New TField("A", "Tarjeta_Id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Usuario_Password"))
                .Selected(New TField("A", "Caja_Autonoma_Facturacion_Pago"))
                .Selected(New TField("A", "Caja_Autonoma_Fec_Actualizacion"))

                .From(New TFrom("Caja_Autonoma", "A", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), , New TValue(_Cols.Caja_Id))


                If myQuery.Open() Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(myQuery.Data)
                        Record_Load()
                        Return True
                    Else
                        ' When no row matches, _Cols is reset so values from an earlier lookup do
                        ' not linger, and _Data is left as it was.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Metodos.Save_Msg(Me, myQuery.MSG_Error, "ListKey")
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
    ''' Param is not used. Rows are filtered by the same three key fields as ListKey. A query that
    ''' succeeds with zero rows still returns True, so _Eof is what tells the caller the result is
    ''' empty.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim Myquery As TQuery

        Try
            Myquery = New TQuery(_Transaccion.Conexion)

            With Myquery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Tarjeta_Operacion_Id"))
                .Selected(New TField("A", "Tarjeta_Id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Usuario_Password"))
                .Selected(New TField("A", "Caja_Autonoma_Facturacion_Pago"))
                .Selected(New TField("A", "Caja_Autonoma_Fec_Actualizacion"))

                .From(New TFrom("Caja_Autonoma", "A", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), , New TValue(_Cols.Caja_Id))


                If .Open() Then
                    _Eof = (Myquery.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(Myquery.Data)
                    _MsgError = ""
                    ' The record is cleared after loading, so callers read List results from
                    ' _Data, not from Col.
                    _Cols.Initialize()
                    Return True
                Else
                    Metodos.Save_Msg(Me, Myquery.MSG_Error, "List")
                    _MsgError = Myquery.MSG_Error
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
    ''' Precondition: _Data.Tables(0) has at least one row. Only the first row is mapped. The
    ''' Usuario_Password column feeds the Password property.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Caja_Id = .Item("Caja_Id")
            _Cols.Autorizador_Id = .Item("Autorizador_Id")
            _Cols.Tarjeta_Operacion_Id = .Item("Tarjeta_Operacion_Id")
            _Cols.Tarjeta_Id = .Item("Tarjeta_Id")
            _Cols.Usuario_Id = .Item("Usuario_Id")
            _Cols.Password = .Item("Usuario_Password")
            _Cols.Autonoma_Facturacion_Pago = .Item("Caja_Autonoma_Facturacion_Pago")
            _Cols.Autonoma_Fec_Actualizacion = .Item("Caja_Autonoma_Fec_Actualizacion")
        End With
    End Sub
    ''' <summary>
    ''' Numbers cash desks separately for each company and branch. For example, if Emp_Id 1, Suc_Id
    ''' 2 already has Caja_Id 1, 2 and 5, MAX gives 5 and the result is 6; ids freed by deletions
    ''' are not reused. Unlike the public methods, this one throws when the query fails.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Myquery As TQuery

        Myquery = New TQuery(_Transaccion.Conexion)
        With Myquery
            .Selected(New TMax(New TField("A", "Caja_Id"), "Maximo"))
            .From(New TFrom("Caja_Autonoma", "A", True))
            .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))

            If .Open Then
                ' MAX over no rows still yields one row with a NULL value, which is how the first
                ' cash desk of a branch gets 1.
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    ' Maximo comes back as an Object, so this addition is resolved late-bound at
                    ' run time.
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(Myquery.MSG_Error)
            End If

        End With
    End Function

End Class
