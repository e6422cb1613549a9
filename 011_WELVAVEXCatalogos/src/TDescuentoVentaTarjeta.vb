' Writes and reads the per-card rows of a sales discount in Descuento_Venta_Tarjetas through the
' TInsert, TUpdate, TDelete and TQuery builders. Every builder is made on the inherited
' _Transaccion.Conexion. Callers fill Col with the key, plus the percentage for writes, and then
' call Insert, Modify, Remove or Lista. Each method reads _Cols only when it runs, so Col must be
' set first. No method lets an exception out: failures are logged through Save_Msg, the text is
' left in _MsgError, and the answer is False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Table manager for Descuento_Venta_Tarjetas: the cards a sales discount applies to, each with its
''' own percentage (Tarjeta_Porc_Desc, which invoicing reads when the customer pays with that card).
''' Rows are keyed by Emp_Id, Descuento_Id and Tarjeta_Id.
''' </summary>
Public Class TDescuentoVentaTarjeta
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The current row. Every method builds its statement from this object at call time, and Lista
    ''' returns new records rather than filling it.
    ''' </summary>
    Private _Cols As New TRegDescuentoVentaTarjeta

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegDescuentoVentaTarjeta
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegDescuentoVentaTarjeta)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' The insert writes all three key columns with the percentage, so Col must hold the
            ' full key before the call.
            Dim Tabla As New TInsert(_Transaccion.Conexion)
            Tabla.Table = "Descuento_Venta_Tarjetas"
            Tabla.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Tabla.Into("Descuento_Id", New TValue(_Cols.Descuento_Id))
            Tabla.Into("Tarjeta_Id", New TValue(_Cols.Tarjeta_Id))
            Tabla.Into("Tarjeta_Porc_Desc", New TValue(_Cols.Porcentaje))
            ' The update stamp comes from the local clock (Now) at call time, not from the
            ' database; Modify stamps the row the same way.
            Tabla.Into("Descuento_Fec_Actualizacion", New TValue(Now))
            ' A False from Execute is reported through MSG_Error, not as an exception. The Catch
            ' below only sees exceptions raised while building or running the statement.
            If Tabla.Execute Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Insert")
            _MsgError = Tabla.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes the percentage of the card row named by Col.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Tabla As New TUpdate(_Transaccion.Conexion)
            Tabla.Table = "Descuento_Venta_Tarjetas"
            ' Only the percentage and the stamp are set. The three key columns appear only in the
            ' Where, so this method cannot move a percentage to another card.
            Tabla.SetValue("Tarjeta_Porc_Desc", New TValue(_Cols.Porcentaje))
            Tabla.SetValue("Descuento_Fec_Actualizacion", New TValue(Now))
            ' Company, discount and card together name a single card row, which Insert writes with
            ' the same three columns.
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
            Tabla.Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Id))
            If Tabla.Execute Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Modify")
            _MsgError = Tabla.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Tabla As New TDelete(_Transaccion.Conexion)
            Tabla.Table = "Descuento_Venta_Tarjetas"
            ' The delete uses the same full key as Modify, so only the one card row goes.
            ' TPromoCupoArticulo.Remove, by contrast, clears a whole promotion.
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
            Tabla.Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Id))
            If Tabla.Execute Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Remove")
            _MsgError = Tabla.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The card rows of the discount in Col (Emp_Id, Descuento_Id). An empty list when none,
    ''' Nothing when the query fails.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegDescuentoVentaTarjeta)
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Dim oLista As New List(Of TRegDescuentoVentaTarjeta)
            With Tabla
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Tarjeta_Id"))
                .Selected(New TField("A", "Tarjeta_Porc_Desc"))
                .Selected(New TField("A", "Descuento_Fec_Actualizacion"))
                .From(New TFrom("Descuento_Venta_Tarjetas", "A", True))
                ' Only company and discount filter the rows, so every card of the discount comes
                ' back; Col.Tarjeta_Id plays no part here.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
            End With
            ' Open fills Tabla.Data; the projection then builds a new record for each row.
            If Tabla.Open Then
                ' A null percentage reads as 0.0 and a null stamp as 1900/01/01, so callers never
                ' see DBNull in those fields. The key columns go through CInt with no null check.
                ' Example: a row with Tarjeta_Id 5 and a null Tarjeta_Porc_Desc yields a record
                ' with Tarjeta_Id 5 and Porcentaje 0.
                oLista = (From A In Tabla.Data.Rows
                          Select New TRegDescuentoVentaTarjeta With {
                              .Emp_Id = CInt(A("Emp_Id")),
                              .Descuento_Id = CInt(A("Descuento_Id")),
                              .Tarjeta_Id = CInt(A("Tarjeta_Id")),
                              .Porcentaje = IIf(IsDBNull(A("Tarjeta_Porc_Desc")), 0.0, A("Tarjeta_Porc_Desc")),
                              .Fec_Actualizacion = IIf(IsDBNull(A("Descuento_Fec_Actualizacion")), CDate("1900/01/01"), A("Descuento_Fec_Actualizacion"))}).ToList
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Lista")
                _MsgError = Tabla.MSG_Error
                ' Nothing, not an empty list, marks a failed query, so callers must test for
                ' Nothing before counting.
                oLista = Nothing
            End If
            Return oLista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
