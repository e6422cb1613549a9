' Keeps the Cliente_x_Usuario table, which links a user to a company and client, using the
' inherited TManagerTable pattern. Each operation builds a statement object (TUpdate, TInsert,
' TDelete or TQuery) on the connection of the shared _Transaccion, fills it from the _Cols record,
' runs it and returns a Boolean. On failure the message goes both to Save_Msg and to _MsgError.
' Reads put their rows into _Data; ListKey also copies the first row back into _Cols through
' Record_Load. Callers therefore set Col before a write and read Col after ListKey.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TClientexUsuario
    Inherits TManagerTable

    ''' <summary>
    ''' One record serves as the input for every write and as the output of ListKey; the Col
    ''' property lets a caller replace it entirely.
    ''' </summary>
    Private _Cols As New TRegClientexUsuario

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegClientexUsuario
        Get
            Return _Cols
        End Get
        Set(value As TRegClientexUsuario)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Works as an upsert keyed on Usuario_Id: it first updates every row of that user with the
    ''' current Emp_Id, Cliente_Id and time, and inserts only when no row was touched. Example: user
    ''' 7 has no row, so the update affects 0 rows and the insert branch runs.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Oupdate As New TUpdate(_Transaccion.Conexion)

            Oupdate.Table = "Cliente_x_Usuario"
            Oupdate.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            Oupdate.SetValue("Cliente_Id", New TValue(_Cols.Cliente_Id))
            Oupdate.SetValue("Ult_Fec_Acualizacion", New TValue(Now))

            Oupdate.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If Oupdate.Execute() Then

                ' Execute can succeed with zero rows affected, so the row count, not the Execute
                ' result, decides whether a new row is needed.
                If Oupdate.RowAfected > 0 Then
                    Insert = True
                Else
                    'Si no hubiera un registro de asignacion de clientes entonces hay que hacerle un registro nuevo

                    Dim Oinsert As New TInsert(_Transaccion.Conexion)
                    Oinsert.Table = "Cliente_x_Usuario"
                    Oinsert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                    Oinsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    Oinsert.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
                    Oinsert.Into("Ult_Fec_Acualizacion", New TValue(Now))

                    If Oinsert.Execute() Then
                        Insert = True
                    Else
                        Save_Msg(Me, Oinsert.MSG_Error, "Insert")
                        _MsgError = Oinsert.MSG_Error
                        Insert = False
                    End If
                End If

            Else
                ' A failed update is logged under "Update" even though the caller asked for
                ' Insert, and no insert is attempted.
                Save_Msg(Me, Oupdate.MSG_Error, "Update")
                _MsgError = Oupdate.MSG_Error
                Insert = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Insert = False
        End Try

    End Function

    ''' <summary>
    ''' No affected-row check here, so Modify returns True even when the user has no row; Insert
    ''' covers that case.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Oupdate As New TUpdate(_Transaccion.Conexion)

            Oupdate.Table = "Cliente_x_Usuario"

            Oupdate.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            Oupdate.SetValue("Cliente_Id", New TValue(_Cols.Cliente_Id))
            Oupdate.SetValue("Ult_Fec_Acualizacion", New TValue(Now))

            Oupdate.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If Oupdate.Execute Then
                Modify = True
            Else
                Save_Msg(Me, Oupdate.MSG_Error, "Update")
                _MsgError = Oupdate.MSG_Error
                Modify = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Modify = False
        End Try

    End Function

    ''' <summary>
    ''' Filters only on Usuario_Id, so every row of the user is deleted whatever its Emp_Id.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim Odelete As New TDelete(_Transaccion.Conexion)

            Odelete.Table = "Cliente_x_Usuario"

            Odelete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If Odelete.Execute Then
                Remove = True
            Else
                Save_Msg(Me, Odelete.MSG_Error, "Remove")
                _MsgError = Odelete.MSG_Error
                Remove = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Remove = False
        End Try

    End Function

    ''' <summary>
    ''' Filters on both Emp_Id and Usuario_Id, so the user's rows under other companies are meant to
    ''' survive.
    ''' </summary>
    Public Function Remove2() As Boolean
        Try

            Dim Odelete As New TDelete(_Transaccion.Conexion)

            Odelete.Table = "Cliente_x_Usuario"

            Odelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Odelete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If Odelete.Execute Then
                Remove2 = True
            Else
                Save_Msg(Me, Odelete.MSG_Error, "Remove")
                _MsgError = Odelete.MSG_Error
                Remove2 = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Remove2 = False
        End Try

    End Function

    ''' <summary>
    ''' Joins Cliente on Emp_Id and Cliente_Id to get Cliente_Nombre, so a link whose client is
    ''' missing from Cliente is not returned. When several rows match, only the first one is loaded
    ''' into _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim OQuery As New TQuery(_Transaccion.Conexion)

            OQuery.Selected(New TField("A", "Usuario_Id"))
            OQuery.Selected(New TField("A", "Emp_Id"))
            OQuery.Selected(New TField("A", "Cliente_Id"))
            OQuery.Selected(New TField("B", "Cliente_Nombre"))
            OQuery.Selected(New TField("A", "Ult_Fec_Acualizacion"))

            OQuery.From(New TFrom("Cliente_x_Usuario", "A", True))
            OQuery.From(New TFrom("Cliente", "B", True))

            OQuery.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            OQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            OQuery.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))

            If OQuery.Open Then
                If OQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(OQuery.Data)
                    Record_Load()
                    ListKey = True
                Else 'Entra a la logica siguiente cuando no hay datos
                    ' An empty result returns False like an error does; _Eof being True and _Cols
                    ' being reset tell the two cases apart.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Save_Msg(Me, OQuery.MSG_Error, "ListKey")
                _MsgError = OQuery.MSG_Error
                ListKey = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            ListKey = False
        End Try

    End Function

    ''' <summary>
    ''' Param is not used and there is no Where, so every row of the table is read, without
    ''' Cliente_Nombre. _Cols is reset rather than loaded, so callers read the rows from _Data.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim OQuery As New TQuery(_Transaccion.Conexion)

            OQuery.Selected(New TField("A", "Usuario_Id"))
            OQuery.Selected(New TField("A", "Emp_Id"))
            OQuery.Selected(New TField("A", "Cliente_Id"))
            OQuery.Selected(New TField("A", "Ult_Fec_Acualizacion"))

            OQuery.From(New TFrom("Cliente_x_Usuario", "A", True))

            If OQuery.Open Then
                ' Unlike ListKey, an empty result still returns True, with _Eof set to True.
                _Eof = (OQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(OQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                List = True
            Else
                Save_Msg(Me, OQuery.MSG_Error, "List")
                _MsgError = OQuery.MSG_Error
                List = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Reads row 0 of the first table and expects a Cliente_Nombre column. Only the ListKey query
    ''' supplies that column, so this fits ListKey's result and not List's.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Usuario_Id = CInt(.Item("Usuario_Id"))
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Cliente_Id = CLng(.Item("Cliente_Id"))
            _Cols.Cliente_Nombre = CStr(.Item("Cliente_Nombre"))
            ' The stored column Ult_Fec_Acualizacion maps to the record's Fec_Acualizacion
            ' property.
            _Cols.Fec_Acualizacion = CDate(.Item("Ult_Fec_Acualizacion"))

        End With

    End Sub

    ''' <summary>
    ''' Returns a fixed 1. The shown writes take their key from _Cols.Usuario_Id and never call
    ''' this.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
