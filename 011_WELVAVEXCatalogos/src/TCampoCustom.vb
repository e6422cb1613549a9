' Manages custom field definitions stored in Campo_Custom, keyed by company (Emp_Id), table
' (Tabla_Id) and field number (Campo_Id), through the data layer's insert, update, delete and
' query builders. Most methods work on the single record held in _Cols, so callers set its key
' before Modify, Remove, ListKey or LimpiarCampoCustom, while List and ListKey fill the inherited
' _Data set. A field of the list type (Tipo 4) also gets a matching menu entry in the Seg_Menu
' tables, with one option and role and user grants, and has predefined values in
' campo_custom_predefinido. ActualizarCamposCustom saves a batch of rows and syncs their menus.
' LimpiarCampoCustom deletes one field together with its menu, its values and its column data
' inside one transaction.
Imports WELVAVEX.AccesoDatos
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TCampoCustom
    Inherits TManagerTable
    ''' <summary>
    ''' Current record shared by the queries here. Its Emp_Id, Tabla_Id and Campo_Id form the key
    ''' that Modify, Remove, ListKey, ExisteCampoCustom and the delete helpers filter on, and
    ''' ActualizarCamposCustom overwrites it row by row.
    ''' </summary>
    Private _Cols As New TRegCampoCustom
    ''' <summary>
    ''' Tipo value of a list field. Only fields with this type get a menu from VerificarMenu and go
    ''' through menu removal in LimpiarCampoCustom.
    ''' </summary>
    Private Const _CampoCompuesto As Integer = 4
    ''' <summary>
    ''' Prefix of the Menu_Url built in InsertarMenu. The menu id and the field and table ids are
    ''' appended to it.
    ''' </summary>
    Private Const _RutaPredefinidos As String = "List/frmListaEmpresa.aspx?Obj="
    Private Const _RutaBusquedaPredefinidos As String = ""
    ''' <summary>
    ''' Page of the single Detalle option that InsertarMenu registers for each menu. The query
    ''' string is appended there.
    ''' </summary>
    Private Const _RutaDetalle As String = "Detail/FrmCampoCustomPredefinidoDetalle.aspx"


#Region "Properties"
    ''' <summary>
    ''' Replacing the record swaps the key that every later query filters on, so set it before
    ''' calling Modify, Remove or ListKey.
    ''' </summary>
    Public Property Col() As TRegCampoCustom
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCampoCustom)
            _Cols = value
        End Set
    End Property
#End Region

#Region "Metodos"
    ''' <summary>
    ''' All queries in this class are built on _Transaccion.Conexion, the same object that
    ''' LimpiarCampoCustom begins, commits and rolls back its transaction on.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            ' Campo_Id is written as it stands in _Cols, and this method does not call
            ' GetNext_Identity, so the caller fills the id first. The update date is the local
            ' time from Now.
            Dim Qry As New TInsert(_Transaccion.Conexion)
            Qry.Table = "Campo_Custom"
            Qry.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Qry.Into("Tabla_Id", New TValue(_Cols.Tabla_Id))
            Qry.Into("Campo_Id", New TValue(_Cols.Campo_Id))
            Qry.Into("Campo_Nombre", New TValue(_Cols.Nombre))
            Qry.Into("Campo_Tipo", New TValue(_Cols.Tipo))
            Qry.Into("Campo_Fec_Actualizacion", New TValue(Now))
            ' On failure the builder's message is left in _MsgError, where ActualizarCamposCustom
            ' picks it up and rethrows it.
            If Qry.Execute Then
                Qry.Clear()
                Return True
            Else
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            ' Only the name, the type and the update date change. The three key columns serve only
            ' as filters, so this method cannot move a field to another company, table or number.
            Dim Qry As New TUpdate(_Transaccion.Conexion)
            Qry.Table = "Campo_Custom"
            Qry.SetValue("Campo_Nombre", New TValue(_Cols.Nombre))
            Qry.SetValue("Campo_Tipo", New TValue(_Cols.Tipo))
            Qry.SetValue("Campo_Fec_Actualizacion", New TValue(Now))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("Tabla_Id"), OperadoresFiltros.igual, New TValue(_Cols.Tabla_Id))
            Qry.Where(New TField("Campo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Campo_Id))
            If Qry.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Qry.MSG_Error, "Modify")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches on Emp_Id, Tabla_Id and Campo_Id.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        ' Only the Campo_Custom row is deleted here. LimpiarCampoCustom calls this after
        ' BorrarValoresCampoCustomCompuesto and before the column data is blanked.
        Try
            Dim Qry As New TDelete(_Transaccion.Conexion)
            Qry.Table = "Campo_Custom"
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("Tabla_Id"), OperadoresFiltros.igual, New TValue(_Cols.Tabla_Id))
            Qry.Where(New TField("Campo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Campo_Id))
            If Qry.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Qry.MSG_Error, "Remove")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            ' Loads one field by its full key into _Data, then into _Cols through Record_Load,
            ' which reads the first row of the first table.
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Tabla_Id"))
            Qry.Selected(New TField("A", "Campo_Id"))
            Qry.Selected(New TField("A", "Campo_Nombre"))
            Qry.Selected(New TField("A", "Campo_Tipo"))
            Qry.From(New TFrom("Campo_Custom", "A", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("Tabla_Id"), OperadoresFiltros.igual, New TValue(_Cols.Tabla_Id))
            Qry.Where(New TField("Campo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Campo_Id))
            If Qry.Open Then
                ' With no match, the record is reset and the call returns False with a no-data
                ' message, so callers check the result or _Eof before using _Cols.
                If Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Qry.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, Qry.MSG_Error, "ListKey")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            ' Lists every field of one table for a company: Param.Empresa is the company and
            ' Param.Id is the table. The columns are aliased Id, Nombre and Tipo, which are the
            ' names LlenarDetalleCamposCustomCompuestos reads.
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Campo_Id", "Id"))
            Qry.Selected(New TField("A", "Campo_Nombre", "Nombre"))
            Qry.Selected(New TField("A", "Campo_Tipo", "Tipo"))
            Qry.From(New TFrom("Campo_Custom", "A", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
            Qry.Where(New TField("Tabla_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
            If Qry.Open Then
                ' An empty result still returns True, and only _Eof tells the caller that no rows
                ' came back. _Cols is reset because these rows carry no Emp_Id or Tabla_Id to load
                ' into it.
                _Eof = Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Call Save_Msg(Me, Qry.MSG_Error, "List")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function ListCamposCustomItems(ByVal Param As ParamFilter) As List(Of TRegCampoCustom)
        Try
            Dim li As New List(Of TRegCampoCustom)
            ' Uses the same filter as List, except that the table id comes from
            ' Param.TableCampoCustom and the rows are sorted by Campo_Id. They are returned as
            ' records instead of being kept in _Data.
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Campo_Id", "Id"))
            Qry.Selected(New TField("A", "Campo_Nombre", "Nombre"))
            Qry.Selected(New TField("A", "Campo_Tipo", "Tipo"))
            Qry.From(New TFrom("Campo_Custom", "A", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
            Qry.Where(New TField("Tabla_Id"), OperadoresFiltros.igual, New TValue(Param.TableCampoCustom))
            Qry.OrdenBy("A", "Campo_Id", TipoOrden.Ascendente)
            If Qry.Open Then
                ' Only Campo_Id, Nombre and Tipo are set on each record, so Emp_Id and Tabla_Id
                ' keep the defaults TRegCampoCustom gives them. Zero rows give an empty list.
                li = Qry.Data.Rows.Cast(Of Object).[Select](Function(A) _
                                                          New TRegCampoCustom With {
                                                              .Campo_Id = A("Id"),
                                                              .Nombre = A("Nombre"),
                                                              .Tipo = A("Tipo")
                                                          }).ToList()
            Else
                ' Throwing sends a failed query into the Catch below, which logs the error and
                ' returns Nothing instead of a list.
                Throw New Exception(Qry.MSG_Error)
            End If
            Return li
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function ActualizarCamposCustom(ByVal pRolId As Integer, ByVal pUsuarioId As Integer) As Boolean
        Try
            ' Reads the batch from the first table of _Data, which needs the columns EmpId,
            ' TablaId, Id, Nombre and Tipo. The result of List alone does not carry EmpId or
            ' TablaId.
            With _Data.Tables(0)
                For Each fila As DataRow In .Rows
                    ' Each row overwrites _Cols, so after the loop _Cols holds the last row saved.
                    _Cols.Emp_Id = fila("EmpId")
                    _Cols.Tabla_Id = fila("TablaId")
                    _Cols.Campo_Id = fila("Id")
                    _Cols.Nombre = fila("Nombre").ToString
                    _Cols.Tipo = fila("Tipo")
                    ' A failed Insert or Modify stops the loop, and the method returns False with
                    ' its message in _MsgError.
                    If ExisteCampoCustom() Then
                        If Not Modify() Then Throw New Exception(_MsgError)
                    Else
                        If Not Insert() Then Throw New Exception(_MsgError)
                    End If
                    'Actualizar el menu
                    VerificarMenu(pRolId, pUsuarioId)
                Next
            End With
            ' Menu problems don't change this result, because VerificarMenu and its helpers only
            ' log them or set _MsgError, so True can come back with a message left in _MsgError.
            ' An exception from VerificarMenu's own lookup query does end the loop and gives
            ' False.
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function LimpiarCampoCustom() As Boolean
        Try
            ' All the steps below share one transaction. Any failed step throws, the Catch rolls
            ' everything back, and the field, its values and its menu stay as they were.
            _Transaccion.BeginTransaction()

            ' Only list fields still present in Campo_Custom go through menu removal. A list field
            ' with no row, and every other type, go straight to deleting the values, the row and
            ' the column data.
            If _Cols.Tipo = _CampoCompuesto Then
                If ExisteCampoCustom() Then
                    ' Seleccionar_Menu leaves this at 0 when Tabla_Id or Campo_Id has no mapping,
                    ' and BorrarMenu then filters on Menu_Id 0.
                    Dim menu_id As Integer = 0

                    If Not Seleccionar_Menu(menu_id) Then Throw New Exception(_MsgError)

                    ' The menu is removed before the field row. BorrarMenu deletes the rows that
                    ' point at the menu before the Seg_Menu row itself.
                    If Not BorrarMenu(menu_id) Then Throw New Exception(_MsgError)

                    If Not BorrarValoresCampoCustomCompuesto() Then Throw New Exception(_MsgError)

                    If Not Remove() Then Throw New Exception(_MsgError)

                    ' The last step blanks the field's column in its entity table, after its
                    ' definition and values are gone.
                    If Not Actualizar_Custom_En_Tabla() Then Throw New Exception(_MsgError)
                Else
                    If Not BorrarValoresCampoCustomCompuesto() Then Throw New Exception(_MsgError)

                    If Not Remove() Then Throw New Exception(_MsgError)

                    If Not Actualizar_Custom_En_Tabla() Then Throw New Exception(_MsgError)
                End If
            Else
                If Not BorrarValoresCampoCustomCompuesto() Then Throw New Exception(_MsgError)

                If Not Remove() Then Throw New Exception(_MsgError)

                If Not Actualizar_Custom_En_Tabla() Then Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the current field to its fixed menu id, 1000 + 5*(Tabla_Id - 1) + (Campo_Id - 1), for
    ''' tables 1 to 3 and fields 1 to 5; table 2, field 3 gives 1007. Other values leave pMenuId
    ''' unchanged and still return True. VerificarMenu holds the same mapping, so the two must
    ''' change together.
    ''' </summary>
    Private Function Seleccionar_Menu(ByRef pMenuId As Integer) As Boolean
        Try

            Select Case _Cols.Tabla_Id
                Case 1
                    Select Case _Cols.Campo_Id
                        Case 1
                            pMenuId = 1000
                        Case 2
                            pMenuId = 1001
                        Case 3
                            pMenuId = 1002
                        Case 4
                            pMenuId = 1003
                        Case 5
                            pMenuId = 1004
                    End Select
                Case 2
                    Select Case _Cols.Campo_Id
                        Case 1
                            pMenuId = 1005
                        Case 2
                            pMenuId = 1006
                        Case 3
                            pMenuId = 1007
                        Case 4
                            pMenuId = 1008
                        Case 5
                            pMenuId = 1009
                    End Select
                Case 3
                    Select Case _Cols.Campo_Id
                        Case 1
                            pMenuId = 1010
                        Case 2
                            pMenuId = 1011
                        Case 3
                            pMenuId = 1012
                        Case 4
                            pMenuId = 1013
                        Case 5
                            pMenuId = 1014
                    End Select
            End Select

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Actualizar_Custom_En_Tabla() As Boolean
        Try
            ' Clears the field's data column in its entity table: table 1 is Articulo, 2 is
            ' Cliente and 3 is Proveedor, and the column is the prefix plus Campo_Id, such as
            ' Cliente_Custom3 for field 3 of table 2. No Where filter is added, so the update
            ' targets every row of that table.
            Dim Qry As New TUpdate(_Transaccion.Conexion)

            Select Case _Cols.Tabla_Id
                Case 1
                    Qry.Table = "Articulo"
                    Qry.SetValue("Articulo_Custom" & _Cols.Campo_Id.ToString, New TValue(""))
                Case 2
                    Qry.Table = "Cliente"
                    Qry.SetValue("Cliente_Custom" & _Cols.Campo_Id.ToString, New TValue(""))
                Case 3
                    Qry.Table = "Proveedor"
                    Qry.SetValue("Prov_Custom" & _Cols.Campo_Id.ToString, New TValue(""))
            End Select

            If Qry.Execute Then
                Return True
            Else
                _MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on Emp_Id, Tabla_Id and Campo_Id. It succeeds when there are no rows to delete, so
    ''' non-list fields pass through it too.
    ''' </summary>
    Private Function BorrarValoresCampoCustomCompuesto() As Boolean
        Try
            Dim Qry As New TDelete(_Transaccion.Conexion)
            Qry.Table = "campo_custom_predefinido"
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("Tabla_Id"), OperadoresFiltros.igual, New TValue(_Cols.Tabla_Id))
            Qry.Where(New TField("Campo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Campo_Id))
            Return Qry.Execute
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps Seg_Menu in step with the field just saved: a list field has its menu inserted or
    ''' renamed, and any other type has an existing menu removed. menu_padre is 15, 13 or 14 for
    ''' tables 1, 2 and 3, and ids outside the mapping leave both values at 0.
    ''' </summary>
    Private Sub VerificarMenu(ByVal pRolId As Integer, ByVal pUsuarioId As Integer)
        Dim menu_id As Integer = 0
        Dim menu_padre As Integer = 0

        Select Case _Cols.Tabla_Id
            Case 1
                menu_padre = 15
                Select Case _Cols.Campo_Id
                    Case 1
                        menu_id = 1000
                    Case 2
                        menu_id = 1001
                    Case 3
                        menu_id = 1002
                    Case 4
                        menu_id = 1003
                    Case 5
                        menu_id = 1004
                End Select
            Case 2
                menu_padre = 13
                Select Case _Cols.Campo_Id
                    Case 1
                        menu_id = 1005
                    Case 2
                        menu_id = 1006
                    Case 3
                        menu_id = 1007
                    Case 4
                        menu_id = 1008
                    Case 5
                        menu_id = 1009
                End Select
            Case 3
                menu_padre = 14
                Select Case _Cols.Campo_Id
                    Case 1
                        menu_id = 1010
                    Case 2
                        menu_id = 1011
                    Case 3
                        menu_id = 1012
                    Case 4
                        menu_id = 1013
                    Case 5
                        menu_id = 1014
                End Select
        End Select

        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TField("A", "Menu_Id", "Id"))
        Qry.From(New TFrom("Seg_Menu", "A", True))
        ' Only module 1 is checked, the same module that InsertarMenu writes and BorrarMenu
        ' deletes.
        Qry.Where(New TField("Modulo_Id"), OperadoresFiltros.igual, New TValue(1))
        Qry.Where(New TField("Menu_Id"), OperadoresFiltros.igual, New TValue(menu_id))

        If Qry.Open Then
            ' Because the branch depends on the type, changing a field from list to another type
            ' deletes its menu on the next save. Changing it back recreates the menu with
            ' Menu_Posicion 1 and Menu_Orden 20.
            If _Cols.Tipo = _CampoCompuesto Then
                If Qry.RowCount = 0 Then
                    InsertarMenu(menu_id, menu_padre, _Cols.Nombre, pRolId, pUsuarioId)
                Else
                    ActualizarMenu(menu_id, _Cols.Nombre)
                End If
            Else
                If Qry.RowCount > 0 Then
                    BorrarMenu(menu_id)
                End If
            End If
        Else
            ' A failed lookup is only logged, so no menu change is made and ActualizarCamposCustom
            ' is not told.
            Save_Msg(Me, Qry.MSG_Error, "VerificarMenu")
        End If
    End Sub

    Private Sub InsertarMenu(ByVal pMenuId As Integer, ByVal pMenuPadre As Integer, _
                             ByVal pNombre As String, ByVal pRolId As Integer, ByVal pUsuarioId As Integer)
        ' Creates the menu and grants it across six tables in a fixed chain, where each insert
        ' runs only after the previous one succeeded: Seg_Menu, its single Detalle option, the
        ' role, the user, then the option for the role and for the user. The first failure is
        ' logged and left in _MsgError, and rows already written stay.
        Try
            Dim Qry As New TInsert(_Transaccion.Conexion)
            Qry.Table = "Seg_Menu"
            Qry.Into("Modulo_Id", New TValue(1))
            Qry.Into("Menu_Id", New TValue(pMenuId))
            Qry.Into("Menu_Padre", New TValue(pMenuPadre))
            Qry.Into("Menu_Posicion", New TValue(1))
            Qry.Into("Menu_Nombre", New TValue(pNombre))
            Qry.Into("Menu_Nombre_Corto", New TValue(pNombre))
            ' For menu 1007 on field 3 of table 2, Menu_Url becomes the list page prefix followed
            ' by 1007&Campo=3&Tabla=2.
            Qry.Into("Menu_Url", New TValue(_RutaPredefinidos & pMenuId.ToString & "&Campo=" & _Cols.Campo_Id & "&Tabla=" & _Cols.Tabla_Id))
            Qry.Into("Menu_Url_Busqueda", New TValue(""))
            Qry.Into("Menu_Imagen", New TValue("pregunta.ico"))
            Qry.Into("Menu_Orden", New TValue(20))
            If Qry.Execute Then ' si se inserta en la tabla Seg_Menu, se inserta en la tabla Seg_Menu_Opciones
                ' Clear is called before each reuse of the one TInsert, and the table and every
                ' column are then set again for the next table.
                Qry.Clear()
                Qry.Table = "Seg_Menu_Opciones"
                Qry.Into("Modulo_Id", New TValue(1))
                Qry.Into("Menu_Id", New TValue(pMenuId))
                Qry.Into("Opcion_Id", New TValue(1))
                Qry.Into("Opcion_Nombre", New TValue("Detalle"))
                ' The field name goes into a query string, so Uri.EscapeDataString encodes it; a
                ' name such as Color base is written as Color%20base.
                Qry.Into("Opcion_Url", New TValue(_RutaDetalle & "?Campo=" & _Cols.Campo_Id & "&Tabla=" & _Cols.Tabla_Id & "&TablaNombre=" & System.Uri.EscapeDataString(pNombre)))
                Qry.Into("Opcion_Imagen", New TValue("detalle.ico"))
                Qry.Into("Opcion_Validar", New TValue(0))
                If Qry.Execute Then 'si se inserta en la tabla Seg_Menu_Opciones, se inserta en la tabla Seg_Menu_x_Rol
                    Qry.Clear()
                    Qry.Table = "Seg_Menu_x_Rol"
                    Qry.Into("Modulo_Id", New TValue(1))
                    Qry.Into("Menu_Id", New TValue(pMenuId))
                    Qry.Into("Rol_Id", New TValue(pRolId))
                    If Qry.Execute Then 'si se inserta en la tabla Seg_Menu_x_Rol, se inserta en la tabla Seg_Menu_x_Usuario
                        Qry.Clear()
                        Qry.Table = "Seg_Menu_x_Usuario"
                        Qry.Into("Modulo_Id", New TValue(1))
                        Qry.Into("Menu_Id", New TValue(pMenuId))
                        Qry.Into("Rol_Id", New TValue(pRolId))
                        Qry.Into("Usuario_Id", New TValue(pUsuarioId))
                        If Qry.Execute Then 'si se inserta en la tabla Seg_Menu_x_Usuario, se inserta en la tabla Seg_Menu_Opciones_x_Rol
                            Qry.Clear()
                            Qry.Table = "Seg_Menu_Opciones_x_Rol"
                            Qry.Into("Modulo_Id", New TValue(1))
                            Qry.Into("Menu_Id", New TValue(pMenuId))
                            Qry.Into("Opcion_Id", New TValue(1))
                            Qry.Into("Rol_Id", New TValue(pRolId))
                            If Qry.Execute Then 'si se inserta en la tabla Seg_Menu_Opciones_x_Rol, se inserta en la tabla Seg_Menu_Opciones_x_Usuario
                                Qry.Clear()
                                Qry.Table = "Seg_Menu_Opciones_x_Usuario"
                                Qry.Into("Modulo_Id", New TValue(1))
                                Qry.Into("Menu_Id", New TValue(pMenuId))
                                Qry.Into("Opcion_Id", New TValue(1))
                                Qry.Into("Usuario_Id", New TValue(pUsuarioId))
                                If Not Qry.Execute Then Throw New Exception(Qry.MSG_Error)
                            Else
                                Throw New Exception(Qry.MSG_Error)
                            End If
                        Else
                            Throw New Exception(Qry.MSG_Error)
                        End If
                    Else
                        Throw New Exception(Qry.MSG_Error)
                    End If
                Else
                    Throw New Exception(Qry.MSG_Error)
                End If
            Else
                Throw New Exception(Qry.MSG_Error)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Renames both the full name and the short name of the menu. A failed Execute is only logged
    ''' and does not touch _MsgError.
    ''' </summary>
    Private Sub ActualizarMenu(ByVal pMenuId As Integer, ByVal pMenuNombre As String)
        Try
            Dim Qry As New TUpdate(_Transaccion.Conexion)
            Qry.Table = "Seg_Menu"
            Qry.SetValue("Menu_Nombre", New TValue(pMenuNombre))
            Qry.SetValue("Menu_Nombre_Corto", New TValue(pMenuNombre))
            Qry.Where(New TField("Modulo_Id"), OperadoresFiltros.igual, New TValue(1))
            Qry.Where(New TField("Menu_Id"), OperadoresFiltros.igual, New TValue(pMenuId))
            If Not Qry.Execute Then
                Call Save_Msg(Me, Qry.MSG_Error, "ActualizarMenu")
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Sub

    Private Function BorrarMenu(ByVal pMenuId As Integer) As Boolean
        ' Deletes every module 1 row that belongs to the menu, with dependent rows first and
        ' Seg_Menu last. This is the reverse of InsertarMenu's order, plus Seg_Menu_Favoritos,
        ' which InsertarMenu never writes. The first delete that fails stops the rest and returns
        ' False.
        Try
            Dim Qry As New TDelete(_Transaccion.Conexion)
            Qry.Table = "Seg_Menu_Opciones_x_Usuario"
            Qry.Where(New TField("Modulo_Id"), OperadoresFiltros.igual, New TValue(1))
            Qry.Where(New TField("Menu_Id"), OperadoresFiltros.igual, New TValue(pMenuId))
            If Not Qry.Execute Then Throw New Exception(Qry.MSG_Error)

            Qry.Clear()
            Qry.Table = "Seg_Menu_Opciones_x_Rol"
            Qry.Where(New TField("Modulo_Id"), OperadoresFiltros.igual, New TValue(1))
            Qry.Where(New TField("Menu_Id"), OperadoresFiltros.igual, New TValue(pMenuId))
            If Not Qry.Execute Then Throw New Exception(Qry.MSG_Error)

            Qry.Clear()
            Qry.Table = "Seg_Menu_x_Usuario"
            Qry.Where(New TField("Modulo_Id"), OperadoresFiltros.igual, New TValue(1))
            Qry.Where(New TField("Menu_Id"), OperadoresFiltros.igual, New TValue(pMenuId))
            If Not Qry.Execute Then Throw New Exception(Qry.MSG_Error)

            Qry.Clear()
            Qry.Table = "Seg_Menu_x_Rol"
            Qry.Where(New TField("Modulo_Id"), OperadoresFiltros.igual, New TValue(1))
            Qry.Where(New TField("Menu_Id"), OperadoresFiltros.igual, New TValue(pMenuId))
            If Not Qry.Execute Then Throw New Exception(Qry.MSG_Error)

            Qry.Clear()
            Qry.Table = "Seg_Menu_Favoritos"
            Qry.Where(New TField("Modulo_Id"), OperadoresFiltros.igual, New TValue(1))
            Qry.Where(New TField("Menu_Id"), OperadoresFiltros.igual, New TValue(pMenuId))
            If Not Qry.Execute Then Throw New Exception(Qry.MSG_Error)

            Qry.Clear()
            Qry.Table = "Seg_Menu_Opciones"
            Qry.Where(New TField("Modulo_Id"), OperadoresFiltros.igual, New TValue(1))
            Qry.Where(New TField("Menu_Id"), OperadoresFiltros.igual, New TValue(pMenuId))
            If Not Qry.Execute Then Throw New Exception(Qry.MSG_Error)

            Qry.Clear()
            Qry.Table = "Seg_Menu"
            Qry.Where(New TField("Modulo_Id"), OperadoresFiltros.igual, New TValue(1))
            Qry.Where(New TField("Menu_Id"), OperadoresFiltros.igual, New TValue(pMenuId))
            If Not Qry.Execute Then Throw New Exception(Qry.MSG_Error)

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function ExisteCampoCustom() As Boolean
        Try
            ' Checks existence on the full key. A failed query also returns False, so
            ' ActualizarCamposCustom then tries Insert and LimpiarCampoCustom takes the branch
            ' without menu removal.
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Campo_Id", "Id"))
            Qry.From(New TFrom("Campo_Custom", "A", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("Tabla_Id"), OperadoresFiltros.igual, New TValue(_Cols.Tabla_Id))
            Qry.Where(New TField("Campo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Campo_Id))
            If Qry.Open Then
                Return Qry.RowCount > 0
            Else
                Call Save_Msg(Me, Qry.MSG_Error, "List")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each list-type row in the first table of _Data, adds a table of that field's predefined
    ''' values (Id, Nombre) named after the field. The table id comes from Param.TableCampoCustom,
    ''' and the rows need the Id, Nombre and Tipo columns that List produces.
    ''' </summary>
    Private Function LlenarDetalleCamposCustomCompuestos(ByVal Param As ParamFilter) As Boolean
        Try

            For Each fila As DataRow In _Data.Tables(0).Rows
                If fila("Tipo") = _CampoCompuesto Then
                    Dim Qry As New TQuery(_Transaccion.Conexion)
                    Qry.Selected(New TField("A", "Predefinido_Id", "Id"))
                    Qry.Selected(New TField("A", "Predefinido_Nombre", "Nombre"))
                    Qry.From(New TFrom("Campo_Custom_Predefinido", "A", True))
                    Qry.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
                    Qry.Where(New TField("Tabla_Id"), OperadoresFiltros.igual, New TValue(Param.TableCampoCustom))
                    Qry.Where(New TField("Campo_Id"), OperadoresFiltros.igual, New TValue(fila("Id")))
                    ' A failed query for one field is skipped silently. Two list fields with the
                    ' same name make Tables.Add throw, so the method returns False and keeps the
                    ' tables added so far.
                    If Qry.Open Then
                        Qry.Data.TableName = fila("Nombre")
                        _Data.Tables.Add(Qry.Data)
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Overrides"
    Protected Overrides Sub Record_Load()
        ' Copies the first row of the first table into _Cols after resetting it. A null name
        ' becomes an empty string and a null type becomes 0, which is not the list type, so such a
        ' field gets no menu handling.
        _Cols.Initialize()
        Dim Fila As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = Fila("Emp_Id")
        _Cols.Tabla_Id = Fila("Tabla_Id")
        _Cols.Campo_Id = Fila("Campo_Id")
        _Cols.Nombre = IIf(Not IsDBNull(Fila("Campo_Nombre")), Fila("Campo_Nombre"), "")
        _Cols.Tipo = IIf(Not IsDBNull(Fila("Campo_Tipo")), Fila("Campo_Tipo"), 0)
        Fila = Nothing
    End Sub

    ''' <summary>
    ''' Numbers fields per company and table: the highest Campo_Id plus 1. Existing ids 1, 2 and 4
    ''' give 5, and no rows give 1. A failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TMax(New TField("A", "Campo_Id"), "Maximo"))
        Qry.From(New TFrom("Campo_Custom", "A", True))
        Qry.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
        Qry.Where(New TField("Tabla_Id"), OperadoresFiltros.igual, New TValue(_Cols.Tabla_Id))
        If Qry.Open Then
            ' MAX over zero rows still returns one row with a DBNull value, which is why the first
            ' field of a table gets 1.
            If Not IsDBNull(Qry.Data.Rows(0).Item("Maximo")) Then
                Return Qry.Data.Rows(0).Item("Maximo") + 1
            Else
                Return 1
            End If
        Else
            Throw New Exception(Qry.MSG_Error)
        End If
    End Function
#End Region

End Class
