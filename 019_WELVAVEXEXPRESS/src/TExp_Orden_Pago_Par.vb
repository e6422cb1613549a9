' Reads and updates payment rows of Exp_Orden_Pago_Par using the keys held in _Cols. Both list
' methods run the shared Listar, which filters by company and cost centre, by order only when
' Orden_Id is above zero, and by card for the references listing. Modificar_Totales writes two
' totals to the one payment its five keys name. Failures go to _MsgError and are logged with
' Save_Msg under the public method's name.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

''' <summary>
''' Reads payments of paired express orders (Exp_Orden_Pago_Par), as TExp_Orden_Pago does for
''' Exp_Orden_Pago. _Cols carries the key values in.
''' </summary>
Public Class TExp_Orden_Pago_Par
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the filter keys for listing, and the keys plus the new totals for Modificar_Totales;
    ''' listing builds new records and never changes it.
    ''' </summary>
    Dim _Cols As TRegExp_Orden_Pago_Par = New TRegExp_Orden_Pago_Par
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegExp_Orden_Pago_Par
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegExp_Orden_Pago_Par)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Lists the payments of one company and cost centre, optionally narrowed to one order. Returns
    ''' an empty list when none match and Nothing on failure.
    ''' </summary>
    Public Function Lista() As List(Of TRegExp_Orden_Pago_Par)
        Return Listar(False, "Lista")
    End Function

    ''' <summary>
    ''' Lists the payments of the order in _Cols made with a card (Tarjeta_id set), with their
    ''' references (number, approval).
    ''' </summary>
    Public Function Lista_Referencias_Tarjetas() As List(Of TRegExp_Orden_Pago_Par)
        Return Listar(True, "Lista_Referencias_Tarjetas")
    End Function

    ''' <summary>
    ''' Writes Pago_Total and Pago_Total_Moneda from Col to the payment that matches the five keys in Col.
    ''' </summary>
    Public Function Modificar_Totales() As Boolean
        ' A failed Execute and a thrown exception both end in False with the message in _MsgError.
        ' Pago_Total and Pago_Total_Moneda are written exactly as they stand in Col, so they must
        ' be set before the call.
        Try
            Dim oDatos As New TUpdate(_Transaccion.Conexion)
            With oDatos
                .Table = "Exp_Orden_Pago_Par"
                .SetValue("Pago_Total", _Cols.Pago_Total)
                .SetValue("Pago_Total_Moneda", _Cols.Pago_Total_Moneda)
                .Where("Emp_Id", _Cols.Emp_Id)
                .Where("CC_Id", _Cols.CC_Id)
                .Where("Orden_Id", _Cols.Orden_Id)
                .Where("Tipo_Id", _Cols.Tipo_Id)
                .Where("Pago_Id", _Cols.Pago_Id)
                If .Execute() Then Return True
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Modificar_Totales")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modificar_Totales")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' pMetodo only names the caller in the logged message, so each public list method logs under
    ''' its own name.
    ''' </summary>
    Private Function Listar(ByVal pSoloTarjetas As Boolean, ByVal pMetodo As String) As List(Of TRegExp_Orden_Pago_Par)
        ' Stays Nothing when Open fails or anything throws, so callers can tell an error (Nothing)
        ' from no matching payments (an empty list).
        Dim Lst As List(Of TRegExp_Orden_Pago_Par) = Nothing
        Try
            Dim Qry As TQuery = New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("A", "*"))
                .From(New TFrom("Exp_Orden_Pago_Par", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' With Orden_Id at 0 or below, the order filter is dropped. For example, Emp_Id 1,
                ' CC_Id 2 and Orden_Id 0 list every payment of that company and cost centre, and
                ' Lista_Referencias_Tarjetas then lists the card payments of the whole cost
                ' centre.
                If _Cols.Orden_Id > 0 Then .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
                ' Card payments are picked out by a Tarjeta_id other than 0.
                If pSoloTarjetas Then .Where(New TField("A", "Tarjeta_id"), OperadoresFiltros.diferente, New TValue(0))
            End With

            If Qry.Open Then
                ' Each column value is converted to its property's type on assignment. A value
                ' that does not convert throws, and the Catch then returns Nothing instead of a
                ' partial list.
                Lst = (From DtRow As DataRow In Qry.Data.Rows
                       Select New TRegExp_Orden_Pago_Par With {.Emp_Id = DtRow("Emp_Id"),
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
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, pMetodo)
                _MsgError = Qry.MSG_Error
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, pMetodo)
            _MsgError = ex.Message
            Lst = Nothing
        End Try
        Return Lst
    End Function

End Class
