' Reads and writes rows of the Kiosco table for the one kiosk record held in Col, using the
' transaction connection from the TManagerTable base. Insert gives the record a new id from
' GetNext_Identity and stores its name, type id and a timestamp. Modify rewrites the name and
' timestamp of the row matching Col.Id. ListKey loads that row, joined to its type name, into
' _Data and then into Col through Record_Load. Eliminar deletes the rows keyed by Col.Id in four
' dependent tables and then the kiosk row. Failures come back as False or Nothing with the text in
' _MsgError, and most paths also log it through Save_Msg; the two list methods build new
' TRegKiosco objects and leave Col untouched.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TKiosco
    Inherits TManagerTable

    ''' <summary>
    ''' The current record that Insert, Modify, ListKey and every delete read or fill. Col.Id must
    ''' be set before Modify, ListKey or Eliminar, since each one filters on it. Setting Col
    ''' replaces the whole object these methods work on.
    ''' </summary>
    Private _Cols As New TRegKiosco
    Public Property Col As TRegKiosco
        Set(value As TRegKiosco)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Reads only the first row of table 0 in _Data. ListKey clears _Data and adds its query result
    ''' just before calling this, so that row is the loaded kiosk. Initialize runs first, so fields
    ''' not set here, such as Tipo_Id, keep the values it gives them. Kiosco_Id is read without a
    ''' DBNull check, while the name and the type name fall back to "" when null.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim L_Row As DataRow

        _Cols.Initialize()
        L_Row = _Data.Tables(0).Rows(0)
        _Cols.Id = L_Row.Item("Kiosco_Id")
        _Cols.Nombre = IIf(Not IsDBNull(L_Row.Item("Kiosco_Nombre")), L_Row.Item("Kiosco_Nombre"), "")
        _Cols.Tipo_Nombre = IIf(Not IsDBNull(L_Row.Item("Kiosco_Tipo_Nombre")), L_Row.Item("Kiosco_Tipo_Nombre"), "")
    End Sub

    ''' <summary>
    ''' The new id is written into _Cols.Id before the insert runs, so Col.Id holds the key even
    ''' when Execute then fails. Kiosco_Fecha_Ult_Actualizacion takes the local clock time from
    ''' Now(). If GetNext_Identity throws, the Catch below reports its message.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim L_Insert As New TInsert(_Transaccion.Conexion)

            L_Insert.Table = "Kiosco"

            _Cols.Id = GetNext_Identity()
            L_Insert.Into("Kiosco_Id", New TValue(_Cols.Id))
            L_Insert.Into("Kiosco_Nombre", New TValue(_Cols.Nombre))
            L_Insert.Into("Kiosco_Tipo_Id", New TValue(_Cols.Tipo_Id))
            L_Insert.Into("Kiosco_Fecha_Ult_Actualizacion", New TValue(Now()))

            If L_Insert.Execute Then
                Return True
            Else
                ' The error is logged with the operation name and also kept in _MsgError for the
                ' caller. The three private delete helpers below follow the same pattern.
                Save_Msg(Me, L_Insert.MSG_Error, "Insert")
                _MsgError = L_Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name and the update timestamp are written. A changed Tipo_Id in Col is not saved by
    ''' this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim L_Update As New TUpdate(_Transaccion.Conexion)

            L_Update.Table = "Kiosco"

            L_Update.SetValue("Kiosco_Nombre", New TValue(_Cols.Nombre))
            L_Update.SetValue("Kiosco_Fecha_Ult_Actualizacion", New TValue(Now()))

            L_Update.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))


            If L_Update.Execute Then
                Return True
            Else
                Save_Msg(Me, L_Update.MSG_Error, "Modify")
                _MsgError = L_Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim L_Query As New TQuery(_Transaccion.Conexion)
            ' An inner join, so a kiosk whose Kiosco_Tipo_Id has no matching Kiosco_Tipo row
            ' returns zero rows and ends in the "No hay datos" branch.
            Dim L_Join_Tipo As New TJoin(TTipoJoin.Inner, "Kiosco_Tipo", "KT", True)

            L_Join_Tipo.Where(New TField("KT", "Kiosco_Tipo_Id"), OperadoresFiltros.Igual, New TField("K", "Kiosco_Tipo_Id"))

            L_Query.Selected(New TField("K", "Kiosco_Id"))
            L_Query.Selected(New TField("K", "Kiosco_Nombre"))
            L_Query.Selected(New TField("KT", "Kiosco_Tipo_Nombre"))

            L_Query.From(New TFrom("Kiosco", "K", True))
            L_Query.From(L_Join_Tipo)

            L_Query.Where(New TField("K", "Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If L_Query.Open Then
                ' On success the previous _Data is cleared before the new table is added, so
                ' Record_Load reads this result. When no row matches, Col is reset and _Eof is
                ' set, but _Data is left as it was. Unlike the other methods, this one does not
                ' call Save_Msg on failure.
                If L_Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(L_Query.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = L_Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The next id is the table maximum plus one, e.g. ids 3 and 7 give 8. Gaps left by deleted
    ''' kiosks are not reused. An empty table (MAX is DBNull) gives 1; a failed query throws with
    ''' its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim L_Query As New TQuery(_Transaccion.Conexion)

        '--Para facilitar el manejo de identity se usara maximo y tabla.
        L_Query.Selected(New TMax(New TField("A", "Kiosco_Id"), "Maximo"))
        L_Query.From(New TFrom("Kiosco", "A", True))

        If L_Query.Open Then
            If IsDBNull(L_Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return L_Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(L_Query.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Returns every kiosk with only Id and Nombre filled and no filter applied. Unlike
    ''' Record_Load, no DBNull check is made on the name.
    ''' </summary>
    Public Function ListGeneralKiosco() As List(Of TRegKiosco)
        Try
            Dim L_Query As New TQuery(_Transaccion.Conexion)
            Dim r_List As New List(Of TRegKiosco)
            L_Query.Selected(New TField("A", "Kiosco_Id"))
            L_Query.Selected(New TField("A", "Kiosco_Nombre"))

            L_Query.From(New TFrom("Kiosco", "A", True))

            If L_Query.Open() Then
                ' DataRowCollection is not generic, so A is typed Object and A("Kiosco_Id") is
                ' resolved by late binding.
                r_List = (From A In L_Query.Data.Rows
                          Select New TRegKiosco With {
                         .Id = A("Kiosco_Id"),
                         .Nombre = A("Kiosco_Nombre")
                          }).ToList()
            Else
                ' Throwing inside the Try sends the query error to the Catch below, so it is
                ' logged and the method returns Nothing.
                Throw New Exception(L_Query.MSG_Error)
            End If
            Return r_List
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects all kiosks without any filter and fills four fields, including Tipo_Id and the last
    ''' update date. Zero rows give an empty list, while Nothing means the query failed or a row
    ''' could not be converted.
    ''' </summary>
    Public Function Obtener_Kiosco_x_Empresa() As List(Of TRegKiosco)
        Dim Lista As New List(Of TRegKiosco)
        Try
            Dim L_Query As New TQuery(_Transaccion.Conexion)

            L_Query.Selected(New TField("Kiosco_Id"))
            L_Query.Selected(New TField("Kiosco_Nombre"))
            L_Query.Selected(New TField("Kiosco_Tipo_Id"))
            L_Query.Selected(New TField("Kiosco_Fecha_Ult_Actualizacion"))

            L_Query.From(New TFrom("Kiosco", True))

            If L_Query.Open Then
                If L_Query.RowCount > 0 Then
                    For Each row As DataRow In L_Query.Data.Rows
                        Lista.Add(New TRegKiosco() With {
                                  .Id = row.Item("Kiosco_Id"),
                                  .Nombre = row.Item("Kiosco_Nombre"),
                                  .Tipo_Id = row.Item("Kiosco_Tipo_Id"),
                                  .Fec_Ult_Actualizacion = row.Item("Kiosco_Fecha_Ult_Actualizacion")})
                    Next
                End If
            Else
                Save_Msg(Me, L_Query.MSG_Error, "List")
                _MsgError = L_Query.MSG_Error
                Return Nothing
            End If
            Return Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Col.Id must hold the kiosk to remove. Col is not cleared after a successful delete.
    ''' </summary>
    Public Function Eliminar() As Boolean
        Try
            ' Parameter, image, full-screen video and branch rows keyed by this kiosk id are deleted
            ' before the kiosk row itself. The first failure stops the sequence, so the kiosk row is
            ' never removed while its dependent rows are still present. The inner message is
            ' rethrown, so it is logged twice: once by the helper and once here.
            If Not Eliminar_Parametro_Kiosco() Then Throw New Exception(_MsgError)
            If Not Eliminar_Kiosco_Imagenes() Then Throw New Exception(_MsgError)
            If Not Eliminar_Kiosco_Video_FS() Then Throw New Exception(_MsgError)
            If Not Eliminar_Kiosco_x_Sucursal() Then Throw New Exception(_MsgError)

            If Not Eliminar_Kiosco() Then Throw New Exception(_MsgError)

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Last step of Eliminar. Like the four helpers below, it runs a TDelete on a single table
    ''' filtered by Kiosco_Id = Col.Id.
    ''' </summary>
    Private Function Eliminar_Kiosco() As Boolean
        Try
            Dim L_Delete As New TDelete(_Transaccion.Conexion)

            L_Delete.Table = "Kiosco"

            L_Delete.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If L_Delete.Execute Then
                Return True
            Else
                ' All five delete helpers log under the same "Remove" label, so the log text does
                ' not show which table failed.
                Save_Msg(Me, L_Delete.MSG_Error, "Remove")
                _MsgError = L_Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' First step of Eliminar. It clears the kiosk's Parametro_Kiosco rows.
    ''' </summary>
    Private Function Eliminar_Parametro_Kiosco() As Boolean
        Try
            Dim L_Delete As New TDelete(_Transaccion.Conexion)

            L_Delete.Table = "Parametro_Kiosco"

            L_Delete.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If L_Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, L_Delete.MSG_Error, "Remove")
                _MsgError = L_Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Second step of Eliminar. It clears the kiosk's Kiosco_Imagenes rows.
    ''' </summary>
    Private Function Eliminar_Kiosco_Imagenes() As Boolean
        Try
            Dim L_Delete As New TDelete(_Transaccion.Conexion)

            L_Delete.Table = "Kiosco_Imagenes"

            L_Delete.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If L_Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, L_Delete.MSG_Error, "Remove")
                _MsgError = L_Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Third step of Eliminar. It clears the kiosk's Kiosco_Video_FS rows.
    ''' </summary>
    Private Function Eliminar_Kiosco_Video_FS() As Boolean
        Try
            Dim L_Delete As New TDelete(_Transaccion.Conexion)

            L_Delete.Table = "Kiosco_Video_FS"

            L_Delete.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If L_Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, L_Delete.MSG_Error, "Remove")
                _MsgError = L_Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fourth step of Eliminar. It removes the kiosk's Kiosco_x_Sucursal links, the last dependent
    ''' table before the kiosk row itself is deleted.
    ''' </summary>
    Private Function Eliminar_Kiosco_x_Sucursal() As Boolean
        Try
            Dim L_Delete As New TDelete(_Transaccion.Conexion)

            L_Delete.Table = "Kiosco_x_Sucursal"

            L_Delete.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If L_Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, L_Delete.MSG_Error, "Remove")
                _MsgError = L_Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
