' Reads and writes rows of PV_Barra_Opcion and its pre-sale counterpart PV_Preventa_Barra_Opcion.
' Each row holds a Nombre, FX, Barra, Texto, ImageIndex and ToolTip, and all work goes through the
' query builders on the inherited _Transaccion connection. Insert, Modify and Remove take their
' values from the _Cols record, and ListKey fills that record from the row found by Nombre; the
' listing methods instead load their result table into _Data. The reorder methods load one
' parent's children into _Data, find the target and its neighbour, and swap their FX values in a
' transaction, while the Actualizar_Posiciones methods write Barra and FX for many rows in one
' transaction. Failures set _MsgError and return False; most also log through Metodos.Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TBarra_Opcion
    Inherits TManagerTable

    ''' <summary>
    ''' The single record that Insert, Modify and Remove read their values from, and that ListKey
    ''' and Record_Load fill.
    ''' </summary>
    Private _Cols As TRegBarra_Opcion = New TRegBarra_Opcion()

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Setting Col replaces the whole record object, so later Insert, Modify or Remove calls read
    ''' from the new instance.
    ''' </summary>
    Public Property Col As TRegBarra_Opcion
        Get
            Return _Cols
        End Get
        Set(value As TRegBarra_Opcion)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            ' Sends the record's six columns plus an update stamp as one insert; a failed Execute
            ' is reported as False with sql.MSG_Error in _MsgError rather than thrown.
            Dim sql As New TInsert(_Transaccion.Conexion)
            sql.Table = "PV_Barra_Opcion"

            sql.Into("Nombre", New TValue(_Cols.Nombre))
            sql.Into("FX", New TValue(_Cols.FX))
            sql.Into("Barra", New TValue(_Cols.Barra))
            sql.Into("Texto", New TValue(_Cols.Texto))

            sql.Into("ImageIndex", New TValue(_Cols.ImageIndex))
            sql.Into("ToolTip", New TValue(_Cols.ToolTip))

            ' The stamp is taken from this machine's clock through Now.
            sql.Into("BO_Fec_Actualizacion", New TValue(Now))


            If sql.Execute Then
                Insert = True
            Else
                Metodos.Save_Msg(Me, sql.MSG_Error, "Insert")
                _MsgError = sql.MSG_Error
                Insert = False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim sql As New TUpdate(_Transaccion.Conexion)
            sql.Table = "PV_Barra_Opcion"

            sql.SetValue("Nombre", New TValue(_Cols.Nombre))
            sql.SetValue("FX", New TValue(_Cols.FX))
            sql.SetValue("Barra", New TValue(_Cols.Barra))
            sql.SetValue("Texto", New TValue(_Cols.Texto))

            sql.SetValue("ImageIndex", New TValue(_Cols.ImageIndex))
            sql.SetValue("ToolTip", New TValue(_Cols.ToolTip))

            sql.SetValue("BO_Fec_Actualizacion", New TValue(Now))
            ' Nombre is both set and used as the filter with the same value, so it acts as the
            ' key: Modify cannot rename a row, and a Nombre with no stored row matches nothing.
            sql.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))

            If sql.Execute Then
                Modify = True
            Else
                Metodos.Save_Msg(Me, sql.MSG_Error, "Modify")
                _MsgError = sql.MSG_Error
                Modify = False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim sql As New TDelete(_Transaccion.Conexion)
            sql.Table = "PV_Barra_Opcion"
            ' Filters on Nombre alone, unlike the position updates further down, which also match
            ' Bo_Padre.
            sql.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))
            If sql.Execute Then
                Remove = True
            Else
                Metodos.Save_Msg(Me, sql.MSG_Error, "Delete")
                _MsgError = sql.MSG_Error
                Remove = False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            ' Fetches the row whose Nombre equals _Cols.Nombre, so Col.Nombre must be set before
            ' calling.
            sql.Selected(New TField("A", "Nombre"))
            sql.Selected(New TField("A", "FX"))
            sql.Selected(New TField("A", "Barra"))
            sql.Selected(New TField("A", "Texto"))
            sql.Selected(New TField("A", "ImageIndex"))
            sql.Selected(New TField("A", "ToolTip"))
            sql.Selected(New TField("A", "Enabled"))

            sql.From(New TFrom("PV_Barra_Opcion", "A", True))
            sql.Where(New TField("A", "Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))

            If sql.Open Then
                ' With at least one row, the result goes into _Data and Record_Load copies its
                ' first row into _Cols; with none, _Eof is set and _Cols is reset so no values
                ' remain from an earlier load.
                If sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sql.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Metodos.Save_Msg(Me, sql.MSG_Error, "ListKey")
                _MsgError = sql.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            Dim sql As New TQuery(_Transaccion.Conexion)

            ' No filter is added, so every row is returned, sorted by Barra and then by the
            ' numeric part of FX.
            sql.Selected(New TField("A", "Nombre"))
            sql.Selected(New TField("A", "FX"))
            sql.Selected(New TField("A", "Barra"))

            sql.Selected(New TField("A", "ImageIndex"))
            sql.Selected(New TField("A", "ToolTip"))
            sql.Selected(New TField("A", "Texto"))
            sql.Selected(New TField("A", "Enabled"))
            sql.Selected(New TField("A", "BO_Padre"))


            sql.From(New TFrom("pv_barra_opcion", "A", True))


            sql.OrdenBy("A", "Barra", TipoOrden.Ascendente)
            ' FX is ordered as a number once "F" is removed, so "F2" (2) comes before "F10" (10).
            ' The pre-sale listings order FX by its stored value.
            sql.OrdenBy(New TConvertToInt(New TReplace(New TField("A", "FX"), "F", "")), TipoOrden.Ascendente)


            If sql.Open Then

                ' An empty result still counts as success: _Eof becomes True and List returns
                ' True, so callers check _Eof to tell "no rows" from a failure.
                Me._Eof = sql.RowCount <= 0
                'Debe estar antes de agregar el dataSet
                Me.Clear()
                _Data.Tables.Add(sql.Data)

                ' Cleared on success so a message from an earlier failed call does not linger.
                _MsgError = ""
                List = True
            Else
                Metodos.Save_Msg(Me, sql.MSG_Error, "List")
                _MsgError = sql.MSG_Error
                List = False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            List = False
        End Try
    End Function
    ''' <summary>
    ''' Loads the rows whose Bo_Padre equals pNombre, that is the children of one parent;
    ''' OrdenarDependencia relies on the order set below to find the neighbour to swap with.
    ''' </summary>
    Public Function ListaDependencia(pNombre As String) As Boolean
        Try

            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Nombre"))
            sql.Selected(New TField("A", "FX"))
            sql.Selected(New TField("A", "Barra"))

            sql.Selected(New TField("A", "ImageIndex"))
            sql.Selected(New TField("A", "ToolTip"))
            sql.Selected(New TField("A", "Texto"))
            sql.Selected(New TField("A", "Bo_Padre"))
            sql.Selected(New TField("A", "Enabled"))

            sql.From(New TFrom("pv_barra_opcion", "A", True))
            sql.Where(New TField("A", "Bo_Padre"), OperadoresFiltros.Igual, New TValue(pNombre))

            sql.OrdenBy("A", "Barra", TipoOrden.Ascendente)
            ' Same order as List, so swaps follow the numeric FX order within each Barra.
            sql.OrdenBy(New TConvertToInt(New TReplace(New TField("A", "FX"), "F", "")), TipoOrden.Ascendente)


            If sql.Open Then

                Me._Eof = sql.RowCount <= 0
                'Debe estar antes de agregar el dataSet
                Me.Clear()
                _Data.Tables.Add(sql.Data)

                _MsgError = ""
                ListaDependencia = True
            Else
                Metodos.Save_Msg(Me, sql.MSG_Error, "ListaDependencia")
                _MsgError = sql.MSG_Error
                ListaDependencia = False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "ListaDependencia")
            _MsgError = ex.Message
            ListaDependencia = False
        End Try
    End Function

    ''' <summary>
    ''' Writes pNewPosition into FX and refreshes the stamp for the row matching both Bo_Padre and
    ''' Nombre of pRow, so a same-named row under another parent is untouched. A failed Execute
    ''' throws instead of returning False, so the caller's catch rolls back the whole swap.
    ''' </summary>
    Private Function ModificarPosicionXFila(pRow As DataRow, pNewPosition As String) As Boolean

        Dim sql As New TUpdate(_Transaccion.Conexion)
        sql.Table = "PV_Barra_Opcion"

        sql.SetValue("FX", New TValue(pNewPosition))
        sql.SetValue("BO_Fec_Actualizacion", New TValue(Now))
        sql.Where(New TField("Bo_Padre"), OperadoresFiltros.Igual, New TValue(pRow("Bo_Padre")))
        sql.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(pRow("Nombre")))
        If sql.Execute() Then
            Return True
        Else
            Throw New Exception(sql.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Same as ModificarPosicionXFila, but for the pre-sale table, whose stamp column is
    ''' PBO_Fec_Actualizacion.
    ''' </summary>
    Private Function ModificarPosicionXFila_Preventa(pRow As DataRow, pNewPosition As String) As Boolean

        Dim sql As New TUpdate(_Transaccion.Conexion)
        sql.Table = "PV_Preventa_Barra_Opcion"

        sql.SetValue("FX", New TValue(pNewPosition))
        sql.SetValue("PBO_Fec_Actualizacion", New TValue(Now))
        sql.Where(New TField("Bo_Padre"), OperadoresFiltros.Igual, New TValue(pRow("Bo_Padre")))
        sql.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(pRow("Nombre")))
        If sql.Execute() Then
            Return True
        Else
            Throw New Exception(sql.MSG_Error)
        End If

    End Function
    ''' <summary>
    ''' Swaps FX between pNombre and its neighbour under parent pPadre, using the row order from
    ''' ListaDependencia (Barra, then FX as a number). "Subir" swaps with the row just before it,
    ''' "Bajar" with the row just after. If pNombre is not found, is already at that end, or pAccion
    ''' is neither word, nothing is written and the call still returns True. False means a swap
    ''' failed, with the reason in _MsgError.
    ''' </summary>
    Public Function OrdenarDependencia(pNombre As String, pPadre As String, pAccion As String) As Boolean
        Try
            Dim row_anterior As DataRow = Nothing
            Dim row_siguiente As DataRow = Nothing

            ' A failed load returns False before any write, with _MsgError already set by
            ' ListaDependencia.
            If Not ListaDependencia(pPadre) Then
                Return False
            End If

            With _Data
                Select Case pAccion
                    Case "Bajar"
                        If .Tables.Count > 0 Then
                            For Each row As DataRow In .Tables(0).Rows
                                ' row_anterior is set when the target is met, and the first row
                                ' after it becomes row_siguiente; the check at the top of the next
                                ' pass ends the loop once both are found. For rows A(F1), B(F2),
                                ' C(F3) and pNombre B, B is matched, C is taken, and the swap
                                ' gives B F3 and C F2.
                                If Not IsNothing(row_anterior) And Not IsNothing(row_siguiente) Then
                                    Exit For
                                End If
                                If row("Nombre") = pNombre Then
                                    row_anterior = row
                                Else
                                    ' Rows before the target are passed over because row_anterior
                                    ' is still Nothing then; if the target is the last row,
                                    ' row_siguiente stays Nothing and nothing is written.
                                    If Not IsNothing(row_anterior) Then
                                        row_siguiente = row
                                    End If
                                End If
                            Next
                            If Not IsNothing(row_anterior) And Not IsNothing(row_siguiente) Then
                                Try
                                    _Transaccion.BeginTransaction()
                                    ' Both FX values are read from the DataRows loaded before the
                                    ' transaction, which the updates do not change, so the second
                                    ' call still sees the first row's original FX and no temporary
                                    ' value is needed.
                                    ModificarPosicionXFila(row_anterior, row_siguiente("FX"))
                                    ModificarPosicionXFila(row_siguiente, row_anterior("FX"))
                                    _Transaccion.Commit()
                                Catch ex As Exception
                                    ' Rollback undoes the first update if the second fails; the
                                    ' exception is rethrown with its message only, and the outer
                                    ' catch stores that in _MsgError.
                                    _Transaccion.RollBack()
                                    Throw New Exception(ex.Message)
                                End Try
                            End If
                        End If

                    Case "Subir"
                        If .Tables.Count > 0 Then
                            ' Here row_siguiente tracks the latest non-target row, so when the
                            ' target is reached it holds the row just before it, and row_anterior
                            ' is set to the target only if such a row exists. For A(F1), B(F2),
                            ' C(F3) and pNombre B: A is kept, B is matched, the loop exits, and
                            ' the swap gives B F1 and A F2. If the target is first, row_anterior
                            ' is never set and nothing is written.
                            For Each row As DataRow In .Tables(0).Rows
                                If row("Nombre") = pNombre Then
                                    If Not IsNothing(row_siguiente) Then
                                        row_anterior = row
                                    End If
                                Else
                                    row_siguiente = row
                                End If
                                If Not IsNothing(row_anterior) And Not IsNothing(row_siguiente) Then
                                    Exit For
                                End If
                            Next
                            If Not IsNothing(row_anterior) And Not IsNothing(row_siguiente) Then
                                Try
                                    _Transaccion.BeginTransaction()
                                    ModificarPosicionXFila(row_anterior, row_siguiente("FX"))
                                    ModificarPosicionXFila(row_siguiente, row_anterior("FX"))
                                    _Transaccion.Commit()
                                Catch ex As Exception
                                    _Transaccion.RollBack()
                                    Throw New Exception(ex.Message)
                                End Try
                            End If
                        End If
                End Select

            End With
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same swap as OrdenarDependencia, applied to PV_Preventa_Barra_Opcion through
    ''' ModificarPosicionXFila_Preventa, with neighbours taken from the order
    ''' ListaDependencia_Preventa produces.
    ''' </summary>
    Public Function OrdenarDependenciaPreventa(pNombre As String, pPadre As String, pAccion As String) As Boolean
        Try
            Dim row_anterior As DataRow = Nothing
            Dim row_siguiente As DataRow = Nothing

            ListaDependencia_Preventa(pPadre)

            With _Data
                Select Case pAccion
                    Case "Bajar"
                        ' The Tables.Count guard skips the search when _Data holds no table.
                        If .Tables.Count > 0 Then
                            For Each row As DataRow In .Tables(0).Rows
                                If Not IsNothing(row_anterior) And Not IsNothing(row_siguiente) Then
                                    Exit For
                                End If
                                If row("Nombre") = pNombre Then
                                    row_anterior = row
                                Else
                                    If Not IsNothing(row_anterior) Then
                                        row_siguiente = row
                                    End If
                                End If
                            Next
                            If Not IsNothing(row_anterior) And Not IsNothing(row_siguiente) Then
                                Try
                                    _Transaccion.BeginTransaction()
                                    ModificarPosicionXFila_Preventa(row_anterior, row_siguiente("FX"))
                                    ModificarPosicionXFila_Preventa(row_siguiente, row_anterior("FX"))
                                    _Transaccion.Commit()
                                Catch ex As Exception
                                    _Transaccion.RollBack()
                                    Throw New Exception(ex.Message)
                                End Try
                            End If
                        End If

                    Case "Subir"
                        If .Tables.Count > 0 Then
                            For Each row As DataRow In .Tables(0).Rows
                                If row("Nombre") = pNombre Then
                                    If Not IsNothing(row_siguiente) Then
                                        row_anterior = row
                                    End If
                                Else
                                    row_siguiente = row
                                End If
                                If Not IsNothing(row_anterior) And Not IsNothing(row_siguiente) Then
                                    Exit For
                                End If
                            Next
                            If Not IsNothing(row_anterior) And Not IsNothing(row_siguiente) Then
                                Try
                                    _Transaccion.BeginTransaction()
                                    ModificarPosicionXFila_Preventa(row_anterior, row_siguiente("FX"))
                                    ModificarPosicionXFila_Preventa(row_siguiente, row_anterior("FX"))
                                    _Transaccion.Commit()
                                Catch ex As Exception
                                    _Transaccion.RollBack()
                                    Throw New Exception(ex.Message)
                                End Try
                            End If
                        End If
                End Select

            End With
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the pre-sale rows whose Bo_Padre equals pNombre, in the order
    ''' OrdenarDependenciaPreventa uses to pick the neighbour.
    ''' </summary>
    Public Function ListaDependencia_Preventa(pNombre As String) As Boolean
        Try

            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Nombre"))
            sql.Selected(New TField("A", "FX"))
            sql.Selected(New TField("A", "Barra"))

            sql.Selected(New TField("A", "ImageIndex"))
            sql.Selected(New TField("A", "ToolTip"))
            sql.Selected(New TField("A", "Texto"))
            sql.Selected(New TField("A", "Enabled"))
            sql.Selected(New TField("A", "Bo_Padre"))

            sql.From(New TFrom("pv_preventa_barra_opcion", "A", True))
            sql.Where(New TField("A", "Bo_Padre"), OperadoresFiltros.Igual, New TValue(pNombre))

            sql.OrdenBy("A", "Barra", TipoOrden.Ascendente)
            sql.OrdenBy("A", "FX", TipoOrden.Ascendente)


            If sql.Open Then

                Me._Eof = sql.RowCount <= 0
                'Debe estar antes de agregar el dataSet
                Me.Clear()
                _Data.Tables.Add(sql.Data)

                _MsgError = ""
                ListaDependencia_Preventa = True
            Else
                Metodos.Save_Msg(Me, sql.MSG_Error, "ListaDependencia")
                _MsgError = sql.MSG_Error
                ListaDependencia_Preventa = False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "ListaDependencia")
            _MsgError = ex.Message
            ListaDependencia_Preventa = False
        End Try
    End Function
    ''' <summary>
    ''' Lists every pre-sale row without a filter, sorted by Barra then FX; unlike List it does not
    ''' select ImageIndex or ToolTip.
    ''' </summary>
    Public Function Lista_Preventa(Param As ParamFilter) As Boolean
        Try

            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Nombre"))
            sql.Selected(New TField("A", "FX"))
            sql.Selected(New TField("A", "Barra"))
            sql.Selected(New TField("A", "Texto"))
            sql.Selected(New TField("A", "Enabled"))
            sql.Selected(New TField("A", "BO_Padre"))

            sql.From(New TFrom("pv_preventa_barra_opcion", "A", True))

            sql.OrdenBy("A", "Barra", TipoOrden.Ascendente)
            sql.OrdenBy("A", "FX", TipoOrden.Ascendente)


            If sql.Open Then

                Me._Eof = sql.RowCount <= 0
                'Debe estar antes de agregar el dataSet
                Me.Clear()
                _Data.Tables.Add(sql.Data)

                _MsgError = ""
                Lista_Preventa = True
            Else
                Metodos.Save_Msg(Me, sql.MSG_Error, "Lista_Preventa")
                _MsgError = sql.MSG_Error
                Lista_Preventa = False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Lista_Preventa")
            _MsgError = ex.Message
            Lista_Preventa = False
        End Try
    End Function

    ''' <summary>
    ''' Writes back Barra and FX for each row currently in _Data.Tables(0), matched by Nombre, in a
    ''' single transaction: the first failed update throws, the catch rolls back all earlier rows,
    ''' and False is returned.
    ''' </summary>
    Public Function Actualizar_Posiciones_Barra() As Boolean
        Try
            ' The transaction opens before the checks, so when _Data is Nothing an empty
            ' transaction is committed and True is returned.
            _Transaccion.BeginTransaction()
            If Not IsNothing(_Data) Then
                If Not IsNothing(_Data.Tables(0)) Then
                    ' One TUpdate serves every row; it is cleared after each successful row, and
                    ' its Table is set again at the start of each pass before that row's values
                    ' and filter are added.
                    Dim sql As New TUpdate(_Transaccion.Conexion)

                    For Each r As DataRow In _Data.Tables(0).Rows
                        sql.Table = "pv_barra_opcion"

                        sql.SetValue("Barra", New TValue(r("Barra")))
                        sql.SetValue("FX", New TValue(r("FX")))
                        ' Rows are matched by Nombre only, not Bo_Padre, so every stored row with
                        ' that name receives the same Barra and FX.
                        sql.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(r("Nombre")))

                        If sql.Execute Then
                            sql.Clear()
                        Else
                            Throw New Exception(sql.MSG_Error)
                        End If
                    Next
                End If
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same all-or-nothing update, driven by a list of records instead of _Data; a Nothing or empty
    ''' list commits an empty transaction and returns True.
    ''' </summary>
    Public Function Actualizar_Posiciones_Barra(pDatos As List(Of TRegBarra_Opcion)) As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not IsNothing(pDatos) Then
                Dim sql As New TUpdate(_Transaccion.Conexion)
                For Each reg As TRegBarra_Opcion In pDatos
                    sql.Table = "pv_barra_opcion"

                    sql.SetValue("Barra", New TValue(reg.Barra))
                    sql.SetValue("FX", New TValue(reg.FX))
                    sql.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(reg.Nombre))

                    If sql.Execute Then
                        sql.Clear()
                    Else
                        Throw New Exception(sql.MSG_Error)
                    End If
                Next
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Pre-sale copy of the _Data overload, writing to pv_preventa_barra_opcion with the same
    ''' single-transaction rollback on the first failure.
    ''' </summary>
    Public Function Actualizar_Posiciones_Barra_Preventa() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not IsNothing(_Data) Then
                If Not IsNothing(_Data.Tables(0)) Then
                    Dim sql As New TUpdate(_Transaccion.Conexion)

                    For Each r As DataRow In _Data.Tables(0).Rows
                        sql.Table = "pv_preventa_barra_opcion"

                        sql.SetValue("Barra", New TValue(r("Barra")))
                        sql.SetValue("FX", New TValue(r("FX")))
                        sql.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(r("Nombre")))

                        If sql.Execute Then
                            sql.Clear()
                        Else
                            Throw New Exception(sql.MSG_Error)
                        End If
                    Next
                End If
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Pre-sale copy of the list overload, with the same all-or-nothing behaviour and the same
    ''' handling of a Nothing list.
    ''' </summary>
    Public Function Actualizar_Posiciones_Barra_Preventa(pDatos As List(Of TRegBarra_Opcion)) As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not IsNothing(pDatos) Then
                Dim sql As New TUpdate(_Transaccion.Conexion)
                For Each reg As TRegBarra_Opcion In pDatos
                    sql.Table = "pv_preventa_barra_opcion"

                    sql.SetValue("Barra", New TValue(reg.Barra))
                    sql.SetValue("FX", New TValue(reg.FX))
                    sql.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(reg.Nombre))

                    If sql.Execute Then
                        sql.Clear()
                    Else
                        Throw New Exception(sql.MSG_Error)
                    End If
                Next
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Resets _Cols, then copies six columns from the first row of _Data.Tables(0); ListKey calls
    ''' it only after the query returned at least one row, so Rows(0) exists there.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Nombre = .Item("Nombre")
            _Cols.FX = .Item("FX")
            _Cols.Barra = .Item("Barra")
            _Cols.Texto = .Item("Texto")
            _Cols.ImageIndex = .Item("ImageIndex")
            _Cols.ToolTip = .Item("ToolTip")
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1; no insert here uses a generated number, since rows are located by
    ''' Nombre.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function


End Class
