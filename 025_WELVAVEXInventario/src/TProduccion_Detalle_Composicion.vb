' Reads and writes the composition rows of a production adjustment in
' Ajuste_Produccion_Detalle_Composicion, and their lot rows in
' Ajuste_Produccion_Detalle_Composicion_Lote. The _Cols record serves as both filter and result:
' callers set Emp_Id, Suc_Id and Ajuste_Id on it before listing, deleting or batch inserting, and
' ListKey writes the first fetched row back into it through Record_Load. Query results replace the
' contents of the inherited _Data set, which Insert later walks. The batch inserts first call
' Cargar_Moneda, then number rows from 1 in the order the caller's table lists them, stopping at
' the first failing insert with the reason left in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Public Class TProduccion_Detalle_Composicion
    Inherits TManagerTable

#Region "Propiedades internas del Objeto"

    ''' <summary>
    ''' Holds the key values that every query, update and delete filters on, and receives the loaded
    ''' row in Record_Load; List and ListaLotes reset it after loading, so the keys must be set
    ''' again before the next call.
    ''' </summary>
    Private _Cols As New TRegAjuste_Prod_Detalle_Comp
    ''' <summary>
    ''' Company parameters filled by Cargar_Moneda; Insert_DS reads the local and dollar currency
    ''' codes from it.
    ''' </summary>
    Private _ParamEmpresa As TRegParamEmpresa

    ''' <summary>
    ''' Exchange-rate helper rebuilt on every Cargar_Moneda call; its Col.Monto is the rate stored
    ''' in Ajuste_Tipo_Cambio and used to convert costs.
    ''' </summary>
    Private _Moneda_Tipo_Cambio As TMonedaCambio

#End Region
#Region "Constructores del Objeto"

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region
#Region "Propiedades del Objeto"
    ''' <summary>
    ''' Exposes the shared key record; assigning a new one changes what every later filter and
    ''' insert reads.
    ''' </summary>
    Public Property Col() As TRegAjuste_Prod_Detalle_Comp
        Get
            Return (_Cols)
        End Get
        Set(Value As TRegAjuste_Prod_Detalle_Comp)
            _Cols = Value
        End Set
    End Property

#End Region
#Region "Propiedades y Metodos Generados"

    ''' <summary>
    ''' Writes one row per row of the first table in _Data, but only five columns. Ajuste_Id comes
    ''' from _Cols for every row rather than from the row, so rows loaded for one adjustment are
    ''' written under whichever adjustment _Cols holds. A failing row returns False at once; rows
    ''' inserted before it are not removed here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim mRow As DataRow

            For Each mRow In _Data.Tables(0).Rows
                Dim InsPedDetComp As New TInsert(_Transaccion.Conexion)
                With InsPedDetComp
                    .Table = "Ajuste_Produccion_Detalle_Composicion"
                    .Into("Emp_Id", New TValue(mRow("Emp_Id")))
                    .Into("Articulo_Id", New TValue(mRow("Articulo_Id")))
                    .Into("Articulo_Id_Primario", New TValue(mRow("Articulo_Id_Primario")))
                    .Into("Ajuste_Id", New TValue(_Cols.Ajuste_Id))
                    .Into("Ajuste_Cantidad", New TValue(mRow("Ajuste_Cantidad")))
                    If Not .Execute Then
                        _MsgError = .MSG_Error
                        Return False
                    End If
                End With
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the two quantities of the rows that match the five key columns in _Cols;
    ''' Composicion_Id is not in the filter, so every composition row sharing those keys receives
    ''' the same values.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim Up As TUpdate
        Try
            Up = New TUpdate(_Transaccion.Conexion)
            With Up
                .Table = "Ajuste_Produccion_Detalle_Composicion"
                .SetValue("Ajuste_Cantidad", New TValue(_Cols.Ajuste_Cantidad))
                .SetValue("Ajuste_Composicion_Cantidad", New TValue(_Cols.Ajuste_Composicion_Cantidad))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                .Where(New TField("Articulo_Id_Primario"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id_Primario))
                .Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))

                If .Execute Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every composition row of the adjustment for the company and branch in _Cols, not a
    ''' single line; rows in the _Lote table are not touched here.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim Del As TDelete
        Try
            Del = New TDelete(_Transaccion.Conexion)
            With Del
                .Table = "Ajuste_Produccion_Detalle_Composicion"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                If .Execute Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the adjustment's composition rows without the article join. When rows exist, _Data is
    ''' cleared and replaced with the result, and Record_Load copies the first row into _Cols. An
    ''' empty result returns False with _Eof set and _Cols reset, so the return value tells whether
    ''' the adjustment has any composition.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Q As TQuery
        Try
            Q = New TQuery(_Transaccion.Conexion)
            With Q
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Ajuste_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Composicion_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Id_Primario"))
                .Selected(New TField("A", "Ajuste_Composicion_Cantidad"))
                .Selected(New TField("A", "Ajuste_Cantidad"))
                .Selected(New TField("A", "Ajuste_Existencia"))
                .Selected(New TField("A", "Ajuste_Costo"))
                .Selected(New TField("A", "Ajuste_Costo_Dolar"))
                .Selected(New TField("A", "Ajuste_Tipo_Cambio"))

                .From(New TFrom("Ajuste_Produccion_Detalle_Composicion", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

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
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the adjustment's composition rows joined to Articulo through the primary article,
    ''' adding the lot flag as Aplica_Lote and the article name as Articulo_Nombre_Primario. Unlike
    ''' ListKey, an empty result still returns True with _Eof set. _Cols is reset rather than
    ''' filled, so the rows can only be read from _Data.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Dim _Q As TQuery
        Try
            _Q = New TQuery(_Transaccion.Conexion)
            With _Q
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Ajuste_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Composicion_Id"))
                .Selected(New TField("A", "Articulo_Id_Primario"))
                .Selected(New TField("A", "Ajuste_Composicion_Cantidad"))
                .Selected(New TField("A", "Ajuste_Cantidad"))
                .Selected(New TField("A", "Ajuste_Existencia"))
                .Selected(New TField("A", "Ajuste_Costo"))
                .Selected(New TField("A", "Ajuste_Costo_Dolar"))
                .Selected(New TField("A", "Ajuste_Tipo_Cambio"))
                .Selected(New TField("B", "Articulo_Aplica_Lote", "Aplica_Lote"))
                .Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre_Primario"))
                .From(New TFrom("Ajuste_Produccion_Detalle_Composicion", "A", True))
                .From(New TFrom("Articulo", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' These two conditions form the join: a composition row whose Articulo_Id_Primario
                ' has no Articulo in the same company is left out of the result.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id_Primario"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the adjustment's lot rows under the aliases Codigo_Padre, Articulo_Id, Cantidad, Lote,
    ''' Fecha_Vencimiento and Vence, which are the same column names Insert_DS_Composicion_Lote
    ''' reads. A table from here can therefore be passed back to that method once it is named
    ''' DataMatrix. The join to Articulo supplies Vence.
    ''' </summary>
    Public Function ListaLotes(ByVal Param As ParamFilter) As Boolean
        Dim _Q As TQuery
        Try
            _Q = New TQuery(_Transaccion.Conexion)
            With _Q
                .Selected(New TField("A", "Articulo_Id", "Codigo_Padre"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Ajuste_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Composicion_Id"))
                ' The primary article is returned under the name Articulo_Id, while the composed
                ' article becomes Codigo_Padre.
                .Selected(New TField("A", "Articulo_Id_Primario", "Articulo_Id"))
                .Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
                .Selected(New TField("A", "Lote_Numero", "Lote"))
                .Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
                .Selected(New TField("B", "Articulo_Vence", "Vence"))
                .From(New TFrom("Ajuste_Produccion_Detalle_Composicion_Lote", "A", True))
                .From(New TFrom("Articulo", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id_Primario"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
#Region "Propiedades y Metodos API"

    ''' <summary>
    ''' Inserts every row of the caller's first table as composition lines of the adjustment in
    ''' _Cols. Company, branch and warehouse come from each row, while Ajuste_Id comes from _Cols.
    ''' Composicion_Id is the row's 1-based position within this call and is not taken from
    ''' GetNext_Identity, so calling twice for the same adjustment repeats the numbers.
    ''' </summary>
    Public Function Insert_DS(pTable As DataSet, Optional ByVal Dr As DataRow = Nothing, Optional ByVal Aplicar As Boolean = False) As Boolean
        Try
            Dim mRow As DataRow
            Dim Sec As Integer   '---> Corresponde a la secuencia de la composicion

            ' Has to run before the loop, because it loads the currency codes and the current rate
            ' that the cost conversion below reads.
            Cargar_Moneda()

            Dim Insert As New TInsert(_Transaccion.Conexion)
            Sec = 1
            For Each mRow In pTable.Tables(0).Rows
                ' One TInsert is reused across rows, so Clear drops the previous row's columns
                ' before the next row is built.
                Insert.Clear()
                Insert.Table = "Ajuste_Produccion_Detalle_Composicion"
                Insert.Into("Emp_Id", New TValue(mRow("Emp_Id")))
                Insert.Into("Suc_Id", New TValue(mRow("Suc_Id")))
                Insert.Into("Bodega_Id", New TValue(mRow("Bodega_Id")))
                Insert.Into("Ajuste_Id", New TValue(_Cols.Ajuste_Id))
                Insert.Into("Detalle_Id", New TValue(mRow("Detalle_Id")))
                Insert.Into("Composicion_Id", New TValue(Sec))
                Insert.Into("Articulo_Id", New TValue(mRow("Articulo_Id")))
                Insert.Into("Articulo_Id_Primario", New TValue(mRow("Articulo_Id_Primario")))
                Insert.Into("Ajuste_Composicion_Cantidad", New TValue(mRow("Ajuste_Composicion_Cantidad")))
                Insert.Into("Ajuste_Cantidad", New TValue(mRow("Ajuste_Cantidad")))
                Insert.Into("Ajuste_Existencia", New TValue(mRow("Ajuste_Existencia")))
                Insert.Into("Ajuste_Costo", New TValue(mRow("Ajuste_Costo")))
                ' Converts the local cost to dollars with Aplica_Cambio. It passes the company,
                ' the local and dollar currency codes, 1.0 and the rate loaded by Cargar_Moneda.
                ' That same rate is stored in the next column, so the dollar figure can be traced
                ' back to it.
                Insert.Into("Ajuste_Costo_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1.0, _Moneda_Tipo_Cambio.Col.Monto, CDbl(mRow("Ajuste_Costo")))))
                Insert.Into("Ajuste_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))

                If Not Insert.Execute Then
                    _MsgError = Insert.MSG_Error
                    Return False
                End If
                ' The counter advances only after a successful insert, so the numbers stay
                ' contiguous: three rows get 1, 2 and 3.
                Sec += 1
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the lot rows of the table named DataMatrix for the adjustment in _Cols, taking every
    ''' key from _Cols rather than from the rows. Detalle_Id and Composicion_Id both receive the
    ''' row's 1-based position, so the second lot row gets 2 in both columns. Each row is stamped
    ''' with pUsuarioId and the current time.
    ''' </summary>
    Public Function Insert_DS_Composicion_Lote(pTable As DataSet, ByVal pUsuarioId As Integer, Optional ByVal Dr As DataRow = Nothing, Optional ByVal Aplicar As Boolean = False) As Boolean
        Try
            Dim mRow As DataRow
            Dim Sec As Integer   '---> Corresponde a la secuencia de la composicion_Lote

            Cargar_Moneda()

            Dim Insert As New TInsert(_Transaccion.Conexion)
            Sec = 1
            For Each mRow In pTable.Tables("DataMatrix").Rows
                Insert.Clear()
                Insert.Table = "Ajuste_Produccion_Detalle_Composicion_Lote"
                Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                Insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                Insert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                Insert.Into("Ajuste_Id", New TValue(_Cols.Ajuste_Id))
                Insert.Into("Detalle_Id", New TValue(Sec))
                Insert.Into("Composicion_Id", New TValue(Sec))
                Insert.Into("Articulo_Id", New TValue(mRow("Codigo_Padre")))
                Insert.Into("Articulo_Id_Primario", New TValue(mRow("Articulo_Id")))
                Insert.Into("Lote_Numero", New TValue(mRow("Lote")))
                Insert.Into("Lote_Cantidad", New TValue(mRow("Cantidad")))

                ' Vence is converted to text and parsed, so it must read True or False. Any other
                ' text, including the empty text of a null, throws, and the Catch returns False
                ' with that message.
                If Boolean.Parse(mRow("Vence").ToString) Then
                    Insert.Into("Lote_Fecha_Vencimiento", New TValue(mRow("Fecha_Vencimiento")))
                Else
                    ' Articles that do not expire get the fixed date 1900-01-01 in place of the
                    ' row's date, so any date supplied for them is discarded.
                    Insert.Into("Lote_Fecha_Vencimiento", New TValue(CDate("1900-01-01")))
                End If

                Insert.Into("Usuario_Id", New TValue(pUsuarioId))
                Insert.Into("Fecha_Actualizacion", New TValue(Now))

                If Not Insert.Execute Then
                    _MsgError = Insert.MSG_Error
                    Return False
                End If
                Sec += 1
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies only the first row of _Data into _Cols, converting each column with CInt, CDbl or
    ''' CStr. A DBNull in any of these columns makes its conversion throw, and ListKey's Catch then
    ''' returns False. It relies on ListKey having already checked that at least one row exists.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim mRow As DataRow

        _Cols.Initialize()

        mRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CInt(mRow("Emp_Id"))
        _Cols.Suc_Id = CInt(mRow("Suc_Id"))
        _Cols.Detalle_Id = CInt(mRow("Detalle_Id"))
        _Cols.Composicion_Id = CInt(mRow("Composicion_Id"))
        _Cols.Bodega_Id = CInt(mRow("Bodega_Id"))
        _Cols.Ajuste_Tipo_Cambio = CDbl(mRow("Ajuste_Tipo_Cambio"))
        _Cols.Ajuste_Id = CInt(mRow("Ajuste_Id"))
        _Cols.Ajuste_Existencia = CDbl(mRow("Ajuste_Existencia"))
        _Cols.Ajuste_Costo_Dolar = CDbl(mRow("Ajuste_Costo_Dolar"))
        _Cols.Ajuste_Costo = CDbl(mRow("Ajuste_Costo"))
        _Cols.Ajuste_Composicion_Cantidad = CDbl(mRow("Ajuste_Composicion_Cantidad"))
        _Cols.Articulo_Id = CStr(mRow("Articulo_Id"))
        _Cols.Articulo_Id_Primario = CStr(mRow("Articulo_Id_Primario"))
        _Cols.Ajuste_Cantidad = CDbl(mRow("Ajuste_Cantidad"))

        mRow = Nothing
    End Sub


    ''' <summary>
    ''' Loads the company parameters for _Cols.Emp_Id, then asks TMonedaCambio for the dollar
    ''' currency's rate at the current time; callers read that rate from
    ''' _Moneda_Tipo_Cambio.Col.Monto. If the parameters fail to load, _ParamEmpresa keeps its
    ''' previous value.
    ''' </summary>
    Private Function Cargar_Moneda() As Boolean
        Dim _Param As TParametrosEmpresa

        _Param = New TParametrosEmpresa(_Transaccion.Conexion)
        If _Param.Load(_Cols.Emp_Id) Then
            _ParamEmpresa = _Param.Param
        End If

        _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar)
    End Function



    ''' <summary>
    ''' Computes the next Composicion_Id for the company and branch in _Cols as the highest existing
    ''' one plus one, ignoring Ajuste_Id, so the numbering runs across all adjustments of the
    ''' branch. With a current maximum of 7 it returns 8. With no rows, MAX is null and the result
    ''' stays 1, and a failed query also returns 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Result As Long
        Dim _Q As TQuery

        _Result = 1

        _Q = New TQuery(_Transaccion.Conexion)
        _Q.Selected(New TMax(New TField("A", "Composicion_Id"), "Maximo"))
        _Q.From(New TFrom("Ajuste_Produccion_Detalle_Composicion", "A", True))
        _Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        If _Q.Open Then
            If Not IsDBNull(_Q.Data.Rows(0)("Maximo")) Then _Result = CLng(_Q.Data.Rows(0)("Maximo") + 1)

            Return _Result
        Else
            Return 1
        End If
    End Function

#End Region

End Class
