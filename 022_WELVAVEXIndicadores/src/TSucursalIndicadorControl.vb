' Reads and writes rows of the Sucursal_Indicador_Control table through the query-builder objects
' TInsert, TUpdate, TDelete and TQuery, all bound to the inherited transaction's connection. The
' record in Col carries the keys and values that each operation reads, and ListKey refills it from
' the database. When an operation fails, it logs through Save_Msg, copies the text to _MsgError
' and returns False or Nothing instead of throwing. ListKey and List replace the inherited _Data
' with their result, while Lista returns detached records and leaves _Data and Col alone. Insert
' takes its key from GetNext_Identity before writing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

Public Class TSucursalIndicadorControl
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the working record for every operation here, so set Id, Tipo and Fecha_Envio before
    ''' calling Insert, Modify, Remove or ListKey.
    ''' </summary>
    Private _Cols As New TRegSucursalIndicadorControl

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Replacing Col swaps the whole record object, and later operations read only from the new
    ''' instance.
    ''' </summary>
    Public Property Col As TRegSucursalIndicadorControl
        Get
            Return _Cols
        End Get
        Set(value As TRegSucursalIndicadorControl)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim Inst As New TInsert(_Transaccion.Conexion)

            ' The key is computed before the row is written: if the largest stored Indicador_Id is
            ' 7, Col.Id becomes 8. Col.Id keeps that value even if Execute then fails. A failing
            ' MAX query throws, and the Catch below turns that into False.
            _Cols.Id = GetNext_Identity()

            With Inst
                .Table = "Sucursal_Indicador_Control"

                .Into("Indicador_Id", New TValue(_Cols.Id))
                .Into("Fecha_Envio", New TValue(_Cols.Fecha_Envio))
                .Into("Indicador_Tipo", New TValue(_Cols.Tipo))

                If .Execute Then
                    ' The table has no identity column, so Col.Id keeps the computed key.
                    Return True
                Else
                    ' Builder errors are both logged and kept in _MsgError, so the caller can read
                    ' why False came back.
                    Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Inst As New TUpdate(_Transaccion.Conexion)

            With Inst
                .Table = "Sucursal_Indicador_Control"

                ' Indicador_Id is set to the same value it is filtered on, so only Fecha_Envio
                ' actually changes, and Indicador_Tipo is never rewritten.
                .SetValue("Indicador_Id", New TValue(_Cols.Id))
                .SetValue("Fecha_Envio", New TValue(_Cols.Fecha_Envio))

                ' Both the Id and the Tipo in Col must match the stored row for it to be updated.
                .Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                .Where(New TField("Indicador_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Inst As New TDelete(_Transaccion.Conexion)

            With Inst
                .Table = "Sucursal_Indicador_Control"

                ' Remove filters on Indicador_Id alone, so Col.Tipo plays no part in deleting a
                ' row.
                .Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("Indicador_Id"))
            Query.Selected(New TField("Fecha_Envio"))
            Query.Selected(New TField("Indicador_Tipo"))

            Query.From(New TFrom("Sucursal_Indicador_Control", "A", True))

            Query.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Query.Open Then
                ' On a match, _Data is cleared and the result becomes its only table, which is the
                ' table 0, row 0 that Record_Load reads.
                If Query.RowCount > 0 Then
                    Me._Eof = False
                    Clear()
                    Me._Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True
                Else
                    ' An empty result returns False just like a query error, but it does not log
                    ' through Save_Msg, and Col is reset to its initial values.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads every row of the table, aliased as Id and Fecha_Envio, into _Data. Unlike ListKey, an
    ''' empty result still returns True with _Eof set, and Col is reset rather than loaded.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Indicador_Id", "Id"))
            Query.Selected(New TField("A", "Fecha_Envio", "Fecha_Envio"))

            Query.From(New TFrom("Sucursal_Indicador_Control", "A", True))

            If Query.Open Then
                Me._Eof = Query.RowCount <= 0
                Clear()
                Me._Data.Tables.Add(Query.Data)
                Me._MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty list when no row has the given type and Nothing when the query fails, so
    ''' callers must tell those two cases apart.
    ''' </summary>
    Function Lista(Tipo As String) As List(Of TRegSucursalIndicadorControl)

        Dim Retorno As New List(Of TRegSucursalIndicadorControl)

        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Indicador_Id", "Id"))
            Query.Selected(New TField("A", "Fecha_Envio", "Fecha_Envio"))
            Query.Selected(New TField("A", "Indicador_Tipo", "Indicador_Tipo"))

            Query.From(New TFrom("Sucursal_Indicador_Control", "A", True))

            Query.Where(New TField("Indicador_Tipo"), OperadoresFiltros.Igual, New TValue(Tipo))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' CInt, CDate and CStr throw on a DBNull column value, and the Catch then
                    ' makes the whole call return Nothing rather than a partial list.
                    Retorno = (From L In Query.Data.Rows
                          Select New TRegSucursalIndicadorControl With {
                              .Id = CInt(L("Id")),
                              .Fecha_Envio = CDate(L("Fecha_Envio")),
                              .Tipo = CStr(L("Indicador_Tipo"))
                          }).ToList
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "Lista")
                Me._MsgError = Query.MSG_Error
                Retorno = Nothing
            End If

            Return Retorno
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies Indicador_Id and Indicador_Tipo from the first loaded row into Col.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initializing first means fields that are not copied below hold Initialize's defaults
        ' instead of values left from an earlier record.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            ' Item returns Object, so the value is converted implicitly to the type of Id.
            _Cols.Id = .Item("Indicador_Id")
            _Cols.Tipo = .Item("Indicador_Tipo").ToString()
        End With
    End Sub

    ''' <summary>
    ''' Returns 1 when the table is empty, because MAX is DBNull, and throws with the query's error
    ''' when the query fails.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Inst As New TQuery(_Transaccion.Conexion)

        ' An aggregate without grouping yields exactly one row even on an empty table, so Rows(0)
        ' exists whenever Open succeeds.
        Inst.Selected(New TMax(New TField("A", "Indicador_Id"), "Maximo"))

        Inst.From(New TFrom("Sucursal_Indicador_Control", "A", True))

        If Inst.Open Then
            If IsDBNull(Inst.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' The stored maximum is read at the moment of the call, for example 41 gives 42.
                Return Inst.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(Inst.MSG_Error)
        End If
    End Function
End Class
