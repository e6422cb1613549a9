' Gathers the per-line values kept in _Cols by querying the transaction's connection: the
' frequent-customer program and its point settings, the article's point type, a price-list price,
' the unit symbol and weight conversion, the main image path, active alerts and a laboratory
' discount. Each lookup builds a TQuery, opens it and reads only the first row, so when several
' rows match, the one used depends on the database's order. Most methods first reset the _Cols
' fields they own, so a lookup that finds nothing leaves defaults rather than the previous line's
' values. Failures are mostly logged through Metodos.Save_Msg or turned into a 0 or False result.
' Determinar_Puntaje_Articulos does nothing unless it gets a positive program id, such as the one
' Determinar_Cliente_Frecuente returns.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Facturacion.TFacturaLinea
Imports Opera = WELVAVEX.AccesoDatos.OperadoresFiltros

Partial Public Class TFacturaLinea
    Inherits TManagerTable
    ''' <summary>
    ''' Returns the CF_ID of a program for this company whose date range includes today and that
    ''' owns the given card, or 0 when there is none. As a side effect, it stores that program's
    ''' point cost and minimum in _Cols.
    ''' </summary>
    Protected Function Determinar_Cliente_Frecuente(ByVal pEmp_id As Integer, ByVal pTarjeta_Id As Integer) As Integer
        Try
            With _Cols
                ' Defaults of cost 1 and minimum 0 remain when there is no card (id 0 or
                ' negative), no matching row, or a failed query.
                .Costo_Punto = 1
                .Minimo_Punto = 0
                If pTarjeta_Id > 0 Then
                    Dim Q1 As New TQuery(_Transaccion.Conexion)
                    Q1.Selected(New TField("C", "CF_ID"))
                    Q1.Selected(New TField("C", "CF_Punto_Costo"))
                    Q1.Selected(New TField("C", "CF_Punto_Minimo"))
                    Q1.From(New TFrom("Cliente_Frecuente", "C", True))
                    Q1.From(New TFrom("Cliente_Frecuente_Tarjeta", "F", True))
                    Q1.Where(New TField("C", "Emp_Id"), Opera.Igual, New TValue(pEmp_id))
                    ' Formatting Now as yyyy/MM/dd and parsing it back drops the time of day. At
                    ' 14:30 the value compared is today at 00:00, so a range ending today still
                    ' matches.
                    Q1.Where(New TField("C", "CF_Fecha_inicial"), Opera.MenorOIgual, New TValue(CDate(Now.ToString("yyyy/MM/dd"))))
                    Q1.Where(New TField("C", "CF_Fecha_final"), Opera.MayorOIgual, New TValue(CDate(Now.ToString("yyyy/MM/dd"))))
                    ' These two conditions join the card table F to program C on company and
                    ' program id.
                    Q1.Where(New TField("F", "Emp_Id"), Opera.Igual, New TField("C", "Emp_id"))
                    Q1.Where(New TField("F", "CF_id"), Opera.Igual, New TField("C", "CF_id"))
                    Q1.Where(New TField("F", "CF_Tarjeta_Id"), Opera.Igual, New TValue(pTarjeta_Id))
                    If Q1.Open Then
                        If Q1.RowCount > 0 Then
                            .Costo_Punto = CDbl(Q1.Data.Rows(0).Item("CF_Punto_Costo"))
                            .Minimo_Punto = CDbl(Q1.Data.Rows(0).Item("CF_Punto_minimo"))
                            Return CInt(Q1.Data.Rows(0).Item("CF_ID"))
                        End If
                    End If
                End If
            End With
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Sets _Cols.CF_Tipo to the article's type within the program, and only if the program is
    ''' linked to this branch. Puntaje is reset to 0 and is not computed here.
    ''' </summary>
    Protected Sub Determinar_Puntaje_Articulos(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCF_Id As Integer)
        Try
            With _Cols
                .CF_Tipo = 0
                .Puntaje = 0
                ' A program id of 0, which is what Determinar_Cliente_Frecuente returns when
                ' nothing matches, leaves both fields at 0.
                If pCF_Id > 0 Then
                    Dim Q1 As New TQuery(_Transaccion.Conexion)
                    Q1.Selected(New TField("B", "CF_Tipo"))
                    Q1.From(New TFrom("Cliente_Frecuente_Sucursal", "A", True))
                    Q1.From(New TFrom("Cliente_Frecuente_Articulos", "B", True))
                    Q1.Where(New TField("A", "Emp_id"), Opera.Igual, New TValue(pEmp_id))
                    Q1.Where(New TField("A", "CF_id"), Opera.Igual, New TValue(pCF_Id))
                    Q1.Where(New TField("A", "Suc_id"), Opera.Igual, New TValue(pSuc_id))
                    Q1.Where(New TField("B", "Emp_id"), Opera.Igual, New TField("A", "Emp_id"))
                    Q1.Where(New TField("B", "CF_id"), Opera.Igual, New TField("A", "CF_id"))
                    Q1.Where(New TField("B", "Articulo_id"), Opera.Igual, New TValue(pArt_id))
                    If Q1.Open Then
                        If Q1.RowCount > 0 Then
                            .CF_Tipo = CInt(Q1.Data.Rows(0).Item("CF_Tipo"))
                        End If
                    Else
                        ' A failed query is logged under this method's name. Exceptions below are
                        ' logged with ex.Source instead.
                        Metodos.Save_Msg(Me, Q1.MSG_Error, "Determinar_Puntaje_Articulo")
                    End If
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the price-list price for this company, customer and article as of now in slot 6 of
    ''' _Cols.Precio. Tiene_Precio_Lista is True only for a price above 0, so a price of 0 counts as
    ''' no list price. If an exception happens before the assignment, slot 6 keeps its earlier
    ''' value.
    ''' </summary>
    Private Sub Determina_Lista_Precios(ByVal pEmp_Id As Integer, ByVal pCliente_Id As Integer, ByVal pArticulo_Id As String)
        Try
            Dim _TListaPrecios As New TListaPrecios(_Transaccion.Conexion)
            Dim F As New ParamFilter
            F.Empresa = pEmp_Id
            F.FechaDesde = Now
            F.Articulo = pArticulo_Id
            F.Cliente = pCliente_Id
            _Cols.Precio(6) = _TListaPrecios.Consultar_Precio_Articulo_En_Detalle(F)
            _Cols.Tiene_Precio_Lista = _Cols.Precio(6) > 0
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
        End Try
    End Sub
    ''' <summary>
    ''' Two lookups: the symbol of the given unit, and then the factor that converts the company's
    ''' default weight unit into that unit, multiplied by the package weight.
    ''' </summary>
    Private Sub Determina_Unidad_Medida(ByVal pEmp_Id As Integer, ByVal pUnidad_Id_Peso As Integer,
                                        ByVal pPeso_Empaque As Double)
        Try
            ' These are reset first, so a missing unit or a missing conversion row yields "" and
            ' 0.
            _Cols.Unidad_Simbolo = ""
            _Cols.Conversion_Peso = 0
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("Unidad_Simbolo"))
            Q1.From(New TFrom("Unidad", True))
            Q1.Where(New TField("Emp_Id"), Opera.Igual, New TValue(pEmp_Id))
            Q1.Where(New TField("Unidad_Id"), Opera.Igual, New TValue(pUnidad_Id_Peso))
            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    _Cols.Unidad_Simbolo = CStr(Q1.Data.Rows(0).Item("Unidad_Simbolo"))
                End If
            End If

            ' The conversion step runs only for a positive unit id. The symbol query above runs
            ' for any id.
            If pUnidad_Id_Peso > 0 Then
                Dim unid As Integer = 0
                Dim _TUnidad As TUnidad = Nothing
                Dim F As New ParamFilter
                F.Empresa = pEmp_Id
                F.TipoFiltro = TParam.Id_Tipo_Unidad
                F.Tipo_Unidad = TTipo_Unidad_Medida.Peso
                _TUnidad = New TUnidad(_Transaccion.Conexion)
                ' If no default weight unit is found, unid stays 0 and the conversion query looks
                ' for Unidad_Id 0.
                If _TUnidad.Obtener_Default(F) Then
                    unid = _TUnidad.Col.Unidad_Id
                End If
                ' The same query object is cleared and reused for the second lookup.
                Q1.Clear()
                Q1.Selected(New TField("Unidad_Conversion_Factor"))
                Q1.From(New TFrom("Unidad_Conversion", True))
                Q1.Where(New TField("Emp_Id"), Opera.Igual, New TValue(pEmp_Id))
                Q1.Where(New TField("Unidad_Id"), Opera.Igual, New TValue(unid))
                ' Unidad_Id is the default weight unit and Unidad_Conversion_Id is the line's
                ' unit.
                Q1.Where(New TField("Unidad_Conversion_Id"), Opera.Igual, New TValue(pUnidad_Id_Peso))
                If Q1.Open Then
                    If Q1.RowCount > 0 Then
                        ' Example: a factor of 1000 and a package weight of 0.5 give a
                        ' Conversion_Peso of 500.
                        _Cols.Conversion_Peso = CDbl(Q1.Data.Rows(0).Item("Unidad_Conversion_Factor") * pPeso_Empaque)
                    End If
                End If
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' Unlike the other lookups here, this one also keeps the exception text in _MsgError.
            _MsgError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Returns the path of the article's image marked Imagen_Principal = 1. It returns "" when
    ''' there is none, when the query fails, or on an exception.
    ''' </summary>
    Private Function Determina_Imagen_Principal(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim Imagen As String = ""
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("A", "Imagen_Path"))
            Q1.From(New TFrom("Articulo_Imagenes", "A", True))
            Q1.Where(New TField("A", "Emp_id"), Opera.Igual, New TValue(pEmp_Id))
            Q1.Where(New TField("A", "Articulo_Id"), Opera.Igual, New TValue(pArticulo_Id))
            Q1.Where(New TField("A", "Imagen_Principal"), Opera.Igual, New TValue(1))
            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    Imagen = CStr(Q1.Data.Rows(0).Item("Imagen_Path"))
                End If
            Else
                Metodos.Save_Msg(Me, Q1.MSG_Error, "Determina_Imagen_Principal")
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
        End Try
        Return Imagen
    End Function
    ''' <summary>
    ''' Returns the alerts that are active right now and assigned to this branch and article,
    ''' ordered by type priority and then alert id. There is no Try block, so exceptions reach the
    ''' caller.
    ''' </summary>
    Protected Function Determina_Alertas(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer,
                                         ByVal pArt_id As String) As DataTable
        Dim Q1 As New TQuery(_Transaccion.Conexion)

        ' Dt is the empty result used when nothing matches or the query fails. Its column names
        ' equal the aliases selected below, so callers can read the same columns either way.
        Dim Dt As New DataTable("Alertas")
        Dt.Columns.Add(New DataColumn("Alerta_Id", Type.GetType("System.Int64")))
        Dt.Columns.Add(New DataColumn("Tipo_Alerta_Id", Type.GetType("System.Int32")))
        Dt.Columns.Add(New DataColumn("Alerta_Nombre", Type.GetType("System.String")))
        Dt.Columns.Add(New DataColumn("Alerta_Descripcion", Type.GetType("System.String")))
        Dt.Columns.Add(New DataColumn("Alerta_Color", Type.GetType("System.String")))
        Dt.Columns.Add(New DataColumn("Alerta_Mensaje", Type.GetType("System.String")))
        Dt.Columns.Add(New DataColumn("Tipo_Alerta_Nombre", Type.GetType("System.String")))
        Dt.Columns.Add(New DataColumn("Tipo_Alerta_Prioridad", Type.GetType("System.Int32")))
        Dt.Columns.Add(New DataColumn("Alerta_Incluir_Bitacora_Venta", Type.GetType("System.Boolean")))
        Dt.Columns.Add(New DataColumn("Alerta_Busqueda_Articulo", Type.GetType("System.Boolean")))
        Dt.Columns.Add(New DataColumn("Alerta_Escaneo_Articulo", Type.GetType("System.Boolean")))

        With Q1
            .Selected(New TField("A", "PV_Alerta_Id", "Alerta_Id"))
            .Selected(New TField("D", "PV_Tipo_Alerta_Id", "Tipo_Alerta_Id"))
            .Selected(New TField("A", "PV_Alerta_Nombre", "Alerta_Nombre"))
            .Selected(New TField("A", "PV_Alerta_Descripcion", "Alerta_Descripcion"))
            .Selected(New TField("A", "PV_Alerta_Color", "Alerta_Color"))
            .Selected(New TField("A", "PV_Alerta_Mensaje", "Alerta_Mensaje"))
            .Selected(New TField("D", "PV_Tipo_Alerta_Nombre", "Tipo_Alerta_Nombre"))
            .Selected(New TField("D", "PV_Tipo_Alerta_Prioridad", "Tipo_Alerta_Prioridad"))
            .Selected(New TField("A", "PV_Alerta_Incluir_Bitacora_Venta", "Alerta_Incluir_Bitacora_Venta"))
            .Selected(New TField("A", "PV_Alerta_Busqueda_Articulo", "Alerta_Busqueda_Articulo"))
            .Selected(New TField("A", "PV_Alerta_Escaneo_Articulo", "Alerta_Escaneo_Articulo"))
            With Q1
                .From(New TFrom("PV_Alerta", "A", True))
                .From(New TFrom("PV_Alerta_Sucursal", "B", True))
                .From(New TFrom("PV_Alerta_Articulo", "C", True))
                .From(New TFrom("PV_Tipo_Alerta", "D", True))

                .Where(New TField("A", "Emp_Id"), Opera.Igual, New TValue(pEmp_id))
                .Where(New TField("D", "Emp_Id"), Opera.Igual, New TValue(pEmp_id))
                .Where(New TField("A", "PV_Alerta_Activa"), Opera.Igual, New TValue(True))
                ' These conditions compare against Now including the time, unlike the date-only
                ' comparisons elsewhere in this class.
                .Where(New TField("A", "PV_Alerta_Fecha_Inicio"), Opera.MenorOIgual, New TValue(Now))
                .Where(New TField("A", "PV_Alerta_Fecha_Final"), Opera.MayorOIgual, New TValue(Now))
                .Where(New TField("B", "Sucursal_Id"), Opera.Igual, New TValue(pSuc_id))
                ' B, C and D are joined to alert A by its id and its type id.
                .Where(New TField("B", "PV_Alerta_Id"), Opera.Igual, New TField("A", "PV_Alerta_Id"))
                .Where(New TField("C", "PV_Alerta_Id"), Opera.Igual, New TField("A", "PV_Alerta_Id"))
                .Where(New TField("D", "PV_Tipo_Alerta_Id"), Opera.Igual, New TField("A", "PV_Tipo_Alerta_Id"))
                .Where(New TField("C", "Articulo_id"), Opera.Igual, New TValue(pArt_id))

                .OrdenBy("D", "PV_Tipo_Alerta_Prioridad", TipoOrden.Ascendente)
                .OrdenBy("A", "PV_Alerta_Id", TipoOrden.Ascendente)
            End With

            If .Open Then
                If .RowCount > 0 Then
                    ' The query result is renamed so that both return paths carry the table name
                    ' "Alertas".
                    .Data.TableName = "Alertas"
                    Return .Data
                Else
                    Return Dt
                End If
            Else
                Return Dt
            End If
        End With
    End Function
    ''' <summary>
    ''' Returns True whenever the query runs, whether or not a discount is found. It returns False
    ''' on a query failure or an exception, and in that case _Cols.Descuento_Laboratorio is left
    ''' untouched.
    ''' </summary>
    Protected Function Determina_Descuento_Laboratorio(ByVal pEmp_id As Integer, ByVal pSucursal As Integer,
                                                       ByVal pBod_id As Integer,
                                                       ByVal pArt_id As String, ByVal pLaboratorio_Id As Long) As Boolean
        Try
            ' The CASE picks the discount value: when Laboratorio_Global is 1, it uses the article
            ' row's Laboratorio_Porcentaje; when it is 0, it uses the header's Laboratorio_Monto.
            ' The result is aliased Laboratorio_Monto.
            Dim c As New TCase(New TField("D", "Laboratorio_Global"), "Laboratorio_Monto")
            c.AddWhen(New TValue(1), New TField("A", "Laboratorio_Porcentaje"))
            c.AddWhen(New TValue(0), New TField("D", "Laboratorio_Monto"))

            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("D", "Laboratorio_Descuento_Venta_Id", "Id"))
            Q1.Selected(New TField("D", "Laboratorio_Nombre"))
            Q1.Selected(c)
            Q1.From(New TFrom("Laboratorio_Descuento_Venta", "D", True))
            Q1.From(New TFrom("Laboratorio_Descuento_Venta_Articulo", "A", True))
            Q1.Where(New TField("D", "Laboratorio_Descuento_Venta_Id"), Opera.Igual, New TValue(pLaboratorio_Id))
            Q1.Where(New TField("D", "Emp_id"), Opera.Igual, New TValue(pEmp_id))
            ' Date and time are checked separately, so a range of 08:00 to 12:00 applies during
            ' those hours on every day between the start and end dates.
            Q1.Where(New TField("D", "Laboratorio_Fecha_inicio"), Opera.MenorOIgual, New TValue(Rutinas.GetDate(Now)))
            Q1.Where(New TField("D", "Laboratorio_Fecha_Final"), Opera.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
            Q1.Where(New TField("D", "Laboratorio_Hora_Inicio"), Opera.MenorOIgual, New TValue(Rutinas.GetTime(Now)))
            Q1.Where(New TField("D", "Laboratorio_Hora_Final"), Opera.MayorOIgual, New TValue(Rutinas.GetTime(Now)))
            ' Sunday maps to 7 and the other days use their DayOfWeek number, so the columns run
            ' from Laboratorio_Dia1 (Monday) to Laboratorio_Dia7 (Sunday). On a Wednesday,
            ' Laboratorio_Dia3 must be non-zero.
            Q1.Where(
                New TField("D", CStr("Laboratorio_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek))), Opera.Diferente,
                New TValue(0))
            Q1.Where(New TField("A", "Laboratorio_Descuento_Venta_Id"), Opera.Igual,
                     New TField("D", "Laboratorio_Descuento_Venta_Id"))
            Q1.Where(New TField("A", "Articulo_id"), Opera.Igual, New TValue(pArt_id))
            If Q1.Open Then
                With _Cols
                    ' The discount is replaced by a new record on every successful query, so an
                    ' article with no match ends up with an empty record rather than a previous
                    ' line's discount.
                    .Descuento_Laboratorio = New TRegFacturaDescuento
                    If Q1.Data.Rows.Count > 0 Then
                        .Descuento_Laboratorio.ID = CInt(Q1.Data.Rows(0).Item("Id"))
                        ' The name is cut to its first 30 characters.
                        .Descuento_Laboratorio.Nombre = Mid(CStr(Q1.Data.Rows(0).Item("Laboratorio_Nombre")), 1, 30)
                        ' Porcentaje receives whichever value the CASE chose, including the
                        ' header's Laboratorio_Monto when the discount is not global.
                        .Descuento_Laboratorio.Porcentaje = CDbl(Q1.Data.Rows(0).Item("Laboratorio_Monto"))
                        .Descuento_Laboratorio.Origen = OrigenDescuento.Descuento_Laboratorio
                    End If
                End With
            Else
                ' A failed query is raised here and caught below, which turns it into a False
                ' result.
                Throw New Exception(Q1.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
