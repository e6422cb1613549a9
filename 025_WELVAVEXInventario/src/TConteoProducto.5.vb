' Writes the sales discount that applies right now onto the detail rows of one inventory count in
' INV_Conteo_Detalle. Each function builds a TUpdate on the shared `_Transaccion` connection. Its
' FROM chain starts at Descuento_Venta, joins the branch link, then the article or category link,
' and finally the count detail. The rows are narrowed by the current count's keys in `_Cols` and
' by the discount's flags, date, time and weekday. On failure the exception text is stored in
' `_MsgError` and False is returned, so callers must check the result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TConteoProducto
    Inherits TManagerTable

#Region "Campos Obteniidos de descuento"

    ''' <summary>
    ''' Se usa para actualizar el monto a cobrar por Producto por Consepto del Descuento
    ''' </summary>
    Private Function Aplicar_Modifica_Detalle_Descuento_Articulo() As Boolean
        Dim Sql As TUpdate

        Try
            ' Built as a CASE on Descuento_Global: when it is 1 the value written is
            ' Descuento_Porcentaje, otherwise Descuento_Monto.
            Dim CASE_Montos As New TCase(New TField("Descuento_Global"), New TField("Descuento_Monto"))
            CASE_Montos.AddWhen(New TValue(1), New TField("Descuento_Porcentaje"))

            ' The inner join keeps only discounts linked to a branch; the branch is narrowed to
            ' `_Cols.Suc_id` in the filters below.
            Dim JOIN_Sucursal As New TJoin(TTipoJoin.Inner, "Descuento_Venta_Sucursal", "B", True)
            JOIN_Sucursal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            JOIN_Sucursal.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("B", "Descuento_ID"))

            Dim JOIN_Articulo As New TJoin(TTipoJoin.Inner, "Descuento_Venta_Articulo", "C", True)
            JOIN_Articulo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            JOIN_Articulo.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("C", "Descuento_ID"))

            ' Links each discounted article to its count lines, so only articles present in the
            ' count are touched.
            Dim JOIN_Det_Prod As New TJoin(TTipoJoin.Inner, "INV_Conteo_Detalle", "E", True)
            JOIN_Det_Prod.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            JOIN_Det_Prod.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))

            Sql = New TUpdate(_Transaccion.Conexion)
            Sql.Table = "INV_Conteo_Detalle"
            Sql.SetValue("Detalle_Desc_Porc_Venta", CASE_Montos)

            Sql.From(New TFrom("Descuento_Venta", "A", True))
            Sql.From(JOIN_Sucursal)
            Sql.From(JOIN_Articulo)
            Sql.From(JOIN_Det_Prod)

            ' Emp_id and Suc_id are filtered on both the discount side (A, B) and the detail side
            ' (E). The remaining E filters pin the update to the single count identified by
            ' `_Cols`.
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Sql.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Sql.Where(New TField("E", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            Sql.Where(New TField("E", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Sql.Where(New TField("E", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))

            ' Tipo_Id 0 selects article-level discounts, while the category function uses 1. Only
            ' automatic price discounts pass; those tied to express, card payment or client are
            ' excluded.
            Sql.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(0))
            Sql.Where(New TField("A", "Descuento_Precio"), OperadoresFiltros.Igual, New TValue(1))
            Sql.Where(New TField("A", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
            Sql.Where(New TField("A", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
            Sql.Where(New TField("A", "Descuento_Aplica_Pago_Tarjeta"), OperadoresFiltros.Igual, New TValue(0))
            Sql.Where(New TField("A", "Descuento_Aplica_Cliente"), OperadoresFiltros.Igual, New TValue(0))
            ' Style 112 turns GETDATE into a yyyymmdd string, so the database server's date is
            ' compared with the start and end columns.
            Sql.Where(New TField("A", "Descuento_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TField("Convert(Varchar,Getdate(),112)"))
            Sql.Where(New TField("A", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TField("Convert(Varchar,Getdate(),112)"))
            ' Style 114 keeps only hh:mi:ss:mmm, and converting it back to datetime puts it on the
            ' base date. For example, 14:30 becomes 1900-01-01 14:30:00.000, so only the time of
            ' day is compared.
            Sql.Where(New TField("A", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TField("Convert(Datetime,Convert(Varchar,Getdate(),114))"))
            Sql.Where(New TField("A", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TField("Convert(Datetime,Convert(Varchar,Getdate(),114))"))
            ' The weekday column is picked on the application machine's clock, not GETDATE.
            ' DayOfWeek gives Sunday=0 through Saturday=6, and Sunday is remapped to 7, so Monday
            ' reads Descuento_Dia1 and Sunday reads Descuento_Dia7. A nonzero value enables that
            ' day.
            Sql.Where(New TField("A", "Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

            ' Turning a failed Execute into an exception routes it through the same catch as
            ' builder errors.
            If Sql.Execute = False Then
                Throw New Exception(Sql.MSG_Error)
            End If
            Sql = Nothing

            Return True
        Catch ex As Exception
            ' ToString keeps the exception type and stack trace in `_MsgError`, not just the
            ' message.
            _MsgError = ex.ToString()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does the same for category-level discounts: a discount linked to a category reaches every
    ''' count line whose article belongs to that category.
    ''' </summary>
    Private Function Aplicar_Modifica_Detalle_Descuento_Categoria() As Boolean
        Dim sql As TUpdate
        Try

            Dim JOIN_Sucursal As New TJoin(TTipoJoin.Inner, "Descuento_Venta_Sucursal", "B", True)
            JOIN_Sucursal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            JOIN_Sucursal.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("B", "Descuento_ID"))

            Dim JOIN_Art As New TJoin(TTipoJoin.Inner, "Descuento_Venta_Categoria", "C", True)
            JOIN_Art.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            JOIN_Art.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("C", "Descuento_ID"))

            ' Expands the category to all its articles through Articulo.Categoria_Id, so one
            ' discount row can update many detail rows.
            Dim JOIN_Art_Prod As New TJoin(TTipoJoin.Inner, "Articulo", "D", True)
            JOIN_Art_Prod.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            JOIN_Art_Prod.Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D", "Categoria_Id"))

            Dim JOIN_Det_Prod As New TJoin(TTipoJoin.Inner, "INV_Conteo_Detalle", "E", True)
            JOIN_Det_Prod.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            JOIN_Det_Prod.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))

            sql = New TUpdate(_Transaccion.Conexion)
            sql.Table = "INV_Conteo_Detalle"
            ' Unlike the article version, the percentage used when Descuento_Global is 1 comes
            ' from the category link (C.Porcentaje_Contado).
            Dim CASE_Montos As New TCase(New TField("Descuento_Global"), New TField("Descuento_Monto"))
            CASE_Montos.AddWhen(New TValue(1), New TField("C", "Porcentaje_Contado"))
            sql.SetValue("Detalle_Desc_Porc_Venta", CASE_Montos)

            sql.From(New TFrom("Descuento_Venta", "A", True))
            sql.From(JOIN_Sucursal)
            sql.From(JOIN_Art)
            sql.From(JOIN_Art_Prod)
            sql.From(JOIN_Det_Prod)

            sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sql.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            sql.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sql.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            sql.Where(New TField("E", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            sql.Where(New TField("E", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            sql.Where(New TField("E", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))


            ' Tipo_Id 1 marks category discounts; the flag, date, time and weekday filters match
            ' the article function.
            sql.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(1))
            sql.Where(New TField("A", "Descuento_Precio"), OperadoresFiltros.Igual, New TValue(1))
            sql.Where(New TField("A", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
            sql.Where(New TField("A", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
            sql.Where(New TField("A", "Descuento_Aplica_Pago_Tarjeta"), OperadoresFiltros.Igual, New TValue(0))
            sql.Where(New TField("A", "Descuento_Aplica_Cliente"), OperadoresFiltros.Igual, New TValue(0))
            sql.Where(New TField("A", "Descuento_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TField("Convert(Varchar,Getdate(),112)"))
            sql.Where(New TField("A", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TField("Convert(Varchar,Getdate(),112)"))
            sql.Where(New TField("A", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TField("Convert(Datetime,Convert(Varchar,Getdate(),114))"))
            sql.Where(New TField("A", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TField("Convert(Datetime,Convert(Varchar,Getdate(),114))"))
            sql.Where(New TField("A", "Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

            ' Reuses the same CASE expression, so only rows whose stored value differs from the
            ' computed one are written. Rows already holding the value are left alone; the article
            ' function has no such filter.
            sql.Where(New TField("E", "Detalle_Desc_Porc_Venta"), OperadoresFiltros.Diferente, CASE_Montos)

            If sql.Execute() = False Then
                Throw New Exception(sql.MSG_Error)
            End If
            sql = Nothing

            Return True
        Catch ex As Exception
            _MsgError = ex.ToString
            Return False
        End Try
    End Function

#End Region

End Class
