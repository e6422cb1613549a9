' Lists card payments by branch, register, document and cashier by uniting two queries of
' identical shape: one over invoice payments and one over ticket payments, each joined to branch,
' document type, card and user tables. Generar_Query must run first, since it clears the dataset
' and adds both queries to _Union. Generar then opens the union and, on success, passes its result
' table to LlenarDataSet, which stores a renamed copy in _Datos. On failure the union's SQL and
' error text are left in _SQL and _Msg_error.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TRepVentas_Tarjeta_Cajero : Inherits TReporteBase

    ''' <summary>
    ''' Payment type codes as compared against Tipo_Id in the payment tables; only Tarjeta, code 2,
    ''' is used here.
    ''' </summary>
    Public Enum FormasPago
        Efectivo = 1
        Tarjeta = 2
        Cupones = 3
        Cheque = 4
        MonedaExtranjera = 5
        NotaCredito = 6
        Monedero = 7
        Puntos = 8
    End Enum


    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Both queries use the current transaction's connection and return the same fourteen columns
    ''' in the same order, which is what lets their rows be united one for one.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        _Query = Nothing
        _Store_Procedure = Nothing
        Dim Q1 As New TQuery(Transaccion.Conexion)
        Dim Q2 As New TQuery(Transaccion.Conexion)

        ' Clearing first matters because LlenarDataSet adds a table under a fixed name, and a
        ' DataSet rejects a second table with a name already in it.
        _Datos.Tables.Clear()

        With Q1
            .Selected(New TField("FP", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("FP", "Caja_id", "Caja_id"))
            .Selected(New TField("FP", "TipoDoc_Id", "TipoDoc_Id"))
            .Selected(New TField("TD", "Tipo_Nombre", "Tipo_Nombre"))
            .Selected(New TField("FP", "Factura_Id", "Factura_Id"))
            .Selected(New TField("FP", "Tarjeta_Id", "Tarjeta_Id"))
            .Selected(New TField("T", "Tarjeta_Nombre", "Tarjeta_Nombre"))
            .Selected(New TField("FP", "Pago_Numero", "Pago_Numero"))
            .Selected(New TField("FP", "Pago_Aprovacion", "Pago_Aprovacion"))
            .Selected(New TField("FP", "Pago_Total", "Pago_Total"))
            .Selected(New TField("FP", "Pago_Fecha", "Pago_Fecha"))
            .Selected(New TField("FE", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Factura_Forma_Pago", "FP", True))
            .From(New TFrom("Factura_Encabezado", "FE", True))
            .From(New TFrom("Tipo_Documento", "TD", True))
            .From(New TFrom("Tarjeta", "T", True))
            .From(New TFrom("Seg_Usuario", "U", True))

            ' Joins are written as equality filters, and each one also matches Emp_Id, so a
            ' payment is never paired with another company's branch, card, document type or
            ' header.
            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("S", "Emp_Id"))
            .Where(New TField("FP", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("S", "Suc_Id"))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("T", "Emp_Id"))
            .Where(New TField("FP", "Tarjeta_Id"), OperadoresFiltros.IGUAL, New TField("T", "Tarjeta_Id"))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("TD", "Emp_Id"))
            .Where(New TField("FP", "TipoDoc_Id"), OperadoresFiltros.IGUAL, New TField("TD", "Tipo_Id"))

            ' The header is matched on company, document type, branch, register and invoice
            ' number, and the cashier comes from that header through Usuario_Id.
            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("FE", "Emp_Id"))
            .Where(New TField("FP", "TipoDoc_Id"), OperadoresFiltros.IGUAL, New TField("FE", "TipoDoc_Id"))
            .Where(New TField("FP", "Suc_id"), OperadoresFiltros.IGUAL, New TField("FE", "Suc_id"))
            .Where(New TField("FP", "Caja_Id"), OperadoresFiltros.IGUAL, New TField("FE", "Caja_Id"))
            .Where(New TField("FP", "Factura_Id"), OperadoresFiltros.IGUAL, New TField("FE", "Factura_Id"))
            .Where(New TField("FE", "Usuario_Id"), OperadoresFiltros.IGUAL, New TField("U", "Usuario_Id"))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            .Where(New TField("FP", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' Rows whose register or invoice number is zero or negative are left out.
            .Where(New TField("FP", "Caja_Id"), OperadoresFiltros.MAYOR, New TValue(0))
            .Where(New TField("FP", "Factura_Id"), OperadoresFiltros.MAYOR, New TValue(0))
            ' Pago_Fecha is turned into its yyyyMMdd text before comparing, so the time of day
            ' drops out and the inclusive bounds take in every payment on the last day without
            ' adding a day to Fecha_Fin.
            .Where(New TDateTOString(New TField("FP", "Pago_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("FP", "Pago_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Only payments of type Tarjeta, code 2 in FormasPago, are kept.
            .Where(New TField("FP", "Tipo_Id"), OperadoresFiltros.IGUAL, New TValue(FormasPago.Tarjeta))

        End With

        ' Same query over the ticket payment and ticket header tables; only the number column
        ' differs from Q1.
        With Q2
            .Selected(New TField("FP", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("FP", "Caja_id", "Caja_id"))
            .Selected(New TField("FP", "TipoDoc_Id", "TipoDoc_Id"))
            .Selected(New TField("TD", "Tipo_Nombre", "Tipo_Nombre"))
            ' Ticket_Id is returned under the name Factura_Id so ticket rows line up with Q1's
            ' invoice column; the ticket header keeps the number in its own Factura_Id, as the
            ' join below shows.
            .Selected(New TField("FP", "Ticket_Id", "Factura_Id"))
            .Selected(New TField("FP", "Tarjeta_Id", "Tarjeta_Id"))
            .Selected(New TField("T", "Tarjeta_Nombre", "Tarjeta_Nombre"))
            .Selected(New TField("FP", "Pago_Numero", "Pago_Numero"))
            .Selected(New TField("FP", "Pago_Aprovacion", "Pago_Aprovacion"))
            .Selected(New TField("FP", "Pago_Total", "Pago_Total"))
            .Selected(New TField("FP", "Pago_Fecha", "Pago_Fecha"))
            .Selected(New TField("FE", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Ticket_Forma_Pago", "FP", True))
            .From(New TFrom("Ticket_Encabezado", "FE", True))
            .From(New TFrom("Tipo_Documento", "TD", True))
            .From(New TFrom("Tarjeta", "T", True))
            .From(New TFrom("Seg_Usuario", "U", True))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("S", "Emp_Id"))
            .Where(New TField("FP", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("S", "Suc_Id"))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("T", "Emp_Id"))
            .Where(New TField("FP", "Tarjeta_Id"), OperadoresFiltros.IGUAL, New TField("T", "Tarjeta_Id"))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("TD", "Emp_Id"))
            .Where(New TField("FP", "TipoDoc_Id"), OperadoresFiltros.IGUAL, New TField("TD", "Tipo_Id"))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("FE", "Emp_Id"))
            .Where(New TField("FP", "TipoDoc_Id"), OperadoresFiltros.IGUAL, New TField("FE", "TipoDoc_Id"))
            .Where(New TField("FP", "Suc_id"), OperadoresFiltros.IGUAL, New TField("FE", "Suc_id"))
            .Where(New TField("FP", "Caja_Id"), OperadoresFiltros.IGUAL, New TField("FE", "Caja_Id"))
            .Where(New TField("FP", "Ticket_Id"), OperadoresFiltros.IGUAL, New TField("FE", "Factura_Id"))
            .Where(New TField("FE", "Usuario_Id"), OperadoresFiltros.IGUAL, New TField("U", "Usuario_Id"))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            .Where(New TField("FP", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("FP", "Caja_Id"), OperadoresFiltros.MAYOR, New TValue(0))
            .Where(New TField("FP", "Ticket_Id"), OperadoresFiltros.MAYOR, New TValue(0))
            .Where(New TDateTOString(New TField("FP", "Pago_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("FP", "Pago_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("FP", "Tipo_Id"), OperadoresFiltros.IGUAL, New TValue(FormasPago.Tarjeta))

            ' The ordering by branch name is declared only on Q2.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.ASCENDENTE)
        End With


        ' Q1 is added before Q2; _Union is used as it stands and is not reset here.
        _Union.AddSql(Q1)
        _Union.AddSql(Q2)

    End Sub

    ''' <summary>
    ''' Runs the union built by Generar_Query; True means the result table has been handed to
    ''' LlenarDataSet.
    ''' </summary>
    Public Overrides Function Generar() As Boolean
        ' An exception caught here ends the function with False, and its message and the SQL text
        ' are saved as on any other failure.
        Try
            Generar_Query()
            If _Union.Open Then
                LlenarDataSet(_Union.Data)
                Return True
            Else
                ' When the open fails, the message is logged through Save_Msg with this object and
                ' the method name, and the SQL and error text are kept for the caller.
                Save_Msg(Me, _Union.MSG_Error, "Generar")
                _SQL = _Union.SQL
                _Msg_error = _Union.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Generar")
            _SQL = _Union.SQL
            _Msg_error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A Nothing table is ignored, which leaves _Datos empty after the clear done in Generar_Query.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then

            Dt.TableName = "VentasxTarjetaCajero"
            ' What is stored is the copy returned by GenerarEncabezado, under the name
            ' VentasxTarjeta_Cajero, not Dt itself.
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub


    ''' <summary>
    ''' DataTable.Copy duplicates both columns and rows, so the returned table is separate from the
    ''' union's table; no rows are summed or changed.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As System.Data.DataTable

        Dim Dt_Resumido As New System.Data.DataTable
        Dt.TableName = "VentasxTarjetaCajero"
        Dt_Resumido = Dt.Copy
        Dt_Resumido.TableName = "VentasxTarjeta_Cajero"

        Return Dt_Resumido
    End Function

End Class
