Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.Seguridad
''' <summary>
''' Reads and writes Seg_Menu_Favoritos through _Transaccion.Conexion. Errors return False and leave
''' their text in _MsgError.
''' </summary>
Public Class TSegMenuFavoritos
    Inherits AccesoTablas.TManagerTable

    Private _Cols As New AccesoTablas.TRegSegMenuFavoritos
    Public Property Col As AccesoTablas.TRegSegMenuFavoritos
        Set(value As AccesoTablas.TRegSegMenuFavoritos)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property


    Sub New(pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            Dim s As New TInsert(_Transaccion.Conexion)
            s.Table = "Seg_Menu_Favoritos"
            s.Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
            s.Into("Menu_Id", New TValue(_Cols.Menu_Id))
            s.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ' Grupo_Id is stored in the Menu_Grupo column.
            s.Into("Menu_Grupo", New TValue(_Cols.Grupo_Id))
            s.Into("Menu_Grupo_Nombre", New TValue(_Cols.Grupo_Nombre))
            s.Into("Menu_Nombre", New TValue(_Cols.Nombre))
            s.Into("Menu_Url", New TValue(_Cols.Url))
            s.Into("Menu_Imagen", New TValue(_Cols.Imagen))
            ' The stamp is the local time of the machine running this code.
            s.Into("Menu_Fec_Actualizacion", New TValue(Now))
            If s.Execute Then Return True
            ' Failures are logged through MENSAJES and kept in _MsgError, and the method returns
            ' False instead of throwing.
            MENSAJES.Save_Msg(Me, s.MSG_Error, "Insert")
            _MsgError = s.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim s As New TUpdate(_Transaccion.Conexion)
            s.Table = "Seg_Menu_Favoritos"
            ' Only name, URL and image change. The key columns stay in the WHERE, and the group
            ' columns keep their inserted values.
            s.SetValue("Menu_Nombre", New TValue(_Cols.Nombre))
            s.SetValue("Menu_Url", New TValue(_Cols.Url))
            s.SetValue("Menu_Imagen", New TValue(_Cols.Imagen))

            s.SetValue("Menu_Fec_Actualizacion", New TValue(Now))

            s.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            s.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            s.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If s.Execute Then Return True
            MENSAJES.Save_Msg(Me, s.MSG_Error, "Modify")
            _MsgError = s.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            Dim s As New TDelete(_Transaccion.Conexion)
            s.Table = "Seg_Menu_Favoritos"
            s.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            s.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            s.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If s.Execute Then Return True
            MENSAJES.Save_Msg(Me, s.MSG_Error, "Remove")
            _MsgError = s.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim s As New TQuery(_Transaccion.Conexion)
            s.Selected(New TField("A", "Modulo_Id"))
            s.Selected(New TField("A", "Menu_Id"))
            s.Selected(New TField("A", "Usuario_Id"))
            s.Selected(New TField("A", "Menu_Grupo"))
            s.Selected(New TField("A", "Menu_Grupo_Nombre"))
            s.Selected(New TField("A", "Menu_Nombre"))
            s.Selected(New TField("A", "Menu_Url"))
            s.Selected(New TField("A", "Menu_Imagen"))
            s.From(New TFrom("Seg_Menu_Favoritos", "A", True))
            ' Modulo_Id, Menu_Id and Usuario_Id together identify one favourite.
            s.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            s.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            s.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If s.Open Then
                ' No match returns False with "No hay datos" and leaves _Cols initialized.
                If s.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(s.Data)
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
            MENSAJES.Save_Msg(Me, s.MSG_Error, "ListKey")
            _MsgError = s.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As AccesoTablas.ParamFilter) As Boolean
        Try
            Dim s As New TQuery(_Transaccion.Conexion)
            s.Selected(New TField("A", "Modulo_Id"))
            s.Selected(New TField("A", "Menu_Id"))
            s.Selected(New TField("A", "Usuario_Id"))
            s.Selected(New TField("A", "Menu_Grupo"))
            s.Selected(New TField("A", "Menu_Grupo_Nombre"))
            s.Selected(New TField("A", "Menu_Nombre"))
            s.Selected(New TField("A", "Menu_Url"))
            s.Selected(New TField("A", "Menu_Imagen"))
            s.From(New TFrom("Seg_Menu_Favoritos", "A", True))
            s.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            s.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            s.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            s.OrdenBy("A", "Menu_Grupo", TipoOrden.Ascendente)
            s.OrdenBy("A", "Menu_Id", TipoOrden.Ascendente)
            If s.Open Then
                ' An empty result still returns True, and callers check _Eof to see whether any
                ' rows came back.
                _Eof = s.RowCount <= 0
                Clear()
                _Data.Tables.Add(s.Data)
                _MsgError = ""
                ' _Cols is reset, so after List it does not hold any row of the result.
                _Cols.Initialize()
                Return True
            End If
            MENSAJES.Save_Msg(Me, s.MSG_Error, "List")
            _MsgError = s.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Function Consultar_Favoritos(pModulo_Id As Integer, pUsuario_Id As Integer) As Boolean
        Try
            Dim s As New TQuery(_Transaccion.Conexion)
            s.Selected(New TField("A", "Modulo_Id"))
            s.Selected(New TField("A", "Menu_Id"))
            s.Selected(New TField("A", "Usuario_Id"))
            s.Selected(New TField("A", "Menu_Grupo"))
            s.Selected(New TField("A", "Menu_Grupo_Nombre"))
            s.Selected(New TField("A", "Menu_Nombre"))
            s.Selected(New TField("A", "Menu_Url"))
            s.Selected(New TField("A", "Menu_Imagen"))
            s.From(New TFrom("Seg_Menu_Favoritos", "A", True))
            s.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
            s.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            s.OrdenBy("A", "Menu_Grupo", TipoOrden.Ascendente)
            ' Ordered by group and then menu name, while List orders by group and then Menu_Id.
            s.OrdenBy("A", "Menu_Nombre", TipoOrden.Ascendente)
            If s.Open Then
                _Eof = s.RowCount <= 0
                Clear()
                _Data.Tables.Add(s.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            MENSAJES.Save_Msg(Me, s.MSG_Error, "Consultar_Favoritos")
            _MsgError = s.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Guardar_Favoritos(pDatos As DataTable) As Boolean
        Try
            ' The delete and the inserts share one transaction, so a failure leaves the earlier
            ' favourites in place.
            _Transaccion.BeginTransaction()
            _MsgError = ""
            ' The first row's Usuario_Id decides whose favourites are replaced. An empty table
            ' fails here and returns False before anything is deleted.
            _Cols.Usuario_Id = pDatos.Rows(0)("Usuario_Id")
            ' This removes every favourite of the user in all modules, not only the modules that
            ' appear in pDatos.
            BorrarFavoritos()
            Dim fila As DataRow
            For Each fila In pDatos.Rows
                ' Each row is stored under the first row's user, whatever Usuario_Id the row
                ' itself holds.
                InsertarFavorito(fila)
            Next
            ' Errors inside the delete and insert steps are caught and logged there and leave
            ' their text in _MsgError, which rolls the whole save back.
            If _MsgError <> "" Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Expects at least one row in _Data.Tables(0). ListKey calls this only after checking
        ' RowCount.
        With _Data.Tables(0).Rows(0)
            _Cols.Modulo_Id = .Item("Modulo_Id")
            _Cols.Menu_Id = .Item("Menu_Id")
            _Cols.Usuario_Id = .Item("Usuario_Id")
            _Cols.Grupo_Id = .Item("Menu_Grupo")
            _Cols.Grupo_Nombre = .Item("Menu_Grupo_Nombre")
            _Cols.Nombre = .Item("Menu_Nombre")
            _Cols.Url = .Item("Menu_Url")
            _Cols.Imagen = .Item("Menu_Imagen")
        End With
    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    Private Sub BorrarFavoritos()
        Try
            Dim s As New TDelete(_Transaccion.Conexion)
            s.Table = "Seg_Menu_Favoritos"
            ' The filter is on Usuario_Id alone, so favourites in every module are cleared.
            s.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Not s.Execute Then
                MENSAJES.Save_Msg(Me, s.MSG_Error, "BorrarFavoritos")
                _MsgError = s.MSG_Error
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

    End Sub

    Private Sub InsertarFavorito(Dr As DataRow)
        Try
            Dim s As New TInsert(_Transaccion.Conexion)
            s.Table = "Seg_Menu_Favoritos"
            s.Into("Modulo_Id", New TValue(Dr.Item("Modulo_Id")))
            s.Into("Menu_Id", New TValue(Dr.Item("Menu_Id")))
            ' The user comes from _Cols, which Guardar_Favoritos sets, not from Dr.
            s.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            s.Into("Menu_Grupo", New TValue(Dr.Item("Menu_Grupo")))
            s.Into("Menu_Grupo_Nombre", New TValue(Dr.Item("Menu_Grupo_Nombre")))
            s.Into("Menu_Nombre", New TValue(Dr.Item("Menu_Nombre")))
            s.Into("Menu_Url", New TValue(Dr.Item("Menu_Url")))
            s.Into("Menu_Imagen", New TValue(Dr.Item("Menu_Imagen")))
            s.Into("Menu_Fec_Actualizacion", New TValue(Now))
            If Not s.Execute Then
                MENSAJES.Save_Msg(Me, s.MSG_Error, "InsertarFavorito")
                _MsgError = s.MSG_Error
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

    End Sub
End Class
End Namespace
