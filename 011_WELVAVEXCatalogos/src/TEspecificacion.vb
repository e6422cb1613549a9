' Reads and writes specification definitions in articulo_especif_definicion, with _Cols as the
' current record that inserts, updates, deletes and key lookups read from or fill, so Col must be
' set before calling them. Most queries replace _Data and set _Eof, and most failures are logged
' with Save_Msg and copied into _MsgError rather than thrown. For a Tipo of "Multiple", the
' *Multiple methods and VerificarMenu keep a Seg_Menu entry in step, with its Detalle option and
' its role and user grants, and take its menu id from Espec_Id. Only LimpiarEspecificacionCustom
' opens and commits its own transaction. The rest use _Transaccion.Conexion as the caller left it.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


''' <summary>
''' The Overrides members (Insert, Modify, Remove, ListKey, List, Record_Load and GetNext_Identity)
''' supply the SQL for articulo_especif_definicion to the TManagerTable contract. The public methods
''' without Overrides add the menu handling and the extra lists on top of that.
''' </summary>
Public Class TEspecificacion
Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' The connection goes to the base class. Every command below is built on
    ''' _Transaccion.Conexion, not on pConexion directly, so the base decides which connection and
    ''' transaction they share.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    'Carga de Datos
    Private _Cols As New TRegEspecificacion
    Public Overloads Property Col() As TRegEspecificacion
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegEspecificacion)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets the next id from GetNext_Identity and writes it into _Cols before building the insert,
    ''' so after success _Cols.Espec_Id is the stored key. That call sits outside the Try, so an
    ''' exception there leaves Insert instead of returning False. No menu work happens here;
    ''' InsertMultiple adds that.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TInsert
        _Cols.Espec_Id = GetNext_Identity()

        Try

            Tran = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            With Tran
                .Table = "articulo_especif_definicion"

                .Into("Espec_Id", New TValue(_Cols.Espec_Id))
                .Into("Espec_Nombre", New TValue(_Cols.Nombre))
                .Into("Espec_Tipo", New TValue(_Cols.Tipo))
                .Into("Espec_Tipo_Busqueda", New TValue(_Cols.Tipo_Busqueda))
                .Into("Espec_Orden", New TValue(_Cols.Orden))
                ' The update stamp comes from the application's clock (Now), not from the
                ' database. The same holds for every write of this column in this class.
                .Into("Espec_Fec_Actualizacion", New TValue(Now))

                If .Execute() Then
                    Return True
                Else
                    ' A False from Execute is logged and copied from Tran.MSG_Error. An exception
                    ' takes the Catch path with the same tag, so both failures look alike to the
                    ' caller except for the message text.
                    Save_Msg(Me, Tran.MSG_Error, "Insert")
                    _MsgError = Tran.MSG_Error
                    Return False
                End If

            End With

        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Insert")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True once the definition row is written. A failure while creating the menu ends in
    ''' the Catch and returns False. An exception from VerificarMenu ends in the Catch with the
    ''' row already inserted.
    ''' </summary>
    Public Function InsertMultiple(ByVal pRol_id As Integer, ByVal pUsuario_id As Integer) As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TInsert
        Try
            ' Unlike Insert, the id is taken inside the Try, so a failing GetNext_Identity is
            ' logged and returns False here.
            _Cols.Espec_Id = GetNext_Identity()

            Tran = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            With Tran
                .Table = "articulo_especif_definicion"

                .Into("Espec_Id", New TValue(_Cols.Espec_Id))
                .Into("Espec_Nombre", New TValue(_Cols.Nombre))
                .Into("Espec_Tipo", New TValue(_Cols.Tipo))
                .Into("Espec_Tipo_Busqueda", New TValue(_Cols.Tipo_Busqueda))
                .Into("Espec_Orden", New TValue(_Cols.Orden))
                .Into("Espec_Fec_Actualizacion", New TValue(Now))

                If .Execute() Then
                    ' VerificarMenu reads the freshly written _Cols (Espec_Id, Tipo, Nombre). With
                    ' a Multiple Tipo it creates the menu or renames an existing one. With any
                    ' other Tipo it only deletes a menu that already exists, so a plain
                    ' specification normally ends up with no menu.
                    VerificarMenu(pRol_id, pUsuario_id)
                    Return True
                Else
                    Save_Msg(Me, Tran.MSG_Error, "Insert")
                    _MsgError = Tran.MSG_Error
                    Return False
                End If

            End With

        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Insert")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates every column except the key, matched on _Cols.Espec_Id, so the caller must have
    ''' loaded or set that id first. Whether an id with no row counts as success depends on what
    ''' Execute returns when zero rows are affected.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TUpdate
        Dim IdMenu As Integer = 0
        Try
            Tran = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            With Tran
                .Table = "articulo_especif_definicion"

                .SetValue("Espec_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Espec_Tipo", New TValue(_Cols.Tipo))
                .SetValue("Espec_Tipo_Busqueda", New TValue(_Cols.Tipo_Busqueda))
                .SetValue("Espec_Orden", New TValue(_Cols.Orden))
                .SetValue("Espec_Fec_Actualizacion", New TValue(Now))

                .Where(New TField("Espec_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))

                If .Execute() Then
                    ' Only a Multiple Tipo touches the menu here, and only to rename it. Modify
                    ' never creates or deletes menus; ModifyMultiple does that through
                    ' VerificarMenu. For example, Espec_Id 5 renames menu 1019 in module 200 to
                    ' the new Nombre.
                    If _Cols.Tipo = _CampoMultiple Then
                        'Si el tipo es multiple, entonces se actualiza menu
                        IdMenu = ObtenerMenuId_EspecificacionCustom(_Cols.Espec_Id)
                        ' ActualizarMenu handles its own errors and returns nothing, so a failed
                        ' rename still lets Modify return True.
                        ActualizarMenu(IdMenu, _Cols.Nombre)
                    End If
                    Return True
                Else
                    Save_Msg(Me, Tran.MSG_Error, "Update")
                    _MsgError = Tran.MSG_Error
                    Return False
                End If

            End With

        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Update")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same update as Modify, then lets VerificarMenu bring the menu in line with the new
    ''' Tipo. Switching a specification to Multiple creates its menu and grants it to pRol_id and
    ''' pUsuario_id. Switching it away deletes the menu. Keeping Multiple renames it.
    ''' </summary>
    Public Function ModifyMultiple(ByVal pRol_id As Integer, ByVal pUsuario_id As Integer) As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TUpdate
        Try
            Tran = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            With Tran
                .Table = "articulo_especif_definicion"

                .SetValue("Espec_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Espec_Tipo", New TValue(_Cols.Tipo))
                .SetValue("Espec_Tipo_Busqueda", New TValue(_Cols.Tipo_Busqueda))
                .SetValue("Espec_Orden", New TValue(_Cols.Orden))
                .SetValue("Espec_Fec_Actualizacion", New TValue(Now))

                .Where(New TField("Espec_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))

                If .Execute() Then

                    ' An exception from InsertarMenu inside VerificarMenu lands in this method's
                    ' Catch after the definition row has already been updated. It returns False
                    ' with _MsgError holding the menu error.
                    VerificarMenu(pRol_id, pUsuario_id)

                    Return True
                Else
                    Save_Msg(Me, Tran.MSG_Error, "Update")
                    _MsgError = Tran.MSG_Error
                    Return False
                End If

            End With

        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Update")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the names of definitions whose Espec_Tipo equals _CampoMultiple, in a column aliased
    ''' Nombre, and replaces the contents of _Data with that single table.
    ''' </summary>
    Public Function ListaMenu(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TQuery
        Try
            Tran = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With Tran
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Espec_Nombre", "Nombre"))

                .From(New TFrom("articulo_especif_definicion", "A", True))

                .Where(New TField("A", "Espec_Tipo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_CampoMultiple))

                If .Open Then
                    ' _Eof is True when nothing matched, yet the method still returns True. Only a
                    ' failed Open or an exception counts as a failure.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, Tran.MSG_Error, "ListaMenu")
                    _MsgError = Tran.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListaMenu")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the specification's values in Articulo_Espec_Custom before deleting the definition
    ''' row, and that result is not checked. The menu is deleted only after the definition row,
    ''' using the 1 to 30 mapping. A failure while deleting the menu returns False.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TDelete
        Dim IdMenu As Integer = 0
        Try
            BorrarValoresCampoEspecificacionCompuesto()

            Tran = New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            With Tran
                .Table = "articulo_especif_definicion"

                .Where(New TField("Espec_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))

                If .Execute() Then
                    IdMenu = ObtenerMenuId_EspecificacionCustom(_Cols.Espec_Id)
                    ' BorrarMenu has already logged and set _MsgError. Rethrowing that text sends
                    ' it through this Catch, which logs it again under "Remove" and returns False
                    ' with the definition row already deleted.
                    If Not BorrarMenu(IdMenu) Then Throw New Exception(_MsgError)

                    Return True
                Else
                    Save_Msg(Me, Tran.MSG_Error, "Remove")
                    _MsgError = Tran.MSG_Error
                    Return False
                End If
            End With
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Remove")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one definition by _Cols.Espec_Id into _Data and, through Record_Load, back into _Cols.
    ''' The columns are selected under their raw names, with no aliases, because Record_Load reads
    ''' those names. No matching row returns False with _Eof True, _MsgError "No hay datos" and
    ''' _Cols reinitialized.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TQuery
        Try
            Tran = New TQuery(_Transaccion.Conexion)
            With Tran
                .Selected(New TField("A", "Espec_Id"))
                .Selected(New TField("A", "Espec_Nombre"))
                .Selected(New TField("A", "Espec_Orden"))
                .Selected(New TField("A", "Espec_Tipo"))
                .Selected(New TField("A", "Espec_Tipo_Busqueda"))
                .Selected(New TField("A", "Espec_Fec_Actualizacion"))

                .From(New TFrom("articulo_especif_definicion", "A", True))

                .Where(New TField("A", "Espec_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()

                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()

                        Return False
                    End If
                Else
                    Save_Msg(Me, Tran.MSG_Error, "ListKey")
                    _MsgError = Tran.MSG_Error
                    Return False
                End If
            End With
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "ListKey")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with the aliased columns Id, Nombre and Orden. An empty result still returns
    ''' True with _Eof set. Because _Cols is reinitialized afterwards, a List call cannot be
    ''' followed by Modify or Remove without loading or setting the record again.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TQuery
        Try
            Tran = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With Tran

                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Espec_Id", "Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Espec_Nombre", "Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Espec_Orden", "Orden"))

                .From(New TFrom("articulo_especif_definicion", "A", True))

                ' TipoFiltro pNombre compares Espec_Nombre with the Parecido operator of the data
                ' layer. pId matches the exact Espec_Id. Any other value adds no condition, so
                ' every definition is listed.
                If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.pNombre Then
                    .Where(New TField("A", "Espec_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.pId Then
                    .Where(New TField("A", "Espec_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, Tran.MSG_Error, "List")
                    _MsgError = Tran.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query and filters as List but returns TRegEspecificacion objects with only
    ''' Espec_Id, Nombre and Orden filled. It leaves _Data, _Eof and _Cols untouched. No rows gives
    ''' an empty list, and a failed query or an exception gives Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegEspecificacion)
        Dim Tran As WELVAVEX.AccesoDatos.TQuery
        Dim Datos As New List(Of TRegEspecificacion)
        Try
            Tran = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With Tran

                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Espec_Id", "Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Espec_Nombre", "Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Espec_Orden", "Orden"))

                .From(New TFrom("articulo_especif_definicion", "A", True))

                If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.pNombre Then
                    .Where(New TField("A", "Espec_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.pId Then
                    .Where(New TField("A", "Espec_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                If .Open Then
                    If .RowCount > 0 Then
                        ' The property names are read from the aliases Id, Nombre and Orden set in
                        ' Selected above, so renaming an alias there means changing it here as
                        ' well.
                        Datos = (From A In .Data.Rows Select New WELVAVEX.AccesoTablas.TRegEspecificacion With {.Espec_Id = A("Id"), .Nombre = A("Nombre"), .Orden = A("Orden")}).ToList
                    End If
                Else
                    ' Callers must test for Nothing before iterating, because a failed Open
                    ' returns Nothing while an empty result returns an empty list.
                    Datos = Nothing
                End If
                Return Datos
            End With
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when some other definition, one with a different Espec_Id, already uses pOrden.
    ''' Passing the record's own id lets an edit keep its current order. A failed query or an
    ''' exception also returns False without logging, so False does not by itself show the order is
    ''' free.
    ''' </summary>
    Public Function VerificaOrden(ByVal pOrden As Integer, ByVal pEspec_Id As Integer) As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TQuery
        Try
            Tran = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With Tran
                .Selected(New TField("A", "Espec_Id"))
                .From(New TFrom("articulo_especif_definicion", "A", True))
                .Where(New TField("A", "Espec_Orden"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pOrden))
                .Where(New TField("A", "Espec_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New TValue(pEspec_Id))
                If .Open Then
                    ' With stored orders {id 1: 1, id 2: 2}, VerificaOrden(2, 2) finds no other
                    ' row and returns False. VerificaOrden(2, 1) finds id 2 and returns True.
                    Return .RowCount > 0
                Else
                    Return False
                End If
            End With
        Catch Ex As Exception
            Return False
        End Try
    End Function

#Region " Menu de Especificaciones Custom "
    ''' <summary>
    ''' This is the Espec_Tipo value that gives a specification its own menu. The menu branches in
    ''' Modify, VerificarMenu, VerificarMenu_Modulo and LimpiarEspecificacionCustom compare
    ''' _Cols.Tipo to it, and ListaMenu filters on it.
    ''' </summary>
    Private Const _CampoMultiple As String = "Multiple"
    ''' <summary>
    ''' Prefix of Seg_Menu.Menu_Url in InsertarMenu. For Espec_Id 3 (menu 1017) the stored URL
    ''' becomes "List/frmListaEmpresa.aspx?Obj=1017&amp;Espec=3".
    ''' </summary>
    Private Const _RutaPredefinidos As String = "List/frmListaEmpresa.aspx?Obj="
    Private Const _RutaBusquedaPredefinidos As String = ""
    Private Const _RutaDetalle As String = "Detail/FrmEspecificacionCustomDetalle.aspx"

    ''' <summary>
    ''' Maps Espec_Id 1 to 30 onto menu ids 1015 to 1044, that is Espec_Id plus 1014, so 7 gives
    ''' 1021. Any other id, including 0, returns 0. VerificarMenu_Modulo repeats this table inline,
    ''' and Seleccionar_Menu repeats its first ten cases, so any change to the mapping has to be
    ''' made in all three places.
    ''' </summary>
    Private Function ObtenerMenuId_EspecificacionCustom(ByVal pEspec_Id As Integer) As Integer
        Dim IdMenu As Integer = 0
        Select Case pEspec_Id
            Case 1
                IdMenu = 1015
            Case 2
                IdMenu = 1016
            Case 3
                IdMenu = 1017
            Case 4
                IdMenu = 1018
            Case 5
                IdMenu = 1019
            Case 6
                IdMenu = 1020
            Case 7
                IdMenu = 1021
            Case 8
                IdMenu = 1022
            Case 9
                IdMenu = 1023
            Case 10
                IdMenu = 1024
            Case 11
                IdMenu = 1025
            Case 12
                IdMenu = 1026
            Case 13
                IdMenu = 1027
            Case 14
                IdMenu = 1028
            Case 15
                IdMenu = 1029
            Case 16
                IdMenu = 1030
            Case 17
                IdMenu = 1031
            Case 18
                IdMenu = 1032
            Case 19
                IdMenu = 1033
            Case 20
                IdMenu = 1034
            Case 21
                IdMenu = 1035
            Case 22
                IdMenu = 1036
            Case 23
                IdMenu = 1037
            Case 24
                IdMenu = 1038
            Case 25
                IdMenu = 1039
            Case 26
                IdMenu = 1040
            Case 27
                IdMenu = 1041
            Case 28
                IdMenu = 1042
            Case 29
                IdMenu = 1043
            Case 30
                IdMenu = 1044
        End Select
        Return IdMenu
    End Function

    ''' <summary>
    ''' Looks up the Seg_Menu row for module 200 and the mapped menu id, then decides from
    ''' _Cols.Tipo. Multiple with no row inserts the menu under parent 291, Multiple with a row
    ''' renames it, and any other Tipo deletes an existing row. There is no Try, so exceptions reach
    ''' the caller, while a failed Open is only logged and leaves _MsgError unchanged.
    ''' </summary>
    Private Sub VerificarMenu(ByVal pRolId As Integer, ByVal pUsuarioId As Integer)
        Dim Tran As WELVAVEX.AccesoDatos.TQuery
        Dim IdMenu As Integer = 0
        Dim IdMenuPadre As Integer = 291
        IdMenu = ObtenerMenuId_EspecificacionCustom(_Cols.Espec_Id)

        'Verificar si el nombre del menu es igual al que se esta modificando, sino actualizarlo
        Tran = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With Tran
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Menu_Id", "Id"))

            .From(New TFrom("Seg_Menu", "A", True))

            ' Modulo_Id 200 is the same fixed module that InsertarMenu writes and that
            ' ActualizarMenu and BorrarMenu default to. Lookup, insert, rename and delete
            ' therefore all address the same rows.
            .Where(New TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(200))
            .Where(New TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(IdMenu))

            If .Open Then
                If _Cols.Tipo = _CampoMultiple Then
                    If .RowCount = 0 Then
                        'El Menu No existe, insertar
                        InsertarMenu(IdMenu, IdMenuPadre, _Cols.Nombre, pRolId, pUsuarioId)
                    Else
                        'El Menu Existe, actualizar
                        ActualizarMenu(IdMenu, _Cols.Nombre)
                    End If
                Else
                    'Cuando el tipo es diferente de Multiple
                    If .RowCount > 0 Then
                        'Entonces se borra
                        BorrarMenu(IdMenu)
                    End If
                End If
            Else
                Save_Msg(Me, Tran.MSG_Error, "VerificarMenu")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Creates the menu entry and its single Detalle option (Opcion_Id 1), then grants both to
    ''' pRolId and pUsuarioId, all under module 200. Each insert runs only if the previous one
    ''' succeeded. A failure throws into the Catch, which logs, sets _MsgError and rethrows to the
    ''' caller. Rows already inserted remain unless a surrounding transaction is rolled back.
    ''' </summary>
    Private Sub InsertarMenu(ByVal pMenuId As Integer, ByVal pMenuPadre As Integer, ByVal pNombre As String, ByVal pRolId As Integer, ByVal pUsuarioId As Integer)
        Dim Tran As WELVAVEX.AccesoDatos.TInsert
        Try
                Tran = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                With Tran
                    .Table = "Seg_Menu"

                    .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(200))
                    .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                    .Into("Menu_Padre", New WELVAVEX.AccesoDatos.TValue(pMenuPadre))
                    .Into("Menu_Posicion", New WELVAVEX.AccesoDatos.TValue(1))
                    .Into("Menu_Nombre", New WELVAVEX.AccesoDatos.TValue(pNombre))
                    .Into("Menu_Nombre_Corto", New WELVAVEX.AccesoDatos.TValue(pNombre))
                    .Into("Menu_Url", New WELVAVEX.AccesoDatos.TValue(_RutaPredefinidos & pMenuId.ToString & "&Espec=" & _Cols.Espec_Id))
                    .Into("Menu_Url_Busqueda", New WELVAVEX.AccesoDatos.TValue(_RutaBusquedaPredefinidos))
                    .Into("Menu_Imagen", New WELVAVEX.AccesoDatos.TValue("pregunta.ico"))
                    .Into("Menu_Orden", New WELVAVEX.AccesoDatos.TValue(20))
                    .Into("BD_Id", New WELVAVEX.AccesoDatos.TValue(1))

                    If .Execute Then
                        .Clear()
                        .Table = "Seg_Menu_Opciones"

                        .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(200))
                        .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                        .Into("Opcion_Id", New WELVAVEX.AccesoDatos.TValue(1))
                        .Into("Opcion_Nombre", New WELVAVEX.AccesoDatos.TValue("Detalle"))
                        ' For Espec_Id 3 named Color this gives
                        ' "Detail/FrmEspecificacionCustomDetalle.aspx?Espec=3&Especificacion=Color".
                        ' The name is escaped for the query string.
                        .Into("Opcion_Url", New WELVAVEX.AccesoDatos.TValue(_RutaDetalle & "?Espec=" & _Cols.Espec_Id & "&Especificacion=" & System.Uri.EscapeDataString(pNombre)))
                        .Into("Opcion_Imagen", New WELVAVEX.AccesoDatos.TValue("detalle.ico"))
                        .Into("Opcion_Validar", New WELVAVEX.AccesoDatos.TValue(0))

                        If .Execute Then
                            .Clear()
                            .Table = "Seg_Menu_x_Rol"

                            .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(200))
                            .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                            .Into("Rol_Id", New WELVAVEX.AccesoDatos.TValue(pRolId))

                            If .Execute Then
                                .Clear()
                                .Table = "Seg_Menu_x_Usuario"

                                .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(200))
                                .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                                ' The user grant stores pRolId as well, tying the user's menu
                                ' access to the same role that received the menu grant just
                                ' before.
                                .Into("Rol_Id", New WELVAVEX.AccesoDatos.TValue(pRolId))
                                .Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(pUsuarioId))

                                If .Execute Then
                                    .Clear()
                                    .Table = "Seg_Menu_Opciones_x_Rol"

                                    .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(200))
                                    .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                                    .Into("Opcion_Id", New WELVAVEX.AccesoDatos.TValue(1))
                                    .Into("Rol_Id", New WELVAVEX.AccesoDatos.TValue(pRolId))

                                    If .Execute Then
                                        .Clear()
                                        .Table = "Seg_Menu_Opciones_x_Usuario"

                                        .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(200))
                                        .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                                        .Into("Opcion_Id", New WELVAVEX.AccesoDatos.TValue(1))
                                        .Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(pUsuarioId))

                                        ' The result of this last insert is checked as well.
                                        If Not .Execute() Then Throw New Exception(.MSG_Error)
                                    Else
                                        Throw New Exception(.MSG_Error)
                                    End If
                                Else
                                    Throw New Exception(.MSG_Error)
                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        Else
                            Throw New Exception(.MSG_Error)
                        End If
                    Else
                        Throw New Exception(.MSG_Error)
                    End If
                End With
        Catch ex As Exception
            ' Because the exception is rethrown, and VerificarMenu has no Try of its own, the
            ' method that called VerificarMenu catches it and logs it a second time.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Renames the menu under pModulo, module 200 unless given. A failed update is logged without
    ''' setting _MsgError, while an exception sets both.
    ''' </summary>
    Private Sub ActualizarMenu(ByVal pMenuId As Integer, ByVal pMenuNombre As String, Optional ByVal pModulo As Long = 200)
        Dim Tran As WELVAVEX.AccesoDatos.TUpdate
        Try

            Tran = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            With Tran
                .Table = "Seg_Menu"

                .SetValue("Menu_Nombre", New WELVAVEX.AccesoDatos.TValue(pMenuNombre))
                .SetValue("Menu_Nombre_Corto", New WELVAVEX.AccesoDatos.TValue(pMenuNombre))

                .Where(New TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pModulo))
                .Where(New TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pMenuId))

                If Not .Execute() Then
                    Save_Msg(Me, Tran.MSG_Error, "ActualizarMenu")
                End If
            End With
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Deletes under pModulo (module 200 unless given) in child-first order: option permissions per
    ''' user and per role, menu permissions per user and per role, favourites, the options, and last
    ''' the Seg_Menu row itself. Children go first, so no stage leaves option, permission or
    ''' favourite rows behind for a menu row that is already gone. The first failing delete throws
    ''' and stops the sequence. Earlier deletes are only undone if the caller's transaction rolls
    ''' back.
    ''' </summary>
    Private Function BorrarMenu(ByVal pMenuId As Integer, Optional ByVal pModulo As Long = 200) As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TDelete
        Try
            Tran = New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            With Tran
                .Table = "Seg_Menu_Opciones_x_Usuario"

                .Where(New TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pModulo))
                .Where(New TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pMenuId))

                If Not .Execute Then
                    Throw New Exception(Tran.MSG_Error)
                End If

                .Clear()
                .Table = "Seg_Menu_Opciones_x_Rol"

                .Where(New TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pModulo))
                .Where(New TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pMenuId))

                If Not .Execute Then
                    Throw New Exception(Tran.MSG_Error)
                End If

                .Clear()
                .Table = "Seg_Menu_x_Usuario"

                .Where(New TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pModulo))
                .Where(New TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pMenuId))

                If Not .Execute Then
                    Throw New Exception(Tran.MSG_Error)
                End If

                .Clear()
                .Table = "Seg_Menu_x_Rol"

                .Where(New TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pModulo))
                .Where(New TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pMenuId))

                If Not .Execute Then
                    Throw New Exception(Tran.MSG_Error)
                End If

                .Clear()
                .Table = "Seg_Menu_Favoritos"

                .Where(New TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pModulo))
                .Where(New TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pMenuId))

                If Not .Execute Then
                    Throw New Exception(Tran.MSG_Error)
                End If

                .Clear()
                .Table = "Seg_Menu_Opciones"

                .Where(New TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pModulo))
                .Where(New TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pMenuId))

                If Not .Execute Then
                    Throw New Exception(Tran.MSG_Error)
                End If

                .Clear()
                .Table = "Seg_Menu"

                .Where(New TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pModulo))
                .Where(New TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pMenuId))

                If Not .Execute Then
                    Throw New Exception(Tran.MSG_Error)
                End If

                Return True
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rows of _Data.Tables(0) are applied one by one. Each row needs Nombre and Tipo. Espec_Id is
    ''' not taken from the row, so Modify works on whatever id _Cols already holds, while Insert
    ''' assigns a fresh one. A failed Modify or Insert ends the loop and returns False; the result of
    ''' VerificarMenu is not checked. An exception ends the loop with the earlier rows already written, and an
    ''' empty table returns True without doing anything.
    ''' </summary>
    Public Function ActualizarEspecificacionCustom(ByVal pRolId As Integer, _
                                                   ByVal pUsuarioId As Integer) As Boolean
        Dim Tb As DataTable
        Dim Rw As DataRow
        Try
            ' _Data.Tables(0) must already hold the rows to apply. If _Data has no table, the
            ' exception goes to the Catch and returns False before any row is written.
            Tb = _Data.Tables(0)
            For Each Rw In Tb.Rows
                ' Only Nombre and Tipo come from the row. Tipo_Busqueda and Orden are written with
                ' whatever _Cols already holds, so every row in the loop gets the same values for
                ' them.
                _Cols.Nombre = Rw.Item("Nombre").ToString()
                _Cols.Tipo = Rw.Item("Tipo").ToString()

                If ExisteEspecificacionCustom() Then
                    If Not Modify() Then Throw New Exception(_MsgError)
                Else
                    If Not Insert() Then Throw New Exception(_MsgError)
                End If

                ' VerificarMenu runs after both branches. After Modify with a Multiple Tipo, the
                ' menu has already been renamed once. This call renames it again, or creates it if
                ' no menu row exists yet.
                VerificarMenu(pRolId, pUsuarioId)
            Next

            Return True
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a Multiple specification together with its menu and its stored values inside one
    ''' transaction. For any other Tipo it opens and commits a transaction that does nothing and
    ''' returns True. Each step's False is turned into an exception, so the Catch rolls back
    ''' everything done so far.
    ''' </summary>
    Public Function LimpiarEspecificacionCustom() As Boolean
        Dim IdMenu As Integer = 0
        Try
            _Transaccion.BeginTransaction()

            If _Cols.Tipo = _CampoMultiple Then
                'Verificar si se borra un menu y los elementos asociados a la busqueda avanzada
                If ExisteEspecificacionCustom() Then
                    ' IdMenu starts at 0, and Seleccionar_Menu changes it only for Espec_Id 1 to
                    ' 10. BorrarMenu then deletes using whatever value IdMenu holds.
                    If Not Seleccionar_Menu(IdMenu) Then Throw New Exception(_MsgError)
                    If Not BorrarMenu(IdMenu) Then Throw New Exception(_MsgError)

                    'Si existe especificacion custom y el tipo es multiple, entonces se borran los elementos compuestos de la busqueda avanzada
                    If Not BorrarValoresCampoEspecificacionCompuesto() Then Throw New Exception(_MsgError)

                    ' Remove clears Articulo_Espec_Custom again and looks the menu up again
                    ' through ObtenerMenuId_EspecificacionCustom before and after deleting the
                    ' definition row. All of this runs inside the transaction opened above.
                    If Not Remove() Then Throw New Exception(_MsgError)
                Else
                    'Si no tiene menu pero esta vinculada a una especificacion de campo, entonces se borra la especificacion
                    If Not Remove() Then Throw New Exception(_MsgError)
                End If
            End If

            _Transaccion.Commit()

            Return True
        Catch Ex As Exception
            ' _MsgError is set before RollBack, so it keeps the text of the first failure. An
            ' exception thrown by RollBack itself would leave this method, since nothing catches
            ' it.
            _MsgError = Ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every Articulo_Espec_Custom row for _Cols.Espec_Id, for all Emp_Id values, since no
    ''' company filter is applied. It returns Execute's result directly.
    ''' </summary>
    Private Function BorrarValoresCampoEspecificacionCompuesto() As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TDelete
        Try
            Tran = New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            With Tran
                .Table = "Articulo_Espec_Custom"

                .Where(New TField("Espec_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))

                Return .Execute()
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets pMenuId for Espec_Id 1 to 10 using the same offset as
    ''' ObtenerMenuId_EspecificacionCustom, so Espec_Id 4 gives 1018. For any other id pMenuId keeps
    ''' the value the caller passed in.
    ''' </summary>
    Private Function Seleccionar_Menu(ByRef pMenuId As Integer) As Boolean
        Try
            Select Case _Cols.Espec_Id
                Case 1
                    pMenuId = 1015
                Case 2
                    pMenuId = 1016
                Case 3
                    pMenuId = 1017
                Case 4
                    pMenuId = 1018
                Case 5
                    pMenuId = 1019
                Case 6
                    pMenuId = 1020
                Case 7
                    pMenuId = 1021
                Case 8
                    pMenuId = 1022
                Case 9
                    pMenuId = 1023
                Case 10
                    pMenuId = 1024
            End Select

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when articulo_especif_definicion holds the specification _Cols.Espec_Id. A
    ''' failed query or an exception returns False, the same as no rows.
    ''' </summary>
    Private Function ExisteEspecificacionCustom() As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TQuery
        Try
            Tran = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With Tran
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Espec_Id", "Id"))

                .From(New TFrom("articulo_especif_definicion", "A", True))
                .Where(New TField("A", "Espec_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))

                If .Open Then
                    Return .RowCount > 0
                Else
                    Save_Msg(Me, Tran.MSG_Error, "List")
                    _MsgError = Tran.MSG_Error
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
    ''' Lists, for one company, one specification group and one article, each specification of the
    ''' group that the article has a row for in Articulo_Especificacion, with Id, Nombre and Valor.
    ''' A, B and C are joined through the Where conditions below. D is left-joined, so a
    ''' specification without a custom value still appears.
    ''' </summary>
    Public Function Lista_Especificaciones_x_Articulo(ByVal pEmp_Id As Integer, _
                                                   ByVal pGrupoEsp_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TQuery
        Dim TJoin As WELVAVEX.AccesoDatos.TJoin
        Try
            Tran = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With Tran
                ' Valor is a CASE over TIsNull(D.Espec_Custom_Nombre). The WHEN added below
                ' returns C.ArtEsp_Valor when that expression is blank, so a missing or blank
                ' custom name falls back to the article's own value. Otherwise
                ' D.Espec_Custom_Nombre is returned.
                Dim fila As New WELVAVEX.AccesoDatos.TCase(New WELVAVEX.AccesoDatos.TIsNull(New WELVAVEX.AccesoDatos.TField("D", "Espec_Custom_Nombre"), New WELVAVEX.AccesoDatos.TValue("")), New WELVAVEX.AccesoDatos.TField("D", "Espec_Custom_Nombre"), "Valor")
                fila.AddWhen(New WELVAVEX.AccesoDatos.TValue(""), New WELVAVEX.AccesoDatos.TField("C", "ArtEsp_Valor"))

                ' All three conditions must match, so the custom name shown belongs to the same
                ' company, specification and custom entry that the article's row points to.
                TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Articulo_Espec_Custom", "D", True)
                With TJoin
                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                    .Where(New TField("D", "Espec_Id"), OperadoresFiltros.Igual, New TField("C", "Espec_Id"))
                    .Where(New TField("D", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TField("C", "Espec_Custom_Id"))
                End With

                .Selected(New TField("B", "Espec_Id", "Id"))
                .Selected(New TField("B", "Espec_Nombre", "Nombre"))
                .Selected(fila)

                .From(New TFrom("Articulo_Especif_x_Grupo", "A", True))
                .From(New TFrom("Articulo_Especif_Definicion", "B", True))
                .From(New TFrom("Articulo_Especificacion", "C", True))
                .From(TJoin)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(pGrupoEsp_Id))
                .Where(New TField("B", "Espec_Id"), OperadoresFiltros.Igual, New TField("A", "Espec_Id"))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
                .Where(New TField("C", "Espec_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Id"))

            End With
            ' The result is added to _Data without Clear and without setting _Eof, so it is placed
            ' after any tables already there. Callers that read Tables(0) need _Data cleared
            ' first.
            If Tran.Open Then
                _Data.Tables.Add(Tran.Data)
                Return True
            Else
                Throw New Exception(Tran.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Especificaciones_x_Articulo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    'Customizaciones por Modulo
    Public Function InsertMultiple_Modulo(ByVal pRol_id As Integer, ByVal pUsuario_id As Integer, _
                                           ByVal pModulo As Long, ByVal pUrl As String, ByVal pImagen As String) As Integer
        ' Same insert as InsertMultiple, but the menu goes under pModulo with the caller's URL and
        ' image. Returns the new Espec_Id, or -1 when the insert fails. A failed menu insert also
        ' returns -1.
        Dim Tran As WELVAVEX.AccesoDatos.TInsert
        Try
            _Cols.Espec_Id = GetNext_Identity()

            Tran = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            With Tran
                .Table = "articulo_especif_definicion"

                .Into("Espec_Id", New TValue(_Cols.Espec_Id))
                .Into("Espec_Nombre", New TValue(_Cols.Nombre))
                .Into("Espec_Tipo", New TValue(_Cols.Tipo))
                .Into("Espec_Tipo_Busqueda", New TValue(_Cols.Tipo_Busqueda))
                .Into("Espec_Orden", New TValue(_Cols.Orden))
                .Into("Espec_Fec_Actualizacion", New TValue(Now))

                If .Execute() Then
                    ' VerificarMenu_Modulo runs with the new id already in _Cols. An exception
                    ' from InsertarMenu_Modulo lands in the Catch below, which returns -1 although
                    ' the definition row with that id has been written.
                    VerificarMenu_Modulo(pRol_id, pUsuario_id, pModulo, pUrl, pImagen)
                    Return _Cols.Espec_Id
                Else
                    Save_Msg(Me, Tran.MSG_Error, "Insert")
                    _MsgError = Tran.MSG_Error
                    Return -1
                End If

            End With

        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Insert")
            _MsgError = Ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Public counterpart of VerificarMenu that works in module pModulo and passes pUrl and pImagen
    ''' on to InsertarMenu_Modulo. It reads Espec_Id, Tipo and Nombre from _Cols, so Col must be set
    ''' first. The Select Case repeats the 1 to 30 mapping, and any other id leaves IdMenu at 0.
    ''' Like VerificarMenu, it has no Try.
    ''' </summary>
    Public Sub VerificarMenu_Modulo(ByVal pRolId As Integer, ByVal pUsuarioId As Integer, _
                                     ByVal pModulo As Long, ByVal pUrl As String, ByVal pImagen As String)
        Dim Tran As WELVAVEX.AccesoDatos.TQuery
        Dim IdMenu As Integer = 0
        Dim IdMenuPadre As Integer = 0
        IdMenuPadre = 291
        Select Case _Cols.Espec_Id
            Case 1
                IdMenu = 1015
            Case 2
                IdMenu = 1016
            Case 3
                IdMenu = 1017
            Case 4
                IdMenu = 1018
            Case 5
                IdMenu = 1019
            Case 6
                IdMenu = 1020
            Case 7
                IdMenu = 1021
            Case 8
                IdMenu = 1022
            Case 9
                IdMenu = 1023
            Case 10
                IdMenu = 1024
            Case 11
                IdMenu = 1025
            Case 12
                IdMenu = 1026
            Case 13
                IdMenu = 1027
            Case 14
                IdMenu = 1028
            Case 15
                IdMenu = 1029
            Case 16
                IdMenu = 1030
            Case 17
                IdMenu = 1031
            Case 18
                IdMenu = 1032
            Case 19
                IdMenu = 1033
            Case 20
                IdMenu = 1034
            Case 21
                IdMenu = 1035
            Case 22
                IdMenu = 1036
            Case 23
                IdMenu = 1037
            Case 24
                IdMenu = 1038
            Case 25
                IdMenu = 1039
            Case 26
                IdMenu = 1040
            Case 27
                IdMenu = 1041
            Case 28
                IdMenu = 1042
            Case 29
                IdMenu = 1043
            Case 30
                IdMenu = 1044
        End Select

        'Verificar si el nombre del menu es igual al que se esta modificando, sino actualizarlo
        Tran = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With Tran
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Menu_Id", "Id"))

            .From(New TFrom("Seg_Menu", "A", True))

            .Where(New TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pModulo))
            .Where(New TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(IdMenu))

            If .Open Then
                ' The existence check above, the rename and the delete all filter on pModulo.
                If _Cols.Tipo = _CampoMultiple Then
                    If .RowCount = 0 Then
                        'El Menu No existe, insertar
                        InsertarMenu_Modulo(IdMenu, IdMenuPadre, _Cols.Nombre, pRolId, pUsuarioId, pModulo, pUrl, pImagen)
                    Else
                        'El Menu Existe, actualizar
                        ActualizarMenu(IdMenu, _Cols.Nombre, pModulo)
                    End If
                Else
                    'Cuando el tipo es diferente de Multiple
                    If .RowCount > 0 Then
                        'Entonces se borra
                        BorrarMenu(IdMenu, pModulo)
                    End If
                End If
            Else
                Save_Msg(Me, Tran.MSG_Error, "VerificarMenu")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Inserts into the same six tables, in the same order, as InsertarMenu, but under pModulo. The
    ''' menu and its Detalle option both take the caller's pUrl and pImagen unchanged instead of
    ''' URLs built from the constants. Menu_Filtro stores the Espec_Id, a column InsertarMenu does
    ''' not set. Any failed insert throws, and the Catch logs and rethrows.
    ''' </summary>
    Private Sub InsertarMenu_Modulo(ByVal pMenuId As Integer, ByVal pMenuPadre As Integer, _
                                    ByVal pNombre As String, ByVal pRolId As Integer, ByVal pUsuarioId As Integer, _
                                    ByVal pModulo As Long, ByVal pUrl As String, ByVal pImagen As String)
        Dim Tran As WELVAVEX.AccesoDatos.TInsert
        Try
            Tran = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            With Tran
                .Table = "Seg_Menu"

                .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(pModulo))
                .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                .Into("Menu_Padre", New WELVAVEX.AccesoDatos.TValue(pMenuPadre))
                .Into("Menu_Posicion", New WELVAVEX.AccesoDatos.TValue(1))
                .Into("Menu_Nombre", New WELVAVEX.AccesoDatos.TValue(pNombre))
                .Into("Menu_Nombre_Corto", New WELVAVEX.AccesoDatos.TValue(pNombre))
                .Into("Menu_Url", New WELVAVEX.AccesoDatos.TValue(pUrl))
                .Into("Menu_Url_Busqueda", New WELVAVEX.AccesoDatos.TValue(""))
                .Into("Menu_Imagen", New WELVAVEX.AccesoDatos.TValue(pImagen))
                .Into("Menu_Filtro", New WELVAVEX.AccesoDatos.TValue(_Cols.Espec_Id))
                .Into("Menu_Orden", New WELVAVEX.AccesoDatos.TValue(20))
                .Into("BD_Id", New WELVAVEX.AccesoDatos.TValue(1))

                If .Execute Then
                    .Clear()
                    .Table = "Seg_Menu_Opciones"

                    .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(pModulo))
                    .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                    .Into("Opcion_Id", New WELVAVEX.AccesoDatos.TValue(1))
                    .Into("Opcion_Nombre", New WELVAVEX.AccesoDatos.TValue("Detalle"))
                    .Into("Opcion_Url", New WELVAVEX.AccesoDatos.TValue(pUrl))
                    .Into("Opcion_Imagen", New WELVAVEX.AccesoDatos.TValue(pImagen))
                    .Into("Opcion_Validar", New WELVAVEX.AccesoDatos.TValue(0))

                    If .Execute Then
                        .Clear()
                        .Table = "Seg_Menu_x_Rol"

                        .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(pModulo))
                        .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                        .Into("Rol_Id", New WELVAVEX.AccesoDatos.TValue(pRolId))

                        If .Execute Then
                            .Clear()
                            .Table = "Seg_Menu_x_Usuario"

                            .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(pModulo))
                            .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                            .Into("Rol_Id", New WELVAVEX.AccesoDatos.TValue(pRolId))
                            .Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(pUsuarioId))

                            If .Execute Then
                                .Clear()
                                .Table = "Seg_Menu_Opciones_x_Rol"

                                .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(pModulo))
                                .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                                .Into("Opcion_Id", New WELVAVEX.AccesoDatos.TValue(1))
                                .Into("Rol_Id", New WELVAVEX.AccesoDatos.TValue(pRolId))

                                If .Execute Then
                                    .Clear()
                                    .Table = "Seg_Menu_Opciones_x_Usuario"

                                    .Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(pModulo))
                                    .Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(pMenuId))
                                    .Into("Opcion_Id", New WELVAVEX.AccesoDatos.TValue(1))
                                    .Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(pUsuarioId))

                                    If Not .Execute() Then Throw New Exception(.MSG_Error)
                                Else
                                    Throw New Exception(.MSG_Error)
                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        Else
                            Throw New Exception(.MSG_Error)
                        End If
                    Else
                        Throw New Exception(.MSG_Error)
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            ' The rethrown exception goes to whoever called VerificarMenu_Modulo, for example
            ' InsertMultiple_Modulo, which turns it into -1.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Searches the Cliente table of company _Cols.Emp_Id and fills _Data with Id, Nombre and
    ''' Direccion, ordered by Cliente_Nombre ascending. An empty result returns True with _Eof set.
    ''' </summary>
    Public Function Lista_x_Id_Nombre(ByVal pValor As String) As Boolean
        Dim Tran As WELVAVEX.AccesoDatos.TQuery
        Try
            Tran = New TQuery(_Transaccion.Conexion)
            With Tran
                .Selected(New TField("A", "Cliente_Id", "Id"))
                .Selected(New TField("A", "Cliente_Nombre", "Nombre"))
                .Selected(New TField("A", "Cliente_Direccion", "Direccion"))

                .From(New TFrom("Cliente", "A", True))

                .Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

                ' A numeric pValor such as "12" is matched with Parecido against both Cliente_Id
                ' and Cliente_Nombre through WhereOR. Any other text is matched only against
                ' names. IsNumeric also accepts inputs like " 12 " or "1.5", which then take the
                ' id branch too.
                If IsNumeric(pValor) Then
                    .WhereOR(New TField("A", "Cliente_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Parecido, New TConjunto(pValor))
                    .WhereOR(New TField("A", "Cliente_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Parecido, New TConjunto(pValor))
                Else
                    .Where(New TField("A", "Cliente_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Parecido, New TConjunto(pValor))
                End If

                .OrdenBy("A", "Cliente_Nombre", WELVAVEX.AccesoDatos.TipoOrden.Ascendente)

                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' Initialize runs only after the query has been built and opened, so the
                    ' Emp_Id used in the filter is read before _Cols is reset.
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, Tran.MSG_Error, "Lista_Cliente_Agente_Web")
                    _MsgError = Tran.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols using the raw column names that ListKey
    ''' selects. The aliased results of List, Lista and ListaMenu lack these columns. The method
    ''' assumes at least one row, which ListKey ensures by calling it only when RowCount &gt; 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)
        _Cols.Espec_Id = Row("Espec_Id")
        _Cols.Nombre = Row("Espec_Nombre")
        _Cols.Orden = Row("Espec_Orden")
        _Cols.Tipo = Row("Espec_Tipo")
        _Cols.Tipo_Busqueda = Row("Espec_Tipo_Busqueda")
        _Cols.Fec_Actualizacion = Row("Espec_Fec_Actualizacion")

    End Sub

    ''' <summary>
    ''' Computes the next Espec_Id as MAX(Espec_Id) + 1 over the whole table. With ids 1, 2 and 7
    ''' stored it returns 8, and gaps below the maximum are not reused, so ids 1 and 5 give 6. An
    ''' empty table, where MAX is DBNull, or a failed query returns 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Reg As WELVAVEX.AccesoDatos.TQuery
        Reg = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With Reg
            .Selected(New TMax(New WELVAVEX.AccesoDatos.TField("A", "Espec_Id"), "Maximo"))
            .From(New WELVAVEX.AccesoDatos.TFrom("articulo_especif_definicion", "A", True))
            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Return 1
            End If
        End With
    End Function
End Class
