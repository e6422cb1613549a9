' Reads the state of one inventory count and prepares its detail rows for printing, always
' filtering by the company, branch, warehouse, count type and count id held in _Cols.
' ConsultarEstadoConteo loads the count header into _Data, and VerificarSubConteos reports through
' _MsgError which users still have subcounts in state "GU". The two Imprimir methods replace _Data
' with detail rows joined to article names and warehouse positions. Every method returns a Boolean
' and reports failures in _MsgError instead of throwing. The methods share _Eof, _Data and _Cols,
' so the key columns must be set before each call.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES

Partial Public Class TConteoProducto
    Inherits TManagerTable


    ''' <summary>
    ''' Returns True only when a header row matches all five key values, with its Conteo_Estado then
    ''' readable from the "Encabezado" table in _Data. False covers both no matching row (_Eof True,
    ''' _MsgError empty) and a query or runtime error (_MsgError filled), so callers must check
    ''' _MsgError to tell them apart.
    ''' </summary>
    Public Function ConsultarEstadoConteo() As Boolean
        Try

            With New TQuery(Me._Transaccion.Conexion)
                .Selected(New TField("A", "Conteo_Estado"))
                .From(New TFrom("INV_Conteo_Encabezado", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(Me._Cols.Suc_id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.igual, New TValue(Me._Cols.Bodega_id))
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._Cols.Tipo))
                .Where(New TField("Conteo_Id"), OperadoresFiltros.igual, New TValue(Me._Cols.Conteo_id))
                If .Open() Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        ' Clear runs only once a row is found, so on a miss this method leaves the
                        ' existing _Data as it was.
                        Me.Clear()
                        ' The copy gives _Data its own table, independent of the query object, and
                        ' the fixed name lets callers look up the header table by name.
                        Dim DTable As DataTable = .Data.Copy()
                        DTable.TableName = "Encabezado"
                        Me._Data.Tables.Add(DTable)
                        Return True
                    Else
                        Me._Eof = True
                        Me._MsgError = ""
                        ' On a miss the key columns are reset, so they must be set again before
                        ' any further lookup.
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    ' On a query error Save_Msg records the error and _MsgError carries it.
                    Save_Msg(Me, .MSG_Error, "ConsultarEstadoConteo")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The Boolean is inverted relative to the query: True means no subcount of this count is still
    ''' in state "GU". False is returned both when such subcounts exist, with their users' logins in
    ''' _MsgError, and when the query fails.
    ''' </summary>
    Public Function VerificarSubConteos() As Boolean
        Try

            With New TQuery(Me._Transaccion.Conexion)
                .Selected(New TField("B", "Usuario_Login"))
                .From(New TFrom("Inv_SubConteo_Encabezado", "A", True))
                .From(New TFrom("Seg_Usuario", "B", True))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Bodega_id))
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._Cols.Tipo))
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Conteo_id))
                .Where(New TField("A", "SubConteo_Estado"), OperadoresFiltros.igual, New TValue("GU"))
                ' Joins each subcount's SubConteo_Usuario to Seg_Usuario so the login, not the
                ' numeric id, can be shown.
                .Where(New TField("B", "Usuario_id"), OperadoresFiltros.igual, New TField("A", "SubConteo_Usuario"))
                If .Open() Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        Me._MsgError = "Los siguientes usuarios tienen subconteos pendientes de aplicar : " & Chr(13) & Chr(10)
                        For Each DRow As DataRow In .Data.Rows
                            ' One login is appended per matching subcount, so a user with two
                            ' pending subcounts appears twice.
                            Me._MsgError = Me._MsgError & DRow("Usuario_Login") & ", "
                        Next
                        ' Drops the trailing ", " left by the loop; with logins u1 and u2 the
                        ' message ends in "u1, u2". RowCount above zero guarantees at least one
                        ' separator to remove.
                        Me._MsgError = Me._MsgError.Substring(0, Me._MsgError.Length - 2)
                        Return False
                    Else
                        Me._Eof = True
                        Return True
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "VerificarSubConteos")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the query only when ListKey returns True; otherwise it returns False without touching
    ''' _MsgError or _Data. On success the result replaces everything in _Data, sorted by article
    ''' name.
    ''' </summary>
    Public Function Imprimir_Conteo_General() As Boolean
        Try

            If Me.ListKey Then
                With New TQuery(Me._Transaccion.Conexion)

                    .Selected(New TField("A", "Emp_id"))
                    .Selected(New TField("A", "Suc_id"))
                    .Selected(New TField("A", "Bodega_id"))
                    .Selected(New TField("A", "Conteo_id"))
                    .Selected(New TField("A", "Articulo_id"))
                    .Selected(New TField("B", "Articulo_Nombre"))
                    .Selected(New TField("A", "Detalle_Existencia_Inicio"))
                    .Selected(New TField("A", "Detalle_Existencia_Conteo"))
                    .Selected(New TField("A", "Detalle_Existencia_Final"))
                    .Selected(New TField("A", "Detalle_Costo_Actual"))
                    .Selected(New TField("A", "Detalle_Estado"))
                    .Selected(New TField("A", "Mov_id"))
                    .Selected(New TField("A", "Conteo_Tipo"))
                    .Selected(New TField("C", "AxB_Posicion_A1"))
                    .Selected(New TField("C", "AxB_Posicion_A2"))
                    .Selected(New TField("C", "AxB_Posicion_A3"))
                    ' Adds a Vales column per article from dbo.Obtener_Vales, with company and
                    ' branch written into the call text and the article taken from B on each row.
                    ' IsNull turns a null result into 0.
                    .Selected(New TIsNull(New TField("dbo", "Obtener_Vales(" & Me._Cols.Emp_id & "," & Me._Cols.Suc_id & ",B.Articulo_Id)"), New TValue(0), "Vales"))
                    ' Detail rows A are joined to article info B by company and article, and to
                    ' Articulo_X_Bodega C by company, branch, warehouse and article. All are
                    ' equality conditions, so a detail row lacking a matching B or C row is left
                    ' out of the result.
                    .From(New TFrom("Articulo_Info", "B", True))
                    .From(New TFrom("INV_Conteo_Detalle", "A", True))
                    .From(New TFrom("Articulo_X_Bodega", "C", True))
                    .Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_id))
                    .Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TField("B", "Emp_id"))
                    .Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Suc_id))
                    .Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Bodega_id))
                    .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._Cols.Tipo))
                    .Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Conteo_id))
                    .Where(New TField("A", "Articulo_id"), OperadoresFiltros.igual, New TField("B", "Articulo_id"))
                    ' Only detail lines in state "GU" are printed.
                    .Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.igual, New TValue("GU"))
                    .Where(New TField("C", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
                    .Where(New TField("C", "Suc_id"), OperadoresFiltros.igual, New TField("A", "Suc_id"))
                    .Where(New TField("C", "Bodega_id"), OperadoresFiltros.igual, New TField("A", "Bodega_id"))
                    .Where(New TField("C", "Articulo_id"), OperadoresFiltros.igual, New TField("B", "Articulo_id"))
                    .OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

                    If .Open Then
                        ' An empty result still returns True; callers detect it through _Eof.
                        Me._Eof = (.RowCount <= 0)
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        Me._MsgError = ""
                        ' The key columns are reset after a successful query, so they must be set
                        ' again before the next call.
                        Me._Cols.Initialize()
                        Imprimir_Conteo_General = True
                    Else
                        Save_Msg(Me, .MSG_Error, "Imprimir_Conteo_General")
                        Me._MsgError = .MSG_Error
                        Imprimir_Conteo_General = False
                    End If
                End With
            Else
                Imprimir_Conteo_General = False
            End If

        Catch ex As Exception
            ' Exceptions are logged with their source and turned into a False result carrying the
            ' exception message.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Imprimir_Conteo_General = False
        End Try
    End Function

    ''' <summary>
    ''' Lists only the articles whose final stock differs from the counted stock.
    ''' Actualizar_ExistenciaFinal runs first because the query filters on Detalle_Existencia_Final;
    ''' if it returns False, this method returns False at once without querying.
    ''' </summary>
    Public Function Imprimir_Conteo_Diferencia_Conteo() As Boolean
        Try

            If Me.ListKey Then
                If Me.Actualizar_ExistenciaFinal = False Then Return False
                With New TQuery(Me._Transaccion.Conexion)

                    .Selected(New TField("A", "Emp_id"))
                    .Selected(New TField("A", "Suc_id"))
                    .Selected(New TField("A", "Bodega_id"))
                    .Selected(New TField("A", "Conteo_id"))
                    .Selected(New TField("A", "Articulo_id"))
                    .Selected(New TField("B", "Articulo_Nombre"))
                    .Selected(New TField("A", "Detalle_Existencia_Inicio"))
                    .Selected(New TField("A", "Detalle_Existencia_Conteo"))
                    .Selected(New TField("A", "Detalle_Existencia_Final"))
                    .Selected(New TField("A", "Detalle_Costo_Actual"))
                    .Selected(New TField("A", "Detalle_Estado"))
                    .Selected(New TField("A", "Mov_id"))
                    .Selected(New TField("A", "Conteo_Tipo"))
                    .Selected(New TField("C", "AxB_Posicion_A1"))
                    .Selected(New TField("C", "AxB_Posicion_A2"))
                    .Selected(New TField("C", "AxB_Posicion_A3"))
                    ' Same Vales column as in the general listing: an Obtener_Vales value per
                    ' article, or 0 when it returns null.
                    .Selected(New TIsNull(New TField("dbo", "Obtener_Vales(" & Me._Cols.Emp_id & "," & Me._Cols.Suc_id & ",B.Articulo_Id)"), New TValue(0), "Vales"))
                    .From(New TFrom("Articulo_Info", "B", True))
                    .From(New TFrom("INV_Conteo_Detalle", "A", True))
                    .From(New TFrom("Articulo_X_Bodega", "C", True))
                    .Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_id))
                    .Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TField("B", "Emp_id"))
                    .Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Suc_id))
                    .Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Bodega_id))
                    .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._Cols.Tipo))
                    .Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Conteo_id))
                    .Where(New TField("A", "Articulo_id"), OperadoresFiltros.igual, New TField("B", "Articulo_id"))
                    .Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.igual, New TValue("GU"))
                    ' Keeps only differing lines: a final stock of 10 against a count of 8 is
                    ' listed, 10 against 10 is not.
                    .Where(New TField("A", "Detalle_Existencia_Final"), OperadoresFiltros.Diferente, New TField("A", "Detalle_Existencia_Conteo"))
                    .Where(New TField("C", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
                    .Where(New TField("C", "Suc_id"), OperadoresFiltros.igual, New TField("A", "Suc_id"))
                    .Where(New TField("C", "Bodega_id"), OperadoresFiltros.igual, New TField("A", "Bodega_id"))
                    .Where(New TField("C", "Articulo_id"), OperadoresFiltros.igual, New TField("B", "Articulo_id"))

                    ' Sorted by the three warehouse position columns and then by article name,
                    ' whereas the general listing sorts by name only.
                    .OrdenBy(New TField("C", "AxB_Posicion_A1"), TipoOrden.Ascendente)
                    .OrdenBy(New TField("C", "AxB_Posicion_A2"), TipoOrden.Ascendente)
                    .OrdenBy(New TField("C", "AxB_Posicion_A3"), TipoOrden.Ascendente)
                    .OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)


                    If .Open Then
                        ' As in the general listing, no rows still counts as success, and _Eof
                        ' signals the empty list.
                        Me._Eof = (.RowCount <= 0)
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        Me._MsgError = ""
                        Me._Cols.Initialize()
                        Imprimir_Conteo_Diferencia_Conteo = True
                    Else
                        Save_Msg(Me, .MSG_Error, "Imprimir_Conteo_Diferencia_Conteo")
                        Me._MsgError = .MSG_Error
                        Imprimir_Conteo_Diferencia_Conteo = False
                    End If
                End With
            Else
                Imprimir_Conteo_Diferencia_Conteo = False
            End If

        Catch ex As Exception
            ' Runtime errors, including any raised before the query runs, end here with the
            ' message in _MsgError and a False result.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Imprimir_Conteo_Diferencia_Conteo = False
        End Try
    End Function

End Class
