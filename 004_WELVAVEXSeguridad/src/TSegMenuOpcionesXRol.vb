' Keeps rows of the seg_menu_opciones_x_rol table, each linking a module, menu, option and role,
' on top of the TManagerTable base. Callers fill Col with id values, then call Insert, Remove,
' ListKey or List, which build a query object on the base transaction's connection. On failure
' each of these logs through Save_Msg, copies the message into _MsgError and returns False instead
' of throwing. ListKey loads one matching row back into _Cols, while List leaves its rows in _Data
' and resets _Cols. Modify returns False without touching the database.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.Seguridad
Public Class TSegMenuOpcionesXRol
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the current record: its four ids are both the key or filter for every query and the
    ''' place where ListKey writes the row it found.
    ''' </summary>
    Dim _Cols As New TRegSegMenuOpcionesXRol

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegSegMenuOpcionesXRol
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSegMenuOpcionesXRol)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the four ids exactly as they stand in _Cols, with no zero check, and stamps
    ''' MOxR_Fec_Actualizacion with the local clock at insert time.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(Me._Transaccion.Conexion)

            Sql.Table = "seg_menu_opciones_x_rol"
            Sql.Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
            Sql.Into("Menu_Id", New TValue(_Cols.Menu_Id))
            Sql.Into("Opcion_Id", New TValue(_Cols.Opcion_Id))
            Sql.Into("Rol_Id", New TValue(_Cols.Rol_Id))
            Sql.Into("MOxR_Fec_Actualizacion", New TValue(Now))

            If Sql.Execute Then
                Return True
            End If

            ' A False from Execute means the statement failed; its error text is logged under
            ' "Insert" and kept in _MsgError for the caller.
            Call Save_Msg(Me, Sql.MSG_Error, "Insert")
            Me._MsgError = Sql.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' All four equality filters are combined, so the delete targets only the row matching the full
    ''' key.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New TDelete(Me._Transaccion.Conexion)
            Sql.Table = "seg_menu_opciones_x_rol"
            Sql.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Sql.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Sql.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            Sql.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))

            If Sql.Execute Then
                Return True
            End If
            Call Save_Msg(Me, Sql.MSG_Error, "Remove")
            Me._MsgError = Sql.MSG_Error


            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exact lookup on all four ids, including any that are zero, unlike List, which treats zero as
    ''' "any".
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Sql.Selected(New TField("A", "Modulo_Id"))
            Sql.Selected(New TField("A", "Menu_Id"))
            Sql.Selected(New TField("A", "Opcion_Id"))
            Sql.Selected(New TField("A", "Rol_Id"))
            Sql.From(New TFrom("seg_menu_opciones_x_rol", "A"))
            Sql.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Sql.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Sql.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            Sql.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))

            If Sql.Open Then
                ' Record_Load reads _Data.Tables(0).Rows(0), so the new result must be added
                ' before it runs, and the RowCount check guarantees that row exists.
                If Sql.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Sql.Data)
                    Me.Record_Load()
                    Return True
                Else
                    ' No match still returns False even though the query ran; _Eof and the "No hay
                    ' datos" message let the caller tell this apart from a query error, and _Cols
                    ' is reset so old ids do not linger.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            End If
            Call Save_Msg(Me, Sql.MSG_Error, "ListKey")
            Me._MsgError = Sql.MSG_Error

            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Sql.Selected(New TField("A", "Modulo_Id"))
            Sql.Selected(New TField("A", "Menu_Id"))
            Sql.Selected(New TField("A", "Opcion_Id"))
            Sql.Selected(New TField("A", "Rol_Id"))
            Sql.From(New TFrom("seg_menu_opciones_x_rol", "A", True))
            ' Zero acts as a wildcard: with Rol_Id = 3 and the other ids 0, only Rol_Id = 3 is
            ' filtered, returning every module, menu and option linked to role 3.
            If _Cols.Modulo_Id <> 0 Then Sql.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            If _Cols.Menu_Id <> 0 Then Sql.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            If _Cols.Opcion_Id <> 0 Then Sql.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            If _Cols.Rol_Id <> 0 Then Sql.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))

            If Sql.Open Then
                ' An empty result still returns True; callers must check _Eof to see whether any
                ' rows came back.
                Me._Eof = Sql.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                ' _Cols is reset after listing, so the filter values are gone and results must be
                ' read from _Data.
                Me._Cols.Initialize()
                Return True
            End If
            Call Save_Msg(Me, Sql.MSG_Error, "List")
            Me._MsgError = Sql.MSG_Error

            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table into _Cols; it expects at least one row to be
    ''' present.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Modulo_Id = .Item("Modulo_Id")
            _Cols.Menu_Id = .Item("Menu_Id")
            _Cols.Opcion_Id = .Item("Opcion_Id")
            _Cols.Rol_Id = .Item("Rol_Id")

        End With
    End Sub

    ''' <summary>
    ''' Insert never calls this; the key is made up entirely of the four ids supplied by the caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class

End Namespace
