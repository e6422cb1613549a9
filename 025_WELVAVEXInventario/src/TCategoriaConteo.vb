' Stores and reads inventory counts grouped by article category. Each count is a header row in
' INV_Categoria_Conteo_Encabezado plus numbered detail rows in INV_Categoria_Conteo_Detalle, keyed
' by company, branch, warehouse and count id. Callers fill Col with key values, and for saving
' also with header fields and a Detalle DataSet, then call an operation. Insert and Modify write
' header and detail inside one transaction and roll back if either step fails. ListKey loads the
' header into Col and the detail lines into Col.Detalle, using the column names InsertarDetalle
' reads back, so a loaded count can be edited and saved again.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad

Public Class TCategoriaConteo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Serves both as input and output: its key fields supply the WHERE values for every query
    ''' here, and ListKey overwrites it with the loaded record. List and ListaXFechas reset it with
    ''' Initialize after reading.
    ''' </summary>
    Private _Cols As New TRegCategoriaConteo
    Private _ColsDetalle As New TRegConteoProductoDetalle

    ''' <summary>
    ''' The base class is built from this connection; every query below runs on
    ''' _Transaccion.Conexion, which the base provides.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "HERENCIA"
    ''' <summary>
    ''' Set replaces the whole record object, so a caller can hand over a fully prepared record,
    ''' including its Detalle DataSet, before calling Insert or Modify.
    ''' </summary>
    Public Property Col() As TRegCategoriaConteo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCategoriaConteo)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Header goes first because InsertarEncabezado assigns Categoria_Conteo_id through
    ''' GetNext_Identity, and InsertarDetalle stamps that id on every detail row. For example, if
    ''' the next id is 42, all detail rows get count id 42 and Detalle_Id 1, 2, 3 and so on.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            _Transaccion.BeginTransaction()


            If Not InsertarEncabezado() Then
                ' The helpers return False rather than throw, so their _MsgError text is rethrown
                ' here to reach the single rollback path below.
                Throw New Exception(_MsgError)
            End If

            If Not InsertarDetalle() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()


            Return True
        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message


            ' Rolling back undoes the header when the detail fails, so no header is left without
            ' lines. An empty or missing Detalle also lands here, because InsertarDetalle returns
            ' False with "No hay detalle".
            _Transaccion.RollBack()

            Return False

        End Try
    End Function
    ''' <summary>
    ''' Updates the header, then replaces all detail rows by deleting and reinserting them. Both
    ''' steps share one transaction, so a failed reinsert restores the old lines.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Not Modificar_Encabezado() Then

                Throw New Exception(_MsgError)

            End If

            If Not Modificar_Detalle() Then

                Throw New Exception(_MsgError)

            End If
            _Transaccion.Commit()


            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message


            _Transaccion.RollBack()


            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes only the header row matching the four key values in Col. It runs on the connection
    ''' without opening its own transaction.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim _Datos As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            With _Datos

                .Table = "INV_Categoria_Conteo_Encabezado"

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                .Where(New TField("Categoria_Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Conteo_id))


                If .Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Datos.MSG_Error, "Remove")
                    _MsgError = _Datos.MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads a single count by its four keys. Bodega is joined through the WHERE equalities, so a
    ''' count whose warehouse row is missing is not found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Datos As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Dim _Usuario As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)

            With _Datos
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Bodega_id"))
                .Selected(New TField("C", "Bodega_Nombre"))
                .Selected(New TField("A", "Categoria_Conteo_id"))
                .Selected(New TField("A", "Categoria_Conteo_Comentario"))
                .Selected(New TField("A", "Categoria_Conteo_Fecha"))
                .Selected(New TField("A", "Categoria_Conteo_Estado"))
                .Selected(New TField("A", "Categoria_Conteo_Fecha_Aplica"))
                .Selected(New TField("A", "Usuario_Id"))
                ' Selected as an empty constant column so the row has a slot for the user name.
                ' That slot is filled below from a separate user lookup.
                .Selected(New TValue("", "Usuario_Nombre"))
                .Selected(New TField("A", "Categoria_Conteo_Usuario_Aplica"))

                .From(New TFrom("INV_Categoria_Conteo_Encabezado", "A", True))
                .From(New TFrom("Bodega", "C", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                .Where(New TField("A", "Categoria_Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Conteo_id))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("C", "Bodega_Id"))

                If .Open Then
                    If .RowCount > 0 Then

                        ' For an applied count ("AP"), the name shown is the user who applied it;
                        ' otherwise it is the user who created or last modified it. If the user
                        ' lookup fails, the name stays empty and loading continues.
                        If _Datos.Data.Rows(0).Item("Categoria_Conteo_Estado") = "AP" Then
                            _Usuario.Col.Usuario_Id = _Datos.Data.Rows(0).Item("Categoria_Conteo_Usuario_Aplica")

                            If _Usuario.ListKey Then
                                _Datos.Data.Rows(0).Item("Usuario_Nombre") = _Usuario.Col.Nombre
                            End If
                        Else
                            _Usuario.Col.Usuario_Id = _Datos.Data.Rows(0).Item("Usuario_Id")

                            If _Usuario.ListKey Then
                                _Datos.Data.Rows(0).Item("Usuario_Nombre") = _Usuario.Col.Nombre
                            End If
                        End If

                        ' Order matters: Clear empties _Data, the result becomes table 0 for
                        ' Record_Load to read, and only then is the detail fetched with the keys
                        ' Record_Load just copied into _Cols.
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)

                        Record_Load()

                        ' The overall result depends on the detail query, so a header that loads
                        ' with a failing detail query still returns False.
                        Return Determinar_Detalle()

                    Else
                        _Eof = True
                        _MsgError = "No hay datos"

                        ' Resets Col so stale values from an earlier record are not mistaken for a
                        ' hit.
                        _Cols.Initialize()

                        Return False
                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Datos.MSG_Error, "ListKey")
                    _MsgError = _Datos.MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns header rows filtered by the same four keys taken from Col, without the warehouse and
    ''' user names that ListKey adds.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _Datos As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            With _Datos

                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Bodega_id"))
                .Selected(New TField("A", "Categoria_Conteo_id"))
                .Selected(New TField("A", "Categoria_Conteo_Comentario"))
                .Selected(New TField("A", "Categoria_Conteo_Fecha"))
                .Selected(New TField("A", "Categoria_Conteo_Estado"))
                .Selected(New TField("A", "Categoria_Conteo_Fecha_Aplica"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Categoria_Conteo_Usuario_Aplica"))

                .From(New TFrom("INV_Categoria_Conteo_Encabezado", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                .Where(New TField("A", "Categoria_Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Conteo_id))


                If .Open Then

                    ' Unlike ListKey, an empty result is still success: it returns True with _Eof
                    ' set instead of failing.
                    _Eof = .RowCount <= 0

                    Clear()

                    _Data.Tables.Add(.Data)

                    _MsgError = ""

                    ' Clearing Col after the query means the key values used as filters are lost,
                    ' so callers must set them again before the next call.
                    _Cols.Initialize()

                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Datos.MSG_Error, "List")
                    _MsgError = _Datos.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable header fields of the row matching the four keys.
    ''' Categoria_Conteo_Fecha is restamped with the current time on every modify.
    ''' </summary>
    Private Function Modificar_Encabezado() As Boolean
        Try
            Dim _Datos As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            With _Datos

                .Table = "INV_Categoria_Conteo_Encabezado"

                .SetValue("Categoria_Conteo_Comentario", New TValue(_Cols.Conteo_Comentario))
                .SetValue("Categoria_Conteo_Estado", New TValue(_Cols.Conteo_Estado))
                .SetValue("Categoria_Conteo_Fecha", New TValue(Now))
                .SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))

                ' A zero user id leaves the stored applying user untouched rather than overwriting
                ' it with 0.
                If _Cols.Conteo_Usuario_Aplica <> 0 Then
                    .SetValue("Categoria_Conteo_Usuario_Aplica", New TValue(_Cols.Conteo_Usuario_Aplica))
                End If

                ' The apply date is set whenever the state sent is "AP", so modifying an already
                ' applied count stamps the date again. For example, a count applied Monday and
                ' saved again Tuesday in state "AP" shows Tuesday.
                If _Cols.Conteo_Estado = "AP" Then
                    .SetValue("Categoria_Conteo_Fecha_Aplica", New TValue(Now))
                End If

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                .Where(New TField("Categoria_Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Conteo_id))

                If .Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Datos.MSG_Error, "Update")
                    _MsgError = _Datos.MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Detail is not updated row by row. Every existing line is deleted and the current Col.Detalle
    ''' is inserted again, renumbering Detalle_Id from 1. An empty Detalle makes InsertarDetalle
    ''' fail, which makes Modify roll back.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try

            If Borrar_Detalle() Then
                Return InsertarDetalle()
            Else
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes every detail line of the count identified by the four keys in Col, ahead of the
    ''' reinsert in Modificar_Detalle.
    ''' </summary>
    Private Function Borrar_Detalle() As Boolean
        Try
            Dim _Datos As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            With _Datos

                .Table = "INV_Categoria_Conteo_Detalle"

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                .Where(New TField("Categoria_Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Conteo_id))

                If .Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Datos.MSG_Error, "Borrar_Detalle")
                    _MsgError = _Datos.MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fetches the count's lines joined to Categoria_Articulo for the category name and sorts them
    ''' by that name. It has no Try block, so a thrown error propagates to ListKey's handler.
    ''' </summary>
    Protected Function Determinar_Detalle() As Boolean
        Dim _Datos As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)


        With _Datos

            .Selected(New TField("A", "Emp_id"))
            .Selected(New TField("A", "Suc_id"))
            .Selected(New TField("A", "Bodega_id"))
            .Selected(New TField("A", "Categoria_Conteo_id"))
            .Selected(New TField("A", "Detalle_Id"))
            .Selected(New TField("A", "Categoria_Id"))
            .Selected(New TField("B", "Categoria_Nombre"))
            ' The aliases Conteo_Existencia, Conteo_Cantidad, Conteo_Diferencia and
            ' Conteo_Observaciones are the column names InsertarDetalle reads. This lets a loaded
            ' detail table be saved back unchanged.
            .Selected(New TField("A", "Detalle_Conteo_Existencia", "Conteo_Existencia"))
            .Selected(New TField("A", "Detalle_Conteo_Cantidad", "Conteo_Cantidad"))
            .Selected(New TField("A", "Detalle_Conteo_Diferencia", "Conteo_Diferencia"))
            .Selected(New TField("A", "Detalle_Observaciones", "Conteo_Observaciones"))

            .From(New TFrom("Categoria_Articulo", "B", True))
            .From(New TFrom("INV_Categoria_Conteo_Detalle", "A", True))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            .Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            .Where(New TField("A", "Categoria_Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Conteo_id))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B", "Categoria_Id"))

            .OrdenBy(New TField("B", "Categoria_Nombre"), TipoOrden.Ascendente)

            If .Open Then

                ' Reuses the caller's DataSet if present but drops its old tables, so Col.Detalle
                ' holds only this count's lines afterwards.
                If _Cols.Detalle Is Nothing Then _Cols.Detalle = New DataSet

                _Cols.Detalle.Tables.Clear()
                _Cols.Detalle.Tables.Add(.Data)

                Return True

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Datos.MSG_Error, "Determinar_Detalle")
                _MsgError = _Datos.MSG_Error
                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' Must run before InsertarDetalle: it writes the new id into _Cols.Categoria_Conteo_id, which
    ''' the detail rows copy. The apply user and apply date are not written here;
    ''' Modificar_Encabezado sets them later.
    ''' </summary>
    Protected Function InsertarEncabezado() As Boolean
        Try
            Dim _Datos As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            ' GetNext_Identity throws on query failure; the Catch below turns that into False with
            ' the message in _MsgError.
            _Cols.Categoria_Conteo_id = GetNext_Identity()

            With _Datos

                .Table = "INV_Categoria_Conteo_Encabezado"

                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Suc_id", New TValue(_Cols.Suc_id))
                .Into("Bodega_id", New TValue(_Cols.Bodega_id))
                .Into("Categoria_Conteo_id", New TValue(_Cols.Categoria_Conteo_id))
                .Into("Categoria_Conteo_Comentario", New TValue(_Cols.Conteo_Comentario))
                .Into("Categoria_Conteo_Fecha", New TValue(Now))
                .Into("Categoria_Conteo_Estado", New TValue(_Cols.Conteo_Estado))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))

                If .Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Datos.MSG_Error, "InsertarEncabezado")
                    _MsgError = _Datos.MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "InsertarEncabezado")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row per line of Col.Detalle, numbering Detalle_Id consecutively from 1 in the
    ''' order the rows appear. It stops at the first failed insert, and the caller's transaction
    ''' rollback removes any rows already written.
    ''' </summary>
    Private Function InsertarDetalle() As Boolean
        Try

            If Not IsNothing(_Cols.Detalle) Then
                If _Cols.Detalle.Tables(0).Rows.Count > 0 Then
                    Dim _Datos As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                    Dim _Renglon As DataRow = Nothing

                    Dim _Consecutivo As Integer = 1

                    ' Rows are read from the table named "Detalle", while the emptiness check
                    ' above looks at the first table.
                    For Each _Renglon In _Cols.Detalle.Tables("Detalle").Rows

                        With _Datos

                            .Table = "INV_Categoria_Conteo_Detalle"

                            .Into("Emp_id", New TValue(_Cols.Emp_id))
                            .Into("Suc_id", New TValue(_Cols.Suc_id))
                            .Into("Bodega_id", New TValue(_Cols.Bodega_id))
                            .Into("Categoria_Conteo_id", New TValue(_Cols.Categoria_Conteo_id))
                            .Into("Detalle_Id", New TValue(_Consecutivo))
                            .Into("Categoria_Id", New TValue(_Renglon("Categoria_Id")))
                            .Into("Detalle_Conteo_Existencia", New TValue(_Renglon("Conteo_Existencia")))
                            .Into("Detalle_Conteo_Cantidad", New TValue(_Renglon("Conteo_Cantidad")))
                            .Into("Detalle_Conteo_Diferencia", New TValue(_Renglon("Conteo_Diferencia")))
                            ' Accepts the observations column under either name. Rows built by
                            ' Determinar_Detalle carry the alias Conteo_Observaciones, while other
                            ' callers may use Detalle_Observaciones.
                            .Into("Detalle_Observaciones", New TValue(_Renglon(If(_Renglon.Table.Columns.Contains("Detalle_Observaciones"), "Detalle_Observaciones", "Conteo_Observaciones"))))

                            If .Execute Then
                                ' Resets the shared insert builder so the next row starts fresh.
                                ' The counter then advances, giving rows 1, 2, 3 and so on.
                                .Clear()
                                _Consecutivo += 1
                            Else
                                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Datos.MSG_Error, "InsertarDetalle")
                                _MsgError = _Datos.MSG_Error
                                Return False
                            End If
                        End With
                    Next

                    Return True

                Else
                    _MsgError = "No hay detalle"
                    Return False
                End If
            Else
                _MsgError = "No hay detalle"
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of _Data table 0 into _Cols field by field. It needs the columns ListKey
    ''' selects, including Bodega_Nombre and Usuario_Nombre, which List's result does not have.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Bodega_id = .Item("Bodega_id")
            _Cols.Bodega_Nombre = .Item("Bodega_Nombre")
            _Cols.Categoria_Conteo_id = .Item("Categoria_Conteo_id")
            _Cols.Conteo_Comentario = .Item("Categoria_Conteo_Comentario")
            _Cols.Conteo_Fecha = .Item("Categoria_Conteo_Fecha")
            _Cols.Conteo_Estado = .Item("Categoria_Conteo_Estado")
            _Cols.Conteo_Fecha_Aplica = .Item("Categoria_Conteo_Fecha_Aplica")
            _Cols.Usuario_Id = .Item("Usuario_Id")
            _Cols.Usuario_Nombre = .Item("Usuario_Nombre")
            _Cols.Conteo_Usuario_Aplica = .Item("Categoria_Conteo_Usuario_Aplica")
        End With
    End Sub
    ''' <summary>
    ''' The next id is the highest Categoria_Conteo_id for the company and branch, plus 1. It is not
    ''' counted per warehouse. For example, if the highest is 41, the next id is 42. With no counts
    ''' yet, MAX is null and 1 is returned.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim _Datos As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        With _Datos
            .Selected(New TMax(New TField("A", "Categoria_Conteo_id"), "Maximo"))

            .From(New TFrom("Inv_Categoria_Conteo_Encabezado", "A", True))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

            If .Open Then

                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' Throwing instead of returning 0 prevents a header from being written with an
                ' invalid id. InsertarEncabezado catches this.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function
#End Region
    ''' <summary>
    ''' Lists counts of the company and branch in Col within a date range, with warehouse names,
    ''' sorted by warehouse name and then count id. It returns the id as "Id" and the date as
    ''' "Fecha".
    ''' </summary>
    Public Function ListaXFechas(pTipo As String, pFechaDesde As Date, pFechaHasta As Date) As Boolean
        Try
            Dim _Datos As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With _Datos
                .Selected(New TField("A", "Bodega_id"))
                .Selected(New TField("B", "Bodega_Nombre"))
                .Selected(New TField("A", "Categoria_Conteo_id", "Id"))
                .Selected(New TField("A", "Categoria_Conteo_Fecha", "Fecha"))
                .Selected(New TField("A", "Categoria_Conteo_Estado"))

                .From(New TFrom("Bodega", "B", True))
                .From(New TFrom("Inv_Categoria_Conteo_Encabezado", "A", True))

                .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

                ' "TO" means no state filter; any other value must match Categoria_Conteo_Estado
                ' exactly, e.g. "AP" for applied counts.
                If pTipo <> "TO" Then
                    .Where(New TField("A", "Categoria_Conteo_Estado"), OperadoresFiltros.Igual, New TValue(pTipo))
                End If

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
                .Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TField("B", "Bodega_id"))


                ' Both bounds are inclusive and compare full date-times, because
                ' Categoria_Conteo_Fecha is stored with Now. For example, with pFechaHasta at
                ' midnight of a day, a count saved at 15:00 that day is not returned.
                .Where(New TField("A", "Categoria_Conteo_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
                .Where(New TField("A", "Categoria_Conteo_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFechaHasta))

                .OrdenBy("B", "Bodega_Nombre", TipoOrden.Ascendente)
                .OrdenBy("A", "Categoria_Conteo_id", TipoOrden.Ascendente)

                If .Open Then
                    ' Success does not depend on row count here: _Eof is set False even when
                    ' nothing matches, so callers should check the rows of _Data.
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Datos.MSG_Error, "ListaXFechas")
                    _MsgError = _Datos.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
