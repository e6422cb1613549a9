' Manages rows of the Seg_Sucursal_x_Rol table, which pair a role with a company branch under the
' key Rol_Id, Emp_Id and Suc_Id. Callers fill the Col record first. They then call Insert, Remove,
' ListKey or List, and each one builds its statement from those three values on the connection of
' the inherited _Transaccion. ListKey copies the first matching row back into Col through
' Record_Load. List keeps the result in the inherited _Data and resets Col. On failure, Insert,
' Remove, ListKey and List log through Metodos.Save_Msg, store the text in _MsgError and return
' False rather than throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Namespace WELVAVEX.Seguridad
Public Class TSegSucursalXRol
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Every statement below reads its key values from this record, and ListKey writes the loaded
    ''' row into it. Assigning through Col replaces the whole instance, so values set on an earlier
    ''' record are no longer used.
    ''' </summary>
    Private _Cols As New TRegSegSucursalXRol

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Property Col() As TRegSegSucursalXRol
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSegSucursalXRol)
            _Cols = value
        End Set
    End Property

    Overrides Function Insert() As Boolean
        Try


            ' The statement runs on the connection of the inherited _Transaccion, not on a
            ' connection opened here.
            Dim ObjIns As New TInsert(_Transaccion.Conexion)
            With ObjIns
                .Table = "Seg_Sucursal_x_Rol"

                .Into("Rol_Id", New TValue(_Cols.Rol_Id))
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))

                ' The update stamp comes from the local machine clock when the statement is built,
                ' not from the database server.
                .Into("SxR_Fec_Actualizacion", New TValue(Now))
            End With


            ' A False from Execute is not an exception, so the builder's error text is logged
            ' under the name Insert here. The Catch below logs ex.Source instead.
            If ObjIns.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, ObjIns.MSG_Error, "Insert")
                _MsgError = ObjIns.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Overrides Function Modify() As Boolean

        Return False
    End Function

    Overrides Function Remove() As Boolean
        Try


            ' The delete carries a condition on each of the three key columns taken from Col. For
            ' example, with Rol_Id 3, Emp_Id 1 and Suc_Id 5, it targets the link for that role at
            ' that company branch.
            Dim ObjDel As New TDelete(_Transaccion.Conexion)
            With ObjDel
                .Table = "Seg_Sucursal_x_Rol"
                .Where(New TField("Rol_Id"), , New TValue(_Cols.Rol_Id))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
            End With


            If ObjDel.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, ObjDel.MSG_Error, "Remove")
                _MsgError = ObjDel.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Overrides Function ListKey() As Boolean
        Try

            Dim Obj As New TQuery(_Transaccion.Conexion)
            With Obj

                .Selected(New TField("A", "Rol_Id"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))

                .From(New TFrom("Seg_Sucursal_x_Rol", "A", True))
                .Where(New TField("A", "Rol_Id"), , New TValue(_Cols.Rol_Id))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))


            End With

            ' A True from Open only means the query ran. An empty result is handled in its own
            ' branch, so No hay datos is reported only for a query that succeeded with zero rows.
            If Obj.Open Then
                If Obj.RowCount > 0 Then

                    _Eof = False
                    ' Clear is called before the result is added because Record_Load reads only
                    ' Tables(0).
                    Clear()
                    _Data.Tables.Add(Obj.Data)
                    Record_Load()
                    Return True
                Else
                    ' On zero rows Col is reset, so it no longer holds the key that was searched
                    ' for.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Metodos.Save_Msg(Me, Obj.MSG_Error, "ListKey")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim Obj As New TQuery(_Transaccion.Conexion)
            With Obj
                .Selected(New TField("A", "Rol_Id"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))

                .From(New TFrom("Seg_Sucursal_x_Rol", "A", True))
                .Where(New TField("A", "Rol_Id"), , New TValue(_Cols.Rol_Id))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))


            End With

            If Obj.Open Then
                ' Unlike ListKey, an empty result still returns True, and callers detect it
                ' through _Eof. Col is reset in both cases, so the filter values are gone after
                ' the call.
                _Eof = Obj.RowCount <= 0
                Clear()
                _Data.Tables.Add(Obj.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True

            Else
                Metodos.Save_Msg(Me, Obj.MSG_Error, "List")

                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        ' This needs at least one row in Tables(0), which ListKey checks before calling. CInt
        ' throws on a DBNull column, and the caller's Catch handles it.
        With _Data.Tables(0).Rows(0)
            _Cols.Rol_Id = CInt(.Item("Rol_Id"))
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Suc_Id = CInt(.Item("Suc_Id"))
        End With

    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
End Namespace
