' Manages rows of the Cliente_Frecuente_Tarjeta_Activa table, which hold card ranges, through the
' TManagerTable base, building every statement with TQuery or TInsert on the connection held by
' _Transaccion. Insert opens a transaction and checks that the new Desde..Hasta range does not
' overlap a stored one. It then writes a header row under the next numeric id and adds one
' Cliente_Frecuente_Tarjeta row per card number in the range. ListKey loads one row into Col
' through Record_Load, while List fills the shared _Data set for display. Helpers report failures
' by setting _MsgError, which the public methods hand back to callers.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TCFTarjetaActiva
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by all methods: ListKey fills it, Insert and its helpers read Emp_Id,
    ''' CF_Id, Desde and Hasta from it, and List or an empty ListKey reset it through Initialize.
    ''' </summary>
    Dim _Cols As New TRegCFTarjetaActiva
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegCFTarjetaActiva
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCFTarjetaActiva)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Validation, header and card rows all run inside one transaction, and Commit happens only
    ''' after all three succeed. Helper failures are rethrown with _MsgError so that rollback is
    ''' handled in the single Catch.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Validar_Rango_Tarjetas() Then
                '1)  Insertar el Encabezado
                If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)
                '2)  Activar el Rango de Tarjetas
                If Not Activar_Tarjetas() Then Throw New Exception(_MsgError)
                _Transaccion.Commit()
                Return True
            Else
                ' The base message is kept after the prefix, so a query failure inside the
                ' validation still shows its cause.
                _MsgError = "El Rango de Tarjetas no es valido. " & _MsgError
                _Transaccion.RollBack()
                Return False
            End If

        Catch ex As Exception
            ' For the rethrown helper failures ex.Message is the helper's own _MsgError, so
            ' nothing is lost by overwriting it here.
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Requires Col.Emp_Id and Col.CF_Tarjeta_Id to be set beforehand, since they form the key
    ''' filter.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "CF_Tarjeta_Id"))
            Query.Selected(New TField("A", "CF_Tarjeta_Descripcion"))
            Query.Selected(New TField("A", "CF_Tarjeta_Fecha_Activacion"))
            Query.Selected(New TField("A", "CF_Tarjeta_Desde"))
            Query.Selected(New TField("A", "CF_Tarjeta_Hasta"))
            Query.Selected(New TField("A", "CF_Tarjeta_Fec_Actualizacion"))

            Query.From(New TFrom("Cliente_Frecuente_Tarjeta_Activa", "A", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "CF_Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CF_Tarjeta_Id))

            If Query.Open Then
                ' The row count is checked first because Record_Load reads Rows(0) without a
                ' guard.
                If Query.RowCount > 0 Then ' Si hay Datos 
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Query.Data)

                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always filters by company. It adds an exact id match or a pattern match on the description
    ''' depending on TipoFiltro, and any other filter type lists every card range of the company. It
    ''' returns True even when no rows come back, so callers must read _Eof to tell that case apart.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            ' Aliases set the column headers shown to the user, so these names differ from the
            ' ones Record_Load expects.
            Query.Selected(New TField("A", "CF_Tarjeta_Id", "Id"))
            Query.Selected(New TField("A", "CF_Tarjeta_Descripcion", "Descripción"))
            Query.Selected(New TField("A", "CF_Tarjeta_Fecha_Activacion", "Activado"))
            Query.Selected(New TField("A", "CF_Tarjeta_Desde", "Desde"))
            Query.Selected(New TField("A", "CF_Tarjeta_Hasta", "Hasta"))

            Query.From(New TFrom("Cliente_Frecuente_Tarjeta_Activa", "A", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "CF_Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "CF_Tarjeta_Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Query.Open Then
                _Eof = Query.RowCount <= 0
                Clear()

                _Data.Tables.Add(Query.Data)

                _MsgError = ""
                ' Col is cleared so it no longer holds a record loaded by an earlier ListKey.
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table into Col. CType on a DBNull value throws, so every listed
    ''' column must be non-null in that row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CType(.Item("Emp_Id"), Integer)
            _Cols.CF_Tarjeta_Id = CType(.Item("CF_Tarjeta_Id"), String)
            _Cols.Descripcion = CType(.Item("CF_Tarjeta_Descripcion"), String)
            _Cols.Fecha_Activacion = CType(.Item("CF_Tarjeta_Fecha_Activacion"), Date)
            _Cols.Desde = CType(.Item("CF_Tarjeta_Desde"), Long)
            _Cols.Hasta = CType(.Item("CF_Tarjeta_Hasta"), Long)
            _Cols.Fec_Actualizacion = CType(.Item("CF_Tarjeta_Fec_Actualizacion"), Date)

        End With
    End Sub

    ''' <summary>
    ''' CF_Tarjeta_Id is stored as text, so the maximum is taken over its integer conversion. With
    ''' ids "9" and "10", a text maximum would be "9", but here it is 10 and the result is 11. A
    ''' company with no rows yields NULL, so the result is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)

        Query.Selected(New TMax(New TConvertToInt(New TField("A", "CF_Tarjeta_Id")), "Maximo"))
        Query.From(New TFrom("Cliente_Frecuente_Tarjeta_Activa", "A", True))
        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If Query.Open Then
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return CType(Query.Data.Rows(0).Item("Maximo") + 1, Long)
            End If
        Else
            ' Thrown rather than returned, so Insertar_Encabezado's Catch turns it into _MsgError.
            Throw New Exception(Query.MSG_Error)
        End If
    End Function

    Private Function Validar_Rango_Tarjetas() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            ' There is no Emp_Id filter, so ranges stored for any company take part in the overlap
            ' check.
            Query.Selected(New TField("CF_Tarjeta_Id"))
            Query.From(New TFrom("Cliente_Frecuente_Tarjeta_Activa", True))

            ' A row is returned when Desde or Hasta falls inside a stored range: each WhereOR joins
            ' its pair with AND, and the two pairs are joined with OR. The range is accepted only
            ' when no row comes back.
            Query.WhereOR( _
                New TWhere(New TValue(_Cols.Desde), OperadoresFiltros.MayorOIgual, New TField("CF_Tarjeta_Desde"), Nothing), _
                New TWhere(New TValue(_Cols.Desde), OperadoresFiltros.MenorOIgual, New TField("CF_Tarjeta_Hasta"), Nothing) _
                )

            Query.WhereOR( _
                New TWhere(New TValue(_Cols.Hasta), OperadoresFiltros.MayorOIgual, New TField("CF_Tarjeta_Desde"), Nothing), _
                New TWhere(New TValue(_Cols.Hasta), OperadoresFiltros.MenorOIgual, New TField("CF_Tarjeta_Hasta"), Nothing) _
                )

            ' The range is valid only when the query succeeds and returns no rows. An open failure
            ' also counts as invalid.
            If Query.Open Then
                Return Query.RowCount = 0
            Else
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Insertar_Encabezado() As Boolean
        Try
            ' The id is assigned into Col before the insert, so after a successful Insert the
            ' caller can read the new id from Col.
            _Cols.CF_Tarjeta_Id = GetNext_Identity()

            Dim Insert As New TInsert(_Transaccion.Conexion)
            Insert.Table = "Cliente_Frecuente_Tarjeta_Activa"

            Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Insert.Into("CF_Id", New TValue(_Cols.CF_Id))
            Insert.Into("CF_Tarjeta_Id", New TValue(_Cols.CF_Tarjeta_Id))
            Insert.Into("CF_Tarjeta_Descripcion", New TValue(_Cols.Descripcion))
            Insert.Into("CF_Tarjeta_Fecha_Activacion", New TValue(_Cols.Fecha_Activacion))
            Insert.Into("CF_Tarjeta_Desde", New TValue(_Cols.Desde))
            Insert.Into("CF_Tarjeta_Hasta", New TValue(_Cols.Hasta))
            ' The update timestamp comes from the clock at insert time, not from Col.
            Insert.Into("CF_Tarjeta_Fec_Actualizacion", New TValue(Now))

            If Insert.Execute Then
                Return True
            Else
                Save_Msg(Me, Insert.MSG_Error, "Insert")
                _MsgError = Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one card under the same company and CF_Id as the header. The number is stored as text
    ''' to match the text CF_Tarjeta_Id column.
    ''' </summary>
    Private Function Activar_Tarjeta(ByVal pNumTarjeta As Integer) As Boolean
        Try
            Dim insert As New TInsert(_Transaccion.Conexion)
            insert.Table = "Cliente_Frecuente_Tarjeta"

            insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            insert.Into("CF_Id", New TValue(_Cols.CF_Id))
            insert.Into("CF_Tarjeta_Id", New TValue(pNumTarjeta.ToString))

            If insert.Execute Then
                Return True
            Else
                _MsgError = insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Activar_Tarjetas() As Boolean
        Try
            ' The bounds are inclusive: Desde 100 and Hasta 104 give five cards. When Desde
            ' exceeds Hasta, nothing is inserted and True is returned. A bound beyond the Integer
            ' range throws on conversion, and the Catch turns that into a failure.
            For i As Integer = _Cols.Desde To _Cols.Hasta
                ' Stops at the first failing card. Insert then rolls back the cards and header
                ' already written.
                If Not Activar_Tarjeta(i) Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
