' Writes and reads rows of the Caja_Cierre_Autorizador_Cierre table through the TManagerTable
' base, using the connection of the transaction it holds. Callers fill the record exposed by Col,
' then call Insert or Modify, which build a TInsert or TUpdate from its fields keyed by Emp_Id,
' Suc_Id, Caja_Id, Cierre_Id, Autorizador_Id and Operacion_Id. Record_Load copies the first loaded
' row back into that record. For synchronisation, Autorizador_Cierre_Verifica_Sinc tests whether a
' key already exists, and Autorizador_Caja_Cierre_Sinc copies the first row of the held DataSet
' table straight into the database. Insert, Modify and both sync methods catch their own errors,
' log them with Save_Msg, store the message in _MsgError and return False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TCajaCierreAutorizadorCierre
    Inherits TManagerTable

    ''' <summary>
    ''' Record shared by Insert, Modify and Record_Load; Col gets or replaces this same instance, so
    ''' the values set through Col before Insert are the ones written.
    ''' </summary>
    Private _Cols As New TRegCajaCierreAutorizadorCierre

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overloads Property Col() As TRegCajaCierreAutorizadorCierre
        Get
            Return (_Cols)
        End Get
        Set(ByVal value As TRegCajaCierreAutorizadorCierre)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean

        Try

            ' A record flagged Sincroniza keeps the timestamp it arrived with, so a copied row
            ' retains its source time; any other record is stamped with the current time.
            If Not _Cols.Sincroniza Then
                _Cols.Fec_Actualizacion = Now
            End If

            Dim mSql As New TInsert(_Transaccion.Conexion)

            With mSql

                .Table = "Caja_Cierre_Autorizador_Cierre"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Caja_Id", New TValue(_Cols.Caja_Id))
                .Into("Cierre_Id", New TValue(_Cols.Cierre_Id))
                .Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                .Into("Operacion_Id", New TValue(_Cols.Operacion_Id))
                .Into("Cierre_Terminal", New TValue(_Cols.Terminal))
                .Into("Cierre_Estado", New TValue(_Cols.Estado))
                .Into("Cierre_Codigo_Respuesta", New TValue(_Cols.Codigo_Respuesta))
                ' Descripcion_Respuesta must not be Nothing, because Trim on Nothing throws and
                ' Insert then returns False. It is trimmed first, then cut to 255 characters, so "
                ' OK  " is stored as "OK"; on the next line Autorizacion keeps only its first 6
                ' characters, turning "ABC1234" into "ABC123".
                .Into("Cierre_Descripcion_Respuesta", New TValue(Mid(_Cols.Descripcion_Respuesta.Trim, 1, 255)))
                .Into("Cierre_Autorizacion", New TValue(Mid(_Cols.Autorizacion, 1, 6)))
                .Into("Cierre_Ventas_Cantidad", New TValue(_Cols.Cantidad_Ventas))
                .Into("Cierre_Ventas_Total", New TValue(_Cols.Monto_Ventas))
                .Into("Cierre_Devolucion_Cantidad", New TValue(_Cols.Cantidad_Devoluciones))
                .Into("Cierre_Devolucion_Total", New TValue(_Cols.Monto_Devoluciones))
                .Into("Cierre_Impuesto_Total", New TValue(_Cols.Monto_Impuestos))
                .Into("Cierre_Fec_Actualizacion", New TValue(_Cols.Fec_Actualizacion))

                If .Execute Then
                    Insert = True
                Else
                    ' An Execute failure is turned into an exception so the single Catch below
                    ' logs it and sets _MsgError the same way as any other error.
                    Throw New Exception(mSql.MSG_Error)
                End If
            End With
        Catch ex As Exception
            ' Errors never leave the method, so callers must check the Boolean result and read
            ' _MsgError for the reason.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try

    End Function

    ''' <summary>
    ''' Updates only the status, response and amount columns of the row matching the six key values;
    ''' the key columns and Cierre_Terminal keep what is stored. Unlike Insert, the timestamp is
    ''' always set to Now, whatever Sincroniza holds.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim mQuery As New TUpdate(_Transaccion.Conexion)

            With mQuery

                .Table = "Caja_Cierre_Autorizador_Cierre"

                .SetValue("Cierre_Estado", New TValue(_Cols.Estado))
                .SetValue("Cierre_Codigo_Respuesta", New TValue(_Cols.Codigo_Respuesta))
                .SetValue("Cierre_Descripcion_Respuesta", New TValue(Mid(_Cols.Descripcion_Respuesta.Trim, 1, 255)))
                .SetValue("Cierre_Autorizacion", New TValue(Mid(_Cols.Autorizacion, 1, 6)))
                .SetValue("Cierre_Ventas_Cantidad", New TValue(_Cols.Cantidad_Ventas))
                .SetValue("Cierre_Ventas_Total", New TValue(_Cols.Monto_Ventas))
                .SetValue("Cierre_Devolucion_Cantidad", New TValue(_Cols.Cantidad_Devoluciones))
                .SetValue("Cierre_Devolucion_Total", New TValue(_Cols.Monto_Devoluciones))
                .SetValue("Cierre_Impuesto_Total", New TValue(_Cols.Monto_Impuestos))
                .SetValue("Cierre_Fec_Actualizacion", New TValue(Now))

                ' The filter values come from _Cols, so all six key fields must already be set, as
                ' Record_Load does, before Modify is called.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("Cierre_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_Id))
                .Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
                .Where(New TField("Operacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Operacion_Id))

                If .Execute Then
                    Modify = True
                Else
                    Throw New Exception(mQuery.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean

        Remove = True

    End Function

    Public Overrides Function ListKey() As Boolean

        ListKey = True

    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        List = True

    End Function

    ''' <summary>
    ''' Returns True only when Open succeeds and at least one row matches the key in pData; a failed
    ''' Open also yields False, without setting _MsgError.
    ''' </summary>
    Public Function Autorizador_Cierre_Verifica_Sinc(ByVal pData As TRegCajaCierreAutorizadorCierre) As Boolean

        Try
            Dim mQuery As New TQuery(_Transaccion.Conexion)

            ' Selecting the constant 1 is enough because only the row count is used.
            mQuery.Selected(New TField("1"))

            mQuery.From(New TFrom("Caja_Cierre_Autorizador_Cierre", True))

            mQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pData.Emp_Id))
            mQuery.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pData.Suc_Id))
            mQuery.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(pData.Caja_Id))
            mQuery.Where(New TField("Cierre_Id"), OperadoresFiltros.Igual, New TValue(pData.Cierre_Id))
            mQuery.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(pData.Autorizador_Id))
            mQuery.Where(New TField("Operacion_Id"), OperadoresFiltros.Igual, New TValue(pData.Operacion_Id))
            ' The existence check matches the six key columns used by Insert and Modify.

            If mQuery.Open Then
                If mQuery.RowCount > 0 Then
                    Autorizador_Cierre_Verifica_Sinc = True
                Else
                    Autorizador_Cierre_Verifica_Sinc = False
                End If
            End If

        Catch e As Exception
            Save_Msg(Me, e.Message, e.Source)
            _MsgError = e.Message
            Autorizador_Cierre_Verifica_Sinc = False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the held DataSet table named Caja_Cierre_Autorizador_Cierre into the
    ''' database as it stands: no trimming or length cut is applied, and the stored
    ''' Cierre_Fec_Actualizacion is kept instead of being replaced. An empty or missing table makes
    ''' the row lookup throw, which the Catch turns into False. A caller can run
    ''' Autorizador_Cierre_Verifica_Sinc first to skip rows whose key already exists.
    ''' </summary>
    Public Function Autorizador_Caja_Cierre_Sinc() As Boolean
        Try

            Dim mSql As New TInsert(_Transaccion.Conexion)
            Dim mRow As DataRow

            mRow = _Data.Tables("Caja_Cierre_Autorizador_Cierre").Rows(0)

            mSql.Clear()

            With mSql
                .Table = "Caja_Cierre_Autorizador_Cierre"

                .Into("Emp_id", New TValue(mRow("Emp_id")))
                .Into("Suc_id", New TValue(mRow("Suc_id")))
                .Into("Caja_id", New TValue(mRow("Caja_id")))
                .Into("Cierre_id", New TValue(mRow("Cierre_id")))
                .Into("Operacion_id", New TValue(mRow("Operacion_id")))
                .Into("Autorizador_Id", New TValue(mRow("Autorizador_Id")))
                .Into("Cierre_Estado", New TValue(mRow("Cierre_Estado")))
                .Into("Cierre_Codigo_Respuesta", New TValue(mRow("Cierre_Codigo_Respuesta")))
                .Into("Cierre_Descripcion_Respuesta", New TValue(mRow("Cierre_Descripcion_Respuesta")))
                .Into("Cierre_Autorizacion", New TValue(mRow("Cierre_Autorizacion")))
                .Into("Cierre_Ventas_Cantidad", New TValue(mRow("Cierre_Ventas_Cantidad")))
                .Into("Cierre_Ventas_Total", New TValue(mRow("Cierre_Ventas_Total")))
                .Into("Cierre_Devolucion_Cantidad", New TValue(mRow("Cierre_Devolucion_Cantidad")))
                .Into("Cierre_Devolucion_Total", New TValue(mRow("Cierre_Devolucion_Total")))
                .Into("Cierre_Impuesto_Total", New TValue(mRow("Cierre_Impuesto_Total")))
                .Into("Cierre_Fec_Actualizacion", New TValue(mRow("Cierre_Fec_Actualizacion")))
                .Into("Cierre_Terminal", New TValue(mRow("Cierre_Terminal")))

                If .Execute Then
                    Autorizador_Caja_Cierre_Sinc = True
                Else
                    ' Here an Execute failure is logged directly, under the source name
                    ' Caja_Cierre_Sinc, instead of being thrown as Insert does.
                    Save_Msg(Me, mSql.MSG_Error, "Caja_Cierre_Sinc")
                    _MsgError = mSql.MSG_Error
                    Autorizador_Caja_Cierre_Sinc = False
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Autorizador_Caja_Cierre_Sinc = False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Cols from the first row of the first table in _Data; columns stored with a Cierre_
    ''' prefix map to unprefixed properties, for example Cierre_Ventas_Total to Monto_Ventas. There
    ''' is no Catch here, so a missing row, or a value that cannot be converted to its property,
    ''' raises to the caller.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim mRow As DataRow

        _Cols.Initialize()

        mRow = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = mRow("Emp_Id")
        _Cols.Suc_Id = mRow("Suc_Id")
        _Cols.Caja_Id = mRow("Caja_Id")
        _Cols.Cierre_Id = mRow("Cierre_Id")
        _Cols.Autorizador_Id = mRow("Autorizador_Id")

        _Cols.Operacion_Id = mRow("Operacion_Id")
        _Cols.Estado = mRow("Cierre_Estado")
        _Cols.Codigo_Respuesta = mRow("Cierre_Codigo_Respuesta")
        _Cols.Descripcion_Respuesta = mRow("Cierre_Descripcion_Respuesta")
        _Cols.Autorizacion = mRow("Cierre_Autorizacion")
        _Cols.Cantidad_Ventas = mRow("Cierre_Ventas_Cantidad")
        _Cols.Monto_Ventas = mRow("Cierre_Ventas_Total")
        _Cols.Cantidad_Devoluciones = mRow("Cierre_Devolucion_Cantidad")
        _Cols.Monto_Devoluciones = mRow("Cierre_Devolucion_Total")
        _Cols.Monto_Impuestos = mRow("Cierre_Impuesto_Total")
        _Cols.Fec_Actualizacion = mRow("Cierre_Fec_Actualizacion")
        _Cols.Terminal = mRow("Cierre_Terminal")

        mRow = Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
