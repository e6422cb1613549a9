' Sends order and return data to an external Oracle interface database, and reads and clears
' delivery data there, using a transaction that exists only when the constructor's connection
' check succeeds. Callers put DataTables named "Control", "Pedido", "Devolucion" and "Entrega"
' into Cols. The send methods write a control header plus detail lines in one transaction, unless
' the document is already known. The reception methods load pending control rows and delivery
' lines into the inherited _Data set, then update or delete them using the first row of "Control"
' or "Entrega" as the key. Every public method signals failure by returning False and leaves the
' text in _MsgError, which the private helpers share with their callers.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.InterfazCedi.Models
Imports Welvavex.Parametros


''' <summary>
''' The inherited Insert, Remove, ListKey and List overrides return False and Modify returns True
''' without touching any data. All real work happens in the named send and reception methods below,
''' which read their input from Cols.
''' </summary>
Public Class TCediInterfaz_SELTAVEX
    Inherits TManagerTable

    ''' <summary>
    ''' Input supplied by the caller before any send or reception call. A missing table makes
    ''' Tables(name) return Nothing, so the following .Rows access throws. The Try blocks catch that
    ''' and turn it into a False result with the exception text in _MsgError.
    ''' </summary>
    Protected _Cols     As DataSet
    ''' <summary>
    ''' Row cap for List_Control, applied through Oracle's rownum. With the default of 100, at most
    ''' 100 pending control rows are read per call.
    ''' </summary>
    Protected _Top As Integer   'TOP
    ''' <summary>
    ''' Passed to the connection-string builder in ValidaConexion. The constructor sets it to 0
    ''' immediately before ValidaConexion reads it, so construction always uses 0.
    ''' </summary>
    Protected _ConexionTimeOut As Integer  'Tiempo para cancelar conexion y generar tiempo de espera

    ''' <summary>
    ''' Set only by ValidaConexion. True means the interface transaction was created and the methods
    ''' that use it can run.
    ''' </summary>
    Protected _Conexion_Valida As Boolean = False  'indica si se pudo conectar con la base de interfazCedi
    ''' <summary>
    ''' Combined with Conexion_Valida this gives three states: both True means connected; True and
    ''' False means the interface is enabled but the connection or its settings failed; both False
    ''' means the interface is switched off.
    ''' </summary>
    Protected _Aplica_Interfaz As Boolean = False  'Inlica si esta activada la interfaz
    ''' <summary>
    ''' Stays Nothing unless ValidaConexion succeeds, so callers must check Conexion_Valida first.
    ''' Every query builds on its Conexion, and each public writing method opens a transaction on it
    ''' and ends with Commit or RollBack.
    ''' </summary>
    Protected _Transaccion_Interfaz As TTransaction = Nothing

    ''' <summary>
    ''' pConexion goes to the base class, and ValidaConexion reads the branch parameters through the
    ''' inherited _Transaccion connection. _ConexionTimeOut must be assigned before ValidaConexion
    ''' runs because it is baked into the connection string.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico, ByVal pCredenciales As CredencialesOracle)
        MyBase.New(pConexion)

        _Cols = New DataSet
        _Top = 100
        _ConexionTimeOut = 0

        ' The Boolean result is discarded here; callers learn the outcome only through
        ' Conexion_Valida, Aplica_Interfaz and _MsgError.
        Call ValidaConexion(pCredenciales)
    End Sub

    Property Top As Integer
        Get
            Return _Top
        End Get
        Set(ByVal value As Integer)
            _Top = value
        End Set
    End Property

    ReadOnly Property Conexion_Valida As Boolean
        Get
            Return _Conexion_Valida
        End Get
    End Property

    ReadOnly Property Transaccion_Interfaz As TTransaction
        Get
            Return _Transaccion_Interfaz
        End Get
    End Property

    ReadOnly Property Aplica_Interfaz As Boolean
        Get
            Return _Aplica_Interfaz
        End Get
    End Property

    ''' <summary>
    ''' The table names looked up later are fixed: "Control" (first row only), "Pedido",
    ''' "Devolucion" and "Entrega" (first row only).
    ''' </summary>
    Property Cols As DataSet
        Get
            Return _Cols
        End Get
        Set(ByVal value As DataSet)
            _Cols = value
        End Set
    End Property

#Region "Metodos Publicos"
    Public Overrides Function Insert() As Boolean
        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Nothing assigned to a Long becomes 0, so this always returns 0.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Result As Long = Nothing
        Return Result
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

#End Region


#Region "Metodos Confirmar Control (Envio)"
    ''' <summary>
    ''' Sends an order: checks for an earlier receipt, then inserts the control header and the order
    ''' lines inside one interface transaction. If the order is already known, nothing is written,
    ''' the empty transaction is committed and True is returned.
    ''' </summary>
    Public Function Enviar_Control_Pedido() As Boolean
        Try

            _Transaccion_Interfaz.BeginTransaction()

            'Verifica si la orden ya fue procesada
            If Not ObtenerPedidoProcesado() Then
                ' ObtenerPedidoProcesado returns False both for "not found" and for a failed
                ' query; it clears _MsgError on entry, so a non-empty message here means the check
                ' itself failed and sending must stop.
                If _MsgError <> String.Empty Then Throw New Exception(_MsgError)
                ' The header goes in before the lines. Any failure throws, so the Catch rolls back
                ' the header and every line already inserted together.
                If Not Insertar_Control() Then
                    Throw New Exception(_MsgError)
                End If

                If Not Insertar_Pedido() Then
                    Throw New Exception(_MsgError)
                End If
            End If


            ' Reached both after a full insert and when the order was already processed, so True
            ' does not tell the caller whether anything was written.
            _Transaccion_Interfaz.Commit()
            Return True

        Catch ex As Exception
            ' RollBack runs before _MsgError is overwritten with the exception text, which for
            ' helper failures is the message the helper stored.
            _Transaccion_Interfaz.RollBack()
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Sends a return with the same transaction rules as Enviar_Control_Pedido, including the
    ''' silent True when ObtenerPedidoProcesado finds the document.
    ''' </summary>
    Public Function Enviar_Control_Devolucion() As Boolean
        Try

            _Transaccion_Interfaz.BeginTransaction()


            'Verifica si la orden ya fue procesada
            If Not ObtenerPedidoProcesado() Then
                ' A non-empty _MsgError after the check means the lookup failed rather than found
                ' nothing.
                If _MsgError <> String.Empty Then Throw New Exception(_MsgError)
                ' Same sequence as Enviar_Control_Pedido, with the return lines written to
                ' CEFA_SELTAVEX_REC_DEVOLUCION.
                If Not Insertar_Control() Then
                    Throw New Exception(_MsgError)
                End If

                If Not Insertar_Devolucion() Then
                    Throw New Exception(_MsgError)
                End If
            End If


            _Transaccion_Interfaz.Commit()
            Return True

        Catch ex As Exception
            _Transaccion_Interfaz.RollBack()
            _MsgError = ex.Message
            Return False

        End Try
    End Function

#End Region

#Region "Metodos para Recepcion"

    ''' <summary>
    ''' Loads pending control rows into _Data as table "CEFA_SELTAVEX_CONTROL". It returns True even
    ''' when no rows come back; in that case _Eof is True and _MsgError holds a "no data" text, so
    ''' callers should test _Eof rather than the return value. The inherited Clear runs only when
    ''' rows exist.
    ''' </summary>
    Public Function List_Control() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion_Interfaz.Conexion)

            With Qry
                .Selected(New TField("Referencia1"))
                .Selected(New TField("Referencia2"))
                .Selected(New TField("Referencia3"))
                .Selected(New TField("Referencia4"))
                .Selected(New TField("Referencia5"))
                .Selected(New TField("Cantidad_Lineas"))
                .Selected(New TField("Cantidad_Items"))
                .Selected(New TField("Modo"))
                .Selected(New TField("Tipo"))
                .Selected(New TField("Observacion"))
                .Selected(New TField("FechaPublicacion"))
                .From(New TFrom("CEFA_SELTAVEX_CONTROL", True))
                ' Only rows without an error message are pending. Update_Control writes
                ' Mensaje_Error, which drops a row out of later List_Control results.
                .Where(New TField("Mensaje_Error"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
                ' Only rows whose Tipo and Modo are both "E" are read.
                .Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue("E"))
                .Where(New TField("Modo"), OperadoresFiltros.Igual, New TValue("E"))
                ' rownum is Oracle's row-number pseudo-column. With no ordering, which rows fall
                ' within the first _Top is left to the database.
                .Where(New TField("", "rownum"), OperadoresFiltros.MenorOIgual, New TValue(_Top))
            End With

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    _MsgError = String.Empty
                    Clear()
                Else
                    _Eof = True
                    _MsgError = "No hay datos de control en la respuesta de la base de datos interfaz tercero"
                End If

                ' The old table of the same name must be removed first, because
                ' DataTableCollection.Add throws on a duplicate table name. This also means each
                ' call replaces the previous result instead of appending to it.
                Qry.Data.TableName = "CEFA_SELTAVEX_CONTROL"
                If _Data.Tables.Contains("CEFA_SELTAVEX_CONTROL") Then
                    _Data.Tables.Remove("CEFA_SELTAVEX_CONTROL")
                End If
                Me._Data.Tables.Add(Qry.Data)
                Return True
            Else
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads delivery lines from the interface, filtered by the first "Entrega" row in Cols. Unlike
    ''' List_Control, it returns False when no rows match, and then leaves any earlier delivery
    ''' table in _Data untouched.
    ''' </summary>
    Public Function List_Entrega() As Boolean
        Try
            If _Cols.Tables("Entrega").Rows.Count = 0 Then
                _MsgError = "No hay datos en la tabla de entrega al obtener datos de interfaz tercero"
                Return False
            End If

            Dim _DrEntrega = _Cols.Tables("Entrega").Rows(0)
            Dim Qry As New TQuery(_Transaccion_Interfaz.Conexion)

            With Qry
                .Selected(New TField("Proveedor"))
                .Selected(New TField("Numero_Entrega"))
                .Selected(New TField("ID_Farmacia"))
                .Selected(New TField("Tipo_Pedido"))
                .Selected(New TField("Numero_Solicitud"))
                .Selected(New TField("ID_Producto"))
                .Selected(New TField("Tipo_Linea"))
                .Selected(New TField("Cantidad_Solicitada"))
                .Selected(New TField("Cantidad_Entregada"))
                .Selected(New TField("Factura"))
                .Selected(New TField("Costo"))
                ' Window functions add per-delivery totals to every line. COUNT counts non-null
                ' quantities, so a delivery with lines of 4, 0 and 6 units gets Cantidad_Lineas 3
                ' and Cantidad_Items 10 on each of its three rows.
                .Selected(New TField("", "COUNT(Cantidad_Entregada) over (partition by  Numero_Entrega)", "Cantidad_Lineas"))
                .Selected(New TField("", "SUM(Cantidad_Entregada) over (partition by  Numero_Entrega)", "Cantidad_Items"))

                ' Per-product totals are computed after the WHERE filters. A product appearing on
                ' two matching lines requested as 5 and 3 shows Sum_Cantidad_Solicitada 8 on both
                ' rows.
                .Selected(New TField("", "SUM(Cantidad_Solicitada) over (partition by  ID_Producto)", "Sum_Cantidad_Solicitada"))
                .Selected(New TField("", "SUM(Cantidad_Entregada) over (partition by  ID_Producto)", "Sum_Cantidad_Entregada"))
                .From(New TFrom("CEFA_SELTAVEX_ENV_ENTREGA", True))
                ' A filter value of "-1" or DBNull means "do not filter on this column". For
                ' example, Numero_Entrega -1 with Numero_Solicitud 77 returns every delivery line
                ' for request 77.
                If Not IsDBNull(_DrEntrega("Numero_Entrega")) And _DrEntrega("Numero_Entrega").ToString() <> "-1" Then
                    .Where(New TField("Numero_Entrega"), OperadoresFiltros.Igual, New TValue(_DrEntrega("Numero_Entrega")))
                End If
                If Not IsDBNull(_DrEntrega("Numero_Solicitud")) And _DrEntrega("Numero_Solicitud").ToString() <> "-1" Then
                    .Where(New TField("Numero_Solicitud"), OperadoresFiltros.Igual, New TValue(_DrEntrega("Numero_Solicitud")))
                End If
                If Not IsDBNull(_DrEntrega("ID_Farmacia")) And _DrEntrega("ID_Farmacia").ToString() <> "-1" Then
                    .Where(New TField("ID_Farmacia"), OperadoresFiltros.Igual, New TValue(_DrEntrega("ID_Farmacia")))
                End If
                ' Tipo_Pedido has no "-1" sentinel, so any non-null value, including an empty
                ' string, becomes a filter.
                If Not IsDBNull(_DrEntrega("Tipo_Pedido")) And Not IsNothing(_DrEntrega("Tipo_Pedido")) Then
                    .Where(New TField("Tipo_Pedido"), OperadoresFiltros.Igual, New TValue(_DrEntrega("Tipo_Pedido")))
                End If
            End With

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    Qry.Data.TableName = "CEFA_SELTAVEX_ENV_ENTREGA"

                    If _Data.Tables.Contains("CEFA_SELTAVEX_ENV_ENTREGA") Then
                        _Data.Tables.Remove("CEFA_SELTAVEX_ENV_ENTREGA")
                        ' AcceptChanges commits pending row changes in every table still in _Data,
                        ' not only in the table just removed.
                        _Data.AcceptChanges()
                    End If

                    Me._Data.Tables.Add(Qry.Data)

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos de entrega en la respuesta de la base de datos interfaz tercero"
                    Return False
                End If
            Else
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the delivery lines and then the control row they belong to, both in one interface
    ''' transaction, keyed by the first "Control" row. The empty-table check runs before
    ''' BeginTransaction, so that early return needs no rollback.
    ''' </summary>
    Public Function Remove_Control_Entrega() As Boolean
        Try
            If _Cols.Tables("Control").Rows.Count = 0 Then
                _MsgError = "No hay datos en la tabla de control al eliminar en interfaz tercero"
                Return False
            End If

            _Transaccion_Interfaz.BeginTransaction()

            Dim _DrBorrar = _Cols.Tables("Control").Rows(0)

            ' Delivery lines go first; if their delete fails, the throw rolls back and the control
            ' row is kept as well.
            If Not Borrar_Entrega(_DrBorrar) Then
                Throw New Exception(_MsgError)
            End If

            Dim Qry As New TDelete(_Transaccion_Interfaz.Conexion)

            With Qry
                .Table = "CEFA_SELTAVEX_CONTROL"

                'Si es devolucion
                If Not IsDBNull(_DrBorrar("Tipo")) And Not IsNothing(_DrBorrar("Tipo")) Then
                    .Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(_DrBorrar("Tipo")))
                End If

                If Not IsDBNull(_DrBorrar("Referencia1")) And Not IsNothing(_DrBorrar("Referencia1")) Then
                    .Where(New TField("Referencia1"), OperadoresFiltros.Igual, New TValue(_DrBorrar("Referencia1")))
                End If

                If Not IsDBNull(_DrBorrar("Referencia2")) And Not IsNothing(_DrBorrar("Referencia2")) Then
                    .Where(New TField("Referencia2"), OperadoresFiltros.Igual, New TValue(_DrBorrar("Referencia2")))
                End If

                If Not IsDBNull(_DrBorrar("Referencia3")) And Not IsNothing(_DrBorrar("Referencia3")) Then
                    .Where(New TField("Referencia3"), OperadoresFiltros.Igual, New TValue(_DrBorrar("Referencia3")))
                End If

                If Not IsDBNull(_DrBorrar("Referencia4")) And Not IsNothing(_DrBorrar("Referencia4")) Then
                    .Where(New TField("Referencia4"), OperadoresFiltros.Igual, New TValue(_DrBorrar("Referencia4")))
                End If

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            _Transaccion_Interfaz.Commit()
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            ' Here the message is saved before RollBack, the reverse of the order used in the send
            ' methods.
            _Transaccion_Interfaz.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes Observacion and Mensaje_Error back to the control rows matching the first "Control"
    ''' row's Tipo and Referencia1 to Referencia3 (not Referencia4). Only non-null values are set,
    ''' and setting Mensaje_Error removes those rows from later List_Control reads.
    ''' </summary>
    Public Function Update_Control() As Boolean
        Try
            If _Cols.Tables("Control").Rows.Count = 0 Then
                _MsgError = "No hay datos en la tabla de control al actualizar en interfaz tercero"
                Return False
            End If

            _Transaccion_Interfaz.BeginTransaction()

            Dim _DrUpdate = _Cols.Tables("Control").Rows(0)

            Dim Qry As New TUpdate(_Transaccion_Interfaz.Conexion)

            With Qry
                .Table = "CEFA_SELTAVEX_CONTROL"

                If Not IsDBNull(_DrUpdate("Observacion")) And Not IsNothing(_DrUpdate("Observacion")) Then
                    .SetValue("Observacion", New TValue(_DrUpdate("Observacion")))
                End If

                If Not IsDBNull(_DrUpdate("Mensaje_Error")) And Not IsNothing(_DrUpdate("Mensaje_Error")) Then
                    .SetValue("Mensaje_Error", New TValue(_DrUpdate("Mensaje_Error")))
                End If

                If Not IsDBNull(_DrUpdate("Tipo")) And Not IsNothing(_DrUpdate("Tipo")) Then
                    .Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(_DrUpdate("Tipo")))
                End If

                If Not IsDBNull(_DrUpdate("Referencia1")) And Not IsNothing(_DrUpdate("Referencia1")) Then
                    .Where(New TField("Referencia1"), OperadoresFiltros.Igual, New TValue(_DrUpdate("Referencia1")))
                End If

                If Not IsDBNull(_DrUpdate("Referencia2")) And Not IsNothing(_DrUpdate("Referencia2")) Then
                    .Where(New TField("Referencia2"), OperadoresFiltros.Igual, New TValue(_DrUpdate("Referencia2")))
                End If

                If Not IsDBNull(_DrUpdate("Referencia3")) And Not IsNothing(_DrUpdate("Referencia3")) Then
                    .Where(New TField("Referencia3"), OperadoresFiltros.Igual, New TValue(_DrUpdate("Referencia3")))
                End If

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

            End With

            _Transaccion_Interfaz.Commit()
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion_Interfaz.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes Mensaje_Error onto the delivery lines matching up to six key columns from the first
    ''' "Entrega" row, inside its own interface transaction.
    ''' </summary>
    Public Function Update_Entrega() As Boolean
        Try
            If _Cols.Tables("Entrega").Rows.Count = 0 Then
                _MsgError = "No hay datos en la tabla de entrega al actualizar en interfaz tercero"
                Return False
            End If

            _Transaccion_Interfaz.BeginTransaction()

            Dim _DrUpdate = _Cols.Tables("Entrega").Rows(0)

            Dim Qry As New TUpdate(_Transaccion_Interfaz.Conexion)

            With Qry
                .Table = "CEFA_SELTAVEX_ENV_ENTREGA"

                If Not IsDBNull(_DrUpdate("Mensaje_Error")) And Not IsNothing(_DrUpdate("Mensaje_Error")) Then
                    .SetValue("Mensaje_Error", New TValue(_DrUpdate("Mensaje_Error")))
                End If

                If Not IsDBNull(_DrUpdate("Proveedor")) And Not IsNothing(_DrUpdate("Proveedor")) Then
                    .Where(New TField("Proveedor"), OperadoresFiltros.Igual, New TValue(_DrUpdate("Proveedor")))
                End If

                ' As in List_Entrega, "-1" in Numero_Entrega or Numero_Solicitud means that column
                ' is not used as a key.
                If Not IsDBNull(_DrUpdate("Numero_Entrega")) And _DrUpdate("Numero_Entrega").ToString() <> "-1" Then
                    .Where(New TField("Numero_Entrega"), OperadoresFiltros.Igual, New TValue(_DrUpdate("Numero_Entrega")))
                End If

                If Not IsDBNull(_DrUpdate("Tipo_Pedido")) And Not IsNothing(_DrUpdate("Tipo_Pedido")) Then
                    .Where(New TField("Tipo_Pedido"), OperadoresFiltros.Igual, New TValue(_DrUpdate("Tipo_Pedido")))
                End If

                If Not IsDBNull(_DrUpdate("Numero_Solicitud")) And _DrUpdate("Numero_Solicitud").ToString() <> "-1" Then
                    .Where(New TField("Numero_Solicitud"), OperadoresFiltros.Igual, New TValue(_DrUpdate("Numero_Solicitud")))
                End If

                If Not IsDBNull(_DrUpdate("ID_Producto")) And Not IsNothing(_DrUpdate("ID_Producto")) Then
                    .Where(New TField("ID_Producto"), OperadoresFiltros.Igual, New TValue(_DrUpdate("ID_Producto")))
                End If

                If Not IsDBNull(_DrUpdate("Tipo_Linea")) And Not IsNothing(_DrUpdate("Tipo_Linea")) Then
                    .Where(New TField("Tipo_Linea"), OperadoresFiltros.Igual, New TValue(_DrUpdate("Tipo_Linea")))
                End If

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

            End With

            _Transaccion_Interfaz.Commit()
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion_Interfaz.RollBack()
            Return False
        End Try
    End Function

#End Region

#Region "Metodos Privados"

#Region "Metodos en IF Envio"
    ''' <summary>
    ''' Inserts one control header from the first "Control" row. It neither begins nor commits a
    ''' transaction, so it relies on the caller's open transaction for rollback.
    ''' </summary>
    Private Function Insertar_Control() As Boolean
        Try
            If _Cols.Tables("Control").Rows.Count = 0 Then
                _MsgError = "No hay datos en la tabla de control al insertar en interfaz tercero"
                Return False
            End If

            Dim _DrControl = _Cols.Tables("Control").Rows(0)
            Dim Qry As New TInsert(_Transaccion_Interfaz.Conexion)

            With Qry
                .Table = "CEFA_SELTAVEX_CONTROL"

                ' Tipo and Referencia1 to Referencia3 are always written, with an empty string
                ' standing in for DBNull. Referencia4 onward are written only when present.
                If Not IsNothing(_DrControl("Tipo")) Then
                    If Not IsDBNull(_DrControl("Tipo")) Then
                        .Into("Tipo", New TValue(_DrControl("Tipo")))
                    Else
                        .Into("Tipo", New TValue(""))
                    End If
                Else
                    .Into("Tipo", New TValue(""))
                End If

                If Not IsNothing(_DrControl("Referencia1")) Then
                    If Not IsDBNull(_DrControl("Referencia1")) Then
                        .Into("Referencia1", New TValue(_DrControl("Referencia1")))
                    Else
                        .Into("Referencia1", New TValue(""))
                    End If
                Else
                    .Into("Referencia1", New TValue(""))
                End If

                If Not IsNothing(_DrControl("Referencia2")) Then
                    If Not IsDBNull(_DrControl("Referencia2")) Then
                        .Into("Referencia2", New TValue(_DrControl("Referencia2")))
                    Else
                        .Into("Referencia2", New TValue(""))
                    End If
                Else
                    .Into("Referencia2", New TValue(""))
                End If

                If Not IsNothing(_DrControl("Referencia3")) Then
                    If Not IsDBNull(_DrControl("Referencia3")) Then
                        .Into("Referencia3", New TValue(_DrControl("Referencia3")))
                    Else
                        .Into("Referencia3", New TValue(""))
                    End If

                Else
                    .Into("Referencia3", New TValue(""))

                End If

                If Not IsDBNull(_DrControl("Referencia4")) And Not IsNothing(_DrControl("Referencia4")) Then
                    .Into("Referencia4", New TValue(_DrControl("Referencia4")))
                End If

                If Not IsDBNull(_DrControl("Referencia5")) And Not IsNothing(_DrControl("Referencia5")) Then
                    .Into("Referencia5", New TValue(_DrControl("Referencia5")))
                End If

                ' Counts are converted with CInt, and "-1" means "leave the column out". A value
                ' such as "12" becomes 12, while non-numeric text throws and the Catch returns
                ' False with the conversion error.
                If Not IsDBNull(_DrControl("Cantidad_Lineas")) And _DrControl("Cantidad_Lineas").ToString() <> "-1" Then
                    .Into("Cantidad_Lineas", New TValue(CInt(_DrControl("Cantidad_Lineas"))))
                End If

                If Not IsDBNull(_DrControl("Cantidad_Items")) And _DrControl("Cantidad_Items").ToString() <> "-1" Then
                    .Into("Cantidad_Items", New TValue(CInt(_DrControl("Cantidad_Items"))))
                End If

                If Not IsDBNull(_DrControl("Modo")) And Not IsNothing(_DrControl("Modo")) Then
                    .Into("Modo", New TValue(_DrControl("Modo")))
                End If

                If Not IsDBNull(_DrControl("Observacion")) And Not IsNothing(_DrControl("Observacion")) Then
                    .Into("Observacion", New TValue(_DrControl("Observacion")))
                End If

                If Not IsDBNull(_DrControl("FechaPublicacion")) And Not IsNothing(_DrControl("FechaPublicacion")) Then
                    .Into("FechaPublicacion", New TValue(_DrControl("FechaPublicacion")))
                End If

            End With

            If Qry.Execute Then
                Return True
            Else
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one order line per "Pedido" row, reusing a single TInsert object. It stops at the
    ''' first failed row and returns False; the rows already inserted stay in the caller's
    ''' transaction until the caller rolls back.
    ''' </summary>
    Private Function Insertar_Pedido() As Boolean
        Try
            If _Cols.Tables("Pedido").Rows.Count = 0 Then
                _MsgError = "No hay datos en la tabla de entrega al insertar en interfaz tercero"
                Return False
            End If

            Dim Qry As New TInsert(_Transaccion_Interfaz.Conexion)
            Dim _Secuencia As Integer = 1

            For Each _Dr As DataRow In _Cols.Tables("Pedido").Rows

                With Qry
                    ' Clear runs before the table and columns are set again for each row, so every
                    ' statement is built from the current DataRow's values.
                    .Clear()
                    .Table = "CEFA_SELTAVEX_REC_PEDIDO"

                    If Not IsDBNull(_Dr("Cliente_Sucursal")) And Not IsNothing(_Dr("Cliente_Sucursal")) Then
                        .Into("Cliente_Sucursal", New TValue(_Dr("Cliente_Sucursal")))
                    End If

                    If Not IsDBNull(_Dr("Numero_Solicitud")) And _Dr("Numero_Solicitud").ToString() <> "-1" Then
                        .Into("Numero_Solicitud", New TValue(CInt(_Dr("Numero_Solicitud"))))
                    End If

                    If Not IsDBNull(_Dr("Codigo_Barra")) And Not IsNothing(_Dr("Codigo_Barra")) Then
                        ' The source column Codigo_Barra is written into the interface column
                        ' Id_Producto.
                        .Into("Id_Producto", New TValue(_Dr("Codigo_Barra")))
                    End If

                    If Not IsDBNull(_Dr("Cantidad_Bonificada")) And _Dr("Cantidad_Bonificada").ToString() <> "-1" Then
                        .Into("Cantidad_Bonificada", New TValue(CInt(_Dr("Cantidad_Bonificada"))))
                    End If

                    If Not IsDBNull(_Dr("Cantidad_Solicitada")) And _Dr("Cantidad_Solicitada").ToString() <> "-1" Then
                        .Into("Cantidad_Solicitada", New TValue(CInt(_Dr("Cantidad_Solicitada"))))
                    End If

                    If Not IsDBNull(_Dr("ID_Proveedor")) And Not IsNothing(_Dr("ID_Proveedor")) Then
                        .Into("ID_Proveedor", New TValue(_Dr("ID_Proveedor")))
                    End If

                End With


                If Qry.Execute() Then
                    _Secuencia += 1
                    ' The message is reset after each successful row, so a run where every line
                    ' succeeds ends with an empty _MsgError.
                    _MsgError = ""
                Else
                    _MsgError = Qry.MSG_Error
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Metodos en IF Recepcion"

    ''' <summary>
    ''' Inserts one return line per "Devolucion" row with the same loop and stop-on-first-failure
    ''' rule as Insertar_Pedido. ID_Farmacia, Numero_Devolucion and Cantidad are converted with CInt
    ''' and omitted when "-1".
    ''' </summary>
    Private Function Insertar_Devolucion() As Boolean

        Try
            If _Cols.Tables("Devolucion").Rows.Count = 0 Then
                _MsgError = "No hay datos en la tabla de devolución al insertar en interfaz tercero"
                Return False
            End If

            Dim Qry As New TInsert(_Transaccion_Interfaz.Conexion)
            Dim _Secuencia As Integer = 1

            For Each _srDevolucion As DataRow In _Cols.Tables("Devolucion").Rows
                With Qry
                    .Clear()
                    .Table = "CEFA_SELTAVEX_REC_DEVOLUCION"

                    If Not IsDBNull(_srDevolucion("ID_Farmacia")) And _srDevolucion("ID_Farmacia").ToString() <> "-1" Then
                        .Into("ID_Farmacia", New TValue(CInt(_srDevolucion("ID_Farmacia"))))
                    End If

                    If Not IsDBNull(_srDevolucion("Tipo")) And Not IsNothing(_srDevolucion("Tipo")) Then
                        .Into("Tipo", New TValue(_srDevolucion("Tipo")))
                    End If

                    If Not IsDBNull(_srDevolucion("Numero_Devolucion")) And _srDevolucion("Numero_Devolucion").ToString() <> "-1" Then
                        .Into("Numero_Devolucion", New TValue(CInt(_srDevolucion("Numero_Devolucion"))))
                    End If

                    If Not IsDBNull(_srDevolucion("ID_Producto")) And Not IsNothing(_srDevolucion("ID_Producto")) Then
                        .Into("ID_Producto", New TValue(_srDevolucion("ID_Producto")))
                    End If

                    If Not IsDBNull(_srDevolucion("Cantidad")) And _srDevolucion("Cantidad").ToString() <> "-1" Then
                        .Into("Cantidad", New TValue(CInt(_srDevolucion("Cantidad"))))
                    End If

                    If Not IsDBNull(_srDevolucion("Observacion")) And Not IsNothing(_srDevolucion("Observacion")) Then
                        .Into("Observacion", New TValue(_srDevolucion("Observacion")))
                    End If

                End With

                If Qry.Execute() Then
                    _Secuencia += 1
                    _MsgError = String.Empty
                Else
                    _MsgError = Qry.MSG_Error
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes delivery lines by mapping the control references onto delivery columns: Referencia1
    ''' to ID_Farmacia, Referencia2 to Numero_Entrega, Referencia3 to Numero_Solicitud and
    ''' Referencia4 to Tipo_Pedido. It runs inside Remove_Control_Entrega's transaction and does not
    ''' commit.
    ''' </summary>
    Private Function Borrar_Entrega(ByVal pDrControl As DataRow) As Boolean
        Try
            Dim Qry As New TDelete(_Transaccion_Interfaz.Conexion)

            With Qry
                .Table = "CEFA_SELTAVEX_ENV_ENTREGA"

                If Not IsDBNull(pDrControl("Referencia1")) And Not IsNothing(pDrControl("Referencia1")) Then
                    .Where(New TField("ID_Farmacia"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia1")))
                End If

                If Not IsDBNull(pDrControl("Referencia2")) And Not IsNothing(pDrControl("Referencia2")) Then
                    .Where(New TField("Numero_Entrega"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia2")))
                End If

                If Not IsDBNull(pDrControl("Referencia3")) And Not IsNothing(pDrControl("Referencia3")) Then
                    .Where(New TField("Numero_Solicitud"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia3")))
                End If

                If Not IsDBNull(pDrControl("Referencia4")) And Not IsNothing(pDrControl("Referencia4")) Then
                    .Where(New TField("Tipo_Pedido"), OperadoresFiltros.Igual, New TValue(pDrControl("Referencia4")))
                End If

                If Not Qry.Execute Then
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Metodos de verificacion"
    ''' <summary>
    ''' Builds the interface connection string from the local branch parameters and the supplied
    ''' credentials, tests it, and only then creates _Transaccion_Interfaz. Each exit sets both
    ''' state flags, giving the three states described at the fields.
    ''' </summary>
    Private Function ValidaConexion(ByVal pCredenciales As CredencialesOracle) As Boolean
        Dim Parametros = New TParametrosSucursal(_Transaccion.Conexion)

        Dim StrConexion As String = Parametros.CrearStrConexionInterfazCedi_Oracle(pCredenciales.User_CEFA, pCredenciales.Password_CEFA, pCredenciales.DataSource, _ConexionTimeOut)

        'Si el parámetro StrConexion tiene valor vacío, ocurrió un error al crear la cadena de conexión
        If StrConexion = String.Empty Then
            _MsgError = Parametros.MSG_Error
            ' Aplica_Interfaz stays True so callers can tell a configuration error apart from an
            ' interface that is switched off.
            _Aplica_Interfaz = True
            _Conexion_Valida = False
            Return False
        End If

        'Si el parámetro StrConexion tiene valor "NO", entonces el parámetro xml 116 tiene valor "NO", por lo que no aplica el proceso de la interfaz
        If StrConexion = "NO" Then
            _Aplica_Interfaz = False
            _Conexion_Valida = False
            Return False
        End If

        If Not Parametros.ValidarConexionInterfazCedi_Oracle(StrConexion) Then
            ' Any error text containing "Conexion=" is replaced by a fixed message instead of
            ' being copied into _MsgError.
            If Parametros.MSG_Error.Contains("Conexion=") Then
                _MsgError = " No se pudo establecer conexión con interfaz tercero."
            Else
                _MsgError = Parametros.MSG_Error
            End If

            _Aplica_Interfaz = True
            _Conexion_Valida = False
            Return False
        End If

        _Aplica_Interfaz = True
        _Conexion_Valida = True
        ' The transaction is named by the text of the Interfaz_CEDI enum value and opened on the
        ' validated string. This is the only place it is assigned.
        _Transaccion_Interfaz = New TTransaction(GalvoVel.Interfaz_CEDI.ToString(), StrConexion)

        Return True
    End Function

    ''' <summary>
    ''' Returns True when the document in the first "Control" row already exists, either in a
    ''' document table or as a matching control row. False covers both "not found" and a failed
    ''' query, and callers tell them apart by whether _MsgError is empty, which is why it is reset
    ''' first.
    ''' </summary>
    Private Function ObtenerPedidoProcesado() As Boolean
        Try
            _MsgError = String.Empty
            'Verifica si la orden ya fue recibida en la base "CEFA_SELTAVEX_CONTROL"
            Dim _DrData = _Cols.Tables("Control").Rows(0)
            Dim _Orden As String = String.Empty
            Dim Qry As New TQuery(_Transaccion_Interfaz.Conexion)

            'Pedido
            If _DrData("Referencia1") = "0" Then
                _Orden = "T-" & _DrData("Referencia2")

                With Qry
                    .Selected(New TField("ID_DOCUMENTO"))
                    .From(New TFrom("CEFA_SELTAVEX_DOCUMENTO_PO", True))
                    .Where(New TField("CODIGO_SUCURSAL"), OperadoresFiltros.Igual, New TValue(_DrData("Referencia1")))
                    .Where(New TField("NUMERO"), OperadoresFiltros.Igual, New TValue(_Orden))
                End With
            Else 'Devolucion
                ' For a devolucion the number joins Referencia2 and Referencia3 with a dash, so
                ' "12" and "340" become "12-340", searched in CEFA_SELTAVEX_DOCUMENTO.
                _Orden = _DrData("Referencia2") & "-" & _DrData("Referencia3")

                With Qry
                    .Selected(New TField("ID_DOCUMENTO"))
                    .From(New TFrom("CEFA_SELTAVEX_DOCUMENTO", True))
                    .Where(New TField("CODIGO_SUCURSAL"), OperadoresFiltros.Igual, New TValue(_DrData("Referencia1")))
                    .Where(New TField("NUMERO"), OperadoresFiltros.Igual, New TValue(_Orden))
                End With
            End If


            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    Return True
                Else
                    'Busca en la tabla control si ya fue recibida
                    With Qry
                        ' The same query object is cleared and reused. The second lookup searches
                        ' the control table for a row with the same Tipo, Referencia1, Referencia2
                        ' and Modo, adding Referencia3 and Referencia4 only when they are
                        ' non-empty.
                        .Clear()
                        .Selected(New TField("REFERENCIA1"))
                        .From(New TFrom("CEFA_SELTAVEX_CONTROL", True))
                        .Where(New TField("TIPO"), OperadoresFiltros.Igual, New TValue(_DrData("Tipo")))
                        .Where(New TField("REFERENCIA1"), OperadoresFiltros.Igual, New TValue(_DrData("Referencia1")))
                        .Where(New TField("REFERENCIA2"), OperadoresFiltros.Igual, New TValue(_DrData("Referencia2")))
                        If Not IsDBNull(_DrData("Referencia3")) AndAlso _DrData("Referencia3").ToString() <> "" Then
                            .Where(New TField("REFERENCIA3"), OperadoresFiltros.Igual, New TValue(_DrData("Referencia3")))
                        End If

                        If Not IsDBNull(_DrData("Referencia4")) AndAlso _DrData("Referencia4").ToString() <> "" Then
                            .Where(New TField("REFERENCIA4"), OperadoresFiltros.Igual, New TValue(_DrData("Referencia4")))
                        End If

                        .Where(New TField("MODO"), OperadoresFiltros.Igual, New TValue(_DrData("Modo")))
                    End With

                    If Qry.Open Then
                        If Qry.RowCount > 0 Then
                            _Eof = False
                            Return True
                        Else
                            ' Only this path returns False with _MsgError still empty, the case
                            ' the send methods treat as "not yet processed".
                            _Eof = True
                            Return False
                        End If

                    Else
                        _MsgError = Qry.MSG_Error
                        Return False
                    End If
                End If

            Else
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


#End Region
#End Region

End Class
