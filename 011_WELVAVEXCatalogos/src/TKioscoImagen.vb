' Reads and writes rows of the Kiosco_Imagenes table through the connection of the inherited
' transaction, using the _Cols record both as input for Insert, Modify, Remove and the keyed
' queries and as the place where ListKey and Obtener_Ultimo_Registro leave their result. Each
' public operation builds a TInsert, TUpdate, TDelete or TQuery on _Transaccion.Conexion. On
' failure it logs with Save_Msg, stores the text in _MsgError and returns False instead of
' throwing. Query results are put into _Data after Clear, and Record_Load copies the first row
' into _Cols, so it only fits tables with the unaliased column names that ListKey selects.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TKioscoImagen
    Inherits TManagerTable

    ''' <summary>
    ''' One record shared by every method; set its Kiosco_Id, Imagen_Id and other fields before
    ''' calling Insert, Modify, Remove, ListKey or Lista_ImagenesxKiosco.
    ''' </summary>
    Private _Cols As New TRegKioscoImagen
    Public Property Col() As TRegKioscoImagen
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegKioscoImagen)
            ' Later calls read and write whatever record is assigned here, including the
            ' Initialize and Record_Load calls made by the list methods.
            _Cols = Value
        End Set
    End Property

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Function Insert() As Boolean

        Try
            Dim existeImgFondo As Boolean = False
            ' Only the FONDO1 usage is checked for duplicates. With Imagen_Uso = "FONDO1" and
            ' Kiosco_Id = 5, an existing FONDO1 row for kiosco 5 makes Insert return False, while
            ' any other usage is inserted even if equal rows already exist.
            If _Cols.Imagen_Uso = "FONDO1" Then
                existeImgFondo = ExisteImagenFondo(_Cols.Imagen_Uso, _Cols.Kiosco_Id)
            End If
            If existeImgFondo Then
                _MsgError = "Ya existe una imagen de Fondo registrada."
                Return False
            End If
            ' Imagen_Id is not given in the insert, and the timestamp written from Now is the
            ' column Obtener_Ultimo_Registro later sorts on.
            Dim Query As New TInsert(_Transaccion.Conexion)
            With Query
                .Table = "Kiosco_Imagenes"
                .Into("Kiosco_Id", New TValue(_Cols.Kiosco_Id))
                .Into("Imagen_Path", New TValue(_Cols.Path))
                .Into("Imagen_Activa", New TValue(_Cols.Activa))
                .Into("Imagen_Uso", New TValue(_Cols.Imagen_Uso))
                .Into("Imagen_Fec_Actualizacion", New TValue(Now))
                If .Execute = False Then
                    Save_Msg(Me, Query.MSG_Error, "Insert")
                    _MsgError = Query.MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            ' Also catches the exception that ExisteImagenFondo rethrows, so a failed duplicate
            ' check ends as False with its message.
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns True when the kiosco already has at least one row with this Imagen_Uso. If the query
    ''' fails the reason is left in _MsgError and thrown, so Insert does not add the image unchecked.
    ''' </summary>
    Public Function ExisteImagenFondo(pImagen_Uso As String, pKiosco_Id As Integer) As Boolean
        Dim BanderaBoton As Boolean = False
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("K", "Imagen_Id"))
                .Selected(New TField("K", "Imagen_Path"))
                .From(New TFrom("Kiosco_Imagenes", "K", True))
                .Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(pKiosco_Id))
                .Where(New TField("Imagen_Uso"), OperadoresFiltros.Igual, New TValue(pImagen_Uso))
            End With
            If Query.Open Then
                If Query.Data.Rows.Count > 0 Then
                    BanderaBoton = True
                End If
            Else
                ' Turning a failed Open into an exception sends it through the same Catch, which
                ' logs, stores the message and rethrows to Insert.
                Throw New Exception(Query.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Throw
        End Try
        Return BanderaBoton
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Query As New TUpdate(_Transaccion.Conexion)
            With Query
                .Table = "Kiosco_Imagenes"
                ' Only the active flag and the timestamp change; path and usage stay as inserted.
                ' Both Kiosco_Id and Imagen_Id must match, so a row of another kiosco with the
                ' same Imagen_Id is left alone.
                .SetValue("Imagen_Activa", New TValue(_Cols.Activa))
                .SetValue("Imagen_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Id))
                .Where(New TField("Imagen_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Imagen_Id))
                If .Execute = False Then
                    Save_Msg(Me, Query.MSG_Error, "Update")
                    _MsgError = Query.MSG_Error
                    Return False
                End If
            End With

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean

        Try

            Dim Query As New TDelete(_Transaccion.Conexion)

            With Query
                .Table = "Kiosco_Imagenes"
                ' Deletes by both keys. Success depends only on Execute, and a True result falls
                ' through to the Return after the Try block.
                .Where(New TField("Imagen_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Imagen_Id))
                .Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Id))
                If .Execute = False Then
                    Save_Msg(Me, Query.MSG_Error, "Remove")
                    _MsgError = Query.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Loads one image by Kiosco_Id and Imagen_Id. The selected columns keep their table names
    ''' because Record_Load reads them by exactly those names.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("A", "Imagen_Id"))
                .Selected(New TField("A", "Kiosco_Id"))
                .Selected(New TField("A", "Imagen_Path"))
                .Selected(New TField("A", "Imagen_Activa"))
                .Selected(New TField("A", "Imagen_Uso"))
                .From(New TFrom("Kiosco_Imagenes", "A", True))
                'Filtra por el parámetro id
                .Where(New TField("A", "Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Id))
                .Where(New TField("A", "Imagen_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Imagen_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(Query.Data)
                        Record_Load()
                        Return True
                    Else
                        ' On no match _Eof is set and _Cols is reset, so values from an earlier
                        ' load do not stay in the record.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If

                Else
                    Save_Msg(Me, Query.MSG_Error, "ListKey")
                    _MsgError = Query.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the images of the kiosco given in Param.Id, not _Cols, with columns aliased Id, Path,
    ''' Activa and Uso. Record_Load is not called because it expects the unaliased names, and _Cols
    ''' is reset after loading.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean


        Try

            Dim Query As New TQuery(_Transaccion.Conexion)


            With Query
                .Selected(New TField("A", "Imagen_Id", "Id"))
                .Selected(New TField("A", "Imagen_Path", "Path"))
                .Selected(New TField("A", "Imagen_Activa", "Activa"))
                .Selected(New TField("A", "Imagen_Uso", "Uso"))
                .From(New TFrom("Kiosco_Imagenes", "A", True))

                .Where(New TField("A", "Kiosco_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                If .Open Then
                    If .RowCount > 0 Then
                        ' Clear first so the new table is Tables(0). An empty result still returns
                        ' True.
                        Clear()
                        _Data.Tables.Add(Query.Data)
                        _MsgError = ""

                        _Cols.Initialize()
                    End If
                    Return True
                Else
                    Save_Msg(Me, Query.MSG_Error, "List")
                    _MsgError = Query.MSG_Error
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
    ''' Finds the path of the kiosco image updated most recently. The Top 1 text inside the field
    ''' name, together with descending order on Imagen_Fec_Actualizacion, yields a single row.
    ''' </summary>
    Public Function Obtener_Ultimo_Registro(Param As TRegKioscoImagen) As Boolean

        Try

            Dim RegImg As New TRegKioscoImagen

            Dim Query As New TQuery(_Transaccion.Conexion)

            With Query
                .Selected(New TField("", "Top 1 Imagen_Path", "Path"))
                .From(New TFrom("Kiosco_Imagenes", "A", True))

                .Where(New TField("A", "Kiosco_Id"), OperadoresFiltros.Igual, New TValue(Param.Kiosco_Id))
                .OrdenBy("", "Imagen_Fec_Actualizacion", TipoOrden.Descendente)


                If .Open Then
                    If .RowCount > 0 Then

                        ' _Cols is replaced by a new record holding only Path, and its other
                        ' fields keep whatever TRegKioscoImagen starts with. With no rows, _Cols
                        ' is left unchanged and True is still returned.
                        RegImg = (From Fila In Query.Data.Rows
                                   Select New TRegKioscoImagen With {
                                     .Path = Fila("Path")
                                    }).FirstOrDefault

                        _Cols = RegImg
                        _MsgError = ""
                    End If
                    Return True
                Else
                    Save_Msg(Me, Query.MSG_Error, "List")
                    _MsgError = Query.MSG_Error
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
    ''' Uses the same aliased columns as List but filters by _Cols.Kiosco_Id. Unlike List, an empty
    ''' result returns False with _Eof set and _Cols reset.
    ''' </summary>
    Public Function Lista_ImagenesxKiosco() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("A", "Imagen_Id", "Id"))
                .Selected(New TField("A", "Imagen_Path", "Path"))
                .Selected(New TField("A", "Imagen_Activa", "Activa"))
                .Selected(New TField("A", "Imagen_Uso", "Uso"))
                .From(New TFrom("Kiosco_Imagenes", "A", True))
                .Where(New TField("A", "Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        Clear()
                        _Data.Tables.Add(Query.Data)
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If

                Else
                    Save_Msg(Me, Query.MSG_Error, "ListKey")
                    _MsgError = Query.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        ' Reads Rows(0) of Tables(0), so callers must first make sure the loaded table has at
        ' least one row with the unaliased column names, as ListKey does.
        With _Data.Tables(0).Rows(0)
            _Cols.Kiosco_Id = .Item("Kiosco_Id")
            _Cols.Imagen_Id = .Item("Imagen_Id")
            _Cols.Path = .Item("Imagen_Path")
            _Cols.Activa = .Item("Imagen_Activa")
            _Cols.Imagen_Uso = .Item("Imagen_Uso")
        End With

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
