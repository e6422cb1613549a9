' Manages the Articulo_Imagenes rows of an article (insert, update, delete, single-row load and
' list), and builds a product view for one branch from general data, taxes, images, stock,
' suggestions and discounts. Most methods read their keys from the shared _Cols record, and all of
' them run their SQL builders on _Transaccion.Conexion. Results land in _Cols, in named tables
' added to _Data, or in returned lists, while a failure usually yields False or Nothing with the
' text left in _MsgError. Determina_Equivalente maps an incoming article code to its stored
' article before the read queries filter by it. Consultar_Articulo calls its loaders in a fixed
' order and stops at the first one that fails.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TArticuloImagen
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. It supplies the values and keys for Insert, Modify, Remove and the image
    ''' queries, and receives the row that ListKey loads. It is reset through Initialize when a
    ''' lookup finds nothing.
    ''' </summary>
    Private _Cols As New TRegArticuloImagen

#Region " Constructores "
    ''' <summary>
    ''' Takes the connection for the base manager. Every command built below is created on
    ''' _Transaccion.Conexion, so they all share that connection.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

    ''' <summary>
    ''' Replacing the record changes the keys that every later call in this class uses, because none
    ''' of them takes its own copy.
    ''' </summary>
    Public Property Col() As TRegArticuloImagen
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegArticuloImagen)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Needs _Cols filled with Emp_Id, Articulo_Id, Path and Principal. It runs three statements on
    ''' one connection: the insert, the identity read, and an update that puts the id into the
    ''' stored path. The method returns True only when all three succeed. On success,
    ''' _Cols.Imagen_Id and _Cols.Path match the stored row.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim cmdInsert As New TInsert(_Transaccion.Conexion)

            cmdInsert.Table = "Articulo_Imagenes"

            cmdInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            cmdInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            cmdInsert.Into("Imagen_Path", New TValue(_Cols.Path))
            cmdInsert.Into("Imagen_Principal", New TValue(_Cols.Principal))
            ' The update time comes from the client clock (Now), not from the database.
            cmdInsert.Into("Imagen_Fec_Actualizacion", New TValue(Now))

            If cmdInsert.Execute Then

                Dim cmdSelect As New TQuery(_Transaccion.Conexion)

                ' @@IDENTITY returns the last identity this connection generated. Imagen_Id
                ' comes from here rather than from GetNext_Identity.
                cmdSelect.Selected(New TField("@@IDENTITY"))

                If cmdSelect.Open Then

                    ' The first cell of the single-row result is converted to Long. A result with
                    ' no rows would throw, and the catch block below turns that into False.
                    _Cols.Imagen_Id = CLng(cmdSelect.Data.Rows(0).Item(0))

                Else

                    MENSAJES.Metodos.Save_Msg(Me, cmdSelect.MSG_Error, "Insert")

                    _MsgError = cmdSelect.MSG_Error

                    Return False

                End If

                ' Inserts the id before the file extension. For example, "foto.jpg" with
                ' Imagen_Id 42 becomes "foto--42.jpg". A name with no extension keeps its
                ' original text.
                Dim lExtension As String = IO.Path.GetExtension(_Cols.Path)

                If lExtension.Length > 0 Then

                    ' Only the file name part of the stored text changes. For example,
                    ' "img/a.b/foto.png" with Imagen_Id 7 becomes "img/a.b/foto--7.png", because
                    ' GetExtension only looks at the last segment.
                    _Cols.Path = String.Concat(_Cols.Path.Substring(0, _Cols.Path.Length - lExtension.Length), "--", _Cols.Imagen_Id.ToString(), lExtension)

                End If

                ' This update runs even when the path had no extension, and then it writes back
                ' the same text. After it, the row and _Cols.Path hold the same value.
                Dim cmdUpdate As New TUpdate(_Transaccion.Conexion)

                cmdUpdate.Table = "Articulo_Imagenes"

                cmdUpdate.SetValue("Imagen_Path", New TValue(_Cols.Path))

                cmdUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                cmdUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                ' All three key columns are used, so only the row just inserted is touched.
                cmdUpdate.Where(New TField("Imagen_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Imagen_Id))

                If cmdUpdate.Execute() Then

                    Return True

                Else

                    MENSAJES.Metodos.Save_Msg(Me, cmdUpdate.MSG_Error, "Insert")

                    _MsgError = cmdUpdate.MSG_Error

                    Return False

                End If

            Else

                MENSAJES.Metodos.Save_Msg(Me, cmdInsert.MSG_Error, "Insert")

                _MsgError = cmdInsert.MSG_Error

                Return False

            End If

        Catch ex As Exception

            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")

            _MsgError = ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Rewrites path, principal flag and update time of the row with the full key (Emp_Id,
    ''' Articulo_Id, Imagen_Id). Setting Principal here touches only this row.
    ''' Actualizar_Imagen_Principal is the method that clears the flag on the article's other
    ''' images.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim cmdModify As New TUpdate(_Transaccion.Conexion)

            cmdModify.Table = "Articulo_Imagenes"

            cmdModify.SetValue("Imagen_Path", New TValue(_Cols.Path))
            cmdModify.SetValue("Imagen_Principal", New TValue(_Cols.Principal))
            cmdModify.SetValue("Imagen_Fec_Actualizacion", New TValue(Now))

            cmdModify.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmdModify.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            ' If no row matches the key, the result depends on how TUpdate.Execute reports zero
            ' affected rows, so a wrong Imagen_Id is not caught here.
            cmdModify.Where(New TField("Imagen_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Imagen_Id))

            If cmdModify.Execute Then

                Return True

            Else

                MENSAJES.Metodos.Save_Msg(Me, cmdModify.MSG_Error, "Update")

                _MsgError = cmdModify.MSG_Error

                Return False

            End If

        Catch ex As Exception

            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")

            _MsgError = ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes by Emp_Id, Articulo_Id and Imagen_Path, not by Imagen_Id. Every row of the article
    ''' with that exact path is removed. Insert writes the id into the path, so such paths usually
    ''' differ from image to image.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try

            Dim cmdDelete As New TDelete(_Transaccion.Conexion)

            cmdDelete.Table = "Articulo_Imagenes"


            cmdDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmdDelete.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            cmdDelete.Where(New TField("Imagen_Path"), OperadoresFiltros.Igual, New TValue(_Cols.Path))

            ' A failing Establecer_Imagen_Principal makes Remove return False even though the
            ' delete already ran. Whether the delete is undone depends on how the caller handles
            ' _Transaccion.
            If cmdDelete.Execute Then

                ' After a delete, if no remaining image of the article is principal, another
                ' one gets the flag. The result of that step is what Remove returns.
                Return Establecer_Imagen_Principal()

            Else

                MENSAJES.Metodos.Save_Msg(Me, cmdDelete.MSG_Error, "Remove")

                _MsgError = cmdDelete.MSG_Error

                Return False

            End If

        Catch ex As Exception

            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")

            _MsgError = ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Loads one image by its full key into _Cols. It returns True and sets _Eof False when found.
    ''' It returns False, sets _Eof True and resets _Cols when the key matches nothing.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim cmdSelect As TQuery

            cmdSelect = New TQuery(_Transaccion.Conexion)

            cmdSelect.Selected(New TField("A", "Emp_Id"))
            cmdSelect.Selected(New TField("A", "Articulo_Id"))
            cmdSelect.Selected(New TField("A", "Imagen_Id"))
            cmdSelect.Selected(New TField("A", "Imagen_Path"))
            cmdSelect.Selected(New TField("A", "Imagen_Principal"))

            cmdSelect.From(New TFrom("Articulo_Imagenes", "A", True))

            cmdSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmdSelect.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            cmdSelect.Where(New TField("A", "Imagen_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Imagen_Id))

            If cmdSelect.Open Then

                If cmdSelect.RowCount > 0 Then

                    _Eof = False

                    Clear()

                    ' Record_Load reads row 0 of table 0 in _Data. This load relies on the table
                    ' added here being in that position after Clear().
                    _Data.Tables.Add(cmdSelect.Data)

                    Record_Load()

                    Return True

                Else

                    _Eof = True

                    _MsgError = "No hay datos"

                    _Cols.Initialize()

                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, cmdSelect.MSG_Error)
                _MsgError = cmdSelect.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists Id, Path and Principal of every image of Param.Articulo, after mapping the code
    ''' through Determina_Equivalente, so an equivalent code lists the images of the stored article.
    ''' The result is added to _Data only when it has rows. An empty result still returns True, so
    ''' the caller must check for the table.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim cmdSelect As TQuery

            cmdSelect = New TQuery(_Transaccion.Conexion)

            cmdSelect.Selected(New TField("A", "Imagen_Id", "Id"))
            cmdSelect.Selected(New TField("A", "Imagen_Path", "Path"))
            cmdSelect.Selected(New TField("A", "Imagen_Principal", "Principal"))

            cmdSelect.From(New TFrom("Articulo_Imagenes", "A", True))

            cmdSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Determina_Equivalente runs its own queries before this one. If it fails, it returns
            ' Param.Articulo unchanged and this query still runs.
            cmdSelect.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))

            If cmdSelect.Open Then

                If cmdSelect.RowCount > 0 Then
                    _Data.Tables.Add(cmdSelect.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                End If

                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, cmdSelect.MSG_Error, "List")
                _MsgError = cmdSelect.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes the image whose path equals _Cols.Path the only principal image of the article. The
    ''' order matters: all other paths are cleared first, then this one is set. If the path matches
    ''' no row, the second update sets nothing, and the article is left with no principal image.
    ''' </summary>
    Public Function Actualizar_Imagen_Principal() As Boolean
        Try

            Dim cmdUpdate As New TUpdate(_Transaccion.Conexion)

            cmdUpdate.Table = "Articulo_Imagenes"
            cmdUpdate.SetValue("Imagen_Principal", New TValue(False))
            cmdUpdate.SetValue("Imagen_Fec_Actualizacion", New TValue(Now))

            cmdUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmdUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            cmdUpdate.Where(New TField("Imagen_Path"), OperadoresFiltros.Diferente, New TValue(_Cols.Path))

            If cmdUpdate.Execute Then

                ' The same TUpdate object is reused. Clear resets table, values and filters so the
                ' second statement does not inherit the first one's Diferente filter.
                cmdUpdate.Clear()

                cmdUpdate.Table = "Articulo_Imagenes"
                cmdUpdate.SetValue("Imagen_Principal", New TValue(True))
                cmdUpdate.SetValue("Imagen_Fec_Actualizacion", New TValue(Now))

                cmdUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                cmdUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                cmdUpdate.Where(New TField("Imagen_Path"), OperadoresFiltros.Igual, New TValue(_Cols.Path))

                If cmdUpdate.Execute() Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, cmdUpdate.MSG_Error, "Update")
                    _MsgError = cmdUpdate.MSG_Error
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, cmdUpdate.MSG_Error, "Update")
                _MsgError = cmdUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Unlike the other error paths in this method, an exception is only stored in
            ' _MsgError and not passed to Save_Msg.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the full product view for branch pSuc_Id in _Data. The steps run in this order: table
    ''' "General", then "General_Hijo" for the code in Articulo_Codigo_Hijo, then "Descuentos_Hijo"
    ''' when that child row exists, then at least one image, then "Existencias", "Sugeridos" and
    ''' finally "Descuentos". The first failing step returns False.
    ''' </summary>
    Public Function Consultar_Articulo(ByVal pSuc_Id As Integer) As Boolean
        Try
            ' _Data.Clear runs before the loaders add their tables by name, and the later steps
            ' look these tables up by those names.
            _Data.Clear()

            If Obtener_Informacion_General(pSuc_Id, _Cols.Articulo_Id, False) Then
                If _Data.Tables(0).Rows.Count > 0 Then
                    ' The child code is read from the General row just loaded and is itself passed
                    ' through Determina_Equivalente inside Obtener_Informacion_General. An empty
                    ' child result still counts as success, which is why the next line checks for
                    ' rows before loading child discounts.
                    If Obtener_Informacion_General(pSuc_Id, CType(_Data.Tables("General").Rows(0).Item("Articulo_Codigo_Hijo"), String), True) Then
                        If _Data.Tables("General_Hijo").Rows.Count > 0 Then
                            If Not Obtener_Descuentos(_Cols.Emp_Id, pSuc_Id, True, _Data.Tables("General_Hijo").Rows(0)) Then
                                Return False
                            End If
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If


            ' An article with no images stops the view here and returns False. The image list
            ' itself is not stored in _Data.
            If Obtener_Lista_Imagenes.Count >= 1 Then

                If Obtener_Existencias() Then
                    If Obtener_Sugeridos() Then
                        If Obtener_Descuentos(_Cols.Emp_Id, pSuc_Id, False, _Data.Tables("General").Rows(0)) Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Else
                Return False
            End If


        Catch ex As Exception
            ' The catch block only stores the message. With no Return after it, the function ends
            ' with the default Boolean value, False.
            _MsgError = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into a fresh _Cols. Each column is
    ''' converted directly, so a DBNull in any of them throws an InvalidCastException to the caller.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim dr As DataRow
        _Cols.Initialize()
        dr = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CInt(dr.Item("Emp_Id"))
        _Cols.Articulo_Id = CType(dr.Item("Articulo_Id"), String)
        _Cols.Imagen_Id = CType(dr.Item("Imagen_Id"), Long)
        _Cols.Path = CType(dr.Item("Imagen_Path"), String)
        _Cols.Principal = CType(dr.Item("Imagen_Principal"), Boolean)
        dr = Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Maps an article code to a stored article id. It first looks for a row in
    ''' Articulo_Equivalente whose Equivalente_Id equals pArt_id. Next it tries Dum14 by Dum_Id.
    ''' Otherwise it returns pArt_id unchanged. For example, if Articulo_Equivalente maps "B" to
    ''' "A", then "B" returns "A", and a code found in neither table comes back as it was.
    ''' </summary>
    Public Function Determina_Equivalente(pEmp_id As Integer, pArt_id As String) As String
        Try

            Dim _Select As New TQuery(_Transaccion.Conexion)

            _Select.Selected(New TField("A", "Articulo_Id"))

            _Select.From(New TFrom("Articulo_Equivalente", "A", True))

            _Select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _Select.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            ' When a lookup fails, the input code is returned rather than an error value, so
            ' callers always get a usable code and must read _MsgError to tell a failure from "no
            ' equivalent".
            If _Select.Open() Then
                If _Select.RowCount > 0 Then
                    ' Only the first row is used when several rows match.
                    Return CStr(_Select.Data.Rows(0)("Articulo_Id"))
                Else
                    ' The query object is reset and rebuilt for the second table, so no select or
                    ' filter from the first lookup carries over.
                    _Select.Clear()

                    _Select.Selected(New TField("A", "Articulo_Id"))

                    _Select.From(New TFrom("Dum14", "A", True))

                    _Select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    _Select.Where(New TField("A", "Dum_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))


                    If _Select.Open() Then
                        If _Select.RowCount > 0 Then
                            Return CStr(_Select.Data.Rows(0)("Articulo_Id"))
                        Else
                            Return pArt_id
                        End If
                    Else
                        MENSAJES.Metodos.Save_Msg(Me, _Select.MSG_Error, "Determina_Equivalente")
                        _MsgError = _Select.MSG_Error
                        Return pArt_id
                    End If
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Select.MSG_Error, "Determina_Equivalente")
                _MsgError = _Select.MSG_Error
                Return pArt_id
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return pArt_id
        End Try
    End Function

#Region " Metodos Privados "


    ''' <summary>
    ''' Loads one row of general data for pArticulo in branch pSuc_Id into a table named "General"
    ''' or "General_Hijo", depending on pHijo. All joins are equality filters in the WHERE clause,
    ''' so a missing category, subcategory, department, house, brand, type or branch price row makes
    ''' the whole result empty.
    ''' </summary>
    Private Function Obtener_Informacion_General(ByVal pSuc_Id As Integer, ByVal pArticulo As String, ByVal pHijo As Boolean) As Boolean
        Try
            Dim cmdQuery As New TQuery(_Transaccion.Conexion)

            Dim lIdEquivalente As String

            ' Both queries below filter by the resolved id, so the stored Articulo_Id can differ
            ' from the code passed in.
            lIdEquivalente = Determina_Equivalente(_Cols.Emp_Id, pArticulo)

            cmdQuery.Selected(New TField("A", "Articulo_Id"))
            cmdQuery.Selected(New TField("A", "Articulo_Nombre"))
            cmdQuery.Selected(New TField("A", "Categoria_Id"))
            cmdQuery.Selected(New TField("A", "Depto_Id"))
            cmdQuery.Selected(New TField("A", "Articulo_Codigo_Hijo"))
            cmdQuery.Selected(New TField("A", "Articulo_Factor_Unitario"))

            cmdQuery.Selected(New TField("B", "Categoria_Nombre"))

            cmdQuery.Selected(New TField("C", "Subcategoria_Nombre"))

            cmdQuery.Selected(New TField("D", "Depto_Nombre"))

            cmdQuery.Selected(New TField("S", "Casa_Nombre"))

            cmdQuery.Selected(New TField("T", "Tipo_Articulo_Nombre"))

            cmdQuery.Selected(New TField("M", "Marca_Nombre"))

            cmdQuery.Selected(New TField("E", "AxS_Porc_Impuesto"))
            cmdQuery.Selected(New TField("E", "AxS_Precio1"))
            cmdQuery.Selected(New TField("E", "AxS_Precio2"))
            cmdQuery.Selected(New TField("E", "AxS_Precio3"))
            cmdQuery.Selected(New TField("E", "AxS_Precio4"))
            cmdQuery.Selected(New TField("E", "AxS_Precio5"))
            cmdQuery.Selected(New TField("E", "AxS_Precio6"))
            cmdQuery.Selected(New TField("E", "AxS_Costo_Actual"))


            cmdQuery.From(New TFrom("Articulo", "A", True))
            cmdQuery.From(New TFrom("Categoria_Articulo", "B", True))
            cmdQuery.From(New TFrom("Subcategoria_Articulo", "C", True))
            cmdQuery.From(New TFrom("Departamento", "D", True))
            cmdQuery.From(New TFrom("Articulo_x_Sucursal", "E", True))
            cmdQuery.From(New TFrom("Casa", "S", True))
            cmdQuery.From(New TFrom("Marca", "M", True))
            cmdQuery.From(New TFrom("Tipo_Articulo", "T", True))


            cmdQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmdQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(lIdEquivalente))

            cmdQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cmdQuery.Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A", "Categoria_Id"))

            cmdQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cmdQuery.Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A", "Categoria_Id"))
            cmdQuery.Where(New TField("C", "Subcategoria_Id"), OperadoresFiltros.Igual, New TField("A", "Subcategoria_Id"))

            cmdQuery.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cmdQuery.Where(New TField("D", "Depto_Id"), OperadoresFiltros.Igual, New TField("A", "Depto_Id"))

            cmdQuery.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' Only the price and cost row of the requested branch is joined, which makes the AxS_*
            ' columns branch-specific.
            cmdQuery.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            cmdQuery.Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            cmdQuery.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cmdQuery.Where(New TField("S", "Casa_Id"), OperadoresFiltros.Igual, New TField("A", "Casa_Id"))
            cmdQuery.Where(New TField("M", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cmdQuery.Where(New TField("M", "Marca_Id"), OperadoresFiltros.Igual, New TField("A", "Marca_Id"))
            cmdQuery.Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cmdQuery.Where(New TField("T", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Tipo_Articulo_Id"))

            If cmdQuery.Open() Then

                If cmdQuery.RowCount > 0 Then

                    If pHijo Then
                        cmdQuery.Data.TableName = "General_Hijo"
                    Else
                        cmdQuery.Data.TableName = "General"
                    End If

                    ' A copy is stored because cmdQuery is cleared and reused for the tax query
                    ' right after. The copy keeps the stored table separate from the query's own
                    ' Data.
                    _Data.Tables.Add(cmdQuery.Data.Copy)

                    cmdQuery.Clear()

                    ' Adds up the branch tax percentages of every tax linked to the article that
                    ' applies to sales in pSuc_Id. For example, linked taxes of 13 and 2 give 15.
                    cmdQuery.Selected(New TSum(New TField("D", "Impuesto_Porcentaje"), "AxS_Porc_Impuesto"))

                    cmdQuery.From(New TFrom("Impuesto_Articulo", "C", True))
                    cmdQuery.From(New TFrom("Impuesto_Sucursal", "D", True))

                    cmdQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    cmdQuery.Where(New TField("C", "Impuesto_Id"), OperadoresFiltros.Mayor, New TValue(0))
                    cmdQuery.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(lIdEquivalente))

                    cmdQuery.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                    cmdQuery.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                    cmdQuery.Where(New TField("D", "Impuesto_id"), OperadoresFiltros.Igual, New TField("C", "Impuesto_id"))
                    ' Only taxes whose Impuesto_Aplica_Venta is 1 count toward the sum.
                    cmdQuery.Where(New TField("D", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))

                    If Not cmdQuery.Open() Then
                        _Eof = True
                        _MsgError = "No se pudo cargar el impuesto"
                        _Cols.Initialize()
                        Return False
                    End If

                    ' With no matching tax rows, SUM returns one row holding NULL. The per-branch
                    ' AxS_Porc_Impuesto from the first query is then kept. Otherwise the sum
                    ' overwrites it in the stored row.
                    If Not cmdQuery.Data.Rows(0).IsNull("AxS_Porc_Impuesto") Then

                        If pHijo Then
                            _Data.Tables("General_Hijo").Rows(0)("AxS_Porc_Impuesto") = cmdQuery.Data.Rows(0).Item("AxS_Porc_Impuesto")
                        Else
                            _Data.Tables("General").Rows(0)("AxS_Porc_Impuesto") = cmdQuery.Data.Rows(0).Item("AxS_Porc_Impuesto")

                        End If
                    End If

                    Return True
                Else
                    ' A missing child article is not an error: an empty "General_Hijo" table is
                    ' added so later code can read it by name. A missing main article fails the
                    ' call with "No hay datos".
                    If pHijo Then
                        cmdQuery.Data.TableName = "General_Hijo"
                        _Data.Tables.Add(cmdQuery.Data)

                        Return True
                    Else
                        _MsgError = "No hay datos"
                        Return False
                    End If

                End If

            Else
                _MsgError = cmdQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the images of _Cols.Articulo_Id, mapped through Determina_Equivalente, as records
    ''' holding only Imagen_Id, Path and Principal. Emp_Id and Articulo_Id are left unset. It
    ''' returns an empty list when there are no rows, and Nothing when the query or the conversion
    ''' fails.
    ''' </summary>
    Public Function Obtener_Lista_Imagenes() As List(Of TRegArticuloImagen)
        Try
            Dim cmdQuery As New TQuery(_Transaccion.Conexion)
            Dim lLstMensajes As New List(Of TRegArticuloImagen)


            cmdQuery.Selected(New TField("A", "Imagen_Id", "Id"))
            cmdQuery.Selected(New TField("A", "Imagen_Path", "Path"))
            cmdQuery.Selected(New TField("A", "Imagen_Principal", "Principal"))

            cmdQuery.From(New TFrom("Articulo_Imagenes", "A", True))

            cmdQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmdQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)))

            If cmdQuery.Open() Then


                ' The Object values in each row are assigned to the typed properties with
                ' late-bound conversion, so a DBNull in any of the three columns throws and lands
                ' in the catch block.
                lLstMensajes = (From A In cmdQuery.Data.Rows
                                  Select New TRegArticuloImagen With {
                                  .Imagen_Id = A("Id"),
                                  .Path = A("Path"),
                                  .Principal = A("Principal")}).ToList

            Else
                Throw New Exception(cmdQuery.MSG_Error)
            End If

            Return lLstMensajes

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads stock of the resolved article in the warehouse each branch stores as its
    ''' "Bodega_Facturacion" parameter, with the branch name. There is no branch filter, so one row
    ''' comes back per branch of the company that has the parameter and a stock row. The
    ''' "Existencias" table is added only when there are rows.
    ''' </summary>
    Private Function Obtener_Existencias() As Boolean
        Try
            Dim cmdQuery As New TQuery(_Transaccion.Conexion)

            cmdQuery.Selected(New TField("C", "Suc_Nombre"))
            cmdQuery.Selected(New TField("B", "AxB_Existencia"))


            cmdQuery.From(New TFrom("Parametro_Sucursal", "A", True))
            cmdQuery.From(New TFrom("Articulo_x_Bodega", "B", True))
            cmdQuery.From(New TFrom("Sucursal", "C", True))


            cmdQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmdQuery.Where(New TField("A", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_Facturacion"))

            cmdQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cmdQuery.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' Parametro_Valor holds the warehouse id, so the parameter row acts as the link
            ' between branch and warehouse.
            cmdQuery.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Parametro_Valor"))
            cmdQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)))

            cmdQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cmdQuery.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            If cmdQuery.Open Then


                If cmdQuery.RowCount > 0 Then
                    cmdQuery.Data.TableName = "Existencias"
                    _Data.Tables.Add(cmdQuery.Data)
                End If

                Return True

            Else
                _MsgError = cmdQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists the suggested substitutes of _Cols.Articulo_Id, using the code as given without
    ''' equivalence mapping, as one union of two queries. The first part returns substitutes with a
    ''' principal image and its path. The second returns substitutes without one, with "NA" in the
    ''' Imagen column. Every substitute in Articulo_Sugerido that has an Articulo_Info row appears
    ''' in one of the two parts.
    ''' </summary>
    Private Function Obtener_Sugeridos() As Boolean
        Try

            Dim _Union As New TUnion(_Transaccion.Conexion)

            Dim _Select As New TQuery(_Transaccion.Conexion)

            Dim _Select2 As New TQuery(_Transaccion.Conexion)

            Dim _SubQuery As New TExists(_Transaccion.Conexion)


            _Select.Selected(New TField("B", "Articulo_Id"))
            _Select.Selected(New TField("B", "Imagen_Path", "Imagen"))
            ' Nombre joins Articulo_Nombre and Articulo_Id with "-". For example, name "Jabon" and
            ' id "A1" give "Jabon-A1".
            _Select.Selected(New TConcat("C", "Articulo_Nombre", "C", "Articulo_Id", "Nombre", "-"))
            _Select.Selected(New TField("D", "Articulo_Sugerencia", "Sugerencia"))

            _Select.From(New TFrom("Articulo_Sugerido", "A", True))
            _Select.From(New TFrom("Articulo_Imagenes", "B", True))
            _Select.From(New TFrom("Articulo_Info", "C", True))
            _Select.From(New TFrom("Articulo", "D", True))

            _Select.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Select.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            _Select.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Select.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Sustituto_Id"))
            _Select.Where(New TField("B", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))



            _Select.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Select.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Sustituto_Id"))

            _Select.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' D is joined on the main article, not the substitute, so Sugerencia is the main
            ' article's Articulo_Sugerencia on every row.
            _Select.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' NOT EXISTS over the same principal-image conditions as the first query keeps the two
            ' union parts disjoint, so no substitute appears in both.
            _SubQuery.NotExits = True

            _SubQuery.From(New TFrom("Articulo_Imagenes", "B", True))
            _SubQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _SubQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Sustituto_Id"))
            _SubQuery.Where(New TField("B", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))

            _Select2.Selected(New TField("C", "Articulo_Id"))
            _Select2.Selected(New TValue("NA", "Imagen"))
            _Select2.Selected(New TConcat("C", "Articulo_Nombre", "C", "Articulo_Id", "Nombre", "-"))
            _Select2.Selected(New TField("D", "Articulo_Sugerencia", "Sugerencia"))

            _Select2.From(New TFrom("Articulo_Sugerido", "A", True))
            _Select2.From(New TFrom("Articulo_Info", "C", True))
            _Select2.From(New TFrom("Articulo", "D", True))

            _Select2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Select2.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            _Select2.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Select2.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Sustituto_Id"))

            _Select2.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Select2.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            _Select2.AndExits(_SubQuery)


            _Union.AddSql(_Select)
            _Union.AddSql(_Select2)


            If _Union.Open Then

                ' The "Sugeridos" table is added only when the union has rows, and an empty union
                ' still returns True.
                If _Union.RowCount > 0 Then
                    _Union.Data.TableName = "Sugeridos"
                    _Data.Tables.Add(_Union.Data)
                End If

                Return True

            Else
                _MsgError = _Union.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects the discounts that are active right now for branch pSuc_id and the article in pDr,
    ''' whether they apply through the article, its category, its department or any of its
    ''' suppliers. It expects pDr to have Articulo_Id, Categoria_Id and Depto_Id, as the General
    ''' rows do. The union is stored as "Descuentos_Hijo" or "Descuentos" even when empty.
    ''' </summary>
    Private Function Obtener_Descuentos(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, pHijo As Boolean, ByVal pDr As DataRow) As Boolean
        Try
            Dim lArticulo As String
            Dim lCategoria As Integer
            Dim lDepto As Integer


            lArticulo = CType(pDr("Articulo_Id"), String)
            lCategoria = CType(pDr("Categoria_Id"), Integer)
            lDepto = CType(pDr("Depto_Id"), Integer)

            Dim cmdUnion As New TUnion(_Transaccion.Conexion)

            Dim cmdSelect As New TQuery(_Transaccion.Conexion)

            cmdSelect.Selected(New TField("D", "Descuento_id"))
            cmdSelect.Selected(New TField("D", "Tipo_id"))
            cmdSelect.Selected(New TField("D", "Descuento_Nombre"))
            cmdSelect.Selected(New TField("D", "Descuento_Monto"))

            cmdSelect.From(New TFrom("Descuento_Venta", "D", True))
            cmdSelect.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
            cmdSelect.From(New TFrom("Descuento_Venta_Articulo", "A", True))

            cmdSelect.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            cmdSelect.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Mayor, New TValue(0))
            ' Active means four checks: today's date is within the start and end dates, the
            ' current time is within the start and end hours, and today's day flag is non-zero.
            ' The same filter block is repeated in all four queries.
            cmdSelect.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(Now)))
            cmdSelect.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
            cmdSelect.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(Now)))
            cmdSelect.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(Now)))
            ' DayOfWeek gives Sunday as 0 and Monday to Saturday as 1 to 6. Sunday is remapped to
            ' 7 so the day column numbers run from 1 to 7.
            cmdSelect.Where(New TField("D", CStr("Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek))), OperadoresFiltros.Diferente, New TValue(0))

            cmdSelect.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            cmdSelect.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            ' Each query also requires a Descuento_Venta_Sucursal row for the branch, so a
            ' discount not enabled in pSuc_id is never returned.
            cmdSelect.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))


            cmdSelect.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            cmdSelect.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
            cmdSelect.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(lArticulo))


            Dim cmdSelect1 As New TQuery(_Transaccion.Conexion)

            cmdSelect1.Selected(New TField("D", "Descuento_id"))
            cmdSelect1.Selected(New TField("D", "Tipo_id"))
            cmdSelect1.Selected(New TField("D", "Descuento_Nombre"))
            cmdSelect1.Selected(New TField("D", "Descuento_Monto"))

            cmdSelect1.From(New TFrom("Descuento_Venta", "D", True))
            cmdSelect1.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
            cmdSelect1.From(New TFrom("Descuento_Venta_Categoria", "A", True))

            cmdSelect1.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            cmdSelect1.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Mayor, New TValue(0))
            cmdSelect1.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(Now)))
            cmdSelect1.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
            cmdSelect1.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(Now)))
            cmdSelect1.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(Now)))
            cmdSelect1.Where(New TField("D", CStr("Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek))), OperadoresFiltros.Diferente, New TValue(0))

            cmdSelect1.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            cmdSelect1.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            cmdSelect1.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

            cmdSelect1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            cmdSelect1.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
            ' Category matches use Categoria_Id from pDr, so the child and main articles can get
            ' different discounts.
            cmdSelect1.Where(New TField("A", "Categoria_id"), OperadoresFiltros.Igual, New TValue(lCategoria))

            Dim cmdSelect2 As New TQuery(_Transaccion.Conexion)

            cmdSelect2.Selected(New TField("D", "Descuento_id"))
            cmdSelect2.Selected(New TField("D", "Tipo_id"))
            cmdSelect2.Selected(New TField("D", "Descuento_Nombre"))
            cmdSelect2.Selected(New TField("D", "Descuento_Monto"))

            cmdSelect2.From(New TFrom("Descuento_Venta", "D", True))
            cmdSelect2.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
            cmdSelect2.From(New TFrom("Descuento_Venta_Departamento", "A", True))

            cmdSelect2.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            cmdSelect2.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Mayor, New TValue(0))
            cmdSelect2.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(Now)))
            cmdSelect2.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
            cmdSelect2.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(Now)))
            cmdSelect2.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(Now)))
            cmdSelect2.Where(New TField("D", CStr("Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek))), OperadoresFiltros.Diferente, New TValue(0))

            cmdSelect2.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            cmdSelect2.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            cmdSelect2.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

            cmdSelect2.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            cmdSelect2.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
            cmdSelect2.Where(New TField("A", "Depto_id"), OperadoresFiltros.Igual, New TValue(lDepto))

            Dim cmdSelect3 As New TQuery(_Transaccion.Conexion)

            cmdSelect3.Selected(New TField("D", "Descuento_id"))
            cmdSelect3.Selected(New TField("D", "Tipo_id"))
            cmdSelect3.Selected(New TField("D", "Descuento_Nombre"))
            cmdSelect3.Selected(New TField("D", "Descuento_Monto"))

            cmdSelect3.From(New TFrom("Descuento_Venta", "D", True))
            cmdSelect3.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
            cmdSelect3.From(New TFrom("Descuento_Venta_Proveedor", "A", True))
            cmdSelect3.From(New TFrom("Articulo_X_Proveedor", "AXP", True))

            cmdSelect3.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            cmdSelect3.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Mayor, New TValue(0))
            cmdSelect3.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(Now)))
            cmdSelect3.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
            cmdSelect3.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(Now)))
            cmdSelect3.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(Now)))
            cmdSelect3.Where(New TField("D", CStr("Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek))), OperadoresFiltros.Diferente, New TValue(0))

            cmdSelect3.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            cmdSelect3.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            cmdSelect3.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

            cmdSelect3.Where(New TField("AXP", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            ' Supplier discounts go through Articulo_X_Proveedor: any supplier of the article with
            ' Prov_id above 0 that has a Descuento_Venta_Proveedor row for the discount matches.
            ' An article with several matching suppliers can return several rows.
            cmdSelect3.Where(New TField("AXP", "Articulo_id"), OperadoresFiltros.Igual, New TValue(lArticulo))
            cmdSelect3.Where(New TField("AXP", "Prov_id"), OperadoresFiltros.Mayor, New TValue(0))

            cmdSelect3.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            cmdSelect3.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
            cmdSelect3.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("AXP", "Prov_id"))


            Dim cmdCliente As New TCliente(_Transaccion.Conexion)

            cmdUnion.AddSql(cmdSelect)
            cmdUnion.AddSql(cmdSelect1)
            cmdUnion.AddSql(cmdSelect2)

            ' The descending order by Descuento_Monto is attached to the last query of the union.
            ' How TUnion places it in the final SQL decides whether it sorts the whole result.
            cmdSelect3.OrdenBy("", "Descuento_Monto", TipoOrden.Descendente)

            cmdUnion.AddSql(cmdSelect3)


            If cmdUnion.Open Then


                If pHijo Then
                    cmdUnion.Data.TableName = "Descuentos_Hijo"
                Else
                    cmdUnion.Data.TableName = "Descuentos"
                End If
                _Data.Tables.Add(cmdUnion.Data)

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' After a delete, gives the principal flag to the first image the query returns for the
    ''' article when none of its remaining images is principal. If the article has no images
    ''' left, or one is still principal, nothing is updated and it returns True.
    ''' </summary>
    Private Function Establecer_Imagen_Principal() As Boolean
        Try
            Dim lPrincipal As Integer = 0

            Dim cmdQuery As New TQuery(_Transaccion.Conexion)
            cmdQuery.Selected(New TField("Imagen_Id"))
            cmdQuery.Selected(New TField("Imagen_Principal"))
            cmdQuery.From(New TFrom("Articulo_Imagenes", True))
            cmdQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmdQuery.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If cmdQuery.Open Then
                If cmdQuery.RowCount > 0 Then
                    ' A NULL principal flag counts as not principal. One principal image among the
                    ' remaining rows is enough to leave everything unchanged.
                    If cmdQuery.Data.Rows.Cast(Of DataRow)().Any(Function(r) Not IsDBNull(r("Imagen_Principal")) AndAlso CBool(r("Imagen_Principal"))) Then
                        Return True
                    End If
                    ' The row used is whichever the query returns first. No order is requested, so
                    ' the choice depends on the database.
                    lPrincipal = cmdQuery.Data.Rows(0).Item("Imagen_Id")
                    Dim cmdUpdate As New TUpdate(_Transaccion.Conexion)
                    cmdUpdate.Table = "Articulo_Imagenes"
                    cmdUpdate.SetValue("Imagen_Principal", New TValue(True))
                    cmdUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    cmdQuery.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                    cmdUpdate.Where(New TField("Imagen_Id"), OperadoresFiltros.Igual, New TValue(lPrincipal))
                    If cmdUpdate.Execute Then
                        Return True
                    Else
                        _MsgError = cmdUpdate.MSG_Error
                        Return False
                    End If
                Else
                    Return True
                End If
            Else
                _MsgError = cmdQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns every image of company pEmp_Id across all its articles, with all five fields filled.
    ''' It gives an empty list when there are no rows, and Nothing when the query fails or a
    ''' conversion throws.
    ''' </summary>
    Public Function ArticuloImagen_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegArticuloImagen)
        Try
            Dim cmdSelect As New TQuery(_Transaccion.Conexion)
            Dim lLstArticulos As New List(Of TRegArticuloImagen)

            cmdSelect.Selected(New TField("A", "Emp_Id", "EmpId"))
            cmdSelect.Selected(New TField("A", "Articulo_Id", "ArticuloId"))
            cmdSelect.Selected(New TField("A", "Imagen_Id", "Id"))
            cmdSelect.Selected(New TField("A", "Imagen_Path", "Path"))
            cmdSelect.Selected(New TField("A", "Imagen_Principal", "Principal"))

            cmdSelect.From(New TFrom("Articulo_Imagenes", "A", True))
            ' The Emp_Id filter is unqualified, which works here because only table A is in the
            ' FROM list.
            cmdSelect.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If cmdSelect.Open Then
                If cmdSelect.RowCount > 0 Then

                    ' As in Obtener_Lista_Imagenes, a DBNull in any selected column throws during
                    ' conversion, and the whole call then returns Nothing.
                    lLstArticulos = (From A In cmdSelect.Data.Rows Select New TRegArticuloImagen With {
                                      .Emp_Id = A("EmpId"),
                                      .Articulo_Id = A("ArticuloId"),
                                      .Imagen_Id = A("Id"),
                                      .Path = A("Path"),
                                      .Principal = A("Principal")}).ToList

                End If
            Else
                lLstArticulos = Nothing
            End If

            Return lLstArticulos

        Catch ex As Exception

            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try
    End Function
End Class
