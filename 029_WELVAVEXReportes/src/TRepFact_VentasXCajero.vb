' Builds the sales-by-cashier report from two queries with the same column list, one over
' Factura_Encabezado and one over Ticket_Encabezado. Each joins to Sucursal, Caja and Seg_Usuario
' and is filtered by company, branch set and date range, and both are combined in _Union. The
' document type names come from TParametrosGeneral, so each row carries a readable label next to
' Tipo_Id. LlenarDataSet later receives a DataTable, and GenerarEncabezado adds a copy of it named
' VentaXCajero to _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepFact_VentasXCajero
    Inherits TReporteBase
    ''' <summary>
    ''' Crea un nuevo TRepFact_VentasXCajero
    ''' </summary>
    ''' <param name="pParamRep">Parametros para la ejecucion del reporte</param>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    ''' <summary>
    ''' Only builds the query objects and runs nothing. Both queries share one connection from
    ''' _Transaccion, and the report's SQL ends up in _Union rather than in a single query.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        'Generando el query dinamicamente
        Dim _QueryN As New TQuery(_Transaccion.Conexion)
        Dim _Querys As New TQuery(_Transaccion.Conexion)
        '
        _Query = Nothing
        '-------------------------------------------------------------------
        '--Query para generar las facturas normales
        '-------------------------------------------------------------------
        With _QueryN
            ' Adds the seven payment columns left to right, as
            ' ((((((Efectivo+Tarjeta)+Cheque)+Monedero)+NotaCredito)+Cupon)+Puntos), under the
            ' alias Pago. For example, 50 cash plus 30 card with the rest at 0 gives Pago = 80.
            Dim Pago As New TExpOperation(New TExpOperation(New TExpOperation(New TExpOperation(New TExpOperation(New TExpOperation(New TField("E", "Factura_FP_Efectivo"), OperacionExp.Suma, New TField("E", "Factura_FP_Tarjeta")), OperacionExp.Suma, New TField("E", "Factura_FP_Cheque")), OperacionExp.Suma, New TField("E", "Factura_FP_Monedero")), OperacionExp.Suma, New TField("E", "Factura_FP_NotaCredito")), OperacionExp.Suma, New TField("E", "Factura_FP_Cupon")), OperacionExp.Suma, New TField("E", "Factura_FP_Puntos"), "Pago")
            ' A CASE over TipoDoc_Id with no ELSE value, output as Tipo_Nombre. Its branches are
            ' filled below only after the parameters load.
            Dim Case_TipoDoc As New TCase(New TField("E", "TipoDoc_Id"), Nothing, "Tipo_Nombre")

            'Se agregan los filtros para el CASE
            Dim Param As New Welvavex.Parametros.TParametrosGeneral(Me._Transaccion.Conexion)
            ' If Load returns False, no WHEN branches are added and the CASE keeps only its input
            ' column.
            If Param.Load Then
                With Case_TipoDoc
                    .AddWhen(New TValue(1), New TValue(Param.Param.Factura_Tipo1))
                    .AddWhen(New TValue(2), New TValue(Param.Param.Factura_Tipo2))
                    .AddWhen(New TValue(3), New TValue(Param.Param.Factura_Tipo3))
                    .AddWhen(New TValue(4), New TValue(Param.Param.Factura_Tipo4))
                    ' Type 5 reuses the name configured for type 3 with " Credito " appended,
                    ' spaces on both sides included.
                    .AddWhen(New TValue(5), New TValue(Param.Param.Factura_Tipo3 & " Credito "))

                End With
            End If
            .Selected(New TField("S", "Emp_Id", "Emp_Id"))
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Caja_Id", "Caja_Id"))
            .Selected(New TField("E", "TipoDoc_Id", "Tipo_Id"))
            .Selected(New TField("E", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("U", "Usuario_Login", "Usuario_Username"))
            ' Builds the Factura_Id output column from the branch, register and document ids of
            ' the header row, not from Factura_Id alone.
            .Selected(New TNumDocumento("E", "Suc_ID", "E", "Caja_Id", "E", "Factura_Id", "Factura_Id"))
            .Selected(New TField("E", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("E", "Factura_Articulos", "Factura_Articulos"))
            .Selected(New TField("E", "Factura_SubTotal", "Factura_SubTotal"))
            ' Several source columns are renamed here, such as Factura_Exento_Bruto to
            ' Factura_SubTotal_Exento and Factura_Servicios to Factura_Servicio. The report sees
            ' only the alias names.
            .Selected(New TField("E", "Factura_Exento_Bruto", "Factura_SubTotal_Exento"))
            .Selected(New TField("E", "Factura_Gravado_Bruto", "Factura_SubTotal_Gravado"))
            .Selected(New TField("E", "Factura_Descuento", "Factura_Descuento"))
            .Selected(New TField("E", "Factura_Descuento_Exento", "Factura_Descuento_Exento"))
            .Selected(New TField("E", "Factura_Descuento_Gravado", "Factura_Descuento_Gravado"))
            .Selected(New TField("E", "Factura_Impuesto", "Factura_Impuesto"))
            .Selected(New TField("E", "Factura_Servicios", "Factura_Servicio"))
            .Selected(New TField("E", "Factura_Total", "Factura_Total"))
            .Selected(New TField("E", "Factura_Redondeo", "Factura_Redondeo"))
            .Selected(Pago)
            .Selected(Case_TipoDoc)

            ' The four tables are listed separately with aliases S, C, E and U. Every join
            ' condition between them is written in the Where calls below.
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            .From(New TFrom("Factura_Encabezado", "E", True))
            .From(New TFrom("Seg_Usuario", "U", True))

            ' Keeps only the chosen company and the branches in _Param.Sucursales. Each Where call
            ' with the operator left out takes the method's default operator.
            .Where(New TField("S", "Emp_id"), , New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("C", "Emp_id"), , New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("E", "Emp_id"), , New TField("C", "Emp_Id"))
            ' Rows with TipoDoc_Id 0 are excluded, so they never reach the report.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_Id"), , New TField("C", "Suc_Id"))
            .Where(New TField("E", "Caja_Id"), , New TField("C", "Caja_Id"))
            ' The range runs from the start of Fecha_Inicio (00:00:00) to the end of Fecha_Fin
            ' (23:59:59), with both days included. When both dates are the same day, that whole
            ' day is covered.
            .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(_Param.Fecha_Inicio, "yyyyMMdd") & " 00:00:00"))
            .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(Format(_Param.Fecha_Fin, "yyyyMMdd") & " 23:59:59"))
            .Where(New TField("U", "Usuario_Id"), , New TField("E", "Usuario_Id"))

        End With
        '-------------------------------------------------------------------
        '--Query para generar los tickets
        '-------------------------------------------------------------------
        With _Querys
            ' Same expressions as in the invoice query. Both halves of the union must produce
            ' matching columns, so any change here must be repeated there.
            Dim Pago As New TExpOperation(New TExpOperation(New TExpOperation(New TExpOperation(New TExpOperation(New TExpOperation(New TField("E", "Factura_FP_Efectivo"), OperacionExp.Suma, New TField("E", "Factura_FP_Tarjeta")), OperacionExp.Suma, New TField("E", "Factura_FP_Cheque")), OperacionExp.Suma, New TField("E", "Factura_FP_Monedero")), OperacionExp.Suma, New TField("E", "Factura_FP_NotaCredito")), OperacionExp.Suma, New TField("E", "Factura_FP_Cupon")), OperacionExp.Suma, New TField("E", "Factura_FP_Puntos"), "Pago")
            Dim Case_TipoDoc As New TCase(New TField("E", "TipoDoc_Id"), Nothing, "Tipo_Nombre")

            'Se agregan los filtros para el CASE
            Dim Param As New Welvavex.Parametros.TParametrosGeneral(Me._Transaccion.Conexion)
            If Param.Load Then
                With Case_TipoDoc
                    .AddWhen(New TValue(1), New TValue(Param.Param.Factura_Tipo1))
                    .AddWhen(New TValue(2), New TValue(Param.Param.Factura_Tipo2))
                    .AddWhen(New TValue(3), New TValue(Param.Param.Factura_Tipo3))
                    .AddWhen(New TValue(4), New TValue(Param.Param.Factura_Tipo4))
                    .AddWhen(New TValue(5), New TValue(Param.Param.Factura_Tipo3 & " Credito "))

                End With
            End If

            ' Keep this column list in the same order and count as the invoice query, because a
            ' UNION pairs columns by position.
            .Selected(New TField("S", "Emp_Id", "Emp_Id"))
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Caja_Id", "Caja_Id"))
            .Selected(New TField("E", "TipoDoc_Id", "Tipo_Id"))
            .Selected(New TField("E", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("U", "Usuario_Login", "Usuario_Username"))
            .Selected(New TNumDocumento("E", "Suc_ID", "E", "Caja_Id", "E", "Factura_Id", "Factura_Id"))
            .Selected(New TField("E", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("E", "Factura_Articulos", "Factura_Articulos"))
            .Selected(New TField("E", "Factura_SubTotal", "Factura_SubTotal"))
            .Selected(New TField("E", "Factura_Exento_Bruto", "Factura_SubTotal_Exento"))
            .Selected(New TField("E", "Factura_Gravado_Bruto", "Factura_SubTotal_Gravado"))
            .Selected(New TField("E", "Factura_Descuento", "Factura_Descuento"))
            .Selected(New TField("E", "Factura_Descuento_Exento", "Factura_Descuento_Exento"))
            .Selected(New TField("E", "Factura_Descuento_Gravado", "Factura_Descuento_Gravado"))
            .Selected(New TField("E", "Factura_Impuesto", "Factura_Impuesto"))
            .Selected(New TField("E", "Factura_Servicios", "Factura_Servicio"))
            .Selected(New TField("E", "Factura_Total", "Factura_Total"))
            .Selected(New TField("E", "Factura_Redondeo", "Factura_Redondeo"))
            .Selected(Pago)
            .Selected(Case_TipoDoc)

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            ' The ticket header is read with the same Factura_* column names and the same E alias,
            ' so all the Where conditions match the invoice query.
            .From(New TFrom("Ticket_Encabezado", "E", True))
            .From(New TFrom("Seg_Usuario", "U", True))

            .Where(New TField("S", "Emp_id"), , New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("C", "Emp_id"), , New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("E", "Emp_id"), , New TField("C", "Emp_Id"))
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_Id"), , New TField("C", "Suc_Id"))
            .Where(New TField("E", "Caja_Id"), , New TField("C", "Caja_Id"))
            .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(_Param.Fecha_Inicio, "yyyyMMdd") & " 00:00:00"))
            .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(Format(_Param.Fecha_Fin, "yyyyMMdd") & " 23:59:59"))
            .Where(New TField("U", "Usuario_Id"), , New TField("E", "Usuario_Id"))
            ' The order refers to the output aliases with an empty table prefix: branch name,
            ' register, cashier name, type id, then date. It is set only on this second query.
            .OrdenBy("", "Suc_Nombre")
            .OrdenBy("", "Caja_Id")
            .OrdenBy("", "Usuario_Nombre")
            .OrdenBy("", "Tipo_Id")
            .OrdenBy("", "Factura_Fecha")

        End With
        '

        _Union = New TUnion(_Transaccion.Conexion)
        ' The invoice query is added first and the ticket query second.
        _Union.AddSql(_QueryN)
        _Union.AddSql(_Querys)
    End Sub

    ''' <summary>
    ''' Skips a missing table. When a table is given, a single table named VentaXCajero is added to
    ''' _Datos, and adding it again when one with that name already exists raises a
    ''' DuplicateNameException.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        'Insertamos los datos de la consulta(primera tabla)
        If Not IsNothing(Dt) Then _Datos.Tables.Add(GenerarEncabezado(Dt))
    End Sub
    ''' <summary>
    ''' Sets the name on both the incoming table and its copy, and returns the copy for
    ''' LlenarDataSet to add.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As DataTable
        Dim DtEncabezado As New DataTable
        Dt.TableName = "VentaXCajero"


        ' DataTable.Copy copies the schema and the rows. Adding the copy instead of Dt avoids the
        ' error that DataTableCollection.Add raises when a table already belongs to another
        ' DataSet.
        DtEncabezado = Dt.Copy
        DtEncabezado.TableName = "VentaXCajero"
        Return DtEncabezado
    End Function

End Class
