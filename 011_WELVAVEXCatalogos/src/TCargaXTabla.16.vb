' Moves rows imported from a spreadsheet into a temporary table on to their destination table,
' using the data-access builders TJoin, TQuery, TInsert, TUpdate and TDelete over the connection
' of _Transaccion. The generic and volume-promotion loaders join the temporary table (alias A) to
' the destination (alias B) on every key column. They update destination rows that match and
' insert through a left-join select, taking only rows whose MsgError is empty. The price loader
' writes a header row, then detail rows linked by the header's identity value, then hands both to
' a stored procedure. A separate routine normalises Articulo_Id in a table, mapping equivalent
' codes to their base articles. Every statement that fails raises an exception carrying the
' builder's MSG_Error.
Imports WELVAVEX.AccesoDatos

Partial Public Class TCargaXTabla
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Carga Masiva"

    ''' <summary>
    ''' Ejecuta todos los métodos de carga masiva sobre excel
    ''' </summary>
    ''' <param name="pBD">Identificador de la BD, Ventas o SFC</param>
    ''' <param name="pTabla">Identificador de la tabla dentro de la carga masiva</param>
    ''' <param name="pTablaBase">Nombre de la tabla Destino</param>
    ''' <param name="pTablaTemp">Nombre de la tabla Temporal de Importacion</param>
    ''' <param name="pAcccion">Identificador del tipo accion sobre la carga: 0.Insert y 1.Actualización</param>
    ''' <param name="pLlaveTabla">Llave Primaria de acuerdo a la Tabla Destino</param>
    ''' <param name="pColumnasTabla">Listado de campos de la tabla para la accion de insercion o actualización</param>
    ''' <param name="pUsuario">Identificador del usuaro</param>
    Private Function Ejecutar_Acciones_Sobre_Excel(ByVal pBD As Integer, ByVal pTabla As Integer, ByVal pTablaBase As String, ByVal pTablaTemp As String, ByVal pAcccion As Integer, ByVal pLlaveTabla As String, ByVal pColumnasTabla As String, ByVal pUsuario As Integer) As Boolean
        ' The return value is set only on the last line, so callers see True or an exception and
        ' never False. pAcccion 0 only inserts. Any other value updates existing rows; except for
        ' table 79 it then inserts, and for table 73 it also deletes.
        Dim com As TJoin
        Dim sel As TQuery
        Dim ins As TInsert
        Dim upd As TUpdate
        Dim del As TDelete
        Dim LlaveTabla As String()
        Dim llaveColName As String
        Dim LlaveTop As Long
        Dim LlaveTope As String

        'Si los parámetros llave o columnas vienen vacios entonces se manda mensaje
        If pLlaveTabla = "" Then
            ' Both lists drive every statement below, and an empty key would leave the joins with
            ' no conditions, so the load stops before any SQL runs.
            Throw New Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        If pColumnasTabla = "" Then
            Throw New Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        ' Splits on commas with no trimming. "Emp_Id,Articulo_Id" gives two column names and so
        ' two equality conditions on each join, while "Emp_Id, Articulo_Id" would give a second
        ' name with a leading space.
        LlaveTabla = pLlaveTabla.Split(",")

        If pAcccion = 0 Then
            'Insert
            com = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
            ' Adds one A.col = B.col condition per key column, so a temporary row meets a
            ' destination row only when the whole key matches.
            For Each llaveColName In LlaveTabla
                com.Where(New TField("A", llaveColName), OperadoresFiltros.Igual, New TField("B", llaveColName))
            Next

            ' The helper fills the select list from the column lists, with A as the temporary
            ' table and B as the left-joined destination. Only rows whose MsgError equals the
            ' empty string pass, and a NULL MsgError fails that equality in SQL.
            sel = New TQuery(_Transaccion.Conexion)
            Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, sel, "A", "B")
            With sel
                ' Table 6 carries vendedor_nombre_completo beyond the configured columns. It is
                ' added to this select, to the insert column list below and to the update's SET
                ' list, and these additions must stay in step.
                If pTabla = 6 Then
                    .Selected(New TField("A", "vendedor_nombre_completo"))
                End If
                .From(New TFrom(pTablaTemp, "A", True))
                .From(com)
                .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
            End With

            ' The insert reads from the select above, wrapped as the derived table Tmp, so the
            ' select's columns and the insert's columns must match in number and order.
            ins = New TInsert(_Transaccion.Conexion)
            Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, ins, "Tmp", pUsuario)
            With ins
                .Table = pTablaBase
                If pTabla = 6 Then
                    .Into("vendedor_nombre_completo", New TField("tmp", "vendedor_nombre_completo"))
                End If
                .From(New TFrom(sel, "Tmp"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Else
            'Actualizacion
            com = New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
            ' The inner join limits the update to temporary rows whose full key already exists in
            ' the destination.
            For Each llaveColName In LlaveTabla
                com.Where(New TField("A", llaveColName), OperadoresFiltros.Igual, New TField("B", llaveColName))
            Next

            upd = New TUpdate(_Transaccion.Conexion)
            ' Table 79 skips the configured columns and updates only the maximum public price and
            ' its update date. Every other table gets its SET list from the helper, which is told
            ' whether this table has an update-date column.
            If pTabla <> 79 Then
                Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, upd, "A", "B", Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
            End If
            With upd
                .Table = pTablaBase

                If pTabla = 6 Then
                    .SetValue("vendedor_nombre_completo", New TField("A", "vendedor_nombre_completo"))
                End If

                If pTabla = 79 Then
                    .SetValue("Articulo_Precio_Maximo_Publico", New TField("A", "Articulo_Precio_Maximo_Publico"))
                    ' GETDATE() is passed as a field expression, so the date comes from the
                    ' database server when the statement runs.
                    .SetValue("Articulo_Fec_Actualizacion", New TField("GETDATE()"))
                End If

                .From(New TFrom(pTablaTemp, "A", True))
                .From(com)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                Dim ejec = .Execute
                If Not ejec Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' This runs after the update, so the update touches only rows that existed before this
            ' load. For table 79 the load is update-only, and keys in the file that are new to the
            ' destination are not added.
            If pTabla <> 79 Then
                com = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
                For Each llaveColName In LlaveTabla
                    com.Where(New TField("A", llaveColName), OperadoresFiltros.Igual, New TField("B", llaveColName))
                Next

                sel = New TQuery(_Transaccion.Conexion)
                Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, sel, "A", "B")
                With sel
                    .From(New TFrom(pTablaTemp, "A", True))
                    If pTabla = 6 Then
                        .Selected(New TField("A", "vendedor_nombre_completo"))
                    End If
                    .From(com)
                    .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
                End With

                ins = New TInsert(_Transaccion.Conexion)
                Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, ins, "Tmp", pUsuario)
                With ins
                    .Table = pTablaBase
                    If pTabla = 6 Then
                        .Into("vendedor_nombre_completo", New TField("tmp", "vendedor_nombre_completo"))
                    End If
                    .From(New TFrom(sel, "Tmp"))
                    If Not .Execute Then
                        Throw New Exception(.MSG_Error)
                    End If
                End With

                ' LlaveTope names a column whose value scopes a deletion. Only table 73 sets one
                ' (PV_Alerta_Id); for every other table the block below is skipped.
                LlaveTop = 0
                LlaveTope = ""

                Select Case pTabla
                    Case 73
                        LlaveTope = "PV_Alerta_Id"
                End Select

                If LlaveTope <> "" Then
                    ' Reads the LlaveTope column from the first row the server returns from the
                    ' temporary table. If there are no rows or Open fails, LlaveTop stays 0.
                    Dim selTop As New TQuery(_Transaccion.Conexion)
                    With selTop
                        .Selected(New TField("", "top(1) " & LlaveTope, "LlaveTop"))
                        .From(New TFrom(pTablaTemp, True))
                        If .Open Then
                            If .RowCount > 0 Then
                                LlaveTop = .Data.Rows(0).Item("LlaveTop")
                            End If
                        End If
                    End With

                    ' The right join keeps every destination row, and the helper is called with
                    ' the aliases reversed (B as the source, A as the joined side). The Where then
                    ' limits the set to rows whose LlaveTope column equals LlaveTop, for example
                    ' PV_Alerta_Id = 15 when that first row carries 15.
                    com = New TJoin(TTipoJoin.Right, pTablaBase, "B", True)
                    For Each llaveColName In LlaveTabla
                        com.Where(New TField("A", llaveColName), OperadoresFiltros.Igual, New TField("B", llaveColName))
                    Next

                    sel = New TQuery(_Transaccion.Conexion)
                    Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, sel, "B", "A")
                    With sel
                        .From(New TFrom(pTablaTemp, "A", True))
                        .From(com)
                        .Where(New TField("B", LlaveTope), OperadoresFiltros.Igual, New TValue(LlaveTop))
                    End With

                    ' The select becomes the derived table B, inner-joined to the destination A on
                    ' every key column. The delete therefore removes destination rows that match
                    ' that set by their full key.
                    Dim comParaDel As New TJoin(TTipoJoin.Inner, sel, "B")

                    For Each llaveColName In LlaveTabla
                        comParaDel.Where(New TField("A", llaveColName), OperadoresFiltros.Igual, New TField("B", llaveColName))
                    Next
                    del = New TDelete(_Transaccion.Conexion)
                    With del
                        .Table = pTablaBase
                        .From(New TFrom(pTablaBase, "A", True))
                        .From(comParaDel)
                        If Not .Execute Then
                            Throw New Exception(.MSG_Error)
                        End If
                    End With
                End If
            End If
        End If

        Ejecutar_Acciones_Sobre_Excel = True
    End Function

    ' ==============================================================================
    ' Inicio 2016-09-05 Promociones por Volumen
    ' ==============================================================================
    Private Function Ejecutar_Acciones_Sobre_Excel_Promocion_Volumen_Articulo(ByVal pBD As Integer, ByVal pTabla As Integer, ByVal pTablaBase As String, ByVal pTablaTemp As String, ByVal pAcccion As Integer, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer, ByVal pLlaveTabla As String, ByVal pColumnasTabla As String, ByVal pUsuario As Integer) As Boolean
        ' Follows the generic flow without any table-specific columns. An insert load first calls
        ' RemovePromo on TPromoVolumenArticulo with Emp_Id and Promocion_Id set, and stops with
        ' its MSG_Error if that fails. An update load applies the update, then the insert.
        Dim promoVolumen As TPromoVolumenArticulo
        Dim com As TJoin
        Dim sel As TQuery
        Dim ins As TInsert
        Dim upd As TUpdate
        Dim LlaveTabla As String()
        Dim llaveColName As String

        'Si los parámetros llave o columnas vienen vacios entonces se manda mensaje
        If pLlaveTabla = "" Then
            Throw New Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        If pColumnasTabla = "" Then
            Throw New Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        LlaveTabla = pLlaveTabla.Split(",")

        If pAcccion = 0 Then
            promoVolumen = New TPromoVolumenArticulo(_Transaccion.Conexion)
            promoVolumen.Col.Emp_Id = pEmp_Id
            promoVolumen.Col.Promocion_Id = pPromocion_Id
            If Not promoVolumen.RemovePromo() Then
                Throw New Exception(promoVolumen.MSG_Error)
            End If

            'Insert
            com = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
            For Each llaveColName In LlaveTabla
                com.Where(New TField("A", llaveColName), OperadoresFiltros.Igual, New TField("B", llaveColName))
            Next

            sel = New TQuery(_Transaccion.Conexion)
            ' This select is built by Crear_Columnas_Seleccion_Query_Insert_Temp, which receives
            ' only the temporary alias A and not the destination name. The left join to B is still
            ' added.
            Crear_Columnas_Seleccion_Query_Insert_Temp(pLlaveTabla, pColumnasTabla, sel, "A")
            With sel
                .From(New TFrom(pTablaTemp, "A", True))
                .From(com)
                .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
            End With

            ins = New TInsert(_Transaccion.Conexion)
            Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, ins, "Tmp", pUsuario)
            With ins
                .Table = pTablaBase
                .From(New TFrom(sel, "Tmp"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Else
            'Actualizacion
            com = New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
            For Each llaveColName In LlaveTabla
                com.Where(New TField("A", llaveColName), OperadoresFiltros.Igual, New TField("B", llaveColName))
            Next

            upd = New TUpdate(_Transaccion.Conexion)
            ' pBD and pTabla are used only here, to decide whether the update also sets the
            ' update-date column.
            Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, upd, "A", "B", Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
            With upd
                .Table = pTablaBase
                .From(New TFrom(pTablaTemp, "A", True))
                .From(com)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                Dim ejec = .Execute
                If Not ejec Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' After the update, rows are inserted through the same left-join select that the
            ' generic loader uses.
            com = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
            For Each llaveColName In LlaveTabla
                com.Where(New TField("A", llaveColName), OperadoresFiltros.Igual, New TField("B", llaveColName))
            Next

            sel = New TQuery(_Transaccion.Conexion)
            Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, sel, "A", "B")
            With sel
                .From(New TFrom(pTablaTemp, "A", True))
                .From(com)
                .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
            End With

            ins = New TInsert(_Transaccion.Conexion)
            Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, ins, "Tmp", pUsuario)
            With ins
                .Table = pTablaBase
                .From(New TFrom(sel, "Tmp"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
        End If

        Ejecutar_Acciones_Sobre_Excel_Promocion_Volumen_Articulo = True
    End Function
    ' ==============================================================================
    ' Fin 2016-09-05 Promociones por Volumen
    ' ==============================================================================

    ' ==============================================================================
    ' Inicio 2012-08-15 Mejoras en Carga Masiva
    ' ==============================================================================

    Private Function Ejecutar_Acciones_Sobre_Excel_Articulos_Sucursal_Precio(ByVal pTablaBase As String, ByVal pTablaTemp As String, ByVal pUsuario As Integer, ByVal pEmp_Id As Integer) As Boolean
        ' Records one Carga_Masiva_Precio_Encabezado row per call with company, user and time.
        ' Every row of the temporary table becomes a detail row with six prices, and
        ' Cambio_Precios_Carga_Masiva receives the company and header id. No MsgError filter is
        ' applied here, so all temporary rows are copied.
        Dim ins As TInsert
        Dim sp As TStoreProcedure
        Dim precio_id As Integer = 0
        Dim sel As TQuery

        ins = New TInsert(_Transaccion.Conexion)
        With ins
            .Table = "Carga_Masiva_Precio_Encabezado"

            .Into("Emp_Id", New TValue(pEmp_Id))
            .Into("Usuario_Id", New TValue(pUsuario))
            ' Now is the clock of the machine running this code, not the database server's.
            .Into("Carga_Masiva_Fecha", New TValue(Now))

            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        ' @@IDENTITY returns the last identity value generated in this connection's session.
        ' The id read here links the detail rows and the stored procedure call to the header. If
        ' Open fails, precio_id stays 0 and the detail rows get 0.
        sel = New TQuery(_Transaccion.Conexion)
        sel.Selected(New TField("@@IDENTITY"))

        If sel.Open() Then
            ' Item(0) is converted implicitly to Integer, so an identity value beyond Integer
            ' range would raise an overflow here.
            precio_id = sel.Data.Rows(0).Item(0)
        End If

        ins = New TInsert(_Transaccion.Conexion)
        With ins
            .Table = "Carga_Masiva_Precio_Detalle"

            ' Emp_Id and Suc_Id come from each temporary row rather than from pEmp_Id, while every
            ' detail row shares the same precio_id.
            .Into("Emp_Id", New TField("A", "Emp_Id"))
            .Into("Suc_Id", New TField("A", "Suc_Id"))
            .Into("Precios_Id", New TValue(precio_id))

            .Into("Articulo_Id", New TField("A", "Articulo_Id"))
            .Into("Detalle_Precio1", New TField("A", "Detalle_Precio1"))
            .Into("Detalle_Precio2", New TField("A", "Detalle_Precio2"))
            .Into("Detalle_Precio3", New TField("A", "Detalle_Precio3"))
            .Into("Detalle_Precio4", New TField("A", "Detalle_Precio4"))
            .Into("Detalle_Precio5", New TField("A", "Detalle_Precio5"))
            .Into("Detalle_Precio6", New TField("A", "Detalle_Precio6"))

            .From(New TFrom(pTablaTemp, "A", True))

            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        ' Runs last because it needs both the header id and the detail rows already stored. The
        ' parameters are passed in the order added: company, then header id.
        sp = New TStoreProcedure(_Transaccion.Conexion)
        sp.SpName = "Cambio_Precios_Carga_Masiva"

        sp.Param(New TValue(pEmp_Id), TTipoParamSP.Input)
        sp.Param(New TValue(precio_id), TTipoParamSP.Input)

        If Not sp.Execute Then
            Throw New Exception(sp.MSG_Error)
        End If

        Ejecutar_Acciones_Sobre_Excel_Articulos_Sucursal_Precio = True
    End Function

    ''' <summary>
    ''' Normalises Articulo_Id in table pTabla. It trims spaces, then replaces codes listed as
    ''' Equivalente_Id in Articulo_Equivalente with their Articulo_Id for the same Emp_Id. Finally
    ''' it rewrites ids found in Articulo with the value stored there. None of the updates has a
    ''' Where, so each covers every row of pTabla.
    ''' </summary>
    Private Function Actualizar_Articulos_Equivalentes(ByVal pTabla As String) As Boolean
        Dim ins As TUpdate
        Dim com As TJoin
        Dim upd As TUpdate

        ' Right trim, then left trim, over every row, so "  A10 " becomes "A10" before the joins
        ' compare it.
        ins = New TUpdate(_Transaccion.Conexion)
        With ins
            .Table = pTabla
            .SetValue("Articulo_Id", New TField("rtrim(Articulo_Id)"))

            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        ins = New TUpdate(_Transaccion.Conexion)
        With ins
            .Table = pTabla
            .SetValue("Articulo_Id", New TField("ltrim(Articulo_Id)"))

            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        ' This must follow the trims, because the join compares Articulo_Id with Equivalente_Id by
        ' plain equality. A row holding "X-1", listed as an equivalent of "A10" for the same
        ' company, becomes "A10".
        com = New TJoin(TTipoJoin.Inner, "Articulo_Equivalente", "B", True)
        With com
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Equivalente_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
        End With

        upd = New TUpdate(_Transaccion.Conexion)
        With upd
            .Table = pTabla
            .SetValue("Articulo_Id", New TField("B", "Articulo_Id"))

            .From(New TFrom(pTabla, "A", True))
            .From(com)

            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        ' Joins against Articulo on company and id and writes back the Articulo table's own
        ' Articulo_Id for each matching row, including rows just mapped from equivalents. Rows
        ' with no match in Articulo keep their value.
        com = New TJoin(TTipoJoin.Inner, "Articulo", "B", True)
        With com
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
        End With

        upd = New TUpdate(_Transaccion.Conexion)
        With upd
            .Table = pTabla
            .SetValue("Articulo_Id", New TField("B", "Articulo_Id"))

            .From(New TFrom(pTabla, "A", True))
            .From(com)

            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        Actualizar_Articulos_Equivalentes = True
    End Function

#End Region

End Class
