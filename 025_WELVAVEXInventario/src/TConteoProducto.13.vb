' Builds three report queries over a physical inventory count and loads each result as the only
' table of the object's dataset. The key values in _Cols (company, branch, warehouse, count type
' and count id) must be set before calling, because each query reads them as filters and only
' re-initializes _Cols after a successful load. The two difference reports first require ListKey
' and Actualizar_ExistenciaFinal to succeed, then split detail rows in state GU into those whose
' starting and final stock match and those where stock moved or the count disagrees. The
' distribution report lists the nonzero sub-count lines with the user who took them. Each method
' returns True on a loaded result and False otherwise, storing the error text in _MsgError when
' the query fails or an exception is raised.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Partial Public Class TConteoProducto
    Inherits TManagerTable

#Region "Variables Privadas "

#End Region

#Region " Metodos Privados "


#End Region

#Region "Metodos Publicos "
    ''' <summary>
    ''' Obtiene la cantidad real de unidades en existencia a la fecha de tomado el inventario para su respectivo conteo
    ''' --Diferencia antes del ajuste
    ''' </summary>
    Public Function Imprimir_Conteo_Diferencia_Saldo() As Boolean
        ' Starts as False so every early Exit Function, including a failed ListKey or
        ' Actualizar_ExistenciaFinal, reports failure to the caller.
        Imprimir_Conteo_Diferencia_Saldo = False
        Try

            If ListKey() Then
                ' Final stock is refreshed before the query compares Detalle_Existencia_Final with
                ' the other columns; if the refresh fails the method returns False and this code
                ' leaves _MsgError untouched.
                If Not Actualizar_ExistenciaFinal() Then Exit Function
                Dim miComando As New TQuery(_Transaccion.Conexion)

                miComando.Selected(New TField("A", "Emp_id"))
                miComando.Selected(New TField("A", "Suc_id"))
                miComando.Selected(New TField("A", "Bodega_id"))
                miComando.Selected(New TField("A", "Conteo_id"))
                miComando.Selected(New TField("A", "Articulo_id"))
                miComando.Selected(New TField("B", "Articulo_Nombre"))
                miComando.Selected(New TField("A", "Detalle_Existencia_Inicio"))
                miComando.Selected(New TField("A", "Detalle_Existencia_Conteo"))
                miComando.Selected(New TField("A", "Detalle_Existencia_Final"))
                miComando.Selected(New TField("A", "Detalle_Costo_Actual"))
                miComando.Selected(New TField("A", "Detalle_Estado"))
                miComando.Selected(New TField("A", "Mov_id"))
                miComando.Selected(New TField("A", "Conteo_Tipo"))
                miComando.Selected(New TField("C", "AxB_Posicion_A1"))    'a1
                miComando.Selected(New TField("C", "AxB_Posicion_A2"))    'a2
                miComando.Selected(New TField("C", "AxB_Posicion_A3"))    'a3
                ' Company and branch are written into the function call text once, while the
                ' article id comes from B on each row; ISNULL turns a missing result into 0 so the
                ' Vales column is never null.
                miComando.Selected(New TIsNull(New TField("dbo", "Obtener_Vales(" & _Cols.Emp_id & "," & _Cols.Suc_id & ",B.Articulo_Id)"), New TValue(0), "Vales"))

                miComando.From(New TFrom("Articulo_Info", "B", True))
                miComando.From(New TFrom("INV_Conteo_Detalle", "A", True))
                miComando.From(New TFrom("Articulo_X_Bodega", "C", True))
                ' Joins are written as equalities in the filter list: B is fixed to the requested
                ' company, and A and C are tied to B and to each other by company, branch,
                ' warehouse and article.
                miComando.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                miComando.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
                miComando.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                miComando.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                miComando.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                miComando.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                miComando.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
                ' Only detail rows in state GU are reported.
                miComando.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("GU"))
                ' Keeps only rows whose stock did not change between start and final, e.g. Inicio
                ' 5 and Final 5 is listed while Inicio 5 and Final 7 is left for
                ' Imprimir_Diferencia_General.
                miComando.Where(New TField("A", "Detalle_Existencia_Inicio"), OperadoresFiltros.Igual, New TField("A", "Detalle_Existencia_Final"))

                miComando.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                miComando.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                miComando.Where(New TField("C", "Bodega_id"), OperadoresFiltros.Igual, New TField("A", "Bodega_id"))
                miComando.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

                ' Rows come out ordered by the three position columns of the article in the
                ' warehouse, and by article name only when all three positions tie.
                miComando.OrdenBy(New TField("C", "AxB_Posicion_A1"), TipoOrden.Ascendente)
                miComando.OrdenBy(New TField("C", "AxB_Posicion_A2"), TipoOrden.Ascendente)
                miComando.OrdenBy(New TField("C", "AxB_Posicion_A3"), TipoOrden.Ascendente)
                miComando.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

                If miComando.Open Then
                    ' _Eof is set to True when the query returned no rows, yet the method still
                    ' returns True with an empty table.
                    _Eof = miComando.RowCount <= 0
                    ' Clearing first makes the new result replace any earlier data instead of
                    ' being added as a second table.
                    Me.Clear()
                    Me._Data.Tables.Add(miComando.Data)
                    _MsgError = ""
                    ' Runs only after the filters above have been read, so the key values must not
                    ' be expected in _Cols after a successful call.
                    _Cols.Initialize()
                    Return True
                Else
                    ' Logs under the method name, while the catch block below logs under
                    ' ex.Source.
                    Save_Msg(Me, miComando.MSG_Error, "Imprimir_Conteo_Diferencia_Saldo")
                    _MsgError = miComando.MSG_Error
                    Return False
                End If

            End If

            ' Reached only when ListKey returns False, so the result stays False and no message is
            ' recorded.
            Exit Function
        Catch ex As Exception
            ' Any exception while building or opening the query is logged and turned into a False
            ' result with its message in _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Obtiene la informacion del conteo para su respectiva auditoria y sumaria
    ''' </summary>
    Public Function Imprimir_Conteo_Distribucion() As Boolean
        ' Unlike the other two reports, this one neither checks ListKey nor refreshes final stock
        ' before querying.
        Imprimir_Conteo_Distribucion = False
        Try

            Dim miComando As New TQuery(_Transaccion.Conexion)

            miComando.Selected(New TField("A", "Emp_id"))
            miComando.Selected(New TField("A", "Suc_id"))
            miComando.Selected(New TField("A", "Bodega_id"))
            miComando.Selected(New TField("A", "Conteo_id"))
            miComando.Selected(New TField("A", "SubConteo_id"))
            miComando.Selected(New TField("A", "SubConteo_Estado", "Estado"))
            ' The user login is taken from D through the SubConteo_Usuario column of the sub-count
            ' header.
            miComando.Selected(New TField("D", "Usuario_Login", "Usuario"))
            miComando.Selected(New TField("C", "Articulo_id"))
            miComando.Selected(New TField("C", "Articulo_Nombre"))
            miComando.Selected(New TField("B", "Detalle_Conteo", "Conteo"))

            miComando.From(New TFrom("INV_SubConteo_Encabezado", "A", True))
            miComando.From(New TFrom("INV_SubConteo_Detalle", "B", True))
            miComando.From(New TFrom("Articulo_Info", "C", True))
            miComando.From(New TFrom("Seg_Usuario", "D", True))
            miComando.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            miComando.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            miComando.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            miComando.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            miComando.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))

            ' The detail B is tied to its header A by the full key, including SubConteo_id, so
            ' each line appears only under the sub-count it belongs to.
            miComando.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            miComando.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            miComando.Where(New TField("B", "Bodega_id"), OperadoresFiltros.Igual, New TField("A", "Bodega_id"))
            miComando.Where(New TField("B", "Conteo_Tipo"), OperadoresFiltros.Igual, New TField("A", "Conteo_Tipo"))
            miComando.Where(New TField("B", "Conteo_id"), OperadoresFiltros.Igual, New TField("A", "Conteo_id"))
            miComando.Where(New TField("B", "SubConteo_id"), OperadoresFiltros.Igual, New TField("A", "SubConteo_id"))
            ' Lines with a count of 0 are dropped, e.g. a detail with Detalle_Conteo 0 is skipped
            ' while one with 3 is listed.
            miComando.Where(New TField("B", "Detalle_Conteo"), OperadoresFiltros.Diferente, New TValue(0))

            miComando.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            miComando.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

            miComando.Where(New TField("D", "Usuario_id"), OperadoresFiltros.Igual, New TField("A", "SubConteo_Usuario"))

            ' Ordered by article name only, so lines for the same article from different
            ' sub-counts and users sit together.
            miComando.OrdenBy(New TField("C", "Articulo_Nombre"), TipoOrden.Ascendente)

            If miComando.Open Then
                _Eof = miComando.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(miComando.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' Logs under this method's name and copies the query's error text to _MsgError.
                Save_Msg(Me, miComando.MSG_Error, "Imprimir_Conteo_Distribucion")
                _MsgError = miComando.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Obtiene la cantidad real de unidades en existencia a la fecha de tomado el inventario para su respectivo conteo
    ''' </summary>
    Public Function Imprimir_Diferencia_General() As Boolean
        Imprimir_Diferencia_General = False
        Try

            ' Same gating as the first report: ListKey must succeed and final stock is refreshed
            ' before the query is built.
            If ListKey() Then
                If Not Actualizar_ExistenciaFinal() Then Exit Function
                Dim miComando As New TQuery(_Transaccion.Conexion)

                miComando.Selected(New TField("A", "Emp_id"))
                miComando.Selected(New TField("A", "Suc_id"))
                miComando.Selected(New TField("A", "Bodega_id"))
                miComando.Selected(New TField("A", "Conteo_id"))
                miComando.Selected(New TField("A", "Articulo_id"))
                miComando.Selected(New TField("B", "Articulo_Nombre"))
                miComando.Selected(New TField("A", "Detalle_Existencia_Inicio"))
                miComando.Selected(New TField("A", "Detalle_Existencia_Conteo"))
                miComando.Selected(New TField("A", "Detalle_Existencia_Final"))
                miComando.Selected(New TField("A", "Detalle_Costo_Actual"))
                miComando.Selected(New TField("A", "Detalle_Estado"))
                miComando.Selected(New TField("A", "Mov_id"))
                miComando.Selected(New TField("A", "Conteo_Tipo"))
                miComando.Selected(New TField("C", "AxB_Posicion_A1"))    'a1
                miComando.Selected(New TField("C", "AxB_Posicion_A2"))    'a2
                miComando.Selected(New TField("C", "AxB_Posicion_A3"))    'a3
                miComando.Selected(New TIsNull(New TField("dbo", "Obtener_Vales(" & _Cols.Emp_id & "," & _Cols.Suc_id & ",B.Articulo_Id)"), New TValue(0), "Vales"))

                miComando.From(New TFrom("Articulo_Info", "B", True))
                miComando.From(New TFrom("INV_Conteo_Detalle", "A", True))
                miComando.From(New TFrom("Articulo_X_Bodega", "C", True))
                miComando.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                miComando.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
                miComando.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                miComando.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                miComando.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                miComando.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                miComando.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
                miComando.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("GU"))

                ' These two conditions are added with WhereOR instead of Where, e.g. Inicio 10,
                ' Conteo 12, Final 10 matches because Final is below Conteo, Inicio 8 and Final 10
                ' matches because Final grew, and Inicio 10, Conteo 10, Final 10 matches neither.
                miComando.WhereOR(New TField("A", "Detalle_Existencia_Final"), OperadoresFiltros.Menor, New TField("A", "Detalle_Existencia_Conteo"))
                miComando.WhereOR(New TField("A", "Detalle_Existencia_Inicio"), OperadoresFiltros.Menor, New TField("A", "Detalle_Existencia_Final"))

                miComando.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                miComando.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                miComando.Where(New TField("C", "Bodega_id"), OperadoresFiltros.Igual, New TField("A", "Bodega_id"))
                miComando.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

                miComando.OrdenBy(New TField("C", "AxB_Posicion_A1"), TipoOrden.Ascendente)
                miComando.OrdenBy(New TField("C", "AxB_Posicion_A2"), TipoOrden.Ascendente)
                miComando.OrdenBy(New TField("C", "AxB_Posicion_A3"), TipoOrden.Ascendente)
                miComando.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

                ' The result handling matches the other reports: an empty result still returns
                ' True with _Eof set, and the new table replaces any earlier data.
                If miComando.Open Then
                    _Eof = miComando.RowCount <= 0
                    Me.Clear()
                    Me._Data.Tables.Add(miComando.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, miComando.MSG_Error, "Imprimir_Diferencia_General")
                    _MsgError = miComando.MSG_Error
                    Return False
                End If

            End If

            ' Reached only when ListKey returns False, leaving the result False with no message
            ' recorded.
            Exit Function
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


#End Region
End Class
