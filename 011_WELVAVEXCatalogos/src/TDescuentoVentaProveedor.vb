' Stores and reads the links between a sales discount and a provider in table
' Descuento_Venta_Proveedor. The keys are company, discount and provider, held in _Cols and
' exposed as Col. The property Proveedor_Id maps to column Prov_Id throughout. Callers set the
' keys in Col, then call Insert, Remove or ListKey to act on one link, or List and Lista to fetch
' every provider of the discount. ListKey and List put query results into the inherited _Data;
' only ListKey copies a row back into _Cols through Record_Load. When a query object fails, the
' error is logged under the method's name; caught exceptions are logged under ex.Source, and
' either way the message stays in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Public Class TDescuentoVentaProveedor
    Inherits TManagerTable
    ''' <summary>
    ''' Supplies the filter values for every query here, including List and Lista, and receives the
    ''' row that ListKey loads.
    ''' </summary>
    Private _Cols As New TRegDescuentoVentaProveedor
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub
    Public Property Col As TRegDescuentoVentaProveedor
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegDescuentoVentaProveedor)
            Me._Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim _Q As New TInsert(_Transaccion.Conexion)
            With _Q
                .Table = "Descuento_Venta_Proveedor"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Descuento_Id", New TValue(_Cols.Descuento_Id))
                .Into("Prov_Id", New TValue(_Cols.Proveedor_Id))
                ' The update time comes from the client clock through Now, not from the database
                ' server.
                .Into("Descuento_Fec_Actualizacion", New TValue(Now))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, _Q.MSG_Error, "Insert")
                    _MsgError = _Q.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim _Q As New TUpdate(_Transaccion.Conexion)
            With _Q
                .Table = "Descuento_Venta_Proveedor"
                ' Matches the row by the same three key columns that Remove and ListKey use.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proveedor_Id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, _Q.MSG_Error, "Modify")
                    _MsgError = _Q.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim _Q As New TDelete(_Transaccion.Conexion)
            With _Q
                .Table = "Descuento_Venta_Proveedor"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proveedor_Id))
                ' Returns True whenever the delete executes, even if no row matched the three
                ' keys.
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, _Q.MSG_Error, "Remove")
                    _MsgError = _Q.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            With _Q
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .From(New TFrom("Descuento_Venta_Proveedor", "A"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
                .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proveedor_Id))
                ' A failed Open is handled here without an exception: it is logged under "ListKey"
                ' and False is returned.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Me.Clear()
                        _Data.Tables.Add(.Data)
                        ' Clearing _Data before adding the new table keeps the result at index 0,
                        ' which is where Record_Load reads.
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' With no match, the key fields in _Cols are reset, so the caller must set
                        ' them again before the next call.
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, _Q.MSG_Error, "ListKey")
                    _MsgError = _Q.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The filter values come from _Cols, and Param is not read. The result rows stay in _Data for
    ''' the caller, while _Cols is reset instead of loaded.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            With _Q
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .From(New TFrom("Descuento_Venta_Proveedor", "A"))
                .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
                .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proveedor_Id))
                
                If Not .Open Then
                    Save_Msg(Me, _Q.MSG_Error, "List")
                    _MsgError = _Q.MSG_Error
                    Return False
                Else
                    ' _Eof is True when no row matched, yet the method still returns True, because
                    ' the query itself succeeded.
                    _Eof = (.RowCount <= 0)
                    Me.Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Filters only by Emp_Id and Descuento_Id from _Cols, so it lists every provider of the
    ''' discount. For example, with keys 1 and 5 and links to providers 10 and 20, it returns two
    ''' records. No rows gives an empty list.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegDescuentoVentaProveedor)
        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            Dim _Tabla As New List(Of TRegDescuentoVentaProveedor)
            With _Q
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .From(New TFrom("Descuento_Venta_Proveedor", "A"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Tabla = (From A In .Data.Rows
                               Select New TRegDescuentoVentaProveedor With {
                                   .Emp_Id = A("Emp_ID"),
                                   .Descuento_Id = A("Descuento_ID"),
                                   .Proveedor_Id = A("Prov_Id")
                           }).ToList
                    End If
                Else
                    ' A failed Open returns Nothing without logging or setting _MsgError, unlike
                    ' the other methods.
                    _Tabla = Nothing
                End If
                Return _Tabla
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads the first row of the first table in _Data; ListKey only calls it after confirming that
    ''' at least one row exists.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Descuento_Id = .Item("Descuento_Id")
            ' The provider key is read from column Prov_Id into the property Proveedor_Id.
            _Cols.Proveedor_Id = .Item("Prov_Id")
        End With
    End Sub

    ''' <summary>
    ''' Returns a fixed 1; the keys for this table come from the caller through Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
