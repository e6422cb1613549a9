' Keeps wallet plans in Monedero_Plan and their child rows in Monedero_Plan_Sucursal,
' Monedero_Plan_Articulos and Monedero_Plan_Categorias, and resets card balances in
' Monedero_Tarjetas. Each statement is built with TInsert, TUpdate, TDelete or TQuery on
' _Transaccion.Conexion. The current plan lives in _Cols, whose Emp_id and Monedero_id key the
' writes, so ListKey, Guardar_Sucursales or ActualizarPorcentajes must fill it first. Readers put
' their result table in _Data and set _Eof, and several writers read _Data.Tables(0) back, so the
' matching listing must run before them. Multi-step writes sit between BeginTransaction and
' Commit. Their helpers return False with _MsgError set, the caller throws that, and one catch
' rolls everything back.
Imports WELVAVEX.Torverix
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' Overrides Insert, Modify, Remove, ListKey, List, Record_Load and GetNext_Identity, and adds
''' branch, article, category and card operations that share the same _Cols, _Data and _Transaccion.
''' </summary>
Public Class TMonederoPlan
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the one plan record the class works on. ListKey fills it through Record_Load, listings
    ''' reset it with Initialize, and the writes take their Emp_id and, for plan-level rows,
    ''' Monedero_id from it.
    ''' </summary>
    Private _Cols As TRegMonederoPlan
    ''' <summary>
    ''' Gives direct access to _Cols, so a caller that assigns a new TRegMonederoPlan replaces the
    ''' record whose keys every later write uses.
    ''' </summary>
    Public Property Col As TRegMonederoPlan
        Set(value As TRegMonederoPlan)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Starts with an empty TRegMonederoPlan so that _Cols can be read and assigned field by
        ' field before any load.
        _Cols = New TRegMonederoPlan
    End Sub
    ''' <summary>
    ''' Writes only the header row, with no branches, articles or categories. It opens no
    ''' transaction of its own, so it runs under whatever transaction state _Transaccion already
    ''' has.
    ''' </summary>
    Public Overrides Function Insert() As Boolean 'Guardar_Nueva_Promocion
        'Guardar cabecera de promoción
        Try
            Dim _Qry As TInsert
            '-----------------------------------------------------------------------------------------------------------------
            _Qry = New TInsert(_Transaccion.Conexion)
            With _Qry
                ' The key comes from GetNext_Identity, which counts per _Cols.Emp_id, so Emp_id
                ' must be set before calling. The key is stored back in _Cols so the caller can
                ' read Col.Monedero_id for the child tables. Example: if the company's highest
                ' Monedero_Id is 7, the new plan gets 8.
                _Cols.Monedero_id = GetNext_Identity()
                .Table = "Monedero_Plan"
                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Monedero_id", New TValue(_Cols.Monedero_id))
                .Into("Monedero_Nombre", New TValue(_Cols.Nombre))
                .Into("Monedero_Desde", New TValue(_Cols.Desde))
                .Into("Monedero_Hasta", New TValue(_Cols.Hasta))
                .Into("Monedero_Limite_Uso", New TValue(_Cols.Limite_Uso))
                .Into("Monedero_Estado", New TValue(_Cols.Estado))
                .Into("Monedero_Acum_Sig_Compra", New TValue(_Cols.Acumula))
                .Into("Monedero_Activacion_Site", New TValue(_Cols.SoloSiteActiva))
                .Into("Monedero_Asigna_Puntos_Site", New TValue(_Cols.AsignaPuntosSite))
                .Into("Monedero_Monto_Minimo", New TValue(_Cols.Monto_Minimo))
                ' The update time is the current time at insert; no value from _Cols is used for
                ' it.
                .Into("Monedero_Fec_Actualizacion", New TValue(Now))
                .Into("Monedero_Monto_Minimo_Canje", New TValue(_Cols.Monto_Minimo_Canje))
                .Into("Aplica_Cliente", New TValue(_Cols.Aplica_Cliente))
                .Into("Aplica_Validacion_Edad", New TValue(_Cols.Aplica_Validacion_Edad))
                .Into("Edad_Minima_Permitida", New TValue(_Cols.Edad_Minima_Permitida))
                .Into("Valida_Numero_Tarjeta", New TValue(_Cols.Valida_Numero_Tarjeta))
                .Into("Monedero_Monto_Maximo_Acumulado", New TValue(_Cols.Monto_Maximo_Acumulado))
                .Into("Dias_Inactividad_Limpieza_Saldo", New TValue(_Cols.Dias_Inactividad))
                .Into("Marca_Comercial_Id", New TValue(_Cols.Marca_Comercial_Id))
                .Into("Monedero_Acumula_FP_Monedero", New TValue(_Cols.Acumula_FP_Monedero))
                .Into("Monedero_Formula_Acum", New TValue(_Cols.Monedero_Formula_Acum))
                .Into("Monedero_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
                .Into("Monedero_Hora_Final", New TValue(_Cols.Hora_Final))
                .Into("Monedero_Dia1", New TValue(_Cols.Dia1))
                .Into("Monedero_Dia2", New TValue(_Cols.Dia2))
                .Into("Monedero_Dia3", New TValue(_Cols.Dia3))
                .Into("Monedero_Dia4", New TValue(_Cols.Dia4))
                .Into("Monedero_Dia5", New TValue(_Cols.Dia5))
                .Into("Monedero_Dia6", New TValue(_Cols.Dia6))
                .Into("Monedero_Dia7", New TValue(_Cols.Dia7))

                ' On failure the statement's MSG_Error goes both to Save_Msg and to _MsgError, and
                ' Insert returns False instead of throwing.
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, _Qry.MSG_Error, "Insert")
                    _MsgError = _Qry.MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Rewrites the header from _Cols and then re-stamps the plan's branch and article rows with
    ''' the same time, all in one transaction. Categories are not written here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean 'Modificar_Promo
        'Modificar cabecera (Monedero_Plan)
        Try
            Dim _Fecha_Act As DateTime

            ' One time value is taken once and passed to every helper, so the header, branch and
            ' article rows end with an identical Fec_Actualizacion.
            _Fecha_Act = Now

            _Transaccion.BeginTransaction()
            ' The helpers report failure by returning False with _MsgError already set. Throwing
            ' that message sends control to the single catch, which rolls back every step done so
            ' far, including a header update that had already succeeded.
            If Not Modificar_Monedero(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If

            '-- Modificar Sucursales ------------------------
            If Not Modificar_Sucursal_Monedero(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- Modificar Detalle (Articulos, Categorias) ---------------------------------------------
            'Categorias
            'Articulos
            If Not Modificar_Detalle_Monedero(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            '----------------------------------------------------------------------------------------------------

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes the plan keyed by _Cols.Emp_id and _Cols.Monedero_id. Child rows go first (articles,
    ''' branches, categories) and the header last, so the header is removed only after each child
    ''' delete succeeded. Any failing delete throws and the whole set is rolled back.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            _Transaccion.BeginTransaction()
            ''-------------------------------------------------------------------------------------------------------------------
            Dim _Del_Detalles_Articulos_Plan_Monedero As TDelete
            '----------------
            _Del_Detalles_Articulos_Plan_Monedero = New TDelete(_Transaccion.Conexion)
            ' Each TDelete filters on both Emp_id and Monedero_id; dropping either condition would
            ' delete other plans' rows too.
            With _Del_Detalles_Articulos_Plan_Monedero
                .Table = "Monedero_Plan_Articulos"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                'fin
                '----------------------------------
                If Not .Execute Then
                    Throw New Exception(_Del_Detalles_Articulos_Plan_Monedero.MSG_Error)
                End If
            End With
            '----------------------------------------------------------------------------------------------------------------------------
            Dim _Del_Sucursales_Monedero As TDelete
            '------------------------------
            '-- Sucursales -------------------------------------------------------------------------------------------------------------
            _Del_Sucursales_Monedero = New TDelete(_Transaccion.Conexion)
            With _Del_Sucursales_Monedero
                .Table = "Monedero_Plan_Sucursal"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                'fin
                '----------------------------------
                If Not .Execute Then
                    Throw New Exception(_Del_Sucursales_Monedero.MSG_Error)
                End If

            End With
            '----------------------------------------------------------------------------------------------------------------------------
            Dim _Del_Detalles_Categorias_Plan_Monedero As TDelete
            _Del_Detalles_Categorias_Plan_Monedero = New TDelete(_Transaccion.Conexion)
            With _Del_Detalles_Categorias_Plan_Monedero
                .Table = "Monedero_Plan_Categorias"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                'fin
                '----------------------------------
                If Not .Execute Then
                    Throw New Exception(_Del_Detalles_Categorias_Plan_Monedero.MSG_Error)
                End If
            End With
            '----------------------------------------------------------------------------------------------------------------------------
            Dim _Del_Cabecera_Plan_Monedero As TDelete
            '------------------------------
            'Actualizar Cabecera del plan
            _Del_Cabecera_Plan_Monedero = New TDelete(_Transaccion.Conexion)
            With _Del_Cabecera_Plan_Monedero
                ' The header row is deleted last, after all three child tables are cleared for
                ' this plan.
                .Table = "Monedero_Plan"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                'fin
                '----------------------------------
                If Not .Execute Then
                    Throw New Exception(_Del_Cabecera_Plan_Monedero.MSG_Error)
                End If
            End With
            ''-------------------------------------------------------------------------------------------------------------------

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Here RollBack runs before the message is logged and copied, while the other
            ' transactional methods log first and roll back after.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Loads one plan by the key already in _Cols. On a hit the result replaces _Data and
    ''' Record_Load copies it into _Cols. With no rows it sets _Eof, writes "No hay datos" to
    ''' _MsgError, resets _Cols and returns False. A False return therefore means either not found
    ''' or a failed query, told apart only by _MsgError.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim _Qry As TQuery

            _Qry = New TQuery(_Transaccion.Conexion)
            With _Qry
                'Plan_monedero
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Monedero_id"))
                .Selected(New TField("A", "Monedero_Nombre"))
                .Selected(New TField("A", "Monedero_Desde"))
                .Selected(New TField("A", "Monedero_Hasta"))
                .Selected(New TField("A", "Monedero_Limite_Uso"))
                .Selected(New TField("A", "Monedero_Estado"))
                .Selected(New TField("A", "Monedero_Acum_Sig_Compra"))
                .Selected(New TField("A", "Monedero_Activacion_Site"))
                .Selected(New TField("A", "Monedero_Asigna_Puntos_Site"))
                .Selected(New TField("A", "Monedero_Monto_Minimo"))
                .Selected(New TField("A", "Monedero_Monto_Minimo_Canje"))
                .Selected(New TField("A", "Aplica_Cliente"))
                .Selected(New TField("A", "Aplica_Validacion_Edad"))
                .Selected(New TField("A", "Edad_Minima_Permitida"))
                .Selected(New TField("A", "Valida_Numero_Tarjeta"))

                .Selected(New TField("A", "Monedero_Monto_Maximo_Acumulado"))
                .Selected(New TField("A", "Dias_Inactividad_Limpieza_Saldo"))
                .Selected(New TField("A", "Marca_Comercial_Id"))
                .Selected(New TField("A", "Monedero_Acumula_FP_Monedero"))
                .Selected(New TField("A", "Monedero_Formula_Acum"))
                .Selected(New TField("A", "Monedero_Hora_Inicio"))
                .Selected(New TField("A", "Monedero_Hora_Final"))
                .Selected(New TField("A", "Monedero_Dia1"))
                .Selected(New TField("A", "Monedero_Dia2"))
                .Selected(New TField("A", "Monedero_Dia3"))
                .Selected(New TField("A", "Monedero_Dia4"))
                .Selected(New TField("A", "Monedero_Dia5"))
                .Selected(New TField("A", "Monedero_Dia6"))
                .Selected(New TField("A", "Monedero_Dia7"))

                .From(New TFrom("Monedero_Plan", "A", True))

                ' Both key parts are required; a _Cols with only Emp_id set matches no row unless
                ' its Monedero_id also matches.
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))

                If _Qry.Open Then
                    If _Qry.RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the result is added, and Record_Load then reads the
                        ' table at index 0 of _Data.
                        Clear()
                        _Data.Tables.Add(_Qry.Data)
                        Call Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, _Qry.MSG_Error, "ListKey")
                    _MsgError = _Qry.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Fills _Data with a display listing of Id, Nombre and the three dates as ddMMYYYY text for
    ''' Param.Empresa. Param.TipoFiltro narrows the listing; any other filter type lists every plan
    ''' of the company. An empty result still returns True, with _Eof True, and _Cols is reset
    ''' through Initialize.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            Dim _Qry As TQuery

            _Qry = New TQuery(_Transaccion.Conexion)
            With _Qry
                .Selected(New TField("A", "Monedero_id", "Id"))
                .Selected(New TField("A", "Monedero_Nombre", "Nombre"))
                .Selected(New TDateTOString(New TField("A", "Monedero_Desde"), FormatoFechas.ddMMYYYY, "Desde"))
                .Selected(New TDateTOString(New TField("A", "Monedero_Hasta"), FormatoFechas.ddMMYYYY, "Hasta"))
                .Selected(New TDateTOString(New TField("A", "Monedero_Limite_Uso"), FormatoFechas.ddMMYYYY, "Límite"))

                .From(New TFrom("Monedero_Plan", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                ' TParam.Id matches the plan id exactly, while TParam.Nombre uses the Parecido
                ' operator with TConjunto instead of Igual.
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Monedero_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Monedero_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                If _Qry.Open Then
                    ' The return value reports only whether the query ran; callers see "no rows"
                    ' through _Eof.
                    _Eof = _Qry.RowCount <= 0
                    Clear()
                    _Data.Tables.Add(_Qry.Data)
                    ' _MsgError is cleared on success so that a message left by an earlier call is
                    ' not read as a new error.
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, _Qry.MSG_Error, "List")
                    _MsgError = _Qry.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Uses the same filters as List but returns new TRegMonederoPlan objects holding only Id,
    ''' Nombre and the three raw dates; other fields keep what the TRegMonederoPlan constructor
    ''' sets. It leaves _Data, _Eof and _Cols untouched. Zero matches give an empty list, but a
    ''' failed query or mapping error is logged and gives Nothing, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegMonederoPlan)

        Try
            Dim _Qry As TQuery

            _Qry = New TQuery(_Transaccion.Conexion)

            Dim _Tabla As List(Of TRegMonederoPlan) = New List(Of TRegMonederoPlan)

            With _Qry
                .Selected(New TField("A", "Monedero_id", "Id"))
                .Selected(New TField("A", "Monedero_Nombre", "Nombre"))
                .Selected(New TField("A", "Monedero_Desde"))
                .Selected(New TField("A", "Monedero_Hasta"))
                .Selected(New TField("A", "Monedero_Limite_Uso"))

                .From(New TFrom("Monedero_Plan", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Monedero_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Monedero_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                If _Qry.Open Then

                    ' Rows are read by the names given above: Id and Nombre by their aliases, and
                    ' the dates by their column names, because no alias was given. Renaming a
                    ' select alias has to be mirrored here.
                    _Tabla = (From A In _Qry.Data.Rows _
                                 Select New TRegMonederoPlan With {.Monedero_id = A("Id"), .Nombre = A("Nombre"), .Desde = A("Monedero_Desde"), .Hasta = A("Monedero_Hasta"), .Limite_Uso = A("Monedero_Limite_Uso")}).ToList

                Else
                    ' Throwing instead of returning sends a query failure through the same catch
                    ' as a mapping error, so both end as Nothing.
                    Throw New Exception(_Qry.MSG_Error)
                End If
            End With
            Return _Tabla
            '-------------------------------------------------

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Builds the branch selection for plan Param.Id. Obtener_Niveles fills _Data with every
    ''' matching branch of the company and Activo False. Then one query per branch sets Activo True
    ''' where Monedero_Plan_Sucursal links that branch to the plan. For a plan id with no links,
    ''' every Activo stays False. The marked table stays in _Data.Tables(0).
    ''' </summary>
    Public Function ObtenerLocalizacion(ByVal Param As ParamFilter) As Boolean

        'Se ejecuta para el nuevo y para el modificar
        Try
            '----------------------------------------------------------------
            If Obtener_Niveles(Param) Then
                ' With no branches _Eof is True, the loop is skipped and the method returns True
                ' with an empty table.
                If Not _Eof Then
                    Dim _QrySucursalesMonedero As TQuery
                    Dim _ResultTable As DataRow
                    ' A single TQuery serves every branch, so the Clear at the top of each pass is
                    ' what drops the previous branch's Suc_Id condition before new ones are added.
                    _QrySucursalesMonedero = New TQuery(_Transaccion.Conexion)

                    For Each _ResultTable In _Data.Tables(0).Rows
                        Try

                            _QrySucursalesMonedero.Clear()
                            _QrySucursalesMonedero.Selected(New TField("A", "Monedero_Id"))
                            _QrySucursalesMonedero.From(New TFrom("monedero_plan_sucursal", "A", True))
                            _QrySucursalesMonedero.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            ' The branch id comes from the Suc_id column that Obtener_Niveles
                            ' selected as E.Suc_Id.
                            _QrySucursalesMonedero.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_ResultTable.Item("Suc_id")))
                            _QrySucursalesMonedero.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                            If _QrySucursalesMonedero.Open Then
                                If _QrySucursalesMonedero.RowCount > 0 Then
                                    ' A match sets Activo True; without one it stays at the
                                    ' constant False from Obtener_Niveles. Example: branches 3, 5
                                    ' and 9 with a link only for 5 end as False, True, False.
                                    _ResultTable.Item("Activo") = True
                                End If
                            Else
                                Save_Msg(Me, _QrySucursalesMonedero.MSG_Error, "ObtenerLocalizacion")
                                _MsgError = _QrySucursalesMonedero.MSG_Error
                                ' A failed lookup stops at that branch and returns False, leaving
                                ' the rows before it already marked in _Data.
                                Return False
                            End If

                        Catch ex As Exception
                            Save_Msg(Me, ex.Message, ex.Source)
                            _MsgError = ex.Message
                            Return False
                        End Try
                    Next
                End If
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the plans a point of sale at Param.Sucursal can use on the current date. The join
    ''' ties each plan to its Monedero_Plan_Sucursal row for that branch. The plan must not be
    ''' site-only, must have Monedero_Estado True, and must satisfy Desde up to today and Limite_Uso
    ''' from today on. Monedero_Hasta is not part of this date test. Returns Nothing on any error.
    ''' </summary>
    Public Function ListaSolo_POS(ByVal Param As ParamFilter) As List(Of TRegMonederoPlan)

        Try
            Dim _Qry As TQuery
            Dim _Subquery As TJoin

            '----------------------------------------
            _Subquery = New TJoin(TTipoJoin.Right, "monedero_plan_sucursal", "B", True)
            With _Subquery
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Monedero_id"), OperadoresFiltros.Igual, New TField("B", "Monedero_id"))
                ' The branch filter sits in the join conditions, next to the two key equalities
                ' that pair plan and branch rows.
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End With
            'fin
            '----------------------------------------

            _Qry = New TQuery(_Transaccion.Conexion)

            Dim _Tabla As List(Of TRegMonederoPlan) = New List(Of TRegMonederoPlan)

            With _Qry
                .Selected(New TField("A", "Monedero_id", "Id"))
                .Selected(New TField("A", "Monedero_Nombre", "Nombre"))
                .Selected(New TField("A", "Monedero_Desde", "Desde"))
                .Selected(New TField("A", "Monedero_Hasta", "Hasta"))
                .Selected(New TField("A", "Monedero_Limite_Uso", "Límite"))
                .Selected(New TField("A", "Aplica_Cliente"))
                .Selected(New TField("A", "Aplica_Validacion_Edad"))
                .Selected(New TField("A", "Edad_Minima_Permitida"))
                .Selected(New TField("A", "Valida_Numero_Tarjeta"))

                .From(New TFrom("Monedero_Plan", "A", True))
                .From(_Subquery)

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Monedero_Activacion_Site"), OperadoresFiltros.Igual, New TValue(False))
                .Where(New TField("A", "Monedero_Estado"), OperadoresFiltros.Igual, New TValue(True))
                ' Now is formatted as yyyy/MM/dd and parsed back with CDate to drop the time of
                ' day. Example: at 15:30, the value compared is that day at 00:00, so a Limite_Uso
                ' stored as that date with no time still satisfies MayorOIgual, which the raw Now
                ' would fail.
                .Where(New TField("A", "Monedero_Desde"), OperadoresFiltros.MenorOIgual, New TValue(CDate(Now.ToString("yyyy/MM/dd"))))
                .Where(New TField("A", "Monedero_Limite_Uso"), OperadoresFiltros.MayorOIgual, New TValue(CDate(Now.ToString("yyyy/MM/dd"))))

                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Monedero_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Monedero_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Marca Then
                    ' For TParam.Marca the brand id is read from Param.Id and wrapped in
                    ' TConjunto, not TValue.
                    .Where(New TField("A", "Marca_Comercial_Id"), OperadoresFiltros.Igual, New TConjunto(Param.Id))
                End If

                If _Qry.Open Then

                    ' The projection reads the aliases Desde, Hasta and Límite (with its accent)
                    ' exactly as selected above, plus the four validation columns under their own
                    ' names.
                    _Tabla = (From A In _Qry.Data.Rows _
                                 Select New TRegMonederoPlan With {.Monedero_id = A("Id"), .Nombre = A("Nombre"), _
                                                                   .Desde = A("Desde"), .Hasta = A("Hasta"), _
                                                                   .Limite_Uso = A("Límite"), .Aplica_Cliente = A("Aplica_Cliente"), _
                                                                   .Aplica_Validacion_Edad = A("Aplica_Validacion_Edad"), .Edad_Minima_Permitida = A("Edad_Minima_Permitida"), _
                                                                   .Valida_Numero_Tarjeta = A("Valida_Numero_Tarjeta")}).ToList

                Else
                    Throw New Exception(_Qry.MSG_Error)
                End If
            End With
            Return _Tabla
            '-------------------------------------------------

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Saves the branch selection in pDt, whose rows carry Emp_Id, Monedero_Id, Suc_Id and Activo.
    ''' It then re-stamps the header, branch and article rows with one time value, all in one
    ''' transaction.
    ''' </summary>
    Public Function SalvarLocalizacion(ByVal pDt As DataTable) As Boolean
        'Se ejecuta para el nuevo y para el modificar
        Try
            ''Inicia el proceso de creación con base de datos
            Dim _Fecha_act As DateTime

            _Fecha_act = Now
            ' Guardar_Sucursales must run first: it copies Emp_id and Monedero_id from pDt into
            ' _Cols, and the three stamping helpers after it filter on those keys.
            _Transaccion.BeginTransaction()

            '-- Insertar Sucursales ------------------------
            If Guardar_Sucursales(pDt, _Fecha_act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- modificar fecha de actualizacion de promocion ------------------------
            If Modificar_Fecha_Monedero(_Fecha_act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------
            '-- Modificar Sucursales ------------------------
            If Modificar_Sucursal_Monedero(_Fecha_act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- Modificar Detalle (Articulos, Categorias) ---------------------------------------------
            'Categorias
            'Articulos
            If Modificar_Detalle_Monedero(_Fecha_act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '----------------------------------------------------------------------------------------------------

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Applies the single percentage pPorcentaje to every article in _Data.Tables(0), using its Id
    ''' column, for the plan in _Cols. Articles not yet linked are inserted and linked ones are
    ''' updated, so running it twice with the same data still leaves one row per article. Example:
    ''' rows A1 (new) and A2 (present) with 5 insert A1 at 5 and update A2 to 5.
    ''' </summary>
    Public Function InsertarArticulosAsociados(ByVal pPorcentaje As Double) As Boolean

        Dim _Fecha_act As DateTime

        Try

            _Fecha_act = Now
            _Transaccion.BeginTransaction()

            Dim _Insert As TInsert
            Dim _Update As TUpdate
            ' One TInsert and one TUpdate serve every row; the Clear at the start of each use
            ' drops the previous row's values and conditions.
            _Insert = New TInsert(_Transaccion.Conexion)
            _Update = New TUpdate(_Transaccion.Conexion)

            ' _Data must already hold the article list, with an Id column, when this loop starts;
            ' nothing here loads it.
            For Each _Fila As DataRow In _Data.Tables(0).Rows
                ' A failed existence check throws, so the whole save is rolled back.
                If YaFueAgregado(_Cols.Emp_id, _Cols.Monedero_id, _Fila.Item("Id")) = False Then
                    With _Insert
                        .Clear()
                        .Table = "Monedero_Plan_Articulos"
                        .Into("Emp_id", New TValue(_Cols.Emp_id))
                        .Into("Monedero_id", New TValue(_Cols.Monedero_id))
                        .Into("Articulo_Id", New TValue(_Fila.Item("Id")))
                        .Into("Monedero_Porcentaje", New TValue(pPorcentaje))
                        .Into("Monedero_Fec_Actualizacion", New TValue(_Fecha_act))
                        'fin
                        '---------------------------------------------------------------------------------------------------------------------------
                        If .Execute Then
                        Else
                            Throw New Exception(_Insert.MSG_Error)
                        End If
                    End With
                Else
                    With _Update
                        .Clear()
                        .Table = "Monedero_Plan_Articulos"
                        ' Only the percentage changes on an existing row. Its Fec_Actualizacion is
                        ' set afterwards by Modificar_Detalle_Monedero, along with every other
                        ' article row of the plan.
                        .SetValue("Monedero_Porcentaje", New TValue(pPorcentaje))
                        .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                        .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                        .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Fila.Item("Id")))
                        'fin
                        '---------------------------------------------------------------------------------------------------------------------------
                        If .Execute Then

                        Else
                            Throw New Exception(_Update.MSG_Error)
                        End If
                    End With
                End If

            Next

            '-- Modificar cabecera(Monedero_Plan) ------------------------
            If Modificar_Fecha_Monedero(_Fecha_act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- Modificar Sucursales ------------------------
            If Modificar_Sucursal_Monedero(_Fecha_act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- Modificar Detalle (Articulos, Categorias) ---------------------------------------------
            'Categorias
            'Articulos
            If Modificar_Detalle_Monedero(_Fecha_act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '----------------------------------------------------------------------------------------------------

            '-----------------------------------------------------
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Lists the articles of plan Param.Id with their names and percentages into _Data, under the
    ''' Id, Nombre and Porcentaje aliases; Id is the column InsertarArticulosAsociados reads. The
    ''' Where pairs each Monedero_Plan_Articulos row with the Articulo_Info row of the same Emp_id
    ''' and Articulo_id, so only articles with a matching name row are listed.
    ''' </summary>
    Public Function ConsultarArticulosAsociadosPlanMonedero(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _Qry As TQuery

            _Qry = New TQuery(_Transaccion.Conexion)
            With _Qry
                'Plan_monedero
                .Selected(New TField("A", "Articulo_Id", "Id"))
                .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                .Selected(New TField("A", "Monedero_Porcentaje", "Porcentaje"))

                .From(New TFrom("Monedero_Plan_Articulos", "A", True))
                .From(New TFrom("Articulo_Info", "B", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Monedero_id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                .Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))


                If _Qry.Open Then
                    ' An empty plan still returns True, and only _Eof shows that no article is
                    ' linked.
                    _Eof = _Qry.RowCount <= 0
                    Clear()
                    _Data.Tables.Add(_Qry.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, _Qry.MSG_Error, "ConsultarArticulosAsociadosPlanMonedero")
                    _MsgError = _Qry.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists every category of Param.Empresa from Categoria_Articulo with the percentage this plan
    ''' gives it. TIsNull turns a missing plan row into 0, so the table covers all categories.
    ''' Example: categories 1, 2 and 3 with a plan row only for 2 at 10 give 0, 10 and 0.
    ''' InsertarCategoriasMonedero writes this Id and Porcentaje table back from _Data.
    ''' </summary>
    Public Function DevuelveCategoriasAsociadosPlanMonedero(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _Qry As TQuery
            Dim _Subquery As TJoin


            _Subquery = New TJoin(TTipoJoin.Left, "Monedero_Plan_Categorias", "B", True)

            With _Subquery
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A", "Categoria_Id"))

                ' The Emp_id and Monedero_Id filters go in the left join's conditions rather than
                ' the outer Where. That keeps categories with no row for this plan in the result;
                ' moved to the outer Where, they would drop out.
                .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("B", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End With
            '----------------------------------------------------------------------------------------------
            'Campos a llenar
            '----------------------------------------------------------------------------------------------
            _Qry = New TQuery(_Transaccion.Conexion)
            With _Qry
                .Selected(New TField("A", "Categoria_Id", "Id"))
                .Selected(New TField("A", "Categoria_Nombre", "Nombre"))
                .Selected(New TIsNull(New TField("B", "Monedero_Porcentaje"), New TValue(0), "Porcentaje"))

                .From(New TFrom("Categoria_Articulo", "A", True))
                .From(_Subquery)

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                If _Qry.Open Then
                    _Eof = _Qry.RowCount <= 0
                    Clear()
                    _Data.Tables.Add(_Qry.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, _Qry.MSG_Error, "DevuelveCategoriasAsociadosPlanMonedero")
                    _MsgError = _Qry.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates existing article percentages from pData, whose rows carry EmpId, MonederoId,
    ''' ArticuloId and Porcentaje. The plan key is read from the first row only and copied into
    ''' _Cols, then one update per row is run. Rows for articles with no plan row are never inserted
    ''' here.
    ''' </summary>
    Public Function ActualizarPorcentajes(ByVal pData As DataTable) As Boolean
        Dim _Fecha_Act As DateTime

        Try
            _Fecha_Act = Now

            _Transaccion.BeginTransaction()

            ' Reading Rows(0) first means an empty pData throws, which ends in the catch with a
            ' rollback. The EmpId and MonederoId of later rows are never read.
            _Cols.Emp_id = pData.Rows(0).Item("EmpId")
            _Cols.Monedero_id = pData.Rows(0).Item("MonederoId")

            For Each _Fila As DataRow In pData.Rows
                Dim _Update As TUpdate

                ' A fresh TUpdate is built for each row, so no condition from the previous article
                ' carries over.
                _Update = New TUpdate(_Transaccion.Conexion)
                With _Update
                    .Table = "Monedero_Plan_Articulos"
                    .SetValue("Monedero_Porcentaje", New TValue(_Fila.Item("Porcentaje")))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Fila.Item("ArticuloId")))
                    .Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))

                    If .Execute Then

                    Else
                        Throw New Exception(_Update.MSG_Error)
                    End If
                End With
            Next

            '-- Modificar cabecera (Monedero_Plan)------------------------
            If Modificar_Fecha_Monedero(_Fecha_Act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- Modificar Sucursales ------------------------
            If Modificar_Sucursal_Monedero(_Fecha_Act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- Modificar Detalle (Articulos, Categorias) ---------------------------------------------
            'Categorias
            'Articulos
            If Modificar_Detalle_Monedero(_Fecha_Act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '----------------------------------------------------------------------------------------------------

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Replaces the plan's categories as a whole. Every Monedero_Plan_Categorias row of the plan in
    ''' _Cols is deleted, then one row is inserted for each row of _Data.Tables(0) with its Id and
    ''' Porcentaje, in one transaction. No row is skipped, so categories listed with Porcentaje 0
    ''' are stored with 0.
    ''' </summary>
    Public Function InsertarCategoriasMonedero() As Boolean
        Dim _Fecha_act As DateTime

        Try

            _Fecha_act = Now
            _Transaccion.BeginTransaction()

            Dim _Delete As TDelete
            Dim _Insert As TInsert
            _Delete = New TDelete(_Transaccion.Conexion)
            _Insert = New TInsert(_Transaccion.Conexion)

            ' Deleting before inserting makes the stored set equal to the rows in _Data, so
            ' categories missing from _Data are gone afterwards.
            With _Delete
                .Clear()
                .Table = "Monedero_Plan_Categorias"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))

                '---------------------------------------------------------------------------------------------------------------------------
                If .Execute Then
                Else
                    ' A failed delete reports this fixed text rather than the statement's
                    ' MSG_Error.
                    Throw New Exception("Error al borrar Planes Monederos por Categorias de Articulos")
                End If
            End With

            For Each _Fila As DataRow In _Data.Tables(0).Rows
                With _Insert
                    .Clear()
                    .Table = "Monedero_Plan_Categorias"
                    .Into("Emp_id", New TValue(_Cols.Emp_id))
                    .Into("Monedero_id", New TValue(_Cols.Monedero_id))
                    .Into("Categoria_Id", New TValue(_Fila.Item("Id")))
                    .Into("Monedero_Porcentaje", New TValue(_Fila.Item("Porcentaje")))
                    .Into("Monedero_Fec_Actualizacion", New TValue(_Fecha_act))
                    'fin
                    '---------------------------------------------------------------------------------------------------------------------------
                    If .Execute Then
                    Else
                        Throw New Exception(_Insert.MSG_Error)
                    End If

                End With
            Next

            '-- Modificar cabecera (Monedero_Plan)------------------------
            If Modificar_Fecha_Monedero(_Fecha_act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- Modificar Sucursales ------------------------
            If Modificar_Sucursal_Monedero(_Fecha_act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- Modificar Detalle (Articulos, Categorias) ---------------------------------------------
            'Categorias
            'Articulos
            If Modificar_Detalle_Monedero(_Fecha_act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '----------------------------------------------------------------------------------------------------

            '-----------------------------------------------------
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes one article link, pArticuloId, from the plan in _Cols. It then re-stamps the header,
    ''' the branch rows and the remaining article rows with one time, all in one transaction. An
    ''' article that was not linked still leads to the stamping steps, as long as Execute succeeds.
    ''' </summary>
    Public Function RemoveArticulo(ByVal pArticuloId As String) As Boolean
        Try
            Dim _Fecha_Act As DateTime
            _Fecha_Act = Now
            _Transaccion.BeginTransaction()

            Dim _Del_Detalles As TDelete

            _Del_Detalles = New TDelete(_Transaccion.Conexion)
            With _Del_Detalles
                .Table = "Monedero_Plan_Articulos"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                .Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticuloId))

                If Not .Execute Then
                    Throw New Exception(_Del_Detalles.MSG_Error)
                End If

            End With

            '-- Modificar cabecera (Monedero_Plan)------------------------
            If Modificar_Fecha_Monedero(_Fecha_Act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- Modificar Sucursales ------------------------
            If Modificar_Sucursal_Monedero(_Fecha_Act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '-------------------------------------------

            '-- Modificar Detalle (Articulos, Categorias) ---------------------------------------------
            'Categorias
            'Articulos
            If Modificar_Detalle_Monedero(_Fecha_Act) Then
            Else
                Throw New Exception(_MsgError)
            End If
            '----------------------------------------------------------------------------------------------------

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads every card of company pEmpId, with its accumulated, cancelled and balance amounts,
    ''' into _Data, across all plans. ListaTarjetas_Plan adds a plan filter.
    ''' </summary>
    Public Function ListaTarjetas(ByVal pEmpId As Integer) As Boolean
        Try
            Dim _Qry As TQuery

            _Qry = New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "MonederoTarj_id", "Id"))
                .Selected(New TField("A", "MonederoTarj_Acumulado", "Acumulado"))
                .Selected(New TField("A", "MonederoTarj_Cancelado", "Cancelado"))
                .Selected(New TField("A", "MonederoTarj_Saldo", "Saldo"))

                .From(New TFrom("Monedero_Tarjetas", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmpId))

                If _Qry.Open Then
                    _Eof = _Qry.RowCount <= 0
                    Clear()
                    _Data.Tables.Add(_Qry.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, _Qry.MSG_Error, "ListaTarjetas")
                    _MsgError = _Qry.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the cards of plan pMonedero_Id within company pEmpId, in the same shape as
    ''' ListaTarjetas.
    ''' </summary>
    Public Function ListaTarjetas_Plan(ByVal pEmpId As Integer, ByVal pMonedero_Id As Integer) As Boolean
        Try
            Dim _Qry As TQuery

            _Qry = New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "MonederoTarj_id", "Id"))
                .Selected(New TField("A", "MonederoTarj_Acumulado", "Acumulado"))
                .Selected(New TField("A", "MonederoTarj_Cancelado", "Cancelado"))
                .Selected(New TField("A", "MonederoTarj_Saldo", "Saldo"))

                .From(New TFrom("Monedero_Tarjetas", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmpId))
                .Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(pMonedero_Id))


                If _Qry.Open Then
                    _Eof = _Qry.RowCount <= 0
                    Clear()
                    _Data.Tables.Add(_Qry.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, _Qry.MSG_Error, "ListaTarjetas_Plan")
                    _MsgError = _Qry.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Resets every card of _Cols.Emp_id across all plans in one statement, with no transaction
    ''' opened here. Example: a card with Acumulado 250 ends with Cancelado 250 and Saldo 0,
    ''' whatever its Cancelado and Saldo were before.
    ''' </summary>
    Public Function ReiniciarTarjetas() As Boolean
        Try

            Dim _Updt As TUpdate
            _Updt = New TUpdate(_Transaccion.Conexion)
            With _Updt
                .Table = "Monedero_Tarjetas"
                .SetValue("MonederoTarj_Saldo", New TValue(0))
                ' Using TField instead of TValue as the value copies each row's own Acumulado
                ' column rather than a constant.
                .SetValue("MonederoTarj_Cancelado", New TField("MonederoTarj_Acumulado"))
                .SetValue("Monedero_Tarj_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, _Updt.MSG_Error, "ReiniciarTarjetas")
                    _MsgError = _Updt.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Works like ReiniciarTarjetas but limited to the cards of _Cols.Monedero_id, so both keys of
    ''' _Cols must be set.
    ''' </summary>
    Public Function ReiniciarTarjetas_Plan() As Boolean
        Try

            Dim _Updt As TUpdate
            _Updt = New TUpdate(_Transaccion.Conexion)
            With _Updt
                .Table = "Monedero_Tarjetas"
                .SetValue("MonederoTarj_Saldo", New TValue(0))
                .SetValue("MonederoTarj_Cancelado", New TField("MonederoTarj_Acumulado"))
                .SetValue("Monedero_Tarj_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, _Updt.MSG_Error, "ReiniciarTarjetas_Plan")
                    _MsgError = _Updt.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Brings Monedero_Plan_Sucursal in line with pDt. A row with Activo True gets a link inserted
    ''' unless one already exists, and a row with Activo False has its link deleted. An insert
    ''' failure returns False with _MsgError set. A delete failure is rethrown by
    ''' BorrarSucursalMonedero, caught here and also returned as False.
    ''' </summary>
    Private Function Guardar_Sucursales(ByVal pDt As DataTable, ByVal pFecha_Act As DateTime) As Boolean
        Try

            Dim _Qry_Detalle As TInsert
            Dim _FilaOriginal As DataRow
            ' i walks pDt.Rows in step with the For Each, and the values are read through
            ' pDt.Rows(i); on each pass this is the same row as _FilaOriginal.
            Dim i As Integer = 0
            Dim _Suc_Id As Integer = 0
            Dim _Activo As Boolean = False

            _Qry_Detalle = New TInsert(_Transaccion.Conexion)

            ' An empty pDt throws here and returns False through the catch. These two keys go into
            ' _Cols for the caller's later steps; the Emp_Id and Monedero_Id of later rows are not
            ' read.
            _Cols.Emp_id = pDt.Rows(0).Item("Emp_Id")
            _Cols.Monedero_id = pDt.Rows(0).Item("Monedero_Id")

            'Sucursales Analizadas
            For Each _FilaOriginal In pDt.Rows
                'Datos del localizador, la sucursal y si tiene o no asignado el plan.
                _Suc_Id = pDt.Rows(i).Item("Suc_Id")
                ' Activo must convert to Boolean; a DBNull in it fails the conversion and ends the
                ' whole save in the catch.
                _Activo = pDt.Rows(i).Item("Activo")

                i = i + 1 ' siguiente registro del datatable

                If _Activo Then 'Tiene asignado el plan
                    ' Checking first keeps an already linked branch from getting a second row.
                    ' EstaSucursalAsociadoMonedero also returns False when its query fails, which
                    ' leads here to an insert attempt.
                    If EstaSucursalAsociadoMonedero(_Cols.Emp_id, _Suc_Id, _Cols.Monedero_id) = False Then
                        With _Qry_Detalle
                            .Clear()
                            .Table = "Monedero_Plan_Sucursal"
                            .Into("Emp_id", New TValue(_Cols.Emp_id))
                            .Into("Monedero_id", New TValue(_Cols.Monedero_id))
                            .Into("Suc_Id", New TValue(_Suc_Id))
                            .Into("Monedero_Fec_Actualizacion", New TValue(pFecha_Act))
                            'fin
                            '---------------------------------------------------------------------------------------------------------------------------
                            If Not .Execute Then
                                _MsgError = _Qry_Detalle.MSG_Error
                                Return False
                            End If
                        End With

                    End If
                Else 'No tiene asignado el plan, por lo que se borra
                    '-- Borra la sucursal asociado al plan (si se encuentra asociada) por si selecciona uno determinado y luego lo deselecciona
                    BorrarSucursalMonedero(_Cols.Emp_id, _Suc_Id, _Cols.Monedero_id)
                End If

            Next

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the query runs and finds a link. A failed query or an exception
    ''' returns False, the same as "not linked", and sets no _MsgError.
    ''' </summary>
    Private Function EstaSucursalAsociadoMonedero(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pMonederoId As Integer) As Boolean
        Try
            Dim _Qry As TQuery
            Dim _Estado As Boolean

            _Qry = New TQuery(_Transaccion.Conexion)
            _Qry.Selected(New TField("A", "Monedero_Id"))
            _Qry.From(New TFrom("Monedero_Plan_Sucursal", "A", True))
            _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            _Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
            _Qry.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(pMonederoId))

            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    _Estado = True
                Else
                    _Estado = False
                End If
                Return _Estado
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the link for one branch and plan if present; errors set _MsgError and are rethrown.
    ''' </summary>
    Private Sub BorrarSucursalMonedero(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pPromId As Integer)
        ' pPromId is the plan id and is matched against Monedero_Id.
        Try
            Dim _Qry As TDelete

            _Qry = New TDelete(_Transaccion.Conexion)

            With _Qry
                .Table = "Monedero_Plan_Sucursal"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
                .Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(pPromId))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))

                If Not .Execute() Then
                    Throw New Exception(_Qry.MSG_Error)
                End If

            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Writes every editable header column from _Cols to the row keyed by Emp_id and Monedero_id,
    ''' stamping pFecha_Act. The column list matches Insert, ListKey and Record_Load, so a new
    ''' header field has to be added to all four. Returns False with _MsgError rather than throwing,
    ''' and leaves the rollback to the caller.
    ''' </summary>
    Private Function Modificar_Monedero(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim _Updt As TUpdate

            _Updt = New TUpdate(_Transaccion.Conexion)

            '--Modifica Cabecera (Monedero_Plan) ---------------------------------------------------------------------------------------
            With _Updt
                .Table = "Monedero_Plan"
                .SetValue("Monedero_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Monedero_Desde", New TValue(_Cols.Desde))
                .SetValue("Monedero_Hasta", New TValue(_Cols.Hasta))
                .SetValue("Monedero_Limite_Uso", New TValue(_Cols.Limite_Uso))
                .SetValue("Monedero_Estado", New TValue(_Cols.Estado))
                .SetValue("Monedero_Acum_Sig_Compra", New TValue(_Cols.Acumula))
                .SetValue("Monedero_Activacion_Site", New TValue(_Cols.SoloSiteActiva))
                .SetValue("Monedero_Asigna_Puntos_Site", New TValue(_Cols.AsignaPuntosSite))
                .SetValue("Monedero_Monto_Minimo", New TValue(_Cols.Monto_Minimo))
                .SetValue("Monedero_Fec_Actualizacion", New TValue(pFecha_Act))
                .SetValue("Monedero_Monto_Minimo_Canje", New TValue(_Cols.Monto_Minimo_Canje))
                .SetValue("Aplica_Cliente", New TValue(_Cols.Aplica_Cliente))
                .SetValue("Aplica_Validacion_Edad", New TValue(_Cols.Aplica_Validacion_Edad))
                .SetValue("Edad_Minima_Permitida", New TValue(_Cols.Edad_Minima_Permitida))
                .SetValue("Valida_Numero_Tarjeta", New TValue(_Cols.Valida_Numero_Tarjeta))
                .SetValue("Monedero_Monto_Maximo_Acumulado", New TValue(_Cols.Monto_Maximo_Acumulado))
                .SetValue("Dias_Inactividad_Limpieza_Saldo", New TValue(_Cols.Dias_Inactividad))
                .SetValue("Marca_Comercial_Id", New TValue(_Cols.Marca_Comercial_Id))
                .SetValue("Monedero_Acumula_FP_Monedero", New TValue(_Cols.Acumula_FP_Monedero))
                .SetValue("Monedero_Formula_Acum", New TValue(_Cols.Monedero_Formula_Acum))
                .SetValue("Monedero_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
                .SetValue("Monedero_Hora_Final", New TValue(_Cols.Hora_Final))
                .SetValue("Monedero_Dia1", New TValue(_Cols.Dia1))
                .SetValue("Monedero_Dia2", New TValue(_Cols.Dia2))
                .SetValue("Monedero_Dia3", New TValue(_Cols.Dia3))
                .SetValue("Monedero_Dia4", New TValue(_Cols.Dia4))
                .SetValue("Monedero_Dia5", New TValue(_Cols.Dia5))
                .SetValue("Monedero_Dia6", New TValue(_Cols.Dia6))
                .SetValue("Monedero_Dia7", New TValue(_Cols.Dia7))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                '------------------------------------------------------------------------------------------------------------------
                If .Execute Then
                    Return True
                Else
                    _MsgError = _Updt.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Changes only the header's Monedero_Fec_Actualizacion. The detail-saving methods use it when
    ''' child rows change but the header's own columns are not rewritten. It opens no transaction of
    ''' its own.
    ''' </summary>
    Public Function Modificar_Fecha_Monedero(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim _Updt As TUpdate

            '--Modifica fecha de actualización de la Cabecera (Monedero_Plan) ---------------------------------------------------------------------------------------
            _Updt = New TUpdate(_Transaccion.Conexion)
            With _Updt
                .Table = "Monedero_Plan"
                .SetValue("Monedero_Fec_Actualizacion", New TValue(pFecha_Act))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                '------------------------------------------------------------------------------------------------------------------
                If .Execute Then
                    Return True
                Else
                    _MsgError = _Updt.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stamps every branch link of the plan in _Cols with pFecha_Act; other columns of those rows
    ''' are untouched.
    ''' </summary>
    Private Function Modificar_Sucursal_Monedero(ByVal pFecha_Act As DateTime) As Boolean
        Try

            Dim _Updt As TUpdate
            _Updt = New TUpdate(_Transaccion.Conexion)

            '--Modifica fecha de actualización de la Sucursal Prmomocion (Monedero_Plan_Sucursal) ------------------------------------------
            With _Updt
                .Table = "Monedero_Plan_Sucursal"
                .SetValue("Monedero_Fec_Actualizacion", New TValue(pFecha_Act))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                '------------------------------------------------------------------------------------------------------------------
                If .Execute Then
                    Return True
                Else
                    _MsgError = _Updt.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stamps every article row of the plan in _Cols. Only Monedero_Plan_Articulos is updated, so
    ''' Monedero_Plan_Categorias rows keep the time they were inserted with.
    ''' </summary>
    Public Function Modificar_Detalle_Monedero(ByVal pFecha_Act As DateTime) As Boolean
        Try

            Dim _Updt As TUpdate
            _Updt = New TUpdate(_Transaccion.Conexion)

            '--Modifica fecha de actualización del Detalle (Monedero_Plan_Articulos) --------------------------------------
            With _Updt
                .Table = "Monedero_Plan_Articulos"
                .SetValue("Monedero_Fec_Actualizacion", New TValue(pFecha_Act))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_id))
                '------------------------------------------------------------------------------------------------------------------
                If .Execute Then
                    Return True
                Else
                    _MsgError = _Updt.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tests a date range for company pEmpId with two queries on Monedero_Plan. It returns True
    ''' only when both queries open and both return no rows, and False when either finds a row. A
    ''' failed query or an exception is logged and gives False, and _MsgError is not set.
    ''' </summary>
    Private Function CumpleIntervalo(ByVal pEmpId As Integer, ByVal pFechaInicio As Date, ByVal pFechaFinal As Date) As Boolean
        Try
            Dim _Qry As TQuery

            _Qry = New TQuery(_Transaccion.Conexion)
            'Aqui deben de ir los campos y tablas llaves si las hay ---------------
            _Qry.Selected(New TField("A", "Monedero_id"))

            _Qry.From(New TFrom("Monedero_Plan", "A", True))
            _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            _Qry.WhereOR(New TValue(pFechaInicio), OperadoresFiltros.MayorOIgual, New TField("A", "Monedero_Desde"))
            _Qry.WhereOR(New TValue(pFechaInicio), OperadoresFiltros.MenorOIgual, New TField("A", "Monedero_Hasta"))

            _Qry.Where(New TValue(pFechaFinal), OperadoresFiltros.MayorOIgual, New TField("A", "Monedero_Desde"))
            _Qry.WhereOR(New TValue(pFechaFinal), OperadoresFiltros.MenorOIgual, New TField("A", "Monedero_Hasta"))

            _Qry.WhereOR(New TField("A", "Monedero_Desde"), OperadoresFiltros.MayorOIgual, New TValue(pFechaInicio))
            _Qry.Where(New TField("A", "Monedero_Hasta"), OperadoresFiltros.MenorOIgual, New TValue(pFechaFinal))

            If _Qry.Open Then

                If _Qry.RowCount = 0 Then
                    ' The second query reuses the same TQuery after Clear, so none of the first
                    ' query's conditions carry over.
                    _Qry.Clear()
                    'Aqui deben de ir los campos y tablas llaves si las hay ---------------
                    _Qry.Selected(New TField("A", "Monedero_id"))

                    _Qry.From(New TFrom("Monedero_Plan", "A", True))
                    _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
                    _Qry.Where(New TField("A", "Monedero_Desde"), OperadoresFiltros.MayorOIgual, New TValue(pFechaFinal))
                    _Qry.Where(New TField("A", "Monedero_Hasta"), OperadoresFiltros.MenorOIgual, New TValue(pFechaFinal))

                    If _Qry.Open Then
                        If _Qry.RowCount = 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Save_Msg(Me, _Qry.MSG_Error, "CumpleIntervalo")
                        Return False
                    End If

                Else
                    Return False
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "CumpleIntervalo")
                Return False

            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True only when the query runs and finds the article in the plan. A query failure is logged
    ''' and thrown.
    ''' </summary>
    Private Function YaFueAgregado(ByVal pEmpId As Integer, ByVal pMonederoId As Integer, ByVal pArticuloId As String) As Boolean

        Try
            Dim _Qry As TQuery

            _Qry = New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("A", "Articulo_id"))

            _Qry.From(New TFrom("Monedero_Plan_Articulos", "A", True))

            _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            _Qry.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(pMonederoId))
            _Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))

            If _Qry.Open Then
                ' Any number of matching rows above zero counts as already added.
                Return _Qry.RowCount > 0
            Else
                Save_Msg(Me, _Qry.MSG_Error, "YaFueAgregado")
                Throw New Exception(_Qry.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Lists every branch of Param.Empresa with its three parent levels, keeping ids above 0 at
    ''' each level and branches whose Suc_CEDI equals Param.EsCedi. Results are sorted by company,
    ''' level and branch names. Each level is matched to the one above on every shared key, so a
    ''' branch whose Nivel3 is not found under its Nivel2 is left out. This method has no Try, so a
    ''' thrown exception reaches the caller; ObtenerLocalizacion catches it.
    ''' </summary>
    Protected Function Obtener_Niveles(ByVal Param As ParamFilter) As Boolean
        Dim _Qry As TQuery
        '' Agregar empresas
        _Qry = New TQuery(_Transaccion.Conexion)

        With _Qry
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Emp_Nombre"))
            .Selected(New TField("B", "Nivel1_Id"))
            .Selected(New TField("B", "Nivel1_Nombre"))
            .Selected(New TField("C", "Nivel2_Id"))
            .Selected(New TField("C", "Nivel2_Nombre"))
            .Selected(New TField("D", "Nivel3_Id"))
            .Selected(New TField("D", "Nivel3_Nombre"))
            .Selected(New TField("E", "Suc_Id"))
            .Selected(New TField("E", "Suc_Nombre"))

            ' A named TValue gives a constant output column, so every row starts with Activo False
            ' for ObtenerLocalizacion to mark.
            .Selected(New TValue(False, "Activo"))

            .From(New TFrom("Empresa", "A", True))
            .From(New TFrom("Nivel1", "B", True))
            .From(New TFrom("Nivel2", "C", True))
            .From(New TFrom("Nivel3", "D", True))
            .From(New TFrom("Sucursal", "E", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
            .Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            .Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            .Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            .Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
            .Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            .Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
            .Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

            .OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
            .OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
            .OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
            .OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
            .OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

            ' On success _Cols is reset through Initialize, so a plan loaded earlier is no longer
            ' held after this listing.
            If _Qry.Open Then
                _Eof = _Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(_Qry.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Qry.MSG_Error, "Obtener_Niveles")
                _MsgError = _Qry.MSG_Error
                Return False
            End If
        End With
    End Function
    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols after Initialize. ListKey calls it only
    ''' after at least one row came back, so Rows(0) exists there. Emp_id and Monedero_id are copied
    ''' with no DBNull check. On DBNull the other columns fall back: flags to False, amounts, ids,
    ''' hours and days to 0, Monto_Minimo_Canje to 1, and the name, dates, Estado and Acumula to an
    ''' empty string.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim _Row As DataRow


        _Cols.Initialize()
        _Row = _Data.Tables(0).Rows(0)


        _Cols.Emp_id = _Row.Item("Emp_id")
        _Cols.Monedero_id = _Row.Item("Monedero_id")

        ' IIf evaluates both arguments before choosing one; reading the column twice has no side
        ' effect here.
        _Cols.Nombre = IIf(Not IsDBNull(_Row.Item("Monedero_Nombre")), _Row.Item("Monedero_Nombre"), "")
        _Cols.Desde = IIf(Not IsDBNull(_Row.Item("Monedero_Desde")), _Row.Item("Monedero_Desde"), "")
        _Cols.Hasta = IIf(Not IsDBNull(_Row.Item("Monedero_Hasta")), _Row.Item("Monedero_Hasta"), "")
        _Cols.Limite_Uso = IIf(Not IsDBNull(_Row.Item("Monedero_Limite_Uso")), _Row.Item("Monedero_Limite_Uso"), "")
        _Cols.Estado = IIf(Not IsDBNull(_Row.Item("Monedero_Estado")), _Row.Item("Monedero_Estado"), "")
        _Cols.Acumula = IIf(Not IsDBNull(_Row.Item("Monedero_Acum_Sig_Compra")), _Row.Item("Monedero_Acum_Sig_Compra"), "")
        _Cols.SoloSiteActiva = IIf(Not IsDBNull(_Row.Item("Monedero_Activacion_Site")), _Row.Item("Monedero_Activacion_Site"), False)
        _Cols.AsignaPuntosSite = IIf(Not IsDBNull(_Row.Item("Monedero_Asigna_Puntos_Site")), _Row.Item("Monedero_Asigna_Puntos_Site"), False)
        _Cols.Monto_Minimo = IIf(Not IsDBNull(_Row.Item("Monedero_Monto_Minimo")), _Row.Item("Monedero_Monto_Minimo"), 0)
        _Cols.Monto_Minimo_Canje = IIf(Not IsDBNull(_Row.Item("Monedero_Monto_Minimo_Canje")), _Row.Item("Monedero_Monto_Minimo_Canje"), 1)
        _Cols.Valida_Numero_Tarjeta = IIf(Not IsDBNull(_Row.Item("Valida_Numero_Tarjeta")), _Row.Item("Valida_Numero_Tarjeta"), False)
        _Cols.Aplica_Validacion_Edad = IIf(Not IsDBNull(_Row.Item("Aplica_Validacion_Edad")), _Row.Item("Aplica_Validacion_Edad"), False)
        _Cols.Edad_Minima_Permitida = IIf(Not IsDBNull(_Row.Item("Edad_Minima_Permitida")), _Row.Item("Edad_Minima_Permitida"), 0)
        _Cols.Aplica_Cliente = IIf(Not IsDBNull(_Row.Item("Aplica_Cliente")), _Row.Item("Aplica_Cliente"), False)
        _Cols.Monto_Maximo_Acumulado = IIf(Not IsDBNull(_Row.Item("Monedero_Monto_Maximo_Acumulado")), _Row.Item("Monedero_Monto_Maximo_Acumulado"), 0)
        _Cols.Dias_Inactividad = IIf(Not IsDBNull(_Row.Item("Dias_Inactividad_Limpieza_Saldo")), _Row.Item("Dias_Inactividad_Limpieza_Saldo"), 0)
        _Cols.Marca_Comercial_Id = IIf(Not IsDBNull(_Row.Item("Marca_Comercial_Id")), _Row.Item("Marca_Comercial_Id"), 0)
        _Cols.Acumula_FP_Monedero = IIf(Not IsDBNull(_Row.Item("Monedero_Acumula_FP_Monedero")), _Row.Item("Monedero_Acumula_FP_Monedero"), 0)
        _Cols.Monedero_Formula_Acum = IIf(Not IsDBNull(_Row.Item("Monedero_Formula_Acum")), _Row.Item("Monedero_Formula_Acum"), 0)
        _Cols.Hora_Inicio = IIf(Not IsDBNull(_Row.Item("Monedero_Hora_Inicio")), _Row.Item("Monedero_Hora_Inicio"), 0)
        _Cols.Hora_Final = IIf(Not IsDBNull(_Row.Item("Monedero_Hora_Final")), _Row.Item("Monedero_Hora_Final"), 0)
        _Cols.Dia1 = IIf(Not IsDBNull(_Row.Item("Monedero_Dia1")), _Row.Item("Monedero_Dia1"), 0)
        _Cols.Dia2 = IIf(Not IsDBNull(_Row.Item("Monedero_Dia2")), _Row.Item("Monedero_Dia2"), 0)
        _Cols.Dia3 = IIf(Not IsDBNull(_Row.Item("Monedero_Dia3")), _Row.Item("Monedero_Dia3"), 0)
        _Cols.Dia4 = IIf(Not IsDBNull(_Row.Item("Monedero_Dia4")), _Row.Item("Monedero_Dia4"), 0)
        _Cols.Dia5 = IIf(Not IsDBNull(_Row.Item("Monedero_Dia5")), _Row.Item("Monedero_Dia5"), 0)
        _Cols.Dia6 = IIf(Not IsDBNull(_Row.Item("Monedero_Dia6")), _Row.Item("Monedero_Dia6"), 0)
        _Cols.Dia7 = IIf(Not IsDBNull(_Row.Item("Monedero_Dia7")), _Row.Item("Monedero_Dia7"), 0)

    End Sub
    ''' <summary>
    ''' Returns one more than the highest Monedero_Id for _Cols.Emp_id, so ids count per company.
    ''' Example: a company whose highest is 7 gets 8. A company with no plans gets 1, because the
    ''' maximum over no rows comes back as DBNull, and a failed query also gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Qry As TQuery
        _Qry = New TQuery(_Transaccion.Conexion)
        Dim _Prox As Long
        'Traer el siguiente (Hallar el maximo actual)
        With _Qry
            .Selected(New TMax(New TField("A", "Monedero_Id"), "Maximo"))
            .From(New TFrom("Monedero_Plan", "A", True))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            If .Open Then
                If IsDBNull(_Qry.Data.Rows(0).Item("Maximo")) Then
                    _Prox = 1
                Else
                    ' Item returns Object, so the addition depends on the late-bound conversion of
                    ' the maximum to a number before it is stored as Long.
                    _Prox = _Qry.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                _Prox = 1
            End If

            Return _Prox
        End With
    End Function

End Class
