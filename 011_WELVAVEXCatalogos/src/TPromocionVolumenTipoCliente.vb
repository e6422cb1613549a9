' Reads and writes rows of the Promocion_Volumen_Tipo_Cliente table, each identified by company,
' promotion and customer type, by building TInsert, TUpdate, TDelete and TQuery statements on the
' connection of the inherited transaction. The current record lives in _Cols: Insert, Modify,
' Remove, ListKey and List take their key values from it, and ListKey refills it from the loaded
' row through Record_Load. Insertar_Lista_TipoCliente syncs a caller's list against the table by
' checking each item's existence, then inserting or removing it through the same single-record
' methods. Public methods report failure by returning False or Nothing, and their catch blocks
' store the exception message in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TPromocionVolumenTipoCliente
    Inherits TManagerTable
    ''' <summary>
    ''' Current record shared by every method here; the Col setter and Insertar_Lista_TipoCliente
    ''' replace the reference rather than copying values into it.
    ''' </summary>
    Private _Cols As New TRegPromocionVolumenTipoCliente
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegPromocionVolumenTipoCliente
        Get
            Return _Cols
        End Get
        Set(value As TRegPromocionVolumenTipoCliente)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Writes the three key columns and the active flag from _Cols, and stamps the update date with
    ''' the local clock (Now); Consecutivo is not written by this insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(Me._Transaccion.Conexion)

            Sql.Table = "Promocion_Volumen_Tipo_Cliente"

            Sql.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
            Sql.Into("Promocion_Id", New TValue(Me._Cols.Promocion_Id))
            Sql.Into("Tipo_Cliente_Id", New TValue(Me._Cols.Tipo_Cliente))
            Sql.Into("Promocion_Activo", New TValue(Me._Cols.Activo))
            Sql.Into("Promocion_Fec_Actualizacion", New TValue(Now))

            If Sql.Execute() Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Insert")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the active flag and the timestamp; the three key values act purely as the
    ''' filter, so editing a key in _Cols targets a different row instead of renaming this one.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(Me._Transaccion.Conexion)

            Sql.Table = "Promocion_Volumen_Tipo_Cliente"

            Sql.SetValue("Promocion_Activo", New TValue(Me._Cols.Activo))
            Sql.SetValue("Promocion_Fec_Actualizacion", New TValue(Now))
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Promocion_Id))
            Sql.Where(New TField("Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo_Cliente))

            If Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Modify")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' Reloads _Cols from the stored row so that the Consecutivo logged below comes from
            ' the database; the return value is ignored, and when no row matches, _Cols is reset
            ' by Initialize before the filter below reads its keys.
            Me.ListKey()

            Dim Sql As New TDelete(Me._Transaccion.Conexion)

            Sql.Table = "Promocion_Volumen_Tipo_Cliente"
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Promocion_Id))
            Sql.Where(New TField("Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo_Cliente))

            If Sql.Execute Then
                ' The deletion log entry is written only when a row was actually deleted; a delete
                ' that matches nothing still returns True.
                If Sql.RowAfected > 0 Then
                    Dim _Tabla_Bitacora As New TBitTablaBorrar(Me._Transaccion.Conexion)
                    _Tabla_Bitacora.Col.Tabla_Nombre = "Promocion_Volumen_Tipo_Cliente"
                    _Tabla_Bitacora.Col.Consecutivo = Me._Cols.Consecutivo
                    If Not _Tabla_Bitacora.Insert Then
                        ' Throwing sends control to the catch, so Remove returns False with the
                        ' log's message even though the delete statement has already executed on
                        ' the connection.
                        Throw New Exception(_Tabla_Bitacora.MSG_Error)
                    End If
                End If
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Remove")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the row matching all three keys, including Consecutivo, replaces _Data with the result
    ''' and copies the first row into _Cols; an empty result sets _Eof, stores "No hay datos" and
    ''' clears _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Promocion_Id"))
            Sql.Selected(New TField("A", "Tipo_Cliente_Id"))
            Sql.Selected(New TField("A", "Promocion_Activo"))
            Sql.Selected(New TField("A", "Consecutivo"))

            Sql.From(New TFrom("Promocion_Volumen_Tipo_Cliente", "A", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Promocion_Id))
            Sql.Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo_Cliente))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Sql.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Param is not used; the filter is the current key in _Cols. Unlike ListKey, an empty result
    ''' still returns True with _Eof set, and _Cols is cleared afterwards, so the rows are available
    ''' only in _Data.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Promocion_Id"))
            Sql.Selected(New TField("A", "Tipo_Cliente_Id"))

            Sql.From(New TFrom("Promocion_Volumen_Tipo_Cliente", "A", True))

            Sql.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Promocion_Id))
            Sql.Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo_Cliente))

            If Sql.Open Then
                ' Only the key columns are selected here, so Record_Load cannot be run on this
                ' data because it also reads Promocion_Activo and Consecutivo.
                Me._Eof = (Sql.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Filters on Param.Empresa and Param.Id only, returning one new record per customer type of
    ''' that promotion; the result is an empty list when no rows match, and Nothing when the query
    ''' fails or throws.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegPromocionVolumenTipoCliente)
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Dim ListaDtosTipoCliente As New List(Of TRegPromocionVolumenTipoCliente)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Promocion_Id"))
            Sql.Selected(New TField("A", "Tipo_Cliente_Id"))
            Sql.Selected(New TField("A", "Promocion_Activo"))

            Sql.From(New TFrom("Promocion_Volumen_Tipo_Cliente", "A", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If Sql.Open Then
                If Sql.RowCount <= 0 Then
                    Return ListaDtosTipoCliente
                End If
                ' DataRow name lookup falls back to case-insensitive matching, so "Emp_ID" finds
                ' the selected Emp_Id column.
                ListaDtosTipoCliente = (From A In Sql.Data.Rows Select New TRegPromocionVolumenTipoCliente With {.Emp_Id = A("Emp_ID"), .Promocion_Id = A("Promocion_Id"), _
                        .Tipo_Cliente = A("Tipo_Cliente_Id"), .Activo = A("Promocion_Activo")}).ToList()
                Return ListaDtosTipoCliente
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Existence check used by the list sync: True only when the query opens and returns at least
    ''' one row; a failed query or an exception also gives False, which looks the same as "not
    ''' found", and no message is stored.
    ''' </summary>
    Private Function ListDetalle_TipoCliente(ByVal pEmpresaId As Int64, ByVal pDescuentoId As Int64, ByVal pTipoCliente As Int64) As Boolean
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)


            Sql.Selected(New TField("A", "Promocion_Id"))
            Sql.Selected(New TField("A", "Tipo_Cliente_Id"))
            Sql.Selected(New TField("A", "Promocion_Fec_Actualizacion"))

            Sql.From(New TFrom("Promocion_Volumen_Tipo_Cliente", "A", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            Sql.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(pDescuentoId))
            Sql.Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(pTipoCliente))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Per item: active and absent is inserted, inactive and present is removed, and the other two
    ''' cases are left alone. For example, items (type 3, active) and (type 5, inactive) against a
    ''' table holding only type 5 insert type 3 and delete type 5. The loop stops at the first
    ''' failure, and changes made for earlier items are not undone here.
    ''' </summary>
    Public Function Insertar_Lista_TipoCliente(ByVal pListaTipo As List(Of TRegPromocionVolumenTipoCliente)) As Boolean
        Try
            For Each item In pListaTipo
                If Not ListDetalle_TipoCliente(item.Emp_Id, item.Promocion_Id, item.Tipo_Cliente) Then
                    If item.Activo Then
                        Me._Cols = item
                        If Not Me.Insert Then
                            Throw New Exception(Me._MsgError)
                        End If
                    End If
                Else
                    If Not item.Activo Then
                        ' _Cols now refers to the caller's list item, so the ListKey call inside
                        ' Remove overwrites that item's fields, Activo included, with the stored
                        ' values.
                        Me._Cols = item
                        If Not Me.Remove() Then
                            Throw New Exception(Me._MsgError)
                        End If
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of the first table in _Data and assumes all five columns are
    ''' present; a missing column throws, and ListKey's catch handles it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Promocion_Id = .Item("Promocion_Id")
            Me._Cols.Tipo_Cliente = .Item("Tipo_Cliente_Id")
            Me._Cols.Activo = .Item("Promocion_Activo")
            Me._Cols.Consecutivo = .Item("Consecutivo")
        End With
    End Sub
    ''' <summary>
    ''' Returns the constant 1 on every call; no method in this class calls it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64
        Return 1
    End Function
End Class
