' Manages the Factura_Observacion table of invoice remark definitions and keeps a security menu
' entry in step with each remark whose Tipo is Multiple. Insert, Modify and Remove read and write
' the shared _Cols record. The list methods load query results into _Data and set _Eof, and
' ListKey fills _Cols through Record_Load. The Multiple variants of Insert and Modify then call
' VerificarMenu, which maps Observ_Id to a fixed menu id and creates, renames or deletes the
' Seg_Menu rows with their option, role and user grants. All SQL runs on the connection of
' _Transaccion, and only LimpiarFacturaObservacionCustom opens and commits a transaction itself.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad.Entidades
Imports WELVAVEX.Parametros


''' <summary>
''' Works on one remark definition at a time. The members _Transaccion, _Data, _Eof and _MsgError
''' are not declared in this class, and the methods below read or set them as shared state. Failures
''' are usually logged through Save_Msg and reported as False, with the text left in _MsgError.
''' </summary>
Public Class TFacturaObservacion
    Inherits TManagerTable

    ''' <summary>
    ''' The current remark. Insert, Modify, Remove, ListKey and the menu helpers take their key and
    ''' values from it, and Record_Load writes a loaded row into it. List, Lista and ListaMenu reset
    ''' it after loading.
    ''' </summary>
    Dim _Cols As New TRegFacturaObservacion()
    ''' <summary>
    ''' The Tipo value that gives a remark its own menu entry. VerificarMenu compares against it
    ''' after replacing ú with u, so Múltiple also matches there. ListaMenu and
    ''' LimpiarFacturaObservacionCustom compare without that replacement.
    ''' </summary>
    Const _CampoMultiple As String = "Multiple"
    ''' <summary>
    ''' Prefix of the Menu_Url written by InsertarMenu. The menu id and the remark id are appended
    ''' to it, so menu 2002 for remark 3 gives List/FrmListaEmpresa.aspx?Obj=2002&amp;Observ=3.
    ''' </summary>
    Const _RutaPredefinidos As String = "List/FrmListaEmpresa.aspx?Obj="
    Const _RutaBusquedaPredefinidos As String = ""
    ''' <summary>
    ''' The detail page that the single Detalle option created by InsertarMenu points to.
    ''' </summary>
    Const _RutaDetalle As String = "Detail/FrmFacturaObservacionCustomDetail.aspx"

    ''' <summary>
    ''' Only hands the connection to the base constructor; no query runs until a method is called.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Exposes the record object itself. Callers fill it before Insert or Modify and read it after
    ''' ListKey, and setting it replaces the object every method uses.
    ''' </summary>
    Public Property Col() As TRegFacturaObservacion
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegFacturaObservacion)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a new row from _Cols without touching menus. The id is always generated here, so any
    ''' Observ_Id the caller set is overwritten, and after success _Cols.Observ_Id holds the new id.
    ''' Observ_Imprimir, Observ_Relacion, Observ_Agregar and Observ_Ultimo_Carga are not written by
    ''' this insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            ' GetNext_Identity throws if its query fails. The Catch below turns that into False
            ' with the message in _MsgError before any insert is attempted.
            _Cols.Observ_Id = GetNext_Identity()

            Dim lSql As New TInsert(_Transaccion.Conexion)

            lSql.Table = "Factura_Observacion"

            ' Column names carry the Observ_ prefix, while several _Cols properties do not: Nombre
            ' is stored in Observ_Nombre and Orden in Observ_Orden.
            lSql.Into("Observ_Id", New TValue(_Cols.Observ_Id))
            lSql.Into("Observ_Nombre", New TValue(_Cols.Nombre))
            lSql.Into("Observ_Tipo", New TValue(_Cols.Tipo))
            lSql.Into("Observ_Tipo_Busqueda", New TValue(_Cols.Tipo_Busqueda))
            lSql.Into("Observ_Orden", New TValue(_Cols.Orden))
            lSql.Into("Observ_Columna", New TValue(_Cols.Observ_Columna))
            lSql.Into("Observ_Imprime", New TValue(_Cols.Observ_Imprime))
            lSql.Into("Observ_Activa", New TValue(_Cols.Observ_Activa))

            lSql.Into("Observ_ActivarMultiple", New TValue(_Cols.ActivarMultiple))
            ' The update stamp comes from the application clock through Now, not from the
            ' database.
            lSql.Into("Observ_Fec_Actualizacion", New TValue(Now))

            If lSql.Execute() Then

                Return True
            Else

                ' The failure is both logged under the operation name and kept in _MsgError for
                ' the caller.
                Call Save_Msg(Me, lSql.MSG_Error, "Insert")
                _MsgError = lSql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Performs the same insert as Insert, then maintains the menu for the new id. pRol_id and
    ''' pUsuario_id are the role and user that are granted the menu when one is created. The result
    ''' reflects only the insert, so problems inside VerificarMenu still end in True.
    ''' </summary>
    Public Function InsertMultiple(ByVal pRol_id As Integer, ByVal pUsuario_id As Integer) As Boolean
        Try

            _Cols.Observ_Id = GetNext_Identity()

            Dim lSql As New TInsert(_Transaccion.Conexion)

            lSql.Table = "Factura_Observacion"

            lSql.Into("Observ_Id", New TValue(_Cols.Observ_Id))
            lSql.Into("Observ_Nombre", New TValue(_Cols.Nombre))
            lSql.Into("Observ_Tipo", New TValue(_Cols.Tipo))
            lSql.Into("Observ_Tipo_Busqueda", New TValue(_Cols.Tipo_Busqueda))
            lSql.Into("Observ_Orden", New TValue(_Cols.Orden))
            lSql.Into("Observ_Columna", New TValue(_Cols.Observ_Columna))
            lSql.Into("Observ_Imprime", New TValue(_Cols.Observ_Imprime))
            lSql.Into("Observ_Activa", New TValue(_Cols.Observ_Activa))

            lSql.Into("Observ_ActivarMultiple", New TValue(_Cols.ActivarMultiple))
            lSql.Into("Observ_Fec_Actualizacion", New TValue(Now))

            If lSql.Execute() Then

                ' Runs only after the row exists, so the mapping uses the freshly generated
                ' Observ_Id. For example, a new id 4 with Tipo Multiple creates menu 2003 under
                ' parent 294.
                VerificarMenu(pRol_id, pUsuario_id)
                Return True
            Else

                Call Save_Msg(Me, lSql.MSG_Error, "Insert")
                _MsgError = lSql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Insert for menus kept in a module given by the caller. After the row is written,
    ''' VerificarMenu_modulo looks up or creates the menu in pModulo with the given URL and image.
    ''' </summary>
    Public Function InsertMultiple_Modulo(ByVal pRol_id As Integer, ByVal pUsuario_id As Integer, ByVal pModulo As Long, ByVal pUrl As String, _
                                          ByVal pImagen As String) As Boolean
        Try

            _Cols.Observ_Id = GetNext_Identity()

            Dim lSql As New TInsert(_Transaccion.Conexion)

            lSql.Table = "Factura_Observacion"

            lSql.Into("Observ_Id", New TValue(_Cols.Observ_Id))
            lSql.Into("Observ_Nombre", New TValue(_Cols.Nombre))
            lSql.Into("Observ_Tipo", New TValue(_Cols.Tipo))
            lSql.Into("Observ_Tipo_Busqueda", New TValue(_Cols.Tipo_Busqueda))
            lSql.Into("Observ_Orden", New TValue(_Cols.Orden))
            lSql.Into("Observ_Columna", New TValue(_Cols.Observ_Columna))
            lSql.Into("Observ_Imprime", New TValue(_Cols.Observ_Imprime))
            lSql.Into("Observ_Activa", New TValue(_Cols.Observ_Activa))

            lSql.Into("Observ_ActivarMultiple", New TValue(_Cols.ActivarMultiple))
            lSql.Into("Observ_Fec_Actualizacion", New TValue(Now))

            If lSql.Execute() Then
                ' The module, URL and image are passed through unchanged; the Observ_Id just
                ' generated chooses the menu id.
                VerificarMenu_modulo(pRol_id, pUsuario_id, pModulo, pUrl, pImagen)

                Return True
            Else

                Call Save_Msg(Me, lSql.MSG_Error, "Insert")
                _MsgError = lSql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every editable column of _Cols back to the row with the same Observ_Id and never
    ''' changes the id itself. Menus are left alone here; ModifyMultiple adds that step.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim lSql As New TUpdate(_Transaccion.Conexion)

            lSql.Table = "Factura_Observacion"

            lSql.SetValue("Observ_Nombre", New TValue(_Cols.Nombre))
            lSql.SetValue("Observ_Tipo", New TValue(_Cols.Tipo))
            lSql.SetValue("Observ_Tipo_Busqueda", New TValue(_Cols.Tipo_Busqueda))
            lSql.SetValue("Observ_Orden", New TValue(_Cols.Orden))
            lSql.SetValue("Observ_Columna", New TValue(_Cols.Observ_Columna))
            lSql.SetValue("Observ_Imprime", New TValue(_Cols.Observ_Imprime))
            lSql.SetValue("Observ_Activa", New TValue(_Cols.Observ_Activa))

            lSql.SetValue("Observ_ActivarMultiple", New TValue(_Cols.ActivarMultiple))
            lSql.SetValue("Observ_Fec_Actualizacion", New TValue(Now))

            ' The key comes from _Cols, so Observ_Id must already be set, by ListKey or by the
            ' caller, before this call.
            lSql.Where(New TField("Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))

            If lSql.Execute() Then

                Return True
            Else

                Call Save_Msg(Me, lSql.MSG_Error, "Update")
                _MsgError = lSql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs Modify and then VerificarMenu, so a change of Tipo or name shows up in the menu.
    ''' Switching to Multiple creates the menu, a rename renames it, and switching away from
    ''' Multiple deletes it.
    ''' </summary>
    Public Function ModifyMultiple(ByVal pRol_id As Integer, ByVal pUsuario_id As Integer) As Boolean
        Try

            Dim lSql As New TUpdate(_Transaccion.Conexion)

            lSql.Table = "Factura_Observacion"

            lSql.SetValue("Observ_Nombre", New TValue(_Cols.Nombre))
            lSql.SetValue("Observ_Tipo", New TValue(_Cols.Tipo))
            lSql.SetValue("Observ_Tipo_Busqueda", New TValue(_Cols.Tipo_Busqueda))
            lSql.SetValue("Observ_Orden", New TValue(_Cols.Orden))
            lSql.SetValue("Observ_Columna", New TValue(_Cols.Observ_Columna))
            lSql.SetValue("Observ_Imprime", New TValue(_Cols.Observ_Imprime))
            lSql.SetValue("Observ_Activa", New TValue(_Cols.Observ_Activa))

            lSql.SetValue("Observ_ActivarMultiple", New TValue(_Cols.ActivarMultiple))
            lSql.SetValue("Observ_Fec_Actualizacion", New TValue(Now))

            lSql.Where(New TField("Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))

            If lSql.Execute() Then

                ' As in InsertMultiple, the outcome of the menu step does not change the True
                ' result.
                VerificarMenu(pRol_id, pUsuario_id)
                Return True
            Else

                Call Save_Msg(Me, lSql.MSG_Error, "Update")
                _MsgError = lSql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the names of remarks whose Tipo is exactly Multiple, under the column name Nombre. The
    ''' filter argument is not read. Zero rows still return True, with _Eof set.
    ''' </summary>
    Public Function ListaMenu(ByVal Param As ParamFilter) As Boolean

        Try

            Dim lSql As New TQuery(_Transaccion.Conexion)

            lSql.Selected(New TField("A", "Observ_Nombre", "Nombre"))
            lSql.From(New TFrom("Factura_Observacion", "A", True))
            ' This is plain equality against the constant, so a Tipo stored as Múltiple is not
            ' listed here even though VerificarMenu treats it as Multiple.
            lSql.Where(New TField("A", "Observ_Tipo"), OperadoresFiltros.Igual, New TValue(_CampoMultiple))

            If lSql.Open Then

                ' Zero rows still lead to a True return, so callers test _Eof rather than the
                ' result to detect an empty list.
                _Eof = lSql.RowCount <= 0

                Call Clear()

                _Data.Tables.Add(lSql.Data)

                _MsgError = ""
                ' The list lives only in _Data. _Cols is reset so that no record loaded earlier by
                ' ListKey is left behind.
                _Cols.Initialize()

                Return True
            Else

                Call Save_Msg(Me, lSql.MSG_Error, "ListaMenu")
                _MsgError = lSql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "ListaMenu")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the remark in _Cols.Observ_Id together with its dependent rows and its menu. The
    ''' dependent rows go first, then the Factura_Observacion row, then the menu in module 1.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim idmenu As Integer = 0
        Try

            ' This must map ids to the same menu ids as VerificarMenu, so that the menu
            ' created for a remark is the one deleted with it. It covers ids 1 to 47. Any
            ' other id leaves idmenu at 0, and BorrarMenu is then asked to delete menu 0.
            Select Case _Cols.Observ_Id
                Case 1
                    idmenu = 2000
                Case 2
                    idmenu = 2001
                Case 3
                    idmenu = 2002
                Case 4
                    idmenu = 2003
                Case 5
                    idmenu = 2004
                Case 6
                    idmenu = 2005
                Case 7
                    idmenu = 2006
                Case 8
                    idmenu = 2007
                Case 9
                    idmenu = 2008
                Case 10
                    idmenu = 2009
                Case 11
                    idmenu = 2010
                Case 12
                    idmenu = 2011
                Case 13
                    idmenu = 2012
                Case 14
                    idmenu = 2013
                Case 15
                    idmenu = 2014
                Case 16
                    idmenu = 2015
                Case 17
                    idmenu = 2016
                Case 18
                    idmenu = 2017
                Case 19
                    idmenu = 2018
                Case 20
                    idmenu = 2019
                Case 21
                    idmenu = 2020
                Case 22
                    idmenu = 2021
                Case 23
                    idmenu = 2022
                Case 24
                    idmenu = 2023
                Case 25
                    idmenu = 2024
                Case 26
                    idmenu = 2025
                Case 27
                    idmenu = 2026
                Case 28
                    ' Id 28 maps to 2047 instead of following the id plus 1999 pattern of the
                    ' other cases. VerificarMenu and VerificarMenu_modulo use the same pair, so
                    ' the menu deleted here is the one they create.
                    idmenu = 2047
                Case 29
                    idmenu = 2028
                Case 30
                    idmenu = 2029
                Case 31
                    idmenu = 2030
                Case 32
                    idmenu = 2031
                Case 33
                    idmenu = 2032
                Case 34
                    idmenu = 2033

                Case 35
                    idmenu = 2034
                Case 36
                    idmenu = 2035
                Case 37
                    idmenu = 2036
                Case 38
                    idmenu = 2037
                Case 39
                    idmenu = 2038
                Case 40
                    idmenu = 2039
                Case 41
                    idmenu = 2040
                Case 42
                    idmenu = 2041
                Case 43
                    idmenu = 2042
                Case 44
                    idmenu = 2043
                Case 45
                    idmenu = 2044
                Case 46
                    idmenu = 2045
                Case 47
                    idmenu = 2046
            End Select

            ' Rows in Factura_Observacion_Custom and Factura_Observacion_Columna with this
            ' Observ_Id are removed before the remark itself. Their return values do not stop
            ' Remove.
            Call BorrarValoresCampoFacturaObservacionCompuesto()

            Call BorrarColumnaFacturaObservacion()

            Dim lSql As New TDelete(_Transaccion.Conexion)

            lSql.Table = "Factura_Observacion"

            lSql.Where(New TField("Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))

            If lSql.Execute() Then

                ' The menu is deleted only after the remark row is gone. When BorrarMenu returns
                ' False, Remove returns False even though the remark row has already been deleted
                ' in this call.
                If BorrarMenu(idmenu) Then
                    Return True
                Else

                    Call Save_Msg(Me, lSql.MSG_Error, "Remove")
                    _MsgError = lSql.MSG_Error
                    Return False
                End If
            Else

                Call Save_Msg(Me, lSql.MSG_Error, "Remove")
                _MsgError = lSql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one remark by _Cols.Observ_Id, selecting every column that Record_Load reads, and
    ''' copies it into _Cols. It returns False both when the query fails and when no row matches. In
    ''' the second case _Eof is True and _Cols is reset.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try

            Dim lSql As New TQuery(_Transaccion.Conexion)

            lSql.Selected(New TField("A", "Observ_Id"))
            lSql.Selected(New TField("A", "Observ_Nombre"))
            lSql.Selected(New TField("A", "Observ_Tipo"))
            lSql.Selected(New TField("A", "Observ_Tipo_Busqueda"))
            lSql.Selected(New TField("A", "Observ_Orden"))
            lSql.Selected(New TField("A", "Observ_Columna"))
            lSql.Selected(New TField("A", "Observ_Imprime"))
            lSql.Selected(New TField("A", "Observ_Activa"))
            lSql.Selected(New TField("A", "Observ_Imprimir"))
            lSql.Selected(New TField("A", "Observ_Relacion"))
            lSql.Selected(New TField("A", "Observ_Agregar"))
            lSql.Selected(New TField("A", "Observ_ActivarMultiple"))
            lSql.Selected(New TField("A", "Observ_Fec_Actualizacion"))
            lSql.Selected(New TField("A", "Observ_Ultimo_Carga"))

            lSql.From(New TFrom("Factura_Observacion", "A", True))

            lSql.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))

            If lSql.Open Then

                If lSql.RowCount > 0 Then

                    _Eof = False

                    Call Clear()

                    _Data.Tables.Add(lSql.Data)

                    ' Record_Load reads row 0 of the first table in _Data, so it must run only
                    ' after this result has been added.
                    Call Record_Load()

                    Return True
                Else

                    ' A missing row is reported as False with a fixed message and is not logged
                    ' through Save_Msg.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If

            Else

                Call Save_Msg(Me, lSql.MSG_Error, "ListKey")
                _MsgError = lSql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the remark list ordered by Observ_Orden ascending, with an Imprimir column that shows
    ''' SI or NO instead of the raw Observ_Imprime flag. At most one filter is applied, chosen by
    ''' Param.TipoFiltro, and any other filter type lists every remark.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try

            Dim lSql As New TQuery(_Transaccion.Conexion)
            Dim lImprimir As New TQuery(_Transaccion.Conexion)

            Dim mCase As TCase

            ' Builds a CASE over Observ_Imprime aliased Imprimir, mapping True to SI and False to
            ' NO.
            mCase = New TCase(New TField("A", "Observ_Imprime"), "Imprimir")
            mCase.AddWhen(New TValue(True), New TValue("SI"))
            mCase.AddWhen(New TValue(False), New TValue("NO"))

            lSql.Selected(New TField("A", "Observ_Id", "Id"))
            lSql.Selected(New TField("A", "Observ_Nombre", "Nombre"))
            lSql.Selected(New TField("A", "Observ_Tipo", "Tipo"))
            lSql.Selected(New TField("A", "Observ_Tipo_Busqueda", "Tipo_Busqueda"))
            lSql.Selected(New TField("A", "Observ_Orden", "Orden"))
            lSql.Selected(mCase)

            lSql.From(New TFrom("Factura_Observacion", "A", True))
            lSql.OrdenBy(New TField("A", "Observ_Orden"), TipoOrden.Ascendente)
            ' The Nombre filter uses a pattern match through TConjunto, Codigo matches the id
            ' exactly, and Activo matches Observ_Activa exactly.
            If Param.TipoFiltro = TParam.Nombre Then
                lSql.Where(New TField("A", "Observ_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                lSql.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Activo Then
                lSql.Where(New TField("A", "Observ_Activa"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            End If

            If lSql.Open Then

                _Eof = lSql.RowCount <= 0

                Call Clear()

                _Data.Tables.Add(lSql.Data)

                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else

                Call Save_Msg(Me, lSql.MSG_Error, "List")
                _MsgError = lSql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the remarks attached to one invoice. Factura_Observacion is joined to
    ''' Factura_Detalle_Observacion on Observ_Id. The detail rows are filtered by Param.Empresa,
    ''' Param.TipoDoc, Param.Sucursal, Param.Caja and Param.Factura on the matching columns. Both
    ''' the remark name and the detail name are returned, and unlike the other list methods _Cols is
    ''' not reset.
    ''' </summary>
    Public Function Lista_Observaciones(ByVal Param As ParamFilter) As Boolean
        Try
            Dim lSql As New TQuery(_Transaccion.Conexion)
            With lSql
                .Selected(New TField("A", "Observ_Id", "Observ_Id"))
                .Selected(New TField("A", "Observ_Nombre", "Obs_Nombre"))
                .Selected(New TField("B", "FacObs_Nombre", "Fac_Nombre"))

                .From(New TFrom("Factura_Observacion", "A", True))
                .From(New TFrom("Factura_Detalle_Observacion", "B", True))

                ' Both tables are named in From and linked only by this condition, so remarks with
                ' no detail row for the invoice are left out.
                .Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TField("B", "Observ_Id"))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoDoc))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Param.Caja))
                .Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Factura))

                If .Open Then
                    ' An invoice without remarks gives zero rows and _Eof True, and still returns
                    ' True.
                    _Eof = .RowCount <= 0

                    Call Clear()

                    _Data.Tables.Add(.Data)

                    _MsgError = ""

                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Lista_Observaciones")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Lista_Observaciones")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like List, but adds Observ_Ultimo_Carga as Ultimo_Carga and excludes the remarks named
    ''' in pObservaciones.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter, ByVal pObservaciones As String) As Boolean

        Try

            Dim lSql As New TQuery(_Transaccion.Conexion)
            Dim lImprimir As New TQuery(_Transaccion.Conexion)

            Dim mCase As TCase

            mCase = New TCase(New TField("A", "Observ_Imprime"), "Imprimir")
            mCase.AddWhen(New TValue(True), New TValue("SI"))
            mCase.AddWhen(New TValue(False), New TValue("NO"))

            lSql.Selected(New TField("A", "Observ_Id", "Id"))
            lSql.Selected(New TField("A", "Observ_Nombre", "Nombre"))
            lSql.Selected(New TField("A", "Observ_Tipo", "Tipo"))
            lSql.Selected(New TField("A", "Observ_Tipo_Busqueda", "Tipo_Busqueda"))
            lSql.Selected(New TField("A", "Observ_Orden", "Orden"))
            lSql.Selected(mCase)

            lSql.Selected(New TField("A", "Observ_Ultimo_Carga", "Ultimo_Carga"))

            lSql.From(New TFrom("Factura_Observacion", "A", True))
            lSql.OrdenBy(New TField("A", "Observ_Orden"), TipoOrden.Ascendente)
            If Param.TipoFiltro = TParam.Nombre Then
                lSql.Where(New TField("A", "Observ_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                lSql.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Activo Then
                lSql.Where(New TField("A", "Observ_Activa"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            End If

            ' This condition applies on top of any TipoFiltro condition. pObservaciones is handed
            ' to TConjunto as the set for the NOT IN test.
            lSql.Where(New TField("A", "Observ_id"), OperadoresFiltros.No_En, New TConjunto(pObservaciones))

            If lSql.Open Then

                _Eof = lSql.RowCount <= 0

                Call Clear()

                _Data.Tables.Add(lSql.Data)

                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else

                Call Save_Msg(Me, lSql.MSG_Error, "Lista")
                _MsgError = lSql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Keeps the module 1 menu for the remark in _Cols in step with its Tipo. The remark id picks
    ''' the menu id from a fixed table, so Observ_Id 10 gives menu 2009. The menu is then inserted,
    ''' renamed or deleted, depending on whether Tipo is Multiple and whether the menu exists. The
    ''' method returns nothing: a failed lookup is only logged, and the helpers record their own
    ''' errors in _MsgError.
    ''' </summary>
    Private Sub VerificarMenu(pRolId As Integer, pUsuarioId As Integer)
        Dim mMenuId As Integer = 0
        Dim mMenuPadre As Integer = 0

        ' Every menu created here hangs under parent menu 294.
        mMenuPadre = 294

        ' Ids without a case keep mMenuId at 0, so the lookup below, and any insert, rename or
        ' delete that follows, targets menu 0.
        Select Case _Cols.Observ_Id
            Case 1
                mMenuId = 2000
            Case 2
                mMenuId = 2001
            Case 3
                mMenuId = 2002
            Case 4
                mMenuId = 2003
            Case 5
                mMenuId = 2004
            Case 6
                mMenuId = 2005
            Case 7
                mMenuId = 2006
            Case 8
                mMenuId = 2007
            Case 9
                mMenuId = 2008
            Case 10
                mMenuId = 2009
            Case 11
                mMenuId = 2010
            Case 12
                mMenuId = 2011
            Case 13
                mMenuId = 2012
            Case 14
                mMenuId = 2013
            Case 15
                mMenuId = 2014
            Case 16
                mMenuId = 2015
            Case 17
                mMenuId = 2016
            Case 18
                mMenuId = 2017
            Case 19
                mMenuId = 2018
            Case 20
                mMenuId = 2019
            Case 21
                mMenuId = 2020
            Case 22
                mMenuId = 2021
            Case 23
                mMenuId = 2022
            Case 24
                mMenuId = 2023
            Case 25
                mMenuId = 2024
            Case 26
                mMenuId = 2025
            Case 27
                mMenuId = 2026
            Case 28
                ' Same exception for id 28 as in Remove: it maps to 2047.
                mMenuId = 2047
            Case 29
                mMenuId = 2028
            Case 30
                mMenuId = 2029
            Case 31
                mMenuId = 2030
            Case 32
                mMenuId = 2031
            Case 33
                mMenuId = 2032
            Case 34
                mMenuId = 2033
            Case 35
                mMenuId = 2034
            Case 36
                mMenuId = 2035
            Case 37
                mMenuId = 2036
            Case 38
                mMenuId = 2037
            Case 39
                mMenuId = 2038
            Case 40
                mMenuId = 2039
            Case 41
                mMenuId = 2040
            Case 42
                mMenuId = 2041
            Case 43
                mMenuId = 2042
            Case 44
                mMenuId = 2043
            Case 45
                mMenuId = 2044
            Case 46
                mMenuId = 2045
            Case 47
                mMenuId = 2046
        End Select

        Dim lSql As New TQuery(_Transaccion.Conexion)

        lSql.Selected(New TField("A", "Menu_Id", "Id"))
        lSql.From(New TFrom("Seg_Menu", "A", True))
        ' Only module 1 is searched; VerificarMenu_modulo is the variant for other modules.
        lSql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(1))
        lSql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(mMenuId))

        If lSql.Open Then
            ' There are four outcomes. Multiple without a menu inserts it, Multiple with a menu
            ' renames it, any other Tipo with a menu deletes it, and any other Tipo without a menu
            ' does nothing. The accent replacement lets Múltiple count as Multiple.
            If _Cols.Tipo.Replace("ú", "u") = _CampoMultiple Then
                If lSql.RowCount = 0 Then 'Insertar
                    Call InsertarMenu(mMenuId, mMenuPadre, _Cols.Nombre, pRolId, pUsuarioId)
                Else 'Actualiza Nombre
                    Call ActualizarMenu(mMenuId, _Cols.Nombre)
                End If
            Else
                If lSql.RowCount > 0 Then 'Borrar
                    Call BorrarMenu(mMenuId)
                End If
            End If
        Else
            ' The failure is only logged: _MsgError is not set and no menu change is made.
            Call Save_Msg(Me, lSql.MSG_Error, "VerificarMenu")
        End If
    End Sub
    ''' <summary>
    ''' Creates menu pMenuId in module 1 with one Detalle option and grants both to pRolId and
    ''' pUsuarioId. The six inserts run in a fixed order, each only after the previous one
    ''' succeeded, and reuse one TInsert that is cleared between tables. A failure throws into the
    ''' Catch, which logs it and sets _MsgError. Rows written by earlier steps are not removed here.
    ''' </summary>
    Private Sub InsertarMenu(ByVal pMenuId As Integer, ByVal pMenuPadre As Integer, ByVal pNombre As String, ByVal pRolId As Integer, _
                             ByVal pUsuarioId As Integer)
        Try

            Dim lSql As New TInsert(_Transaccion.Conexion)

            lSql.Table = "Seg_Menu"

            lSql.Into("Modulo_Id", New TValue(1))
            lSql.Into("Menu_Id", New TValue(pMenuId))
            lSql.Into("Menu_Padre", New TValue(pMenuPadre))
            lSql.Into("Menu_Posicion", New TValue(1))
            lSql.Into("Menu_Nombre", New TValue(pNombre))
            lSql.Into("Menu_Nombre_Corto", New TValue(pNombre))
            ' For example, menu 2002 for Observ_Id 3 gets
            ' List/FrmListaEmpresa.aspx?Obj=2002&Observ=3. Unlike the option URL below, the name
            ' is not part of it.
            lSql.Into("Menu_Url", New TValue(_RutaPredefinidos + pMenuId.ToString + "&Observ=" & _Cols.Observ_Id))
            lSql.Into("Menu_Url_Busqueda", New TValue(_RutaBusquedaPredefinidos))
            lSql.Into("Menu_Imagen", New TValue("pregunta.ico"))
            lSql.Into("Menu_Orden", New TValue(20))

            If lSql.Execute Then
                lSql.Clear()
                lSql.Table = "Seg_Menu_Opciones"

                lSql.Into("Modulo_Id", New TValue(1))
                lSql.Into("Menu_Id", New TValue(pMenuId))
                lSql.Into("Opcion_Id", New TValue(1))
                lSql.Into("Opcion_Nombre", New TValue("Detalle"))
                ' Example: for Observ_Id 3 and name X this gives
                ' "Detail/FrmFacturaObservacionCustomDetail.aspx?Observ=3&FacturaObservacion=X".
                ' The name is escaped for the query string.
                lSql.Into("Opcion_Url", New TValue(_RutaDetalle + "?Observ=" & _Cols.Observ_Id & "&FacturaObservacion=" + System.Uri.EscapeDataString(pNombre)))
                lSql.Into("Opcion_Imagen", New TValue("detalle.ico"))
                lSql.Into("Opcion_Validar", New TValue(0))

                If lSql.Execute Then
                    lSql.Clear()
                    ' The role grant for the menu comes first, then the user grant, then the same
                    ' two grants for option 1.
                    lSql.Table = "Seg_Menu_x_Rol"
                    lSql.Into("Modulo_Id", New TValue(1))
                    lSql.Into("Menu_Id", New TValue(pMenuId))
                    lSql.Into("Rol_Id", New TValue(pRolId))

                    If lSql.Execute Then
                        lSql.Clear()
                        lSql.Table = "Seg_Menu_x_Usuario"
                        lSql.Into("Modulo_Id", New TValue(1))
                        lSql.Into("Menu_Id", New TValue(pMenuId))
                        lSql.Into("Rol_Id", New TValue(pRolId))
                        lSql.Into("Usuario_Id", New TValue(pUsuarioId))

                        If lSql.Execute Then
                            lSql.Clear()
                            lSql.Table = "Seg_Menu_Opciones_x_Rol"
                            lSql.Into("Modulo_Id", New TValue(1))
                            lSql.Into("Menu_Id", New TValue(pMenuId))
                            lSql.Into("Opcion_Id", New TValue(1))
                            lSql.Into("Rol_Id", New TValue(pRolId))

                            If lSql.Execute Then
                                lSql.Clear()
                                lSql.Table = "Seg_Menu_Opciones_x_Usuario"
                                lSql.Into("Modulo_Id", New TValue(1))
                                lSql.Into("Menu_Id", New TValue(pMenuId))
                                lSql.Into("Opcion_Id", New TValue(1))
                                lSql.Into("Usuario_Id", New TValue(pUsuarioId))

                                ' This insert ends the chain and its result is not tested, so its
                                ' outcome neither throws nor sets _MsgError.
                                Call lSql.Execute()
                            Else
                                Throw New Exception(lSql.MSG_Error)
                            End If
                        Else
                            Throw New Exception(lSql.MSG_Error)
                        End If
                    Else
                        Throw New Exception(lSql.MSG_Error)
                    End If
                Else
                    Throw New Exception(lSql.MSG_Error)
                End If
            Else
                Throw New Exception(lSql.MSG_Error)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Renames only the Seg_Menu row in pModulo, module 1 unless given. The Opcion_Url written by
    ''' InsertarMenu still carries the old name. A failed update is logged but _MsgError is left
    ''' unchanged.
    ''' </summary>
    Private Sub ActualizarMenu(ByVal pMenuId As Integer, ByVal pMenuNombre As String, Optional ByVal pModulo As Long = 1)
        Try

            Dim lSql As New TUpdate(_Transaccion.Conexion)

            lSql.Table = "Seg_Menu"
            lSql.SetValue("Menu_Nombre", New TValue(pMenuNombre))
            lSql.SetValue("Menu_Nombre_Corto", New TValue(pMenuNombre))
            lSql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
            lSql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenuId))

            If Not lSql.Execute Then
                Call Save_Msg(Me, lSql.MSG_Error, "ActualizarMenu")
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every trace of menu pMenuId in pModulo, module 1 by default, in the reverse order of
    ''' InsertarMenu. The order is user and role option grants, user and role menu grants,
    ''' favorites, options and finally the Seg_Menu row. The chain stops at the first failed delete,
    ''' which is logged and stored in _MsgError, and then False is returned. True means all seven
    ''' deletes ran.
    ''' </summary>
    Private Function BorrarMenu(ByVal pMenuId As Integer, Optional ByVal pModulo As Long = 1) As Boolean
        Try

            Dim lSql As New TDelete(_Transaccion.Conexion)

            ' Rows that refer to the menu are removed before its options and the menu row, so the
            ' parent rows stay until their dependents are gone.
            lSql.Table = "Seg_Menu_Opciones_x_Usuario"
            lSql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
            lSql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenuId))

            If Not lSql.Execute Then
                Throw New Exception(lSql.MSG_Error)
            Else
                lSql.Clear()
                lSql.Table = "Seg_Menu_Opciones_x_Rol"

                lSql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
                lSql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenuId))

                If Not lSql.Execute Then
                    Throw New Exception(lSql.MSG_Error)
                Else
                    lSql.Clear()
                    lSql.Table = "Seg_Menu_x_Usuario"

                    lSql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
                    lSql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenuId))

                    If Not lSql.Execute Then
                        Throw New Exception(lSql.MSG_Error)
                    Else
                        lSql.Clear()
                        lSql.Table = "Seg_Menu_x_Rol"

                        lSql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
                        lSql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenuId))

                        If Not lSql.Execute Then
                            Throw New Exception(lSql.MSG_Error)
                        Else
                            lSql.Clear()
                            ' Favorites are cleared here too, although no method in this class
                            ' creates them.
                            lSql.Table = "Seg_Menu_Favoritos"

                            lSql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
                            lSql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenuId))

                            If Not lSql.Execute Then
                                Throw New Exception(lSql.MSG_Error)
                            Else
                                lSql.Clear()
                                lSql.Table = "Seg_Menu_Opciones"

                                lSql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
                                lSql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenuId))

                                If Not lSql.Execute Then
                                    Throw New Exception(lSql.MSG_Error)
                                Else
                                    lSql.Clear()
                                    lSql.Table = "Seg_Menu"

                                    lSql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
                                    lSql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenuId))

                                    If Not lSql.Execute Then
                                        Throw New Exception(lSql.MSG_Error)
                                    Else
                                        Return True
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks the rows of the first table in _Data, copying Nombre and Tipo into _Cols, then
    ''' updating or inserting the remark and adjusting its menu. Observ_Id is not taken from the
    ''' row: the existence check uses whatever id _Cols holds, which after an Insert is the newly
    ''' generated id. The results of Modify and Insert are not checked, so True means the loop
    ''' finished without an exception.
    ''' </summary>
    Public Function ActualizarFacturaObservacionCustom(ByVal pRolId As Integer, ByVal pUsuarioId As Integer) As Boolean

        Try
            ' A table must already be loaded into _Data, for example by List, which supplies
            ' Nombre and Tipo columns. With no table this line throws and the Catch returns False.
            Dim dt As DataTable = _Data.Tables(0)
            For Each dr As DataRow In dt.Rows

                _Cols.Nombre = dr.Item("Nombre").ToString
                ' CInt needs a numeric Tipo cell. A non-numeric or DBNull value throws and ends
                ' the whole loop in the Catch.
                _Cols.Tipo = CInt(dr.Item("Tipo"))

                If ExisteFacturaObservacionCustom() Then
                    Modify()
                Else
                    Insert()
                End If

                ' Runs after either branch, so the menu follows the row's Tipo whether the remark
                ' was new or already existed.
                VerificarMenu(pRolId, pUsuarioId)
            Next

            Return True

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the remark in _Cols, with its values and menu, inside one transaction, so any
    ''' failure rolls back everything done here. Only a Tipo exactly equal to Multiple triggers any
    ''' work. For any other Tipo the empty transaction is committed and True is returned.
    ''' </summary>
    Public Function LimpiarFacturaObservacionCustom() As Boolean

        Try
            _Transaccion.BeginTransaction()

            If _Cols.Tipo = _CampoMultiple Then
                If ExisteFacturaObservacionCustom() Then
                    Dim mMenuId As Integer = 0
                    ' Seleccionar_Menu knows only ids 1 to 5. For any other id mMenuId stays 0 and
                    ' BorrarMenu is asked to delete menu 0.
                    If Not Seleccionar_Menu(mMenuId) Then
                        Throw New Exception(_MsgError)
                    Else
                        If Not BorrarMenu(mMenuId) Then
                            Throw New Exception(_MsgError)
                        End If
                    End If

                    ' Each step reports failure through _MsgError, which is rethrown so that the
                    ' Catch rolls the transaction back.
                    If Not BorrarValoresCampoFacturaObservacionCompuesto() Then
                        Throw New Exception(_MsgError)
                    End If

                    ' Remove deletes the custom values again, then the columns, the remark row and
                    ' the menu from its own mapping. For ids 1 to 5 the same menu is therefore
                    ' passed to BorrarMenu a second time.
                    If Not Me.Remove() Then
                        Throw New Exception(_MsgError)
                    End If

                Else
                    ' This branch is reached when no row holds the id. Remove is still called, and
                    ' a False from it aborts the transaction.
                    If Not Me.Remove() Then
                        Throw New Exception(_MsgError)
                    End If
                End If
            End If
            ' Commit is reached only when every step above succeeded or was skipped.
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the Factura_Observacion_Custom rows of the current remark and returns the delete's
    ''' own result. Only an exception sets _MsgError; a False from Execute leaves it unchanged.
    ''' </summary>
    Private Function BorrarValoresCampoFacturaObservacionCompuesto() As Boolean
        Try
            Dim lSql As New TDelete(_Transaccion.Conexion)

            lSql.Table = "Factura_Observacion_Custom"
            lSql.Where(New TField("Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))

            Return lSql.Execute()
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern for Factura_Observacion_Columna and is called only from Remove.
    ''' </summary>
    Private Function BorrarColumnaFacturaObservacion() As Boolean
        Try
            Dim lSql As New TDelete(_Transaccion.Conexion)

            lSql.Table = "Factura_Observacion_Columna"
            lSql.Where(New TField("Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))

            Return lSql.Execute()
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps Observ_Id to a menu id for ids 1 to 5 only, matching the first five entries of
    ''' VerificarMenu; for example, id 4 gives 2003. Other ids leave pMenuId as the caller passed
    ''' it. It returns True unless an exception occurs.
    ''' </summary>
    Private Function Seleccionar_Menu(ByRef pMenuId As Integer) As Boolean
        Try
            Select Case Me._Cols.Observ_Id
                Case 1
                    pMenuId = 2000
                Case 2
                    pMenuId = 2001
                Case 3
                    pMenuId = 2002
                Case 4
                    pMenuId = 2003
                Case 5
                    pMenuId = 2004
            End Select

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when Factura_Observacion holds the remark _Cols.Observ_Id. A failure to
    ''' open also returns False, after setting _MsgError.
    ''' </summary>
    Private Function ExisteFacturaObservacionCustom() As Boolean
        Try
            Dim lSql = New TQuery(_Transaccion.Conexion)
            lSql.Selected(New TField("A", "Observ_Id", "Id"))
            lSql.From(New TFrom("Factura_Observacion", "A", True))
            lSql.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))
            If lSql.Open() Then
                Return lSql.RowCount > 0
            Else
                Call Save_Msg(Me, lSql.MSG_Error, "List")
                _MsgError = lSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when a remark other than pObserv_Id already uses the order pOrden. If remark 3
    ''' has order 5, VerificaOrden(5, 3) is False and VerificaOrden(5, 7) is True. A failed query or
    ''' an exception also returns False, with nothing logged and _MsgError untouched, so it reads
    ''' the same as no conflict.
    ''' </summary>
    Public Function VerificaOrden(ByVal pOrden As Integer, ByVal pObserv_Id As Integer) As Boolean

        Try
            Dim lsql As New TQuery(_Transaccion.Conexion)

            lsql.Selected(New TField("A", "Observ_Id"))
            lsql.From(New TFrom("Factura_Observacion", "A", True))
            lsql.Where(New TField("A", "Observ_Orden"), OperadoresFiltros.Igual, New TValue(pOrden))
            ' Excluding the remark's own id lets an unchanged order pass when the same remark is
            ' checked again.
            lsql.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Diferente, New TValue(pObserv_Id))
            If lsql.Open Then
                Return lsql.RowCount > 0
            Else
                Return False
            End If

        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Module-aware form of InsertarMenu. It writes the same six rows in the same order, but in
    ''' pModulo, with the given URL and image on both the menu and its option. Menu_Filtro stores
    ''' the remark id and BD_Id is set to 1, and errors are handled as in InsertarMenu.
    ''' </summary>
    Public Sub InsertarMenu_Modulo(ByVal pMenuId As Integer, ByVal pMenuPadre As Integer, ByVal pNombre As String, ByVal pRolId As Integer, _
                             ByVal pUsuarioId As Integer, ByVal pModulo As Long, ByVal pUrl As String, ByVal pImagen As String, ByVal pObservacionId As String)
        Try

            Dim lSql As New TInsert(_Transaccion.Conexion)

            lSql.Table = "Seg_Menu"

            lSql.Into("Modulo_Id", New TValue(pModulo))
            lSql.Into("Menu_Id", New TValue(pMenuId))
            lSql.Into("Menu_Padre", New TValue(pMenuPadre))
            lSql.Into("Menu_Posicion", New TValue(1))
            lSql.Into("Menu_Nombre", New TValue(pNombre))
            lSql.Into("Menu_Nombre_Corto", New TValue(pNombre))
            lSql.Into("Menu_Url", New TValue(pUrl))
            lSql.Into("Menu_Url_Busqueda", New TValue(""))
            lSql.Into("Menu_Imagen", New TValue(pImagen))
            ' pObservacionId is a String; VerificarMenu_modulo passes the integer Observ_Id, which
            ' is converted on the call.
            lSql.Into("Menu_Filtro", New TValue(pObservacionId))
            lSql.Into("Menu_Orden", New TValue(20))
            lSql.Into("BD_Id", New TValue(1))

            If lSql.Execute Then
                lSql.Clear()
                lSql.Table = "Seg_Menu_Opciones"

                lSql.Into("Modulo_Id", New TValue(pModulo))
                lSql.Into("Menu_Id", New TValue(pMenuId))
                lSql.Into("Opcion_Id", New TValue(1))
                lSql.Into("Opcion_Nombre", New TValue("Detalle"))
                ' The option reuses the menu URL, whereas InsertarMenu points its option at the
                ' detail page.
                lSql.Into("Opcion_Url", New TValue(pUrl))
                lSql.Into("Opcion_Imagen", New TValue(pImagen))
                lSql.Into("Opcion_Validar", New TValue(0))

                If lSql.Execute Then
                    lSql.Clear()
                    lSql.Table = "Seg_Menu_x_Rol"
                    lSql.Into("Modulo_Id", New TValue(pModulo))
                    lSql.Into("Menu_Id", New TValue(pMenuId))
                    lSql.Into("Rol_Id", New TValue(pRolId))

                    If lSql.Execute Then
                        lSql.Clear()
                        lSql.Table = "Seg_Menu_x_Usuario"
                        lSql.Into("Modulo_Id", New TValue(pModulo))
                        lSql.Into("Menu_Id", New TValue(pMenuId))
                        lSql.Into("Rol_Id", New TValue(pRolId))
                        lSql.Into("Usuario_Id", New TValue(pUsuarioId))

                        If lSql.Execute Then
                            lSql.Clear()
                            lSql.Table = "Seg_Menu_Opciones_x_Rol"
                            lSql.Into("Modulo_Id", New TValue(pModulo))
                            lSql.Into("Menu_Id", New TValue(pMenuId))
                            lSql.Into("Opcion_Id", New TValue(1))
                            lSql.Into("Rol_Id", New TValue(pRolId))

                            If lSql.Execute Then
                                lSql.Clear()
                                lSql.Table = "Seg_Menu_Opciones_x_Usuario"
                                lSql.Into("Modulo_Id", New TValue(pModulo))
                                lSql.Into("Menu_Id", New TValue(pMenuId))
                                lSql.Into("Opcion_Id", New TValue(1))
                                lSql.Into("Usuario_Id", New TValue(pUsuarioId))

                                Call lSql.Execute()
                            Else
                                Throw New Exception(lSql.MSG_Error)
                            End If
                        Else
                            Throw New Exception(lSql.MSG_Error)
                        End If
                    Else
                        Throw New Exception(lSql.MSG_Error)
                    End If
                Else
                    Throw New Exception(lSql.MSG_Error)
                End If
            Else
                Throw New Exception(lSql.MSG_Error)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Same mapping and decision as VerificarMenu, but the menu is looked up and created in
    ''' module pModulo, with the given URL and image. Renaming through ActualizarMenu and
    ''' deleting through BorrarMenu act on pModulo as well.
    ''' </summary>
    Public Sub VerificarMenu_modulo(ByVal pRolId As Integer, ByVal pUsuarioId As Integer, ByVal pModulo As Long, ByVal pUrl As String, ByVal pImagen As String)
        Dim mMenuId As Integer = 0
        Dim mMenuPadre As Integer = 0

        ' Uses the same parent, 294, as the module 1 menus.
        mMenuPadre = 294

        Select Case _Cols.Observ_Id
            Case 1
                mMenuId = 2000
            Case 2
                mMenuId = 2001
            Case 3
                mMenuId = 2002
            Case 4
                mMenuId = 2003
            Case 5
                mMenuId = 2004
            Case 6
                mMenuId = 2005
            Case 7
                mMenuId = 2006
            Case 8
                mMenuId = 2007
            Case 9
                mMenuId = 2008
            Case 10
                mMenuId = 2009
            Case 11
                mMenuId = 2010
            Case 12
                mMenuId = 2011
            Case 13
                mMenuId = 2012
            Case 14
                mMenuId = 2013
            Case 15
                mMenuId = 2014
            Case 16
                mMenuId = 2015
            Case 17
                mMenuId = 2016
            Case 18
                mMenuId = 2017
            Case 19
                mMenuId = 2018
            Case 20
                mMenuId = 2019
            Case 21
                mMenuId = 2020
            Case 22
                mMenuId = 2021
            Case 23
                mMenuId = 2022
            Case 24
                mMenuId = 2023
            Case 25
                mMenuId = 2024
            Case 26
                mMenuId = 2025
            Case 27
                mMenuId = 2026
            Case 28
                mMenuId = 2047
            Case 29
                mMenuId = 2028
            Case 30
                mMenuId = 2029
            Case 31
                mMenuId = 2030
            Case 32
                mMenuId = 2031
            Case 33
                mMenuId = 2032
            Case 34
                mMenuId = 2033
            Case 35
                mMenuId = 2034
            Case 36
                mMenuId = 2035
            Case 37
                mMenuId = 2036
            Case 38
                mMenuId = 2037
            Case 39
                mMenuId = 2038
            Case 40
                mMenuId = 2039
            Case 41
                mMenuId = 2040
            Case 42
                mMenuId = 2041
            Case 43
                mMenuId = 2042
            Case 44
                mMenuId = 2043
            Case 45
                mMenuId = 2044
            Case 46
                mMenuId = 2045
            Case 47
                mMenuId = 2046
        End Select

        Dim lSql As New TQuery(_Transaccion.Conexion)

        lSql.Selected(New TField("A", "Menu_Id", "Id"))
        lSql.From(New TFrom("Seg_Menu", "A", True))
        ' Unlike VerificarMenu, the lookup runs in pModulo, so a menu with the same id in module 1
        ' is not seen here.
        lSql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo))
        lSql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(mMenuId))

        If lSql.Open Then
            If _Cols.Tipo.Replace("ú", "u") = _CampoMultiple Then
                If lSql.RowCount = 0 Then 'Insertar
                    Call InsertarMenu_Modulo(mMenuId, mMenuPadre, _Cols.Nombre, pRolId, pUsuarioId, pModulo, pUrl, pImagen, _Cols.Observ_Id)
                Else 'Actualiza Nombre
                    Call ActualizarMenu(mMenuId, _Cols.Nombre, pModulo)
                End If
            Else
                If lSql.RowCount > 0 Then 'Borrar
                    Call BorrarMenu(mMenuId, pModulo)
                End If
            End If
        Else
            ' Logged under the name VerificarMenu, and _MsgError is not set.
            Call Save_Msg(Me, lSql.MSG_Error, "VerificarMenu")
        End If
    End Sub
    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols after resetting it. The column names are
    ''' the ones ListKey selects, so that query must keep each of them. Values are assigned without
    ''' a DBNull check, so each column read here must be non-null.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        Dim lRow As DataRow

        lRow = _Data.Tables(0).Rows(0)

        _Cols.Observ_Id = lRow("Observ_Id")
        _Cols.Nombre = lRow("Observ_Nombre")
        _Cols.Tipo = lRow("Observ_Tipo")
        _Cols.Tipo_Busqueda = lRow("Observ_Tipo_Busqueda")

        _Cols.Orden = lRow("Observ_Orden")
        _Cols.Observ_Columna = lRow("Observ_Columna")

        _Cols.Observ_Imprime = lRow("Observ_Imprime")
        _Cols.Observ_Activa = lRow("Observ_Activa")

        _Cols.Fec_Actualizacion = lRow("Observ_Fec_Actualizacion")
        _Cols.Imprimir = lRow("Observ_Imprimir")
        _Cols.Relacion = lRow("Observ_Relacion")
        _Cols.Agregar = lRow("Observ_Agregar")

        _Cols.ActivarMultiple = lRow("Observ_ActivarMultiple")

        _Cols.Observ_Ultimo_Carga = lRow("Observ_Ultimo_Carga")

        lRow = Nothing

    End Sub

    ''' <summary>
    ''' The next id is MAX(Observ_Id) + 1. For example, if the highest id is 12 this returns 13.
    ''' An empty table gives a NULL max and returns 1. When the query cannot be opened it
    ''' throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim lSql As New TQuery(_Transaccion.Conexion)

        lSql.Selected(New TMax(New TField("A", "Observ_Id"), "Maximo"))
        lSql.From(New TFrom("Factura_Observacion", "A", True))

        If lSql.Open Then

            ' MAX with no grouping returns one row, holding DBNull when the table is empty, so row
            ' 0 exists in both cases.
            If IsDBNull(lSql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return lSql.Data.Rows(0).Item("Maximo") + 1
            End If

        Else
            Throw New Exception(lSql.MSG_Error)
        End If
    End Function
End Class
