' Loads, records and advances inventory movements through the framework's query, insert and update
' builders, all on the connection of the object's current transaction. ListaDatosResolucion reads
' one movement header with its resolution numbers pre-formatted by SQL.
' Insertar_CEDI_Interfaz_Cola_Envio queues the movement for sending. The private methods mark a
' movement as received: detail rows become RE with inventory and transit queue entries, lot rows
' feed the lot queue, and the header becomes RE. Record_Col fills the shared _Cols from a header
' row, and the other methods take their keys from _Cols, so it must be loaded before they run;
' caught exceptions end in a False return.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TMovimiento
    Inherits TManagerTable
#Region "Variables"
#End Region

#Region "Metodos Publicos"

    ''' <summary>
    ''' Returns True only when the movement row is found; False with an empty _MsgError means no row
    ''' matched, not a failure.
    ''' </summary>
    Public Function ListaDatosResolucion() As Boolean
        Try
            Dim Resolucion_Guia_Remision As String
            Dim Resolucion_Rango As String
            Dim Resolucion_Validez As String
            ' Pads each part with leading zeros and keeps the rightmost digits, so establishment
            ' 1, emission point 2, type 9 and number 45 give '001-002-09-00000045'; a value wider
            ' than its slot, such as 12345 in a 3-digit slot, is cut to '345'. The trailing comma
            ' lets the next expression follow in the same select list.
            Resolucion_Guia_Remision = "RIGHT('000' + Cast(Resolucion_Establecimiento as varchar(15)), 3) + '-' + RIGHT('000' + Cast(Resolucion_Punto_Emision as varchar(15)), 3) + '-' + RIGHT('00' + Cast(Resolucion_Tipo_Comprobante_FE as varchar(15)), 2) +'-' + RIGHT('00000000' + Cast(Mov_Numero as varchar(15)), 8) 'Resolucion_Guia_Remision',"
            ' Builds the authorized range as two numbers in the same format joined by ' a ', the
            ' first from Resolucion_Doc_Inicio and the second from Resolucion_Doc_Final.
            Resolucion_Rango = "RIGHT('000' + Cast(Resolucion_Establecimiento as varchar(15)), 3) + '-' + RIGHT('000' + Cast(Resolucion_Punto_Emision as varchar(15)), 3) + '-' + RIGHT('00' + Cast(Resolucion_Tipo_Comprobante_FE as varchar(15)), 2) +'-' + RIGHT('00000000' + Cast(Resolucion_Doc_Inicio as varchar(15)), 8) +' a ' + RIGHT('000' + Cast(Resolucion_Establecimiento as varchar(15)), 3) + '-' + RIGHT('000' + Cast(Resolucion_Punto_Emision as varchar(15)), 3) + '-' + RIGHT('00' + Cast(Resolucion_Tipo_Comprobante_FE as varchar(15)), 2) +'-' + RIGHT('00000000' + Cast(Resolucion_Doc_Final as varchar(15)), 8) 'Resolucion_Rango',"
            ' Style 103 renders each date as dd/mm/yyyy; this last expression has no trailing
            ' comma because it closes the select list.
            Resolucion_Validez = "Convert(varchar(10),CONVERT(date,Resolucion_Fecha,106),103) + ' a ' +  Convert(varchar(10),CONVERT(date,Resolucion_Fec_Vencimiento,106),103)  'Resolucion_Validez'"
            Dim Qy_Col As New TQuery(Me._Transaccion.Conexion)
            Qy_Col.Selected(New TField("A", "Emp_Id"))
            Qy_Col.Selected(New TField("A", "Suc_Id"))
            Qy_Col.Selected(New TField("A", "Bodega_Id"))
            Qy_Col.Selected(New TField("A", "Tipo_Id"))
            Qy_Col.Selected(New TField("A", "Mov_Id", "Id"))
            ' The field name carries "Resolucion_Id," followed by the three aliased expressions,
            ' so this one TField adds four columns to the select list.
            Qy_Col.Selected(New TField("A", "Resolucion_Id," + Resolucion_Guia_Remision + Resolucion_Rango + Resolucion_Validez))
            Qy_Col.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
            ' All five filters take their values from _Cols, so the key fields must be loaded
            ' before the call.
            Qy_Col.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy_Col.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qy_Col.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Qy_Col.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Ajuste))
            Qy_Col.Where(New TField("A", "Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))
            If Qy_Col.Open Then
                If Qy_Col.RowCount > 0 Then
                    _Eof = False
                    ' Existing data is cleared before the result is added, so _Data holds only
                    ' this query's table afterwards.
                    Me.Clear()
                    _Data.Tables.Add(Qy_Col.Data)
                    Return True
                Else
                    ' The not-found case resets _Cols and flags end of data, so callers must not
                    ' rely on the previous keys after a False return.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' An open failure is logged under this method's name.
                Metodos.Save_Msg(Me, Qy_Col.MSG_Error, "ListaDatosResolucion")
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserta un Registro de un Movimiento de Entrada en la Cola 
    ''' para que sea enviado al Sistema Central.
    ''' </summary>
    Public Function Insertar_CEDI_Interfaz_Cola_Envio() As Boolean
        ' Writes exactly one pending row per call; calling it twice for the same movement inserts
        ' two rows.
        Try
            Dim Cmd_Cola As New TInsert(_Transaccion.Conexion)
            Cmd_Cola.Table = "CEDI_Interfaz_Cola_Envio"
            Cmd_Cola.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
            Cmd_Cola.Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
            Cmd_Cola.Into("Bodega_Id", New TValue(Me._Cols.Bodega_Id))
            ' The destination branch is stored as the receiving center, so Suc_Destino must be set
            ' before the call.
            Cmd_Cola.Into("CEDI_Id", New TValue(Me._Cols.Suc_Destino))
            Cmd_Cola.Into("Documento_Id", New TValue(Me._Cols.Mov_Id))
            ' Attempts start at 0 with an empty error text and the current time, which marks the
            ' row as new and not yet tried.
            Cmd_Cola.Into("Documento_Tipo", New TValue("MTR"))
            Cmd_Cola.Into("Cola_Intentos_Envio", New TValue(0))
            Cmd_Cola.Into("Cola_Msg_Error", New TValue(""))
            Cmd_Cola.Into("Cola_Fecha", New TValue(Now))

            ' On success the command is cleared and True returned; on failure the builder's
            ' message is both logged and kept in _MsgError.
            If Cmd_Cola.Execute() Then
                Cmd_Cola.Clear()
            Else
                Metodos.Save_Msg(Me, Cmd_Cola.MSG_Error, "Insertar_CEDI_Interfaz_Cola_Envio")
                _MsgError = Cmd_Cola.MSG_Error
                Return False
            End If
            Return True

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Insertar_CEDI_Interfaz_Cola_Envio")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' Needs _Data with a "Detalle" table; if _Data exists without it, the indexer yields Nothing,
    ''' the loop throws and the Catch returns False.
    ''' </summary>
    Private Function Actualizar_Detalle_Recibido_Automatico(ByVal pCosteo_Sucursal As Boolean) As Boolean
        Try
            If Not IsNothing(_Data) Then
                Dim Col As New TColaInventario(Me._Transaccion.Conexion)
                Dim Ud As New TUpdate(Me._Transaccion.Conexion)
                Dim Dr As DataRow
                Dim Item As Integer = 1
                ' Stops at the first failing row and returns False; updates and queue rows written
                ' for earlier rows stay in the same transaction.
                For Each Dr In Me._Data.Tables("Detalle").Rows
                    Ud.Clear()
                    Ud.Table = "Mov_Inventario_Detalle"
                    ' Matches on movement key plus Articulo_Id only, so repeated lines for the
                    ' same article are all set to RE by each of their updates.
                    Ud.SetValue("Detalle_Estado", New TValue("RE"))
                    Ud.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    Ud.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    Ud.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                    Ud.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))
                    Ud.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Dr("Articulo_Id")))
                    ' After the status change, each article goes to the inventory queue for the
                    ' destination branch and warehouse with its quantity negated, so a detail
                    ' quantity of 5 is queued as -5 at its unit cost, with the origin branch,
                    ' warehouse and applying user attached.
                    If Ud.Execute Then
                        'Ingreso Para la Sucursal y Bodega Origen (Ingreso por Transito)
                        If Insertar_Cola_Inventario(_Cols.Suc_Destino, _Cols.Bodega_Destino, CType(Dr("Articulo_Id"), String), CType(Dr("Detalle_Cantidad") * -1, Double), CType(Dr("Detalle_Costo_Unitario"), Double), pCosteo_Sucursal, _Cols.Suc_Id, _Cols.Bodega_Id, _Cols.Usuario_Aplica) Then
                            'Ingreso para la Sucursal y Bodega Destino (Ingreso por Despacho)
                            If _Cols.Suc_Id <> _Cols.Suc_Destino And _Cols.Suc_Destino <> Nothing Then
                                ' Runs only for transfers to another branch; comparing a String to
                                ' Nothing in Visual Basic treats Nothing as "", so an empty
                                ' destination also skips this. Two transit entries are written,
                                ' "GE" and then "LO", and either failing ends the method.
                                If Not Insertar_Cola_Transito(_Cols.Suc_Destino, _Cols.Bodega_Destino, CType(Dr("Articulo_Id"), String), CType(Dr("Detalle_Cantidad") * -1, Double), CType(Dr("Detalle_Costo_Unitario"), Double), "GE") Then
                                    Return False
                                Else
                                    'Ingreso para la Sucursal local (Ingreso por Despacho)
                                    If Not Insertar_Cola_Transito(_Cols.Suc_Destino, _Cols.Bodega_Destino, CType(Dr("Articulo_Id"), String), CType(Dr("Detalle_Cantidad") * -1, Double), CType(Dr("Detalle_Costo_Unitario"), Double), "LO") Then
                                        Return False
                                    End If
                                End If
                            End If
                        Else
                            Return False
                        End If
                    Else
                        Metodos.Save_Msg(Me, Ud.MSG_Error, "Actualizar_Detalle_Recibido_Automatico")
                        _MsgError = Ud.MSG_Error
                        Return False
                    End If
                    Item = Item + 1
                Next
            Else
                ' A missing _Data is reported under the tag "Modify".
                Metodos.Save_Msg(Me, "No hay Detalle", "Modify")
                _MsgError = "No hay Detalle"
                Return False
            End If
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Actualizar_Detalle_Recibido_Automatico")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True without doing anything when no "DataMatrix" table is loaded, since lot data is
    ''' optional.
    ''' </summary>
    Private Function Actualizar_Detalle_Recibido_Lotes_Automatico() As Boolean
        Try
            If Not IsNothing(_Data) Then
                If Not _Data.Tables.Contains("DataMatrix") Then
                    Return True
                End If
                Dim I_Det_Lote As New TInsert(Me._Transaccion.Conexion)
                Dim Dr As DataRow
                Dim Item As Integer = 1
                Dim Vence As Date
                For Each Dr In Me._Data.Tables("DataMatrix").Rows
                    ' The stock check applies only to transfer adjustments.
                    If _Cols.Tipo_Ajuste = TTipoAjusteInventario.Traslado Then
                        If Not Existe_Existencias_Articulo_Lote(Dr("Articulo_Id").ToString(), Dr("Lote").ToString(), Double.Parse(Dr("Cantidad").ToString())) Then
                            Metodos.Save_Msg(Me, "No se puede registrar una salida de un artículo que no tenga existencias", "Insertar_Articulo_Lote")
                        End If
                    End If
                    ' x1, x2, v and Vence are reset for each row, so every lot call starts from
                    ' the same values whatever the previous call left in them.
                    Dim x1 As Integer = 0
                    Dim x2 As Integer = 0
                    Dim v As Integer = 0
                    Vence = Date.Parse("1900-01-01")
                    ' Each lot row is queued for the destination branch and warehouse with its
                    ' quantity negated and its expiry date as text, along with the movement type,
                    ' origin branch, warehouse, applying user and lot code.
                    Insertar_Cola_Inventario_Lotes(_Cols.Suc_Destino, _Cols.Bodega_Destino, CType(Dr("Articulo_Id"), String), CType((Dr("Cantidad") * -1), Double), Dr("Fecha_Vencimiento").ToString(), x1, Vence, x2, v, _Cols.Tipo_Id, _Cols.Suc_Id, _Cols.Bodega_Id, _Cols.Usuario_Aplica, CType(Dr("Lote"), String))
                    Item = Item + 1
                    _MsgError = ""
                Next
            Else
                Metodos.Save_Msg(Me, "No hay Mov_Inventario_Detalle_Lote", "Insertar_Mov_Inventario_Detalle_Lote")
                _MsgError = "No hay Mov_Inventario_Detalle_Lote"
                Return True
            End If
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Actualizar_Detalle_Recibido_Automatico")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The header is located by the keys in _Cols; pDr supplies only the user, so the applying user
    ''' is recorded as the receiving user.
    ''' </summary>
    Private Function Actualizar_Encabezado_RE_Automatico(ByVal pDr As DataRow) As Boolean
        Try

            Dim Ue As New TUpdate(Me._Transaccion.Conexion)
            Ue.Table = "Mov_Inventario_Encabezado"
            ' The received timestamp comes from the application machine's clock via Now, not from
            ' the database server.
            Ue.SetValue("Mov_Fecha_Recibido", New TValue(Now))
            Ue.SetValue("Mov_Estado", New TValue("RE"))
            Ue.SetValue("Mov_Usuario_Recibe", New TValue(pDr("Mov_Usuario_Aplica")))
            Ue.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Ue.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Ue.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Ue.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))
            If Ue.Execute Then
                Return True
            Else
                ' An update failure is logged under the tag "Recibir".
                Metodos.Save_Msg(Me, Ue.MSG_Error, "Recibir")
                _MsgError = Ue.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Actualizar_Encabezado_RE_Automatico")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites and returns the shared _Cols instance itself, so the caller and this object see
    ''' the same record afterwards.
    ''' </summary>
    Protected Function Record_Col(ByVal pItem As DataRow) As TRegMovimiento
        _Cols.Initialize()
        ' Key and user columns are copied without a DBNull check, so those columns must be
        ' non-null in the row.
        _Cols.Emp_Id = pItem.Item("Emp_Id")
        _Cols.Suc_Id = pItem.Item("Suc_Id")
        _Cols.Bodega_Id = pItem.Item("Bodega_Id")
        _Cols.Mov_Id = pItem.Item("Mov_Id")
        _Cols.Tipo_Id = pItem.Item("Tipo_Id")
        _Cols.Usuario_Id = pItem.Item("Usuario_Id")
        ' IIf evaluates both branches; that causes no error here because reading a null column
        ' only returns DBNull, and each nullable column then falls back to an empty string.
        _Cols.Suc_Destino = IIf(Not IsDBNull(pItem.Item("Suc_Destino")), pItem.Item("Suc_Destino"), "")
        _Cols.Bodega_Destino = IIf(Not IsDBNull(pItem.Item("Bodega_Destino")), pItem.Item("Bodega_Destino"), "")
        _Cols.Tipo_Ajuste = IIf(Not IsDBNull(pItem.Item("Mov_Tipo_Ajuste")), pItem.Item("Mov_Tipo_Ajuste"), "")
        _Cols.Fecha = IIf(Not IsDBNull(pItem.Item("Mov_Fecha")), pItem.Item("Mov_Fecha"), "")
        _Cols.Fecha_Aplicado = IIf(Not IsDBNull(pItem.Item("Mov_Fecha_Aplicado")), pItem.Item("Mov_Fecha_Aplicado"), "")
        _Cols.Fecha_Anulado = IIf(Not IsDBNull(pItem.Item("Mov_Fecha_Anulado")), pItem.Item("Mov_Fecha_Anulado"), "")
        _Cols.Fecha_Despachado = IIf(Not IsDBNull(pItem.Item("Mov_Fecha_Despachado")), pItem.Item("Mov_Fecha_Despachado"), "")
        _Cols.Fecha_Impreso = IIf(Not IsDBNull(pItem.Item("Mov_Fecha_Impreso")), pItem.Item("Mov_Fecha_Impreso"), "")
        _Cols.Fecha_Ingreso = IIf(Not IsDBNull(pItem.Item("Mov_Fecha_Ingreso")), pItem.Item("Mov_Fecha_Ingreso"), "")
        _Cols.Fecha_Recibido = IIf(Not IsDBNull(pItem.Item("Mov_Fecha_Recibido")), pItem.Item("Mov_Fecha_Recibido"), "")
        _Cols.Subtotal = IIf(Not IsDBNull(pItem.Item("Mov_Subtotal")), pItem.Item("Mov_Subtotal"), "")
        _Cols.Total = IIf(Not IsDBNull(pItem.Item("Mov_Total")), pItem.Item("Mov_Total"), "")
        _Cols.Precio_Total = IIf(Not IsDBNull(pItem.Item("Mov_Precio_Total")), pItem.Item("Mov_Precio_Total"), "")
        _Cols.Comentario = IIf(Not IsDBNull(pItem.Item("Mov_Comentario")), pItem.Item("Mov_Comentario"), "")
        _Cols.Estado = IIf(Not IsDBNull(pItem.Item("Mov_Estado")), pItem.Item("Mov_Estado"), "")
        _Cols.Utilizado = IIf(Not IsDBNull(pItem.Item("Mov_Utilizado")), pItem.Item("Mov_Utilizado"), "")
        _Cols.Interbodega = IIf(Not IsDBNull(pItem.Item("Mov_Interbodega")), pItem.Item("Mov_Interbodega"), "")
        _Cols.Aplicar_Consignacion = IIf(Not IsDBNull(pItem.Item("Mov_Aplicar_Consignacion")), pItem.Item("Mov_Aplicar_Consignacion"), "")
        _Cols.Usuario_Aplica = IIf(Not IsDBNull(pItem.Item("Mov_Usuario_Aplica")), pItem.Item("Mov_Usuario_Aplica"), "")
        _Cols.Usuario_Anula = IIf(Not IsDBNull(pItem.Item("Mov_Usuario_Anula")), pItem.Item("Mov_Usuario_Anula"), "")
        _Cols.Usuario_Recibe = IIf(Not IsDBNull(pItem.Item("Mov_Usuario_Recibe")), pItem.Item("Mov_Usuario_Recibe"), "")
        _Cols.Estado_Interfaz = IIf(Not IsDBNull(pItem.Item("Mov_Estado_Interfaz")), pItem.Item("Mov_Estado_Interfaz"), "")
        Return _Cols
    End Function
#End Region

End Class
