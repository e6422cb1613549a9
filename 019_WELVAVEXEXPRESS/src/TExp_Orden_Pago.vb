' Reads payment rows of the Exp_Orden_Pago table for one company and cost-centre through the
' TQuery builder and exposes them as TRegExp_Orden_Pago records. The Col record holds the filter
' values that callers set before querying. ListKey fetches a single payment by its five key
' columns, copies the query table into _Data and calls Record_Load, which writes the first row
' back into that same Col instance. Lista builds and returns a separate list of new records
' instead, so it leaves Col as it was. Both record failures by logging through Save_Msg and
' setting _MsgError rather than throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TExp_Orden_Pago
    Inherits TManagerTable

    ''' <summary>
    ''' Shared between callers and the queries: its key fields are read as WHERE values, and
    ''' ListKey's Record_Load or its empty-result branch overwrites them.
    ''' </summary>
    Dim _Cols As TRegExp_Orden_Pago = New TRegExp_Orden_Pago
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Assigning a different instance here changes both which filter values the next query uses and
    ''' which object ListKey fills.
    ''' </summary>
    Public Property Col As TRegExp_Orden_Pago
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegExp_Orden_Pago)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Function Modify() As Boolean
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Filters on all five key columns, so at most the combination Emp_Id, Orden_Id, CC_Id, Tipo_Id
    ''' and Pago_Id of Col decides the result; returns True only when at least one row came back and
    ''' was loaded.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As TQuery = New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "CC_Id"))
            Qry.Selected(New TField("A", "Orden_Id"))
            Qry.Selected(New TField("A", "Tipo_Id"))

            Qry.Selected(New TField("A", "Pago_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Pago_Fecha"))
            Qry.Selected(New TField("A", "Pago_Numero"))
            Qry.Selected(New TField("A", "Pago_Descripcion"))
            Qry.Selected(New TField("A", "Pago_Aprovacion"))
            Qry.Selected(New TField("A", "Banco_Id"))
            Qry.Selected(New TField("A", "MonederoTarj_Id"))
            Qry.Selected(New TField("A", "Moneda_Id"))
            Qry.Selected(New TField("A", "Tarjeta_id"))
            Qry.Selected(New TField("A", "Pago_Total"))
            Qry.Selected(New TField("A", "Pago_Total_Moneda"))
            Qry.Selected(New TField("A", "Pago_Total_Tipo_Cambio"))
            Qry.Selected(New TField("A", "Pago_Suc_Ref"))
            Qry.Selected(New TField("A", "Pago_Caj_Ref"))
            Qry.Selected(New TField("A", "Pago_Fac_Ref"))
            Qry.Selected(New TField("A", "Pago_Fecha_Vencimiento"))
            Qry.Selected(New TField("A", "Pago_Cupon_Automatico"))

            Qry.From(New TFrom("Exp_Orden_Pago", "A", True))

            ' Each Where call adds an equality filter on the current Col value, so the key fields
            ' must be set before calling.
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            Qry.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            Qry.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            Qry.Where(New TField("A", "Pago_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pago_Id))

            If Qry.Open Then
                ' With more than one matching row, Record_Load still reads only Rows(0).
                If Qry.RowCount > 0 Then
                    Me._Eof = False
                    'cargar datos al la tabla en ram 
                    Clear()
                    ' Record_Load reads _Data.Tables(0), so the query's table is added right
                    ' before that call.
                    _Data.Tables.Add(Qry.Data)
                    Record_Load()
                    Return True
                Else
                    ' On no rows, Col is reset through Initialize, so the key values the caller
                    ' set are no longer there after a failed lookup.
                    Me._Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' When the query cannot open, Col keeps the caller's values and _Eof is left
                ' untouched.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKey")
                _MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' This also catches conversion errors raised inside Record_Load, turning them into a
            ' False result with the message in _MsgError.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Unlike ListKey, filters only on Emp_Id, CC_Id and, optionally, Orden_Id; Tipo_Id and Pago_Id
    ''' in Col are ignored.
    ''' </summary>
    Public Function Lista() As List(Of TRegExp_Orden_Pago)
        ' Callers can tell outcomes apart: Nothing means the query or mapping failed, an empty
        ' list means it ran but matched nothing.
        Dim Lst As List(Of TRegExp_Orden_Pago) = Nothing
        Try
            Dim Qry As TQuery = New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Tipo_Id"))
                .Selected(New TField("A", "Pago_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Pago_Fecha"))
                .Selected(New TField("A", "Pago_Numero"))
                .Selected(New TField("A", "Pago_Descripcion"))
                .Selected(New TField("A", "Pago_Aprovacion"))
                .Selected(New TField("A", "Banco_Id"))
                .Selected(New TField("A", "MonederoTarj_Id"))
                .Selected(New TField("A", "Moneda_Id"))
                .Selected(New TField("A", "Tarjeta_id"))
                .Selected(New TField("A", "Pago_Total"))
                .Selected(New TField("A", "Pago_Total_Moneda"))
                .Selected(New TField("A", "Pago_Total_Tipo_Cambio"))
                .Selected(New TField("A", "Pago_Suc_Ref"))
                .Selected(New TField("A", "Pago_Caj_Ref"))
                .Selected(New TField("A", "Pago_Fac_Ref"))
                .Selected(New TField("A", "Pago_Fecha_Vencimiento"))
                .Selected(New TField("A", "Pago_Cupon_Automatico"))

                .From(New TFrom("Exp_Orden_Pago", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' An Orden_Id of zero or less drops this filter, so every order of the company and
                ' cost-centre is returned; for example Orden_Id = 0 with Emp_Id = 1 and CC_Id = 3
                ' lists all payments for company 1, cost-centre 3.
                If _Cols.Orden_Id > 0 Then .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            End With

            If Qry.Open Then
                If Qry.Data.Rows.Count > 0 Then

                    ' Each row becomes a new record built with an object initializer, so the
                    ' results are independent of Col and of one another.
                    Lst = (From DtRow In Qry.Data.Rows
                           Select New TRegExp_Orden_Pago With {.Emp_Id = DtRow("Emp_Id"),
                           .Orden_Id = DtRow("Orden_Id"),
                           .CC_Id = DtRow("CC_Id"),
                           .Tipo_Id = DtRow("Tipo_Id"),
                           .Pago_Id = DtRow("Pago_Id"),
                           .Suc_Id = DtRow("Suc_Id"),
                           .Pago_Fecha = DtRow("Pago_Fecha"),
                           .Pago_Numero = DtRow("Pago_Numero"),
                           .Pago_Descripcion = DtRow("Pago_Descripcion"),
                           .Pago_Aprovacion = DtRow("Pago_Aprovacion"),
                           .Moneda_Id = DtRow("Moneda_Id"),
                           .Banco_Id = DtRow("Banco_Id"),
                           .MonederoTarj_Id = DtRow("MonederoTarj_Id"),
                           .Tarjeta_id = DtRow("Tarjeta_id"),
                           .Pago_Total = DtRow("Pago_Total"),
                           .Pago_Total_Moneda = DtRow("Pago_Total_Moneda"),
                           .Pago_Total_Tipo_Cambio = DtRow("Pago_Total_Tipo_Cambio"),
                           .Pago_Suc_Ref = DtRow("Pago_Suc_Ref"),
                           .Pago_Caj_Ref = DtRow("Pago_Caj_Ref"),
                           .Pago_Fac_Ref = DtRow("Pago_Fac_Ref"),
                           .Pago_Fecha_Vencimiento = DtRow("Pago_Fecha_Vencimiento"),
                           .Pago_Cupon_Automatico = DtRow("Pago_Cupon_Automatico")
                       }).ToList
                Else
                    ' An empty list rather than Nothing, keeping Nothing reserved for errors.
                    Lst = New List(Of TRegExp_Orden_Pago)
                End If
            Else
                ' The error path mirrors ListKey: log the query's message with the method name,
                ' copy it into _MsgError and return Nothing.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Lista")
                _MsgError = Qry.MSG_Error
                Lst = Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Lst = Nothing
        End Try
        Return Lst
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Called from ListKey only after a non-empty result was added to _Data, which is the
    ''' precondition for the Rows(0) access below.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize first so Col does not carry values from an earlier record in any field this
        ' method leaves unassigned.
        _Cols.Initialize()
        Dim Dtrw As DataRow

        Dtrw = _Data.Tables(0).Rows(0)
        ' Each column is assigned through implicit conversion from the row's Object value; a value
        ' that cannot convert to the property's type raises an exception that ListKey's Catch
        ' handles.
        _Cols.Emp_Id = Dtrw("Emp_Id")
        _Cols.Orden_Id = Dtrw("Orden_Id")
        _Cols.CC_Id = Dtrw("CC_Id")
        _Cols.Tipo_Id = Dtrw("Tipo_Id")

        _Cols.Pago_Id = Dtrw("Pago_Id")
        _Cols.Suc_Id = Dtrw("Suc_Id")
        _Cols.Pago_Fecha = Dtrw("Pago_Fecha")
        _Cols.Pago_Numero = Dtrw("Pago_Numero")

        _Cols.Pago_Descripcion = Dtrw("Pago_Descripcion")
        _Cols.Pago_Aprovacion = Dtrw("Pago_Aprovacion")
        _Cols.Moneda_Id = Dtrw("Moneda_Id")
        _Cols.Banco_Id = Dtrw("Banco_Id")

        _Cols.MonederoTarj_Id = Dtrw("MonederoTarj_Id")
        _Cols.Tarjeta_id = Dtrw("Tarjeta_id")
        _Cols.Pago_Total = Dtrw("Pago_Total")
        _Cols.Pago_Total_Moneda = Dtrw("Pago_Total_Moneda")

        _Cols.Pago_Total_Tipo_Cambio = Dtrw("Pago_Total_Tipo_Cambio")
        _Cols.Pago_Suc_Ref = Dtrw("Pago_Suc_Ref")
        _Cols.Pago_Caj_Ref = Dtrw("Pago_Caj_Ref")
        _Cols.Pago_Fac_Ref = Dtrw("Pago_Fac_Ref")

        _Cols.Pago_Fecha_Vencimiento = Dtrw("Pago_Fecha_Vencimiento")
        _Cols.Pago_Cupon_Automatico = Dtrw("Pago_Cupon_Automatico")

        ' Releases only this local reference; the row stays in _Data.
        Dtrw = Nothing
    End Sub

End Class
