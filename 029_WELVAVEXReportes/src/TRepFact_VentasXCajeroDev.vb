' Builds a report of type 3 documents from both invoice and ticket headers and hands the rows to
' the base report as one table. The documents are limited to one company, its selected branches, a
' date range and a band of user ids. Generar_Query builds two SELECTs with the same column list,
' one over Factura_Encabezado and one over Ticket_Encabezado, and places both in _Union instead of
' _Query. LlenarDataSet then receives the resulting table and stores a renamed copy of it in
' _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

''' <summary>
''' Uses _Transaccion, _Param, _Union and _Datos inherited from TReporteBase.
''' </summary>
Public Class TRepFact_VentasXCajeroDev
    Inherits TReporteBase

#Region "Constructor"

    ''' <summary>
    ''' Passes the report parameters and the dataset name "DsReportes" to the base constructor; no
    ''' state of its own is set.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region "Generar Query"
    Protected Overrides Sub Generar_Query()
        Generar_Query_Devoluciones()
    End Sub

    ''' <summary>
    ''' Both queries must keep the same columns in the same order and with the same aliases, because
    ''' they are combined in _Union; adding or moving a column in one needs the same change in the
    ''' other.
    ''' </summary>
    Private Sub Generar_Query_Devoluciones()
        Dim SQLFactura, SQLTicket As TQuery
        ' _Query is cleared so that this report's SQL lives only in the two queries added to
        ' _Union at the end.
        _Query = Nothing

        SQLFactura = New TQuery(_Transaccion.Conexion)
        SQLTicket = New TQuery(_Transaccion.Conexion)

        With SQLFactura
            ' The CASE on E.Tipo_Id produces the Tipo_Nombre column, and its WHEN branches map
            ' type codes 1 to 4 to the names stored in the general parameters.
            Dim TipoNombre As New TCase(New TField("E", "Tipo_Id"), Nothing, "Tipo_Nombre")
            Dim ParamGeneral As New TParametrosGeneral(_Transaccion.Conexion)
            ' If the general parameters fail to load, no WHEN branches are added and the CASE is
            ' selected with none.
            If ParamGeneral.Load() Then
                With TipoNombre
                    .AddWhen(New TValue(1), New TValue(ParamGeneral.Param.Factura_Tipo1))
                    .AddWhen(New TValue(2), New TValue(ParamGeneral.Param.Factura_Tipo2))
                    .AddWhen(New TValue(3), New TValue(ParamGeneral.Param.Factura_Tipo3))
                    .AddWhen(New TValue(4), New TValue(ParamGeneral.Param.Factura_Tipo4))
                End With
            End If

            .Selected(New TField("S", "Emp_Id", "Emp_Id"))
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Caja_Id", "Caja_Id"))
            .Selected(New TField("E", "Tipo_Id", "Tipo_Id"))
            .Selected(New TField("E", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            ' Usuario_Login is exposed under the alias Usuario_Username, so readers of the
            ' resulting table must use that name.
            .Selected(New TField("U", "Usuario_Login", "Usuario_Username"))
            ' The document number column is built from E's branch, cash register and document id
            ' and is aliased Factura_Id.
            .Selected(New TNumDocumento("E", "Suc_ID", "E", "Caja_Id", "E", "Factura_Id", "Factura_Id"))
            .Selected(New TField("E", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("E", "Factura_Articulos", "Factura_Articulos"))
            .Selected(New TField("E", "Factura_SubTotal", "Factura_SubTotal"))
            .Selected(New TField("E", "Factura_Descuento", "Factura_Descuento"))
            .Selected(New TField("E", "Factura_Impuesto", "Factura_Impuesto"))
            ' Column Factura_Servicios comes out under the singular alias Factura_Servicio.
            .Selected(New TField("E", "Factura_Servicios", "Factura_Servicio"))
            .Selected(New TField("E", "Factura_Total", "Factura_Total"))

            ' Campo de input para utilizar en la unión con la otra consulta
            .Selected(TipoNombre)

            ' S, C, E and U are joined through the equality conditions below rather than by
            ' explicit join clauses.
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            .From(New TFrom("Factura_Encabezado", "E", True))
            .From(New TFrom("Seg_Usuario", "U", True))

            ' The company filter is a single value, while the branch filter is an IN over the set
            ' in _Param.Sucursales.
            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            ' Rows whose TipoDoc_id is 0 are excluded.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("E", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))

            ' The header date is turned into a YYYYMMDD string and compared as text with
            ' Fecha_Inicio and Fecha_Fin, so those parameters must use the same fixed-width
            ' format. Both ends are inclusive, so a document dated on Fecha_Fin is kept.
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("E", "Usuario_Id"))
            ' Only type 3 documents pass, so of the CASE branches only the one for 3 can match
            ' these rows, and Tipo_Nombre holds Factura_Tipo3 whenever the parameters loaded.
            .Where(New TField("E", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))

            ' Valor_Minimo and Valor_Maximo bound E.Usuario_id inclusively, so only documents from
            ' users whose id lies in that range are returned.
            .Where(New TField("E", "Usuario_id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
            .Where(New TField("E", "Usuario_id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))
        End With

        '-----------------------------------------------------

        With SQLTicket
            ' Repeats the invoice query's CASE and parameter load so that each query owns its own
            ' column object.
            Dim TipoNombre As New TCase(New TField("E", "Tipo_Id"), Nothing, "Tipo_Nombre")
            Dim ParamGeneral As New TParametrosGeneral(_Transaccion.Conexion)
            If ParamGeneral.Load() Then
                With TipoNombre
                    .AddWhen(New TValue(1), New TValue(ParamGeneral.Param.Factura_Tipo1))
                    .AddWhen(New TValue(2), New TValue(ParamGeneral.Param.Factura_Tipo2))
                    .AddWhen(New TValue(3), New TValue(ParamGeneral.Param.Factura_Tipo3))
                    .AddWhen(New TValue(4), New TValue(ParamGeneral.Param.Factura_Tipo4))
                End With
            End If

            .Selected(New TField("S", "Emp_Id", "Emp_Id"))
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Caja_Id", "Caja_Id"))
            .Selected(New TField("E", "Tipo_Id", "Tipo_Id"))
            .Selected(New TField("E", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("U", "Usuario_Login", "Usuario_Username"))
            .Selected(New TNumDocumento("E", "Suc_ID", "E", "Caja_Id", "E", "Factura_Id", "Factura_Id"))
            .Selected(New TField("E", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("E", "Factura_Articulos", "Factura_Articulos"))
            .Selected(New TField("E", "Factura_SubTotal", "Factura_SubTotal"))
            .Selected(New TField("E", "Factura_Descuento", "Factura_Descuento"))
            .Selected(New TField("E", "Factura_Impuesto", "Factura_Impuesto"))
            .Selected(New TField("E", "Factura_Servicios", "Factura_Servicio"))
            .Selected(New TField("E", "Factura_Total", "Factura_Total"))

            ' Campo de input para utilizar en la unión con la otra consulta
            .Selected(TipoNombre)

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            ' Identical to the invoice query except that E is Ticket_Encabezado, so ticket headers
            ' need the same column names as invoice headers.
            .From(New TFrom("Ticket_Encabezado", "E", True))
            .From(New TFrom("Seg_Usuario", "U", True))

            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("E", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))

            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("E", "Usuario_Id"))
            .Where(New TField("E", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))

            .Where(New TField("E", "Usuario_id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
            .Where(New TField("E", "Usuario_id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))

            ' The sort keys are attached only to the ticket query: branch name, register, user
            ' name, type and date, all ascending.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("E", "Caja_Id", TipoOrden.Ascendente)
            .OrdenBy("U", "Usuario_Nombre", TipoOrden.Ascendente)
            .OrdenBy("E", "Tipo_Id", TipoOrden.Ascendente)
            .OrdenBy("E", "Factura_Fecha", TipoOrden.Ascendente)
        End With

        ' The invoice query is added first and the ticket query second.
        _Union.AddSql(SQLFactura)
        _Union.AddSql(SQLTicket)
    End Sub

#End Region

#Region "Llenar DataSet"

    ''' <summary>
    ''' When Dt is Nothing, nothing is added to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' Returns a copy of Dt holding its columns and rows under the name VentaXCajero.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Tabla As DataTable
        Tabla = New DataTable
        ' This renames the caller's table as well, not just the copy.
        Dt.TableName = "VentaXCajero"
        ' DataTable.Copy brings both schema and data and replaces the empty table created above.
        ' Adding the copy to _Datos fails if _Datos already holds a table named VentaXCajero,
        ' since a DataTableCollection rejects duplicate names.
        Tabla = Dt.Copy
        Tabla.TableName = "VentaXCajero"
        Return Tabla

    End Function

#End Region

End Class
