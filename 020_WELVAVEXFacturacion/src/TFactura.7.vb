' Lists return and credit-note documents that can still be offered for a return, drawing on both
' the invoice header table and the ticket header table of one company branch. Two queries with the
' same columns, joins and filters are built and combined by a TUnion. The union's result replaces
' the object's data table, and _Eof, _MsgError and the column map are reset. Errors from loading
' parameters, building or opening the query are caught, logged through Metodos.Save_Msg and
' reported by returning False, with the text left in _MsgError.
Imports System.Security.Cryptography
Imports System.Drawing
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TFactura
    Inherits TManagerTable


#Region "Variables..."

#End Region


#Region "Constructor de la clase..."
    'Buscar los numeros de facturas para poder devolverlas...
#End Region


#Region "Metodos Publicos..."

    ''' <summary>
    ''' Returns True when the union opened, even with zero rows, in which case _Eof is True; Param
    ''' supplies the company, branch, filter kind, id and date.
    ''' </summary>
    Public Function List_Fact_Devolucion(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            ' The company parameters are loaded first because the age limit for eligible documents
            ' comes from them.
            Dim Prm As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
            Prm.Load(Param.Empresa)

            ' Fecha is the cutoff moment: with Dias_Maximo_NC_Forma_Pago set to 30 it is 30 days
            ' before the current time; a zero setting makes it the current time.
            Dim Fecha As DateTime = Now.AddDays(Prm.Param.Dias_Maximo_NC_Forma_Pago * (-1))

            'facturas...

            Dim JDev As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "B", True)
            ' Links each header row (A) to its Factura_Devolucion row (B) on company, document
            ' type, branch and register, with the header id matched against Devolucion_Id.
            With JDev
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Devolucion_Id"))
            End With

            ' Supplies the branch name, which the second query also uses for ordering.
            Dim JSuc As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            With JSuc
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            End With

            ' Query over invoice headers; its select list must stay column-for-column identical to
            ' SqlD's so the union lines up.
            Dim SqlF As New TQuery(_Transaccion.Conexion)
            With SqlF
                .Selected(New TField("S", "Suc_Id", "Sucursal"))
                .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Caja_Id", "Caja"))
                .Selected(New TField("A", "Factura_Id", "Factura"))
                .Selected(New TField("A", "Factura_Numero", "FNumero"))
                .Selected(New TField("A", "Factura_Fecha", "Fecha"))
                .Selected(New TField("A", "Factura_Cliente", "Cliente"))
                .Selected(New TField("A", "CF_Tarjeta_Id"))
                .Selected(New TField("A", "Factura_Total", "Monto"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Vendedor_Id"))
                .Selected(New TField("A", "PreFactura_id"))
                .Selected(New TField("B", "Devolucion_Saldo"))
                .Selected(New TField("A", "MonederoTarj_Id"))
                .Selected(New TField("A", "Factura_Origen"))
                .Selected(New TField("A", "Factura_Clase"))
                .Selected(New TField("A", "Factura_Exonera_Tipo"))
                .Selected(New TField("A", "Factura_Exonera_NumDoc"))
                .Selected(New TField("A", "Factura_Exonera_Nombre"))
                .Selected(New TField("A", "Factura_Exonera_Fecha"))
                .Selected(New TField("A", "Factura_Exonera_Porcentaje"))
                .Selected(New TField("A", "Identificacion_Id"))
                .Selected(New TField("A", "Factura_Numero_CAI"))
                .Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
                .Selected(New TField("A", "Factura_Autorizacion_DTE"))
                .Selected(New TField("A", "Cliente_Registro"))
                .Selected(New TField("A", "Cliente_Telefono"))
                ' The same JDev and JSuc objects are attached to both queries, so a change to
                ' either join affects both halves of the union.
                .From(New TFrom("Factura_Encabezado", "A", True))
                .From(JDev)
                .From(JSuc)


                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' Only return and credit-note documents are listed; the set is passed as
                ' comma-joined numeric codes.
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(CStr(TTipoDoc.Devolucion) & "," & CStr(TTipoDoc.Nota_Credito)))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                ' Rows with register 0 are excluded.
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Diferente, New TValue(0))


                ' A code filter looks up one document by id; any other filter kind selects by date
                ' instead.
                If Param.TipoFiltro = TParam.Codigo Then
                    .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                Else
                    ' The document date is compared as yyyyMMdd text, so Param.FechaDesde must be
                    ' given in that same text form for rows to match.
                    .Where(New TDateTOString(New TField("A", "Factura_Fecha"), WELVAVEX.AccesoDatos.FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))
                End If

                ' Both sides are reduced to yyyyMMdd day strings before the strict greater-than
                ' test, so with a 30-day limit a document dated exactly 30 days ago is excluded
                ' while one from 29 days ago is kept.
                .Where(New TDateTOString(New TField("A", "Factura_Fecha"), WELVAVEX.AccesoDatos.FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Mayor, New TDateTOString(New TValue(Fecha), WELVAVEX.AccesoDatos.FormatoFechas.YYYYMMdd, ""))


                ' These conditions are on columns of the left-joined B table, so a header with no
                ' matching Factura_Devolucion row is filtered out here, because a null value never
                ' satisfies the comparison.
                .Where(New TField("B", "TipoDoc_Factura"), OperadoresFiltros.En, New TConjunto(CStr(TTipoDoc.Factura_Contado) & "," & CStr(TTipoDoc.Factura_Credito)))

                ' Keeps only returns whose Devolucion_Efectivo is 0.
                .Where(New TField("B", "Devolucion_Efectivo"), OperadoresFiltros.Igual, New TValue(0))

            End With

            ' Mirror of SqlF over ticket headers, with identical filters.
            Dim SqlD As New TQuery(_Transaccion.Conexion)
            With SqlD
                .Selected(New TField("S", "Suc_Id", "Sucursal"))
                .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Caja_Id", "Caja"))
                .Selected(New TField("A", "Factura_Id", "Factura"))
                .Selected(New TField("A", "Factura_Numero", "FNumero"))
                .Selected(New TField("A", "Factura_Fecha", "Fecha"))
                .Selected(New TField("A", "Factura_Cliente", "Cliente"))
                .Selected(New TField("A", "CF_Tarjeta_Id"))
                .Selected(New TField("A", "Factura_Total", "Monto"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Vendedor_Id"))
                .Selected(New TField("A", "PreFactura_id"))
                .Selected(New TField("B", "Devolucion_Saldo"))
                .Selected(New TField("A", "MonederoTarj_Id"))
                .Selected(New TField("A", "Factura_Origen"))
                .Selected(New TField("A", "Factura_Clase"))
                .Selected(New TField("A", "Factura_Exonera_Tipo"))
                .Selected(New TField("A", "Factura_Exonera_NumDoc"))
                .Selected(New TField("A", "Factura_Exonera_Nombre"))
                .Selected(New TField("A", "Factura_Exonera_Fecha"))
                .Selected(New TField("A", "Factura_Exonera_Porcentaje"))
                .Selected(New TField("A", "Identificacion_Id"))
                .Selected(New TField("A", "Factura_Numero_CAI"))
                .Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
                .Selected(New TField("A", "Factura_Autorizacion_DTE"))
                .Selected(New TField("A", "Cliente_Registro"))
                .Selected(New TField("A", "Cliente_Telefono"))
                .From(New TFrom("Ticket_Encabezado", "A", True))
                .From(JDev)
                .From(JSuc)


                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(CStr(TTipoDoc.Devolucion) & "," & CStr(TTipoDoc.Nota_Credito)))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Diferente, New TValue(0))


                If Param.TipoFiltro = TParam.Codigo Then
                    .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                Else
                    .Where(New TDateTOString(New TField("A", "Factura_Fecha"), WELVAVEX.AccesoDatos.FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))
                End If

                .Where(New TDateTOString(New TField("A", "Factura_Fecha"), WELVAVEX.AccesoDatos.FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Mayor, New TDateTOString(New TValue(Fecha), WELVAVEX.AccesoDatos.FormatoFechas.YYYYMMdd, ""))


                .Where(New TField("B", "TipoDoc_Factura"), OperadoresFiltros.En, New TConjunto(CStr(TTipoDoc.Factura_Contado) & "," & CStr(TTipoDoc.Factura_Credito)))

                .Where(New TField("B", "Devolucion_Efectivo"), OperadoresFiltros.Igual, New TValue(0))
                ' Ordering by branch name, then newest id first, is declared only on this second
                ' query; SqlF declares none.
                .OrdenBy(New TField("S", "Suc_Nombre"), TipoOrden.Ascendente)
                .OrdenBy(New TField("A", "Factura_Id"), TipoOrden.Descendente)
            End With

            ' SqlF is added before SqlD; the union is what actually runs against the connection.
            Dim SqlT As New TUnion(_Transaccion.Conexion)
            With SqlT

                .AddSql(SqlF)
                .AddSql(SqlD)

                If .Open Then

                    ' _Eof is derived from the row count, so an empty result still returns True
                    ' but marks the end at once.
                    _Eof = .RowCount <= 0

                    ' Clear runs before the new table is added so results from a previous call are
                    ' not left in _Data alongside it.
                    Clear()

                    ' The union's table becomes the object's data, and the column map is
                    ' initialized afterwards so it reflects these columns.
                    _Data.Tables.Add(.Data)
                    _MsgError = String.Empty
                    _Cols.Initialize()
                    Return True

                Else
                    ' A failed open is turned into an exception carrying the query's error text,
                    ' so it ends up in the same catch path as any other failure.
                    Throw New Exception("List_Fact_Devolucion: " & .MSG_Error)
                End If

            End With

        Catch ex As Exception
            ' Failures are logged with the exception source, then the message is kept in _MsgError
            ' for the caller that receives False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region


End Class
