' Manages the CEDI_Interfaz_Cola_Envio queue table and its archive table
' CEDI_Interfaz_Cola_Envio_Hist. Each queue row names a document by company, branch, warehouse,
' type and id, and carries a send-attempt counter and the last error text. Writes start from Cols:
' callers fill it, then call Insert, Modify, Remove, Actualizar_Cola_Envio or Insert_Hist, which
' send its values through the query builders on the shared transaction connection. Reads go the
' other way: ListKey, List and ListParametros replace _Data with query results, and only ListKey
' copies the first row back into Cols through Record_Load. Top limits how many rows the
' pending-row reads return, and CantidadIntentos sets the attempt ceiling they filter on. Failures
' come back as a False return with the message in _MsgError, not as exceptions.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TCediInterfazColaEnvio
    Inherits TManagerTable
    'Constantes de esta clase
    Public Enum Tipo_Operacion
        Traslado
        Recepcion_Traslado
        Ajuste
        Devolucion_Proveedor
        Orden
        Pedido
        Conteo
    End Enum

    Protected _Tipo_Movimiento As String
    Protected _Tipo_Operacion As Tipo_Operacion

    Public Structure Tipo_Doc
        Public Const BoletaLocal As String = "BLO"     'Local
        Public Const Despacho As String = "DES"  'Bodega central
        Public Const DevolucionProvedor As String = "DPR"  'Bodega central
        Public Const OrdenLocal As String = "LOC"     'Local
        Public Const MovInterBodega As String = "MIN"  'Bodega central
        Public Const MovTraslado As String = "MTR"  'Bodega central
        Public Const Pedido As String = "PED"     'Local
        Public Const BoletaPedido As String = "BPE"   'Local
    End Structure
    Public Structure Estado_Interfaz
        Public Const Pendiente As String = "PE"
        Public Const Enviado As String = "EN"
        Public Const NoAplica As String = "NA"
    End Structure
    ''' <summary>
    ''' Current record. Insert, Modify, Remove, Actualizar_Cola_Envio and Insert_Hist read their
    ''' values from it, and Record_Load overwrites it after ListKey.
    ''' </summary>
    Protected _Cols As New TRegCediInterfazColaEnvio
    Public Property Cols() As TRegCediInterfazColaEnvio
        Get
            Return _Cols
        End Get
        Set(value As TRegCediInterfazColaEnvio)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Row limit for List and ListParametros. With the default 50 the first selected field becomes
    ''' " Top 50 Cola_Id", so at most 50 rows come back. Any value of 0 or below drops the limit.
    ''' </summary>
    Public _Top As Integer = 50
    Property Top() As Integer
        Get
            Return _top
        End Get
        Set(value As Integer)
            _top = value
        End Set
    End Property
    ''' <summary>
    ''' Retry ceiling, used as a strict upper bound on Cola_Intentos_Envio. With the default 3, rows
    ''' with 0, 1 or 2 attempts are listed and a row at 3 drops out.
    ''' </summary>
    Public _CantidadIntentos As Integer = 3
    Property CantidadIntentos() As Integer
        Get
            Return _CantidadIntentos
        End Get
        Set(value As Integer)
            _CantidadIntentos = value
        End Set
    End Property
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Adds Cols as a new queue row with a fresh key, zero attempts and the current time.
    ''' Cols.Cola_Id is overwritten with the new key, so the caller can read it after success.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' GetNext_Identity throws if its MAX query fails, and the Catch below turns that into
            ' a False return before anything is written.
            _Cols.Cola_Id = CInt(Me.GetNext_Identity)
            Dim pInsert As New TInsert(_Transaccion.Conexion)
            With pInsert
                .Table = "CEDI_Interfaz_Cola_Envio"
                .Into("Cola_Id", New TValue(_Cols.Cola_Id))
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                .Into("Documento_Id", New TValue(_Cols.Documento_Id))
                .Into("Documento_Tipo", New TValue(_Cols.Documento_Tipo))
                ' The attempt count always starts at 0, whatever Cols.Cola_Intentos_Envio holds,
                ' so a new row passes the List filter whenever CantidadIntentos is above 0.
                .Into("Cola_Intentos_Envio", New TValue(0))
                .Into("Cola_Msg_Error", New TValue(_Cols.Cola_Msg_Error))
                .Into("Cola_Fecha", New TValue(Now))
                If .Execute Then
                    .Clear()
                Else
                    Call Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the row whose Cola_Id equals Cols.Cola_Id, so Cols must hold a key loaded by
    ''' ListKey or set by Insert.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim pDelete As New TDelete(_Transaccion.Conexion)
            With pDelete
                .Table = "CEDI_Interfaz_Cola_Envio"
                .Where(New TField("Cola_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cola_Id))
                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every column of the row keyed by Cols.Cola_Id, including the attempt count and
    ''' error text. It also stamps Cola_Fecha with the current time, so the queue time stored by
    ''' Insert is replaced on each modify.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim pUpdate As New TUpdate(_Transaccion.Conexion)
            With pUpdate
                .Table = "CEDI_Interfaz_Cola_Envio"
                .SetValue("Cola_Id", New TValue(_Cols.Cola_Id))
                .SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
                .SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
                .SetValue("Bodega_Id", New TValue(_Cols.Bodega_Id))
                .SetValue("Documento_Id", New TValue(_Cols.Documento_Id))
                .SetValue("Documento_Tipo", New TValue(_Cols.Documento_Tipo))
                .SetValue("Cola_Intentos_Envio", New TValue(_Cols.Cola_Intentos_Envio))
                .SetValue("Cola_Msg_Error", New TValue(_Cols.Cola_Msg_Error))
                .SetValue("Cola_Fecha", New TValue(Now))
                .Where(New TField("Cola_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cola_Id))
                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one row by Cola_Id into _Data and Cols. When no row matches, _Eof is set and _Data
    ''' keeps its previous contents, because Clear runs only when a row is found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim pSelect As New TQuery(_Transaccion.Conexion)

            With pSelect
                .Selected(New TField("Cola_Id"))
                .Selected(New TField("Emp_Id"))
                .Selected(New TField("Suc_Id"))
                .Selected(New TField("CEDI_Id"))
                .Selected(New TField("Bodega_Id"))
                .Selected(New TField("Documento_Id"))
                .Selected(New TField("Documento_Tipo"))
                .Selected(New TField("Cola_Fecha"))
                .Selected(New TField("Cola_Intentos_Envio"))
                .Selected(New TField("Cola_Msg_Error"))
                .From(New TFrom("CEDI_Interfaz_Cola_Envio", True))
                .Where(New TField("Cola_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cola_Id))
            End With

            If pSelect.Open Then
                If pSelect.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0), so Clear runs before the new table is added and
                    ' the table is named after the queue table.
                    pSelect.Data.TableName = "CEDI_Interfaz_Cola_Envio"
                    _Data.Tables.Add(pSelect.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos de interfaz cola envio en la base de datos"
                    Return False
                End If
            Else
                Save_Msg(Me, pSelect.MSG_Error, "ListKey_Interfaz_Cola_Envio")
                _MsgError = pSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with queue rows still under the retry ceiling, up to Top rows, without touching
    ''' Cols. Callers read the rows from _Data.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim pSelect As New TQuery(_Transaccion.Conexion)

            With pSelect
                ' Top is spliced into the text of the first field rather than passed as a value,
                ' producing a select list such as " Top 50 Cola_Id, Emp_Id, ...".
                If _Top > 0 Then
                    .Selected(New TField(" Top " & _Top & " Cola_Id"))
                Else
                    .Selected(New TField("Cola_Id"))
                End If
                .Selected(New TField("Emp_Id"))
                .Selected(New TField("Suc_Id"))
                .Selected(New TField("CEDI_Id"))
                .Selected(New TField("Bodega_Id"))
                .Selected(New TField("Documento_Tipo"))
                .Selected(New TField("Documento_Id"))
                .Selected(New TField("Cola_Fecha"))
                .Selected(New TField("Cola_Intentos_Envio"))
                .Selected(New TField("Cola_Msg_Error"))
                .From(New TFrom("CEDI_Interfaz_Cola_Envio", True))
                .Where(New TField("Cola_Intentos_Envio"), OperadoresFiltros.Menor, New TValue(_CantidadIntentos))
            End With

            If pSelect.Open Then
                ' An empty result counts as failure here, unlike ListParametros, which returns
                ' True with an empty table.
                If pSelect.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    pSelect.Data.TableName = "CEDI_Interfaz_Cola_Envio"
                    _Data.Tables.Add(pSelect.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos de interfaz cola envio en la base de datos"
                    Return False
                End If
            Else
                Save_Msg(Me, pSelect.MSG_Error, "List_Interfaz_Cola_Envio")
                _MsgError = pSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into Cols after resetting it. Only
    ''' Cola_Msg_Error accepts a database null, which becomes an empty string; a null in any other
    ''' column makes its CType throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim data As DataRow

        _Cols.Initialize()
        data = _Data.Tables(0).Rows(0)
        _Cols.Cola_Id = CType(data("Cola_Id"), Integer)
        _Cols.Emp_Id = CType(data("Emp_Id"), Integer)
        _Cols.Suc_Id = CType(data("Suc_Id"), Integer)
        _Cols.CEDI_Id = CType(data("CEDI_Id"), Integer)
        _Cols.Bodega_Id = CType(data("Bodega_Id"), Integer)
        _Cols.Documento_Id = CType(data("Documento_Id"), Integer)
        _Cols.Documento_Tipo = CType(data("Documento_Tipo"), String)
        _Cols.Cola_Fecha = CType(data("Cola_Fecha"), Date)
        _Cols.Cola_Intentos_Envio = CType(data("Cola_Intentos_Envio"), Integer)
        _Cols.Cola_Msg_Error = CType(IIf(Not IsDBNull(data("Cola_Msg_Error")), data("Cola_Msg_Error"), ""), String)
        data = Nothing
    End Sub

    ''' <summary>
    ''' Returns 1 when the table is empty (MAX is null), and throws with the query's error when the
    ''' query fails to open.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim pSelect As New TQuery(_Transaccion.Conexion)
        With pSelect
            .Selected(New TMax(New TField("A", "Cola_Id"), "Maximo"))
            .From(New TFrom("CEDI_Interfaz_Cola_Envio", "A", True))
        End With
        If pSelect.Open Then
            If IsDBNull(pSelect.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Example: if the highest Cola_Id is 41, the next key is 42.
                Return pSelect.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(pSelect.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Lists queue rows still under the retry ceiling, joined to branch parameters. Each row is
    ''' matched to the Parametro_Sucursal entries of its company whose Suc_Id equals the row's
    ''' CEDI_Id. Only the entry named Interfaz_Cedi_Tipo is kept, and its value is returned as an
    ''' extra column called Interfaz_Cedi_Tipo. The inner join drops any queue row that has no such
    ''' parameter.
    ''' </summary>
    Public Function ListParametros() As Boolean
        Try
            Dim pColsInterfaz As List(Of TRegCediInterfazColaEnvio) = Nothing
            Dim pSelect As New TQuery(_Transaccion.Conexion)
            Dim pFrom As New TJoin(TTipoJoin.Inner, "Parametro_Sucursal", "P", True)
            With pFrom
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
                .Where(New TField("C", "CEDI_Id"), OperadoresFiltros.Igual, New TField("P", "Suc_Id"))
            End With

            With pSelect
                If _Top > 0 Then
                    ' Same Top splice as List, with the C alias written into the text.
                    .Selected(New TField(" Top " & _Top & " C.Cola_Id"))
                Else
                    .Selected(New TField("C", "Cola_Id"))
                End If
                .Selected(New TField("C", "Emp_Id"))
                .Selected(New TField("C", "Suc_Id"))
                .Selected(New TField("C", "CEDI_Id"))
                .Selected(New TField("C", "Bodega_Id"))
                .Selected(New TField("C", "Documento_Tipo"))
                .Selected(New TField("C", "Documento_Id"))
                .Selected(New TField("C", "Cola_Fecha"))
                .Selected(New TField("C", "Cola_Intentos_Envio"))
                .Selected(New TField("C", "Cola_Msg_Error"))
                .Selected(New TField("P", "Parametro_Valor", "Interfaz_Cedi_Tipo"))
                .From(New TFrom("CEDI_Interfaz_Cola_Envio", "C", True))
                .From(pFrom)
                .Where(New TField("C", "Cola_Intentos_Envio"), OperadoresFiltros.Menor, New TValue(_CantidadIntentos))
                .Where(New TField("P", "Parametro_Nombre"), OperadoresFiltros.En, New TConjuntoString("Interfaz_Cedi_Tipo"))
            End With
            ' Success does not depend on row count, and _Eof is reset to False even for an empty
            ' result. A failed open is thrown and caught below, so only _MsgError is set and
            ' Save_Msg is not called.
            If pSelect.Open Then
                _Eof = False
                Clear()
                _Data.Tables.Add(pSelect.Data)
                Return True
            Else
                Throw New Exception(pSelect.MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the attempt counter from a SQL expression ending in + 1. It applies to every queue row
    ''' matching the five document columns of Cols, not only to Cols.Cola_Id, so all rows for one
    ''' document are updated together.
    ''' </summary>
    Public Function Actualizar_Cola_Envio() As Boolean
        Try
            Dim pUpdate As New TUpdate(_Transaccion.Conexion)
            With pUpdate
                .Table = "CEDI_Interfaz_Cola_Envio"
                ' The empty-alias TField carries the expression as literal SQL text in the SET
                ' clause, so the database evaluates it for each updated row instead of receiving a
                ' fixed value.
                .SetValue("Cola_Intentos_Envio", New TField("", "((SELECT Cola_Intentos_Envio FROM (SELECT MAX(Cola_Intentos_Envio) AS maximo FROM CEDI_Interfaz_Cola_Envio) AS maximo) + 1) "))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Documento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Documento_Tipo))
                .Where(New TField("Documento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Documento_Id))
                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Actualizar_Cola_Envio")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the document in Cols into the history table. The queue time is kept as
    ''' Cola_Fecha_Ingreso and the current time is stamped as Cola_Fecha_Envio. The queue row itself
    ''' is not removed here; that takes a separate Remove call.
    ''' </summary>
    Public Function Insert_Hist() As Boolean
        Try
            Dim pInsert As New TInsert(_Transaccion.Conexion)
            With pInsert
                .Table = "CEDI_Interfaz_Cola_Envio_Hist"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                .Into("Documento_Id", New TValue(_Cols.Documento_Id))
                .Into("Documento_Tipo", New TValue(_Cols.Documento_Tipo))
                .Into("Cola_Fecha_Ingreso", New TValue(_Cols.Cola_Fecha))
                .Into("Cola_Fecha_Envio", New TValue(Now))

                If .Execute Then
                    .Clear()
                Else
                    ' Logged under the name Insert, the same as the queue insert, so log entries
                    ' from the two methods carry the same location.
                    Call Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same MAX + 1 key rule as GetNext_Identity to the history table, except that a
    ''' failed query also yields 1 instead of throwing.
    ''' </summary>
    Protected Function GetNext_Identity_Hist() As Long
        Dim pSelect As New TQuery(_Transaccion.Conexion)
        With pSelect
            .Selected(New TMax(New TField("A", "Cola_Id"), "Maximo"))
            .From(New TFrom("CEDI_Interfaz_Cola_Envio_Hist", "A", True))
        End With
        If pSelect.Open Then
            If IsDBNull(pSelect.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return pSelect.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Return 1
        End If
    End Function
End Class
