' Stores and reads the links between a sales discount and a trade brand in table
' Descuento_Venta_Marca_Comercial, keyed by company, discount and brand ids held in _Cols and
' exposed as Col. Callers fill Col and then call Insert, Remove or ListKey. ListKey puts the
' matching row into the inherited _Data and copies it back into _Cols through Record_Load. Remove
' relies on that lookup to get the row's Consecutivo, which it writes to the deletion log after a
' delete that hits a row. Each public data method catches failures, logs them with Save_Msg under
' its own name, keeps the text in _MsgError and returns False or Nothing instead of throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL

Public Class TDescuentoVentaMarcaComercial
    Inherits TManagerTable
    ''' <summary>
    ''' Holds the key values used by every query, and also receives the loaded row; replacing it
    ''' through Col changes which row later calls address.
    ''' </summary>
    Private _Cols As New TRegDescuentoVentaMarcaComercial
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub
    Public Property Col As TRegDescuentoVentaMarcaComercial
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegDescuentoVentaMarcaComercial)
            Me._Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim _Q As New TInsert(_Transaccion.Conexion)
            With _Q
                .Table = "Descuento_Venta_Marca_Comercial"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Descuento_Id", New TValue(_Cols.Descuento_Id))
                .Into("Marca_Comercial_Id", New TValue(_Cols.Marca_Comercial_Id))
                ' The timestamp is passed as a TField expression rather than a TValue, so the
                ' database server's Getdate() supplies the time, not the client clock.
                .Into("Descuento_Fec_Actualizacion", New TField("Getdate()"))
                ' Throwing here sends a failed execute through the same Catch block that logs and
                ' stores the error.
                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' Loads the stored Consecutivo into _Cols before the delete, because the row is gone
            ' afterwards and the log entry below needs it.
            ListKey()
            Dim _Q As New TDelete(_Transaccion.Conexion)
            With _Q
                .Table = "Descuento_Venta_Marca_Comercial"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
                .Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Comercial_Id))
                If Not .Execute Then Throw New Exception(.MSG_Error)

                ' A delete that matches nothing still succeeds, but it writes no log entry.
                If .RowAfected > 0 Then
                    Dim _Bit As New TBitTablaBorrar(_Transaccion.Conexion)
                    _Bit.Col.Tabla_Nombre = "Descuento_Venta_Marca_Comercial"
                    _Bit.Col.Consecutivo = _Cols.Consecutivo
                    ' A failed log insert is turned into an exception, so Remove returns False
                    ' even though the row was already deleted.
                    If Not _Bit.Insert Then Throw New Exception(_Bit.MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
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
                .Selected(New TField("A", "Marca_Comercial_Id"))
                .Selected(New TField("A", "Consecutivo"))
                .From(New TFrom("Descuento_Venta_Marca_Comercial", "A"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
                .Where(New TField("A", "Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Comercial_Id))

                If Not .Open Then Throw New Exception(.MSG_Error)
                ' On a match, any earlier contents of _Data are cleared, so Record_Load always
                ' reads this query's table at index 0.
                If .RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' With no match, the key fields are reset, and _Eof plus "No hay datos" tell
                    ' the caller why False came back.
                    _Cols.Initialize()
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters by Param.Empresa and Param.Id, not by _Cols, and returns one record per brand linked
    ''' to that discount. Consecutivo is not selected, so those records lack it. No rows gives an
    ''' empty list, and a failed query gives Nothing.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegDescuentoVentaMarcaComercial)
        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            Dim _Tabla As New List(Of TRegDescuentoVentaMarcaComercial)
            With _Q
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Marca_Comercial_Id"))
                .From(New TFrom("Descuento_Venta_Marca_Comercial", "A"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Tabla = (From A In .Data.Rows
                               Select New TRegDescuentoVentaMarcaComercial With {
                                   .Emp_Id = A("Emp_ID"),
                                   .Descuento_Id = A("Descuento_ID"),
                                   .Marca_Comercial_Id = A("Marca_Comercial_Id")
                           }).ToList
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "Lista")
                    _MsgError = .MSG_Error
                    _Tabla = Nothing
                End If
                Return _Tabla
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' No identity is generated: all three key columns come from the caller through Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Expects _Data to hold at least one row in its first table, as ListKey ensures before calling
    ''' it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Descuento_Id = .Item("Descuento_Id")
            _Cols.Marca_Comercial_Id = .Item("Marca_Comercial_Id")
            _Cols.Consecutivo = .Item("Consecutivo")
        End With

    End Sub

   
End Class
