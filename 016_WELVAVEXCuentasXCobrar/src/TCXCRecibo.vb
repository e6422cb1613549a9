' Reads and writes receipt rows in the cxc_Recibos table through the TRegRecibo record held in
' Col, and keys every query on Empresa, Tipo and Numero. Callers fill Col and call Insert, Modify
' or Remove. To read rows back into the inherited data set, they set the three key fields and call
' ListKey or List. Every statement is built on the connection of the TTransaction passed to the
' second constructor, so a series of calls on one instance shares that connection. Each method
' returns a Boolean and, on failure, passes the error text to Save_Msg and keeps it in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Partial Public Class TCXCRecibo
    Inherits TManagerTable

    ''' <summary>
    ''' Current receipt record: it is the source of every value written and of the key used by every
    ''' query. ListKey resets it when no row matches, and List resets it after every successful
    ''' read.
    ''' </summary>
    Private _Cols As TRegRecibo = New TRegRecibo
    ''' <summary>
    ''' Col_Nota and Col_NotaMora each start with their own new TRegCxCNotas instance, so they hold
    ''' separate objects unless a caller assigns the same record to both.
    ''' </summary>
    Dim _ColsNota As TRegCxCNotas = New TRegCxCNotas
    Dim _ColsNotaMora As TRegCxCNotas = New TRegCxCNotas
    ''' <summary>
    ''' Stays Nothing when the one-argument constructor is used. Every data method below reads its
    ''' Conexion, so without it they end in their Catch block and return False.
    ''' </summary>
    Dim _Transaccion_FAS As WELVAVEX.AccesoDatos.TTransaction
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The form the data methods need: the base class receives pConexion, but every query in this
    ''' class is built on pTransaccion_FAS.Conexion instead.
    ''' </summary>
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico, ByVal pTransaccion_FAS As TTransaction)
        MyBase.New(pConexion)
        _Transaccion_FAS = pTransaccion_FAS
    End Sub

    ''' <summary>
    ''' Setting Col replaces the record that all later Insert, Modify, Remove and read calls use for
    ''' their values and key.
    ''' </summary>
    Public Property Col() As TRegRecibo
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegRecibo)
            _Cols = Value
        End Set
    End Property
    Public Property Col_Nota() As TRegCxCNotas
        Get
            Return _ColsNota
        End Get
        Set(ByVal Value As TRegCxCNotas)
            _ColsNota = Value
        End Set
    End Property

    Public Property Col_NotaMora() As TRegCxCNotas
        Get
            Return _ColsNotaMora
        End Get
        Set(ByVal Value As TRegCxCNotas)
            _ColsNotaMora = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes a receipt number first, inserts the row, then advances the counter. True is returned
    ''' only when both the insert and the counter update succeed.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            'se debe primero buscar el ID de recibo

            _Cols.Numero = SiguienteReciboID(_Cols.Empresa)

            ' Insert does not write Tramite, CuentaContable, FechaCierre, rec_adicional,
            ' Tramite_Cad, CierrePV or Enviado_BAAN. Those columns keep their table defaults until
            ' Modify writes them.
            Dim consulta = New TInsert(_Transaccion_FAS.Conexion)

            ' These column names match the SET list in Modify and the SELECT lists in ListKey and
            ' List, so a column added to one usually needs adding to the others.
            consulta.Table = "cxc_Recibos"

            consulta.Into("Empresa", New TValue(_Cols.Empresa))
            consulta.Into("Tipo", New TValue(_Cols.Tipo))
            consulta.Into("Numero", New TValue(_Cols.Numero))
            consulta.Into("Cliente", New TValue(_Cols.Cliente))
            consulta.Into("Cobrador", New TValue(_Cols.Cobrador))
            consulta.Into("Sucursal", New TValue(_Cols.Sucursal))
            consulta.Into("TipoPago", New TValue(_Cols.TipoPago))
            ' Fecha ignores _Cols.Fecha. Now is turned into short-date text and parsed back, which
            ' drops the time, so a receipt inserted at 15:40 stores today at 00:00.
            consulta.Into("Fecha", New TValue(CType(Now.ToShortDateString, Date)))
            consulta.Into("Monto", New TValue(_Cols.Monto))
            consulta.Into("Saldo", New TValue(_Cols.Saldo))
            consulta.Into("Dif_Cambiario", New TValue(_Cols.Cambiario))
            consulta.Into("Concepto", New TValue(_Cols.Concepto))
            consulta.Into("Estado", New TValue(_Cols.Estado))
            consulta.Into("Moneda", New TValue(_Cols.Moneda))
            consulta.Into("Debito_dif", New TValue(_Cols.dif))
            ' CreacionLocal is always written as 0 here, whatever _Cols.CreacionLocal holds; only
            ' Modify writes the record's own value.
            consulta.Into("CreacionLocal", New TValue(0))
            consulta.Into("State", New TValue(_Cols.State))
            consulta.Into("Descuento", New TValue(_Cols.Descuento))
            consulta.Into("impresiones", New TValue(_Cols.impresiones))
            consulta.Into("Capital", New TValue(_Cols.Capital))
            consulta.Into("fecha_aplicacion", New TValue(_Cols.aplicacion))
            consulta.Into("id_tipodoc", New TValue(_Cols.tipodoc))
            consulta.Into("FechaTransaccion", New TValue(_Cols.FechaTransaccion))
            consulta.Into("Caja_ID", New TValue(_Cols.Caja_ID))
            consulta.Into("Fecha_Actualizacion", New TValue(_Cols.Actualizacion))

            If consulta.Execute Then
                ' The counter is set one past the number just used: if SiguienteReciboID returned
                ' 57, the row gets Numero 57 and actualizarContador receives 58. A False from it
                ' makes Insert return False even though the insert itself already executed.
                If Me.actualizarContador(_Cols.Numero + 1) = False Then
                    Return False
                End If
                Return True
            Else
                Save_Msg(Me, consulta.MSG_Error, "Insert")
                Me._MsgError = consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every non-key column of the matching row with what _Cols holds. A record not
    ''' loaded first, for example through ListKey, writes whatever values it has for the fields the
    ''' caller never set.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim _QMD = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion_FAS.Conexion)
            _QMD.Table = "cxc_Recibos"

            _QMD.SetValue("Cliente", New WELVAVEX.AccesoDatos.TValue(_Cols.Cliente))
            _QMD.SetValue("Cobrador", New WELVAVEX.AccesoDatos.TValue(_Cols.Cobrador))
            _QMD.SetValue("Sucursal", New WELVAVEX.AccesoDatos.TValue(_Cols.Sucursal))
            _QMD.SetValue("Tramite", New WELVAVEX.AccesoDatos.TValue(_Cols.Tramite))
            _QMD.SetValue("TipoPago", New WELVAVEX.AccesoDatos.TValue(_Cols.TipoPago))
            ' Unlike Insert, Fecha comes from the record here, so a date changed in Col is stored
            ' as given.
            _QMD.SetValue("Fecha", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha))
            _QMD.SetValue("Monto", New WELVAVEX.AccesoDatos.TValue(_Cols.Monto))
            _QMD.SetValue("Saldo", New WELVAVEX.AccesoDatos.TValue(_Cols.Saldo))
            _QMD.SetValue("Dif_Cambiario", New WELVAVEX.AccesoDatos.TValue(_Cols.Cambiario))
            _QMD.SetValue("Concepto", New WELVAVEX.AccesoDatos.TValue(_Cols.Concepto))
            _QMD.SetValue("Estado", New WELVAVEX.AccesoDatos.TValue(_Cols.Estado))
            _QMD.SetValue("Moneda", New WELVAVEX.AccesoDatos.TValue(_Cols.Moneda))
            _QMD.SetValue("CuentaContable", New WELVAVEX.AccesoDatos.TValue(_Cols.CuentaContable))
            _QMD.SetValue("Debito_dif", New WELVAVEX.AccesoDatos.TValue(_Cols.dif))
            ' The record's CreacionLocal replaces the 0 that Insert wrote.
            _QMD.SetValue("CreacionLocal", New WELVAVEX.AccesoDatos.TValue(_Cols.CreacionLocal))
            _QMD.SetValue("State", New WELVAVEX.AccesoDatos.TValue(_Cols.State))
            _QMD.SetValue("FechaCierre", New WELVAVEX.AccesoDatos.TValue(_Cols.FechaCierre))
            _QMD.SetValue("Descuento", New WELVAVEX.AccesoDatos.TValue(_Cols.Descuento))
            _QMD.SetValue("impresiones", New WELVAVEX.AccesoDatos.TValue(_Cols.impresiones))
            _QMD.SetValue("Capital", New WELVAVEX.AccesoDatos.TValue(_Cols.Capital))
            _QMD.SetValue("fecha_aplicacion", New WELVAVEX.AccesoDatos.TValue(_Cols.aplicacion))
            _QMD.SetValue("rec_adicional", New WELVAVEX.AccesoDatos.TValue(_Cols.adicional))
            _QMD.SetValue("id_tipodoc", New WELVAVEX.AccesoDatos.TValue(_Cols.tipodoc))
            _QMD.SetValue("Tramite_Cad", New WELVAVEX.AccesoDatos.TValue(_Cols.Cad))
            _QMD.SetValue("FechaTransaccion", New WELVAVEX.AccesoDatos.TValue(_Cols.FechaTransaccion))
            _QMD.SetValue("CierrePV", New WELVAVEX.AccesoDatos.TValue(_Cols.CierrePV))
            _QMD.SetValue("Caja_ID", New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_ID))
            _QMD.SetValue("Fecha_Actualizacion", New WELVAVEX.AccesoDatos.TValue(_Cols.Actualizacion))
            _QMD.SetValue("Enviado_BAAN", New WELVAVEX.AccesoDatos.TValue(_Cols.BAAN))

            ' The three key fields appear only as filters and never in the SET list, so Modify
            ' cannot renumber a receipt or move it to another Empresa or Tipo.
            _QMD.Where(New WELVAVEX.AccesoDatos.TField("Empresa"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Empresa))
            _QMD.Where(New WELVAVEX.AccesoDatos.TField("Tipo"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo))
            _QMD.Where(New WELVAVEX.AccesoDatos.TField("Numero"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Numero))

            If _QMD.Execute Then
                Return True
            Else
                Me._MsgError = _QMD.MSG_Error
                Save_Msg(Me, _QMD.MSG_Error, "Update")
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the full key Empresa, Tipo and Numero. No other field of _Cols takes part, and
    ''' the record is left as it was after the delete.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim _QMD = New TDelete(_Transaccion_FAS.Conexion)
            _QMD.Table = "cxc_Recibos"

            _QMD.Where(New TField("Empresa"), , New TValue(_Cols.Empresa))
            _QMD.Where(New TField("Tipo"), , New TValue(_Cols.Tipo))
            _QMD.Where(New TField("Numero"), , New TValue(_Cols.Numero))

            If _QMD.Execute Then
                Return True
            Else
                Save_Msg(Me, _QMD.MSG_Error, "Remove")
                _MsgError = _QMD.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the rows matching the key in _Cols. When rows come back, it clears the data set, adds
    ''' the result table and calls Record_Load. When none come back, it sets _Eof, stores "No hay
    ''' datos", reinitializes _Cols and returns False, so callers can tell a missing receipt from a
    ''' found one.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim _QMD As New TQuery(_Transaccion_FAS.Conexion)

            ' Selects the same 32 columns as List, including the seven that Insert leaves to table
            ' defaults.
            _QMD.Selected(New TField("A", "Empresa"))
            _QMD.Selected(New TField("A", "Tipo"))
            _QMD.Selected(New TField("A", "Numero"))
            _QMD.Selected(New TField("A", "Cliente"))
            _QMD.Selected(New TField("A", "Cobrador"))
            _QMD.Selected(New TField("A", "Sucursal"))
            _QMD.Selected(New TField("A", "Tramite"))
            _QMD.Selected(New TField("A", "TipoPago"))
            _QMD.Selected(New TField("A", "Fecha"))
            _QMD.Selected(New TField("A", "Monto"))
            _QMD.Selected(New TField("A", "Saldo"))
            _QMD.Selected(New TField("A", "Dif_Cambiario"))
            _QMD.Selected(New TField("A", "Concepto"))
            _QMD.Selected(New TField("A", "Estado"))
            _QMD.Selected(New TField("A", "Moneda"))
            _QMD.Selected(New TField("A", "CuentaContable"))
            _QMD.Selected(New TField("A", "Debito_dif"))
            _QMD.Selected(New TField("A", "CreacionLocal"))
            _QMD.Selected(New TField("A", "State"))
            _QMD.Selected(New TField("A", "FechaCierre"))
            _QMD.Selected(New TField("A", "Descuento"))
            _QMD.Selected(New TField("A", "impresiones"))
            _QMD.Selected(New TField("A", "Capital"))
            _QMD.Selected(New TField("A", "fecha_aplicacion"))
            _QMD.Selected(New TField("A", "rec_adicional"))
            _QMD.Selected(New TField("A", "id_tipodoc"))
            _QMD.Selected(New TField("A", "Tramite_Cad"))
            _QMD.Selected(New TField("A", "FechaTransaccion"))
            _QMD.Selected(New TField("A", "CierrePV"))
            _QMD.Selected(New TField("A", "Caja_ID"))
            _QMD.Selected(New TField("A", "Fecha_Actualizacion"))
            _QMD.Selected(New TField("A", "Enviado_BAAN"))

            _QMD.From(New TFrom("cxc_Recibos", "A", True))

            ' Same three-column key as Modify and Remove, so a record read here can be handed
            ' straight to either of them.
            _QMD.Where(New TField("A", "Empresa"), , New TValue(_Cols.Empresa))
            _QMD.Where(New TField("A", "Tipo"), , New TValue(_Cols.Tipo))
            _QMD.Where(New TField("A", "Numero"), , New TValue(_Cols.Numero))

            If _QMD.Open Then
                If _QMD.RowCount > 0 Then
                    Me._Eof = False
                    Clear()
                    Me._Data.Tables.Add(_QMD.Data)
                    Record_Load()
                    Return True
                Else
                    ' An empty result is reported through _Eof and _MsgError without calling
                    ' Save_Msg, unlike an Open failure below.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _QMD.MSG_Error, "ListKey")
                Me._MsgError = _QMD.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same column list and the same three-key filter as ListKey. The rows stay in the
    ''' inherited data set and are not loaded into _Cols.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Dim _QMD As New TQuery(_Transaccion_FAS.Conexion)

            _QMD.Selected(New TField("A", "Empresa"))
            _QMD.Selected(New TField("A", "Tipo"))
            _QMD.Selected(New TField("A", "Numero"))
            _QMD.Selected(New TField("A", "Cliente"))
            _QMD.Selected(New TField("A", "Cobrador"))
            _QMD.Selected(New TField("A", "Sucursal"))
            _QMD.Selected(New TField("A", "Tramite"))
            _QMD.Selected(New TField("A", "TipoPago"))
            _QMD.Selected(New TField("A", "Fecha"))
            _QMD.Selected(New TField("A", "Monto"))
            _QMD.Selected(New TField("A", "Saldo"))
            _QMD.Selected(New TField("A", "Dif_Cambiario"))
            _QMD.Selected(New TField("A", "Concepto"))
            _QMD.Selected(New TField("A", "Estado"))
            _QMD.Selected(New TField("A", "Moneda"))
            _QMD.Selected(New TField("A", "CuentaContable"))
            _QMD.Selected(New TField("A", "Debito_dif"))
            _QMD.Selected(New TField("A", "CreacionLocal"))
            _QMD.Selected(New TField("A", "State"))
            _QMD.Selected(New TField("A", "FechaCierre"))
            _QMD.Selected(New TField("A", "Descuento"))
            _QMD.Selected(New TField("A", "impresiones"))
            _QMD.Selected(New TField("A", "Capital"))
            _QMD.Selected(New TField("A", "fecha_aplicacion"))
            _QMD.Selected(New TField("A", "rec_adicional"))
            _QMD.Selected(New TField("A", "id_tipodoc"))
            _QMD.Selected(New TField("A", "Tramite_Cad"))
            _QMD.Selected(New TField("A", "FechaTransaccion"))
            _QMD.Selected(New TField("A", "CierrePV"))
            _QMD.Selected(New TField("A", "Caja_ID"))
            _QMD.Selected(New TField("A", "Fecha_Actualizacion"))
            _QMD.Selected(New TField("A", "Enviado_BAAN"))

            _QMD.From(New TFrom("cxc_Recibos", "A", True))

            _QMD.Where(New TField("A", "Empresa"), , New TValue(_Cols.Empresa))
            _QMD.Where(New TField("A", "Tipo"), , New TValue(_Cols.Tipo))
            _QMD.Where(New TField("A", "Numero"), , New TValue(_Cols.Numero))

            If _QMD.Open Then
                ' Unlike ListKey, an empty result still returns True. Callers must check _Eof,
                ' which is True when RowCount is 0 or less.
                _Eof = _QMD.RowCount <= 0
                Clear()
                _Data.Tables.Add(_QMD.Data)
                ' Clears any message left by an earlier failed call, so a successful List always
                ' leaves _MsgError empty.
                _MsgError = ""
                ' _Cols is reinitialized even when rows were found. After List the record holds no
                ' receipt, and the rows can be reached only through the data set.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _QMD.MSG_Error, "List")
                _MsgError = _QMD.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
