' Reads the lot lines of a product count, taking only those whose subcount header has state "AP".
' It builds a two-table query filtered by the company, branch, warehouse, count type and count id
' held in _Cols, and joins detail to header. It returns the rows as a DataTable, or records an
' error and returns Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES

Partial Public Class TConteoProducto
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Consultar"

#Region "publicos"

#Region "detalle"

#Region "interno"

    ''' <summary>
    ''' Callers must test for Nothing, which covers both a failed open and an exception; in either
    ''' case the error text is saved under this method's name.
    ''' </summary>
    Private Function Consultar_SubConteo_Detalle_Lote() As DataTable

        Try

            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("D", "Articulo_id"))
            ' The aliases rename the lot columns, so callers read Lote, Cantidad, Vence and
            ' Fecha_Vencimiento.
            Sql.Selected(New TField("D", "Lote_Numero", "Lote"))
            Sql.Selected(New TField("D", "Lote_Cantidad", "Cantidad"))
            Sql.Selected(New TField("D", "Lote_Vence", "Vence"))
            Sql.Selected(New TField("D", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))

            Sql.From(New TFrom("INV_SubConteo_Detalle_Lote", "D", True))
            Sql.From(New TFrom("INV_SubConteo_Encabezado", "E", True))

            ' The filter values come from _Cols, so they must be filled before this call.
            Sql.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Sql.Where(New TField("D", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))

            Sql.Where(New TField("D", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Sql.Where(New TField("D", "Conteo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            ' These field-to-field conditions join header to detail on the full key; dropping any
            ' one would pair a lot row with unrelated headers and repeat it.
            Sql.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sql.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            Sql.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("D", "Bodega_Id"))
            Sql.Where(New TField("E", "Conteo_Tipo"), OperadoresFiltros.Igual, New TField("D", "Conteo_Tipo"))
            Sql.Where(New TField("E", "Conteo_Id"), OperadoresFiltros.Igual, New TField("D", "Conteo_Id"))

            Sql.Where(New TField("E", "SubConteo_Id"), OperadoresFiltros.Igual, New TField("D", "SubConteo_Id"))
            ' A count whose subcounts are all in other states yields an empty table, not Nothing.
            Sql.Where(New TField("E", "SubConteo_Estado"), OperadoresFiltros.Igual, New TValue("AP"))

            If (Sql.Open()) Then
                Sql.Data.TableName = "ConteoDetalleLote"
                Return Sql.Data
            Else
                Metodos.Save_Msg(Me, Sql.MSG_Error, "Consultar_SubConteo_Detalle_Lote")
                Return Nothing
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message(), "Consultar_SubConteo_Detalle_Lote")
            Return Nothing
        End Try

    End Function

#End Region

#End Region

#End Region

#End Region

End Class
