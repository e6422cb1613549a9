' Loads invoice headers into the TFactura table manager. Each list method builds a query or union
' with TQuery/TUnion and opens it on the current transaction's connection. Only when the open
' succeeds does it set _Eof from the row count, call Clear() and attach the result table to _Data.
' List_Factura_Express reads express tickets for one register closing. List_Fact_For_Devolucion_CR
' merges regular invoices and tickets of one branch, showing the balance still open to returns. A
' failed open or an exception logs through Save_Msg, leaves the message in _MsgError and returns
' False, and callers learn the outcome only from the Boolean result.
Imports System.Data

Imports WELVAVEX.AccesoDatos

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.INVENTARIO

Imports WELVAVEX.CATALOGOS
Imports WELVAVEX.SEGURIDAD
Imports WELVAVEX.InterfazAPI
Imports QRCoder

Imports Neodynamic.WinControls.BarcodeProfessional
Imports NReco.PdfGenerator

Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.InterfazConta

Partial Public Class TFactura
    Inherits TManagerTable

#Region "--Miembro--"


#End Region

#Region "Lista de Factura Express "

    ''' <summary>
    ''' Lists invoice-type tickets whose origin is "EX" for the company, branch, register and
    ''' closing in Param; it returns True whenever the query opens, even with zero rows, in which
    ''' case _Eof is True.
    ''' </summary>
    Public Function List_Factura_Express(ByVal Param As ParamFilter) As Boolean
        Try

            'Paso #1
            Dim Q_JF As New TQuery(_Transaccion.Conexion)

            ' Columns come from Ticket_Encabezado, so the row carries the ticket's amounts: exempt
            ' and taxed totals both net and gross, discount, tax, expense, and the total before
            ' and after rounding.
            Q_JF.Selected(New TField("A", "Emp_Id"))
            Q_JF.Selected(New TField("A", "TipoDoc_id"))
            Q_JF.Selected(New TField("A", "Suc_Id"))
            Q_JF.Selected(New TField("A", "Caja_Id"))
            Q_JF.Selected(New TField("A", "Factura_Id"))
            Q_JF.Selected(New TField("A", "Tipo_Id"))
            Q_JF.Selected(New TField("A", "Bodega_Id"))
            Q_JF.Selected(New TField("A", "Cliente_Id"))
            Q_JF.Selected(New TField("A", "Afiliado_Id"))
            Q_JF.Selected(New TField("A", "Usuario_Id"))
            Q_JF.Selected(New TField("A", "Vendedor_Id"))
            Q_JF.Selected(New TField("A", "Factura_Fecha"))
            Q_JF.Selected(New TField("A", "Factura_Articulos"))
            Q_JF.Selected(New TField("A", "Factura_Cliente"))
            Q_JF.Selected(New TField("A", "Factura_Puntos"))
            Q_JF.Selected(New TField("A", "Factura_Costo"))
            Q_JF.Selected(New TField("A", "Factura_Exento"))
            Q_JF.Selected(New TField("A", "Factura_Exento_Bruto"))
            Q_JF.Selected(New TField("A", "Factura_Gravado"))
            Q_JF.Selected(New TField("A", "Factura_Gravado_Bruto"))
            Q_JF.Selected(New TField("A", "Factura_Subtotal"))
            Q_JF.Selected(New TField("A", "Factura_Descuento"))
            Q_JF.Selected(New TField("A", "Factura_Impuesto"))
            Q_JF.Selected(New TField("A", "Factura_Gasto"))
            Q_JF.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            Q_JF.Selected(New TField("A", "Factura_Total"))
            Q_JF.Selected(New TField("A", "PreFactura_id"))

            '--desde
            Q_JF.From(New TFrom("Ticket_Encabezado", "A", True))

            '--Where
            Q_JF.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Every filter is an equality on a value from Param or a constant; Param.Cierre_Id
            ' limits the rows to a single closing of that register.
            Q_JF.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc._FACTURA))
            Q_JF.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q_JF.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Param.Caja))
            Q_JF.Where(New TField("A", "Cierre_Id"), OperadoresFiltros.Igual, New TValue(Param.Cierre_Id))
            ' Only rows whose Factura_Origen is exactly "EX" are listed.
            Q_JF.Where(New TField("A", "Factura_Origen"), OperadoresFiltros.Igual, New TValue("EX"))

            ' Open reports SQL failure through its result and MSG_Error, so the Else branch
            ' handles query errors and the Catch handles only what is thrown.
            If Q_JF.Open Then

                'Si la consulta esta vacia
                _Eof = (Q_JF.RowCount <= 0)

                Clear()

                _Data.Tables.Add(Q_JF.Data)

                _MsgError = ""

                ' _Cols is reinitialised only after the new table is in _Data and the error text
                ' is cleared.
                _Cols.Initialize()

                Return True


            Else
                'Grabado el mensaje de error (logs)
                Save_Msg(Me, Q_JF.MSG_Error, "List_Factura_Express")

                'Pasando el mensaje de error
                _MsgError = Q_JF.MSG_Error
                ' On failure _Data is left as it was, because Clear and the table add happen only
                ' in the success branch.
                Return False

            End If


        Catch ex As Exception
            'Grabado el mensaje de error (logs)
            Save_Msg(Me, ex.Message, ex.Source)

            'Pasando el mensaje de error
            _MsgError = ex.Message
            ' Exceptions are logged with ex.Source as the location, unlike the Else branch, which
            ' passes the method name.
            Return False

        End Try

    End Function

#End Region

#Region "Lista de Facturas para Devolicion CR"

    ''' <summary>
    ''' Lists invoices and tickets of type invoice or return for one branch, either by Factura_Id or
    ''' by a single day, with the balance still open to returns; the result is the union of a
    ''' Factura_Encabezado query and a Ticket_Encabezado query sharing one column list.
    ''' </summary>
    Public Function List_Fact_For_Devolucion_CR(ByVal Param As ParamFilter) As Boolean
        Try

            ' A left join keeps invoices without any return; a return row matches only on the same
            ' company, document type, branch, register and invoice, and rows with Devolucion_Id 0
            ' never match.
            Dim _tbjoin As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "C", True)

            ' Saldo falls back to the invoice total when no return row matched: an invoice of 100
            ' with no return shows Devolucion_Saldo 100, while one whose return row holds a
            ' balance of 40 shows 40.
            Dim Saldo As New TIsNull(New TField("C", "Devolucion_Saldo"), New TField("A", "Factura_Total"), "Devolucion_Saldo")

            _tbjoin.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _tbjoin.Where(New TField("C", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
            _tbjoin.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            _tbjoin.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            _tbjoin.Where(New TField("C", "Devolucion_Id"), OperadoresFiltros.Diferente, New TValue(0))
            _tbjoin.Where(New TField("C", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))


            ' Q_D reads regular invoices, Q_D_F reads tickets and Q_U stacks them; the same
            ' _tbjoin and Saldo objects go into both queries, so changing either one changes both
            ' halves.
            Dim Q_D As New TQuery(_Transaccion.Conexion)
            Dim Q_D_F As New TQuery(_Transaccion.Conexion)
            Dim Q_U As New TUnion(_Transaccion.Conexion)

            ' This select list must keep the same columns in the same order as Q_D_F below,
            ' because the union stacks the two results by position; a field added here needs its
            ' twin at the same place there.
            Q_D.Selected(New TField("S", "Suc_Id", "Sucursal"))
            Q_D.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Q_D.Selected(New TField("A", "TipoDoc_id"))
            Q_D.Selected(New TField("A", "Caja_Id", "Caja"))
            Q_D.Selected(New TField("A", "Factura_Id", "Factura"))
            Q_D.Selected(New TField("A", "Factura_Numero", "FNumero"))
            Q_D.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            Q_D.Selected(New TField("A", "Factura_Cliente", "Cliente"))
            Q_D.Selected(New TField("A", "CF_Tarjeta_Id"))
            Q_D.Selected(New TField("A", "Factura_Total", "Monto"))
            Q_D.Selected(New TField("A", "Factura_Redondeo", "Redondeo"))
            Q_D.Selected(New TField("A", "Cliente_Id"))
            Q_D.Selected(New TField("A", "Usuario_Id"))

            Q_D.Selected(New TField("A", "Vendedor_Id"))

            Q_D.Selected(New TField("A", "PreFactura_id"))

            Q_D.Selected(Saldo)
            Q_D.Selected(New TField("A", "MonederoTarj_Id"))
            Q_D.Selected(New TField("A", "Factura_Origen"))
            Q_D.Selected(New TField("A", "Factura_Clase"))

            Q_D.Selected(New TField("A", "Factura_Clave_Numerica"))
            Q_D.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            Q_D.Selected(New TField("A", "Factura_Folio_Electronico"))

            Q_D.Selected(New TField("A", "Identificacion_Id"))

            ''Facturas Exoneradas
            Q_D.Selected(New TField("A", "Factura_Exonera_Tipo"))
            Q_D.Selected(New TField("A", "Factura_Exonera_NumDoc"))
            Q_D.Selected(New TField("A", "Factura_Exonera_Nombre"))
            Q_D.Selected(New TField("A", "Factura_Exonera_Fecha"))
            Q_D.Selected(New TField("A", "Factura_Exonera_Porcentaje"))

            Q_D.Selected(New TField("A", "Factura_Numero_CAI"))
            Q_D.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            Q_D.Selected(New TField("A", "Factura_Num_Contingencia"))
            Q_D.Selected(New TField("A", "Factura_Autorizacion_DTE"))

            '' Datos del Cliente Para Autorizacion por correo y/o SMS
            Q_D.Selected(New TField("A", "Cliente_Registro"))
            Q_D.Selected(New TField("A", "Cliente_Telefono"))

            ' Sucursal supplies the branch name and is tied to the header through Emp_Id and
            ' Suc_Id in the Where below.
            Q_D.From(New TFrom("Sucursal", "S", True))
            Q_D.From(New TFrom("Factura_Encabezado", "A", True))
            Q_D.From(_tbjoin)

            Q_D.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q_D.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Q_D.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            ' TConjunto receives the two document type codes as comma-separated text, giving an IN
            ' filter on invoices and returns.
            Q_D.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(CStr(TTipoDoc._FACTURA) + "," + CStr(TTipoDoc._DEVOLUCION)))

            Q_D.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            ' With TParam._ID only Param.Id is used and the date is ignored; any other filter type
            ' uses Param.FechaDesde instead.
            If Param.TipoFiltro = TParam._ID Then
                Q_D.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Else
                ' Matches a single day, compared as text in FormatoFechas.YYYYMMdd.
                ' Param.FechaDesde must be in that same format, and no date range applies.
                Q_D.Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))

            End If

            ''-------- Factura Express 
            Q_D_F.Selected(New TField("S", "Suc_Id", "Sucursal"))
            ' Mirror of Q_D over Ticket_Encabezado; aliases such as Sucursal, Caja, Factura,
            ' FNumero, Fecha, Monto and Redondeo must stay identical so both kinds of document are
            ' read under the same names.
            Q_D_F.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Q_D_F.Selected(New TField("A", "TipoDoc_id"))
            Q_D_F.Selected(New TField("A", "Caja_Id", "Caja"))
            Q_D_F.Selected(New TField("A", "Factura_Id", "Factura"))
            Q_D_F.Selected(New TField("A", "Factura_Numero", "FNumero"))
            Q_D_F.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            Q_D_F.Selected(New TField("A", "Factura_Cliente", "Cliente"))
            Q_D_F.Selected(New TField("A", "CF_Tarjeta_Id"))
            Q_D_F.Selected(New TField("A", "Factura_Total", "Monto"))
            Q_D_F.Selected(New TField("A", "Factura_Redondeo", "Redondeo"))
            Q_D_F.Selected(New TField("A", "Cliente_Id"))
            Q_D_F.Selected(New TField("A", "Usuario_Id"))

            Q_D_F.Selected(New TField("A", "Vendedor_Id"))

            Q_D_F.Selected(New TField("A", "PreFactura_id"))

            Q_D_F.Selected(Saldo)
            Q_D_F.Selected(New TField("A", "MonederoTarj_Id"))
            Q_D_F.Selected(New TField("A", "Factura_Origen"))
            Q_D_F.Selected(New TField("A", "Factura_Clase"))

            Q_D_F.Selected(New TField("A", "Factura_Clave_Numerica"))
            Q_D_F.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            Q_D_F.Selected(New TField("A", "Factura_Folio_Electronico"))

            Q_D_F.Selected(New TField("A", "Identificacion_Id"))

            ''Facturas Exoneradas
            Q_D_F.Selected(New TField("A", "Factura_Exonera_Tipo"))
            Q_D_F.Selected(New TField("A", "Factura_Exonera_NumDoc"))
            Q_D_F.Selected(New TField("A", "Factura_Exonera_Nombre"))
            Q_D_F.Selected(New TField("A", "Factura_Exonera_Fecha"))
            Q_D_F.Selected(New TField("A", "Factura_Exonera_Porcentaje"))

            Q_D_F.Selected(New TField("A", "Factura_Numero_CAI"))
            Q_D_F.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            Q_D_F.Selected(New TField("A", "Factura_Num_Contingencia"))
            Q_D_F.Selected(New TField("A", "Factura_Autorizacion_DTE"))

            '' Datos del Cliente Para Autorizacion por correo y/o SMS
            Q_D_F.Selected(New TField("A", "Cliente_Registro"))
            Q_D_F.Selected(New TField("A", "Cliente_Telefono"))

            Q_D_F.From(New TFrom("Sucursal", "S", True))
            Q_D_F.From(New TFrom("Ticket_Encabezado", "A", True))
            Q_D_F.From(_tbjoin)

            Q_D_F.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q_D_F.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Q_D_F.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            Q_D_F.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(CStr(TTipoDoc._FACTURA) + "," + CStr(TTipoDoc._DEVOLUCION)))

            Q_D_F.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            If Param.TipoFiltro = TParam._ID Then
                Q_D_F.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Else
                ' Same single-day text comparison as in Q_D, so both halves of the union filter on
                ' the same day or the same Id.
                Q_D_F.Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))

            End If


            ''Ordenando por Sucursal por Nombre
            Q_D_F.OrdenBy(New TField("S", "Suc_Nombre"), TipoOrden.Ascendente)
            ' Ordering is declared on Q_D_F only: branch name ascending, then Factura_Id
            ' descending, so higher ids come first within a branch.
            Q_D_F.OrdenBy(New TField("A", "Factura_Id"), TipoOrden.Descendente)


            ''Unir
            Q_U.AddSql(Q_D)
            ' Q_D is added before Q_D_F, so the invoice query is the first member of the union.
            Q_U.AddSql(Q_D_F)


            If Q_U.Open Then

                'Si la consulta esta vacia
                _Eof = (Q_U.RowCount <= 0)

                Clear()

                _Data.Tables.Add(Q_U.Data)

                ' Only the first row of the union is inspected for the layaway document type.
                If Q_U.RowCount > 0 Then
                    'Validar Apartados
                    Dim R As DataRow = Q_U.Data.Rows(0)

                    If R("TipoDoc_Id") = CInt(TTipoDoc._APARTADO) Then

                        Dim Apt As New TApartadoEncabezado(_Transaccion.Conexion)
                        Apt.Col.Emp_Id = Param.Empresa
                        Apt.Col.Suc_Id = Param.Sucursal
                        ' The layaway search is limited to the caller's company and branch with
                        ' state "AN", and receives "AP", Param.Cadena and the Id as text.
                        Apt.Col.Estado = "AN"


                        ' A layaway found by Buscar_Apartados makes the method return False,
                        ' otherwise True; both returns leave before _MsgError and _Cols are reset,
                        ' with the union result already in _Data.
                        If Apt.Buscar_Apartados("AP", Param.Cadena, CStr(Param.Id)) Then
                            Return False
                        Else
                            Return True
                        End If
                    End If
                End If

                _MsgError = ""

                _Cols.Initialize()

                Return True


            Else
                'Grabado el mensaje de error (logs)
                Save_Msg(Me, Q_U.MSG_Error, "List_Fact_For_Devolucion")

                'Pasando el mensaje de error
                _MsgError = Q_U.MSG_Error
                ' As in List_Factura_Express, a failed open leaves _Data untouched and the query's
                ' message in _MsgError.
                Return False

            End If


        Catch ex As Exception
            'Grabado el mensaje de error (logs)
            Save_Msg(Me, ex.Message, ex.Source)

            'Pasando el mensaje de error
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

End Class
