' Reads currency data through the query builder. List and List_SAP load the currency catalogue
' from two differently named tables into _Data, aliasing the second table's columns to the first's
' names so that Record_Load can fill Col from either result. obtenerTipoCambio and its _SAP twin
' return the exchange rate in force for a currency on a date, and the two obtenerMonedaBaseID
' methods return the base currency's ID. Each of these query methods catches its own errors,
' stores the message in _MsgError and reports failure through its return value (False or -1)
' rather than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TCXCMoneda
    Inherits TManagerTable
    ''' <summary>
    ''' Current record. It is reset with Initialize after every successful listing and again at the
    ''' start of Record_Load, so values from an earlier row do not linger.
    ''' </summary>
    Private _Cols As New TRegCxCMoneda

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Setting Col swaps in the caller's object, so later listings and Record_Load write into that
    ''' instance.
    ''' </summary>
    Public Property Col() As TRegCxCMoneda
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCxCMoneda)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Public Overrides Function Remove() As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    ''' <summary>
    ''' Loads every row of Monedas with no filter; Param is not read. On success, _Eof tells the
    ''' caller whether the result was empty.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)
            _Sql.Selected(New TField("A", "ID"))
            _Sql.Selected(New TField("A", "Empresa"))
            _Sql.Selected(New TField("A", "Nombre"))
            _Sql.Selected(New TField("A", "Nombre_Corto"))
            _Sql.Selected(New TField("A", "Descripcion"))
            _Sql.Selected(New TField("A", "Es_Base"))
            _Sql.Selected(New TField("A", "Fecha_Actualizacion"))
            _Sql.Selected(New TField("A", "Codigo"))
            ' Adds a constant 0 column aliased TipoCambio, so the result has the same shape as
            ' List_SAP's even though no rate is looked up here.
            _Sql.Selected(New TValue(0, "TipoCambio"))

            _Sql.From(New TFrom("Monedas", "A", True))

            If _Sql.Open Then
                _Eof = (_Sql.RowCount <= 0)
                ' Clear runs before the new table is added. Record_Load reads Tables(0), so the
                ' fresh result is meant to be the first table.
                Me.Clear()
                _Data.Tables.Add(_Sql.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListKey")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same result shape as List, but read from Moneda and limited to Param.Empresa's rows that
    ''' have Moneda_Activa = 1. Each source column is aliased to the name List uses.
    ''' </summary>
    Public Function List_SAP(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)
            _Sql.Selected(New TField("A", "Moneda_id", "ID"))
            _Sql.Selected(New TField("A", "Emp_id", "Empresa"))
            _Sql.Selected(New TField("A", "Moneda_Nombre", "Nombre"))
            _Sql.Selected(New TField("A", "Moneda_Simbolo", "Nombre_Corto"))
            ' Moneda_Nombre is selected twice, so Nombre and Descripcion always carry the same
            ' text here.
            _Sql.Selected(New TField("A", "Moneda_Nombre", "Descripcion"))
            _Sql.Selected(New TField("A", "Moneda_Local", "Es_Base"))
            _Sql.Selected(New TField("A", "Moneda_Fec_Actualizacion", "Fecha_Actualizacion"))
            _Sql.Selected(New TField("A", "Codigo_Interfaz", "Codigo"))
            _Sql.Selected(New TValue(0, "TipoCambio"))
            _Sql.From(New TFrom("Moneda", "A", True))
            _Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Sql.Where(New TField("A", "Moneda_Activa"), OperadoresFiltros.Igual, New TValue(1))
            If _Sql.Open Then
                _Eof = (_Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(_Sql.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListKey")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest rate whose date is not after pFecha. It returns -1 when the currency has
    ''' no rows or the query fails, with the reason in _MsgError.
    ''' </summary>
    Public Function obtenerTipoCambio(ByVal pMoneda As Integer, ByVal pFecha As Date) As Double
        Try
            Dim vSql As New TQuery(_Transaccion.Conexion)
            vSql.Selected(New TField("A", "Tipo_Cambio"))
            vSql.Selected(New TField("A", "Fecha"))
            vSql.From(New TFrom("tipo_cambios", "A", True))
            vSql.Where(New TField("A", "Moneda"), OperadoresFiltros.Igual, New TValue(pMoneda))
            ' The ascending order is what lets the loop below stop at the first later date;
            ' without it, the rate kept would depend on row order.
            vSql.OrdenBy("A", "Fecha", TipoOrden.Ascendente)
            If vSql.Open Then
                If vSql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    Dim band As Boolean = False
                    Dim index As Integer = 0
                    ' Stays 1 if even the earliest row is dated after pFecha, so a currency with
                    ' only future rates yields 1, not -1.
                    Dim cambio As Double = 1
                    ' Walks the sorted rows, overwriting cambio with each rate dated on or before
                    ' pFecha, and stops at the first later row. Example: rows dated D1<D2<D3 with
                    ' rates 3.5, 3.6 and 3.7, and pFecha between D2 and D3: cambio becomes 3.5,
                    ' then 3.6, then the D3 row sets band, and 3.6 is returned.
                    Do While index < vSql.Data.Rows.Count And band = False
                        ' A row dated exactly pFecha is not later, so its rate is taken.
                        If vSql.Data.Rows(index)("fecha") > pFecha Then
                            band = True
                        End If
                        If band = False Then
                            cambio = CDbl(vSql.Data.Rows(index)("tipo_cambio"))
                        End If
                        index += 1
                    Loop
                    Return cambio
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return -1
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSql.MSG_Error, "obtenerTipoCambio")
                _MsgError = vSql.MSG_Error
                Return -1
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "obtenerTipoCambio")
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same search as obtenerTipoCambio, but over Moneda_cambio and restricted to pEmp_id. Fecha_id
    ''' and Cambio_Monto are aliased to Fecha and Tipo_Cambio, so the loop reads the same column
    ''' names.
    ''' </summary>
    Public Function obtenerTipoCambio_SAP(ByVal pMoneda As Integer, ByVal pFecha As Date, ByVal pEmp_id As Integer) As Double
        Try
            Dim vSql As New TQuery(_Transaccion.Conexion)
            vSql.Selected(New TField("A", "Cambio_Monto", "Tipo_Cambio"))
            vSql.Selected(New TField("A", "Fecha_id", "Fecha"))
            vSql.From(New TFrom("Moneda_cambio", "A", True))
            vSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            vSql.Where(New TField("A", "Moneda_id"), OperadoresFiltros.Igual, New TValue(pMoneda))
            vSql.OrdenBy("A", "Fecha_id", TipoOrden.Ascendente)
            If vSql.Open Then
                If vSql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    Dim band As Boolean = False
                    Dim index As Integer = 0
                    Dim cambio As Double = 1
                    ' Same walk as in obtenerTipoCambio: the rate of the last row dated on or
                    ' before pFecha wins, 1 if none qualifies.
                    Do While index < vSql.Data.Rows.Count And band = False
                        If vSql.Data.Rows(index)("fecha") > pFecha Then
                            band = True
                        End If
                        If band = False Then
                            cambio = CDbl(vSql.Data.Rows(index)("tipo_cambio"))
                        End If
                        index += 1
                    Loop
                    Return cambio
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return -1
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSql.MSG_Error, "obtenerTipoCambio")
                _MsgError = vSql.MSG_Error
                Return -1
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "obtenerTipoCambio")
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Takes the first row flagged Es_Base = 1. If several rows are flagged, which one is returned
    ''' depends on the database's row order, since no sort is applied.
    ''' </summary>
    Public Function obtenerMonedaBaseID() As Integer
        Try
            Dim vSql As New TQuery(_Transaccion.Conexion)
            vSql.Selected(New TField("A", "ID"))
            vSql.From(New TFrom("Monedas", "A", True))
            vSql.Where(New TField("A", "Es_Base"), OperadoresFiltros.Igual, New TValue(1))

            If vSql.Open Then
                If vSql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    ' CInt fails on a non-numeric or null ID; the Catch then turns that into -1.
                    Return CInt(vSql.Data.Rows(0)("ID"))
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return -1
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSql.MSG_Error, "obtenerMonedaBaseID")
                _MsgError = vSql.MSG_Error
                Return -1
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "obtenerMonedaBaseID")
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as obtenerMonedaBaseID against Moneda, using Moneda_Local as the base flag. No
    ''' company filter is applied, so the first flagged row across all companies is returned.
    ''' </summary>
    Public Function obtenerMonedaBaseID_SAP() As Integer
        Try
            Dim vSql As New TQuery(_Transaccion.Conexion)
            vSql.Selected(New TField("A", "Moneda_id", "ID"))
            vSql.From(New TFrom("Moneda", "A", True))
            vSql.Where(New TField("A", "Moneda_Local"), OperadoresFiltros.Igual, New TValue(1))

            If vSql.Open Then
                If vSql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    Return CInt(vSql.Data.Rows(0)("ID"))
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return -1
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSql.MSG_Error, "obtenerMonedaBaseID_SAP")
                _MsgError = vSql.MSG_Error
                Return -1
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "obtenerMonedaBaseID_SAP")
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first loaded table into _Cols, using the column names List and
    ''' List_SAP both produce. A null in any read column makes its conversion throw, because CStr,
    ''' CLng, CDate and CBool do not accept DBNull.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        Dim Row As DataRow
        Row = _Data.Tables(0).Rows(0)

        _Cols.ID = CLng(Row("ID"))
        _Cols.Empresa = CLng(Row("Empresa"))
        _Cols.Nombre = CStr(Row("Nombre"))
        _Cols.Corto = CStr(Row("Nombre_Corto"))
        _Cols.Descripcion = CStr(Row("Descripcion"))
        _Cols.Base = CBool(Row("Es_Base"))
        _Cols.Actualizacion = CDate(Row("Fecha_Actualizacion"))
        _Cols.Codigo = CInt(Row("Codigo"))
        ' Empresas is read only when the loaded table has that column. Neither listing here
        ' selects it, so it normally keeps the value Initialize gave it.
        If Row.Table.Columns.Contains("Empresas") Then
            _Cols.Empresas = CLng(Row("Empresas"))
        End If

        Row = Nothing
    End Sub

    ''' <summary>
    ''' Always returns 1, whatever rows exist.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
