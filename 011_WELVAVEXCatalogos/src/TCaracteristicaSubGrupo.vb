' Manages rows of the Caracteristica_SubGrupo table through TManagerTable, running every query on
' the connection held by _Transaccion. The current record lives in _Cols. Insert, Modify,
' Modify_Imagen and Remove write that record out. ListKey reads one row by _Cols.Id into _Data,
' and Record_Load copies it back into _Cols. Subir_Nivel and Bajar_Nivel reload the record, look
' up the neighbouring subgroup of the same group with ObtenerSubGrupoIdXOrden, and swap the two
' Orden values with two Modificar_Orden updates. Failures come back as False, 0 or Nothing with
' the text in _MsgError, and query errors and exceptions are also logged through Save_Msg.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TCaracteristicaSubGrupo
    Inherits TManagerTable

#Region "Overrides"
    ''' <summary>
    ''' Current record shared by all methods: the write methods read it and Record_Load fills it.
    ''' Replacing it through Col swaps the object the next call works on.
    ''' </summary>
    Dim _Cols As New TRegCaracteristicaSubGrupo

    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegCaracteristicaSubGrupo
        Get
            Return _Cols
        End Get
        Set(value As TRegCaracteristicaSubGrupo)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes _Cols as a new row without an Id column, then reads the generated key back into
    ''' _Cols.Id. Imagen is not written here; only Modify_Imagen sets it.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try
            Dim mQry As New AccesoDatos.TInsert(_Transaccion.Conexion)

            mQry.Table = "Caracteristica_SubGrupo"
            mQry.Into("CaracterGrupo_Id", New AccesoDatos.TValue(_Cols.CaracterGrupo_Id))
            mQry.Into("CaracterSubGrupo_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            mQry.Into("CaracterSubGrupo_Descripcion", New AccesoDatos.TValue(_Cols.Descripcion))
            mQry.Into("CaracterSubGrupo_ElegirMultiple", New AccesoDatos.TValue(_Cols.ElegirMultiple))
            mQry.Into("CaracterSubGrupo_Orden", New AccesoDatos.TValue(_Cols.Orden))
            mQry.Into("Usuario_Id", New AccesoDatos.TValue(_Cols.Usuario_Id))
            ' The timestamp comes from the application's clock, not the database's.
            mQry.Into("Fecha_Ultima_Actualizacion", New AccesoDatos.TValue(Now))
            If mQry.Execute Then
                Dim mQryId As New AccesoDatos.TQuery(_Transaccion.Conexion)
                ' @@IDENTITY gives the last identity generated in this session and is read on the
                ' same connection right after the insert. If this query does not open, Id keeps
                ' its previous value and Insert still returns True.
                mQryId.Selected(New AccesoDatos.TField("@@IDENTITY"))
                If mQryId.Open() Then
                    ' The single value returned by the identity query is in the first column of
                    ' the first row.
                    _Cols.Id = mQryId.Data.Rows(0).Item(0)
                End If

                Return True
            Else
                Save_Msg(Me, mQry.MSG_Error, "Insert")

                _MsgError = mQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates the row whose CaracterSubGrupo_Id equals _Cols.Id. CaracterGrupo_Id, Orden and
    ''' Imagen are left as they are; Orden changes only through Modificar_Orden and Imagen only
    ''' through Modify_Imagen.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim mQry As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            mQry.Table = "Caracteristica_SubGrupo"
            mQry.SetValue("CaracterSubGrupo_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            mQry.SetValue("CaracterSubGrupo_Descripcion", New AccesoDatos.TValue(_Cols.Descripcion))
            mQry.SetValue("CaracterSubGrupo_ElegirMultiple", New AccesoDatos.TValue(_Cols.ElegirMultiple))
            mQry.SetValue("Usuario_Id", New AccesoDatos.TValue(_Cols.Usuario_Id))
            mQry.SetValue("Fecha_Ultima_Actualizacion", New AccesoDatos.TValue(Now))
            mQry.Where(New AccesoDatos.TField("CaracterSubGrupo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))

            If mQry.Execute Then
                Return True
            Else
                Save_Msg(Me, mQry.MSG_Error, "Modify")

                _MsgError = mQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletion is refused while detail rows still point at this subgroup. The check uses
    ''' TCaracteristicaSubGrupoDetalle on the same connection with TParam.Ninguno, so only the
    ''' subgroup id restricts the search.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            'Buscar si no tiene detalles asociados
            Dim mDetalles As New TCaracteristicaSubGrupoDetalle(_Transaccion.Conexion)
            If mDetalles.Lista_SubGrupo(_Cols.Id, New ParamFilter With {.TipoFiltro = TParam.Ninguno}).Count > 0 Then
                ' This is a rule rather than a query error, so the message is stored without
                ' calling Save_Msg.
                _MsgError = "El subgrupo que desea eliminar tiene detalles asociados."
                Return False
            End If
            Dim mQry As New AccesoDatos.TDelete(_Transaccion.Conexion)

            mQry.Table = "Caracteristica_SubGrupo"
            mQry.Where(New AccesoDatos.TField("CaracterSubGrupo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))

            If mQry.Execute Then
                Return True
            Else
                Save_Msg(Me, mQry.MSG_Error, "Remove")

                _MsgError = mQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the row for _Cols.Id into _Data and then into _Cols through Record_Load. When no row
    ''' matches, _Eof is set and _Cols.Initialize wipes the whole record, including Id and
    ''' Usuario_Id. Callers that still need those values must copy them first, as Subir_Nivel and
    ''' Bajar_Nivel do with Usuario_Id.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim mQry As New AccesoDatos.TQuery(_Transaccion.Conexion)
            mQry.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_Id", "Id"))
            mQry.Selected(New AccesoDatos.TField("A", "CaracterGrupo_Id"))
            mQry.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_Nombre", "Nombre"))
            mQry.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_Descripcion", "Descripcion"))
            mQry.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_ElegirMultiple", "ElegirMultiple"))
            mQry.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_Orden", "Orden"))
            mQry.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_Imagen", "Imagen"))
            mQry.From(New AccesoDatos.TFrom("Caracteristica_SubGrupo", "A", True))
            mQry.Where(New AccesoDatos.TField("CaracterSubGrupo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))

            If mQry.Open Then
                If mQry.RowCount > 0 Then
                    _Eof = False
                    ' Clear empties _Data before the new table is added, so Record_Load always
                    ' reads the table just fetched as table 0.
                    Clear()
                    _Data.Tables.Add(mQry.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, mQry.MSG_Error, "ListKey")

                _MsgError = mQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the subgroups of one group sorted by Orden ascending. A TParam.Id filter adds an id
    ''' match, TParam.Nombre adds a Parecido match on the name, and any other filter adds nothing.
    ''' The items carry no CaracterGrupo_Id or Imagen because those columns are not selected. An
    ''' empty list means no matches, while Nothing means the query failed.
    ''' </summary>
    Public Function Lista_Grupo(pGrupoId As Integer, Param As ParamFilter) As List(Of TRegCaracteristicaSubGrupo)
        Try
            Dim mQryObj As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim mQryDat As New List(Of TRegCaracteristicaSubGrupo)
            mQryObj.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_Id", "Id"))
            mQryObj.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_Nombre", "Nombre"))
            mQryObj.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_Descripcion", "Descripcion"))
            mQryObj.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_ElegirMultiple", "ElegirMultiple"))
            mQryObj.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_Orden", "Orden"))
            mQryObj.From(New AccesoDatos.TFrom("Caracteristica_SubGrupo", "A", True))

            mQryObj.Where(New AccesoDatos.TField("A", "CaracterGrupo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pGrupoId))

            If Param.TipoFiltro = TParam.Id Then
                mQryObj.Where(New AccesoDatos.TField("A", "CaracterSubGrupo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                mQryObj.Where(New AccesoDatos.TField("A", "CaracterSubGrupo_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            End If

            mQryObj.OrdenBy(New AccesoDatos.TField("A", "CaracterSubGrupo_Orden"), AccesoDatos.TipoOrden.Ascendente)

            If mQryObj.Open Then
                mQryDat = (From row In mQryObj.Data.Rows.Cast(Of Object)() Select New TRegCaracteristicaSubGrupo With {
                            .Id = row("Id"),
                            .Nombre = row("Nombre"),
                            .Descripcion = row("Descripcion"),
                            .ElegirMultiple = row("ElegirMultiple"),
                            .Orden = row("Orden")
                 }).ToList()
            Else
                ' Throwing sends a failed open into the Catch, where it is logged and Nothing is
                ' returned.
                Throw New Exception(mQryObj.MSG_Error)
            End If
            Return mQryDat
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Updates only the image column, the user and the timestamp for _Cols.Id, so the other columns
    ''' keep their stored values.
    ''' </summary>
    Public Function Modify_Imagen() As Boolean
        Try
            Dim mQry As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            mQry.Table = "Caracteristica_SubGrupo"
            mQry.SetValue("CaracterSubGrupo_Imagen", New AccesoDatos.TValue(_Cols.Imagen))
            mQry.SetValue("Usuario_Id", New AccesoDatos.TValue(_Cols.Usuario_Id))
            mQry.SetValue("Fecha_Ultima_Actualizacion", New AccesoDatos.TValue(Now))
            mQry.Where(New AccesoDatos.TField("CaracterSubGrupo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))

            If mQry.Execute Then
                Return True
            Else
                Save_Msg(Me, mQry.MSG_Error, "Modify_Imagen")

                _MsgError = mQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the subgroup one place up, meaning a lower Orden, by swapping Orden with the subgroup
    ''' directly above it in the same group. Returns False without changes when the record is
    ''' missing, when it is already at Orden 1 (the new level 0 fails the &gt; 0 test), or when no
    ''' subgroup holds the target level.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Dim mRes As Boolean = False
        Try
            ' Saved before ListKey because Record_Load starts from Initialize and the query does
            ' not select Usuario_Id, so _Cols loses it.
            Dim mUsuarioId As Integer = _Cols.Usuario_Id
            If Not ListKey() Then
                Return mRes
            End If

            ' Example: Orden 3 gives a new level of 2. The subgroup at level 2 is found, this one
            ' is set to 2, and that one is set to 3.
            Dim mNivelActual As Integer = _Cols.Orden
            Dim mNuevoNivel As Integer = mNivelActual - 1

            If mNuevoNivel > 0 Then
                'Si esta en el rango de subir de nivel entonces buscar el SG de arriba y cambiar su nivel.
                Dim mSubGrupoIdAbajo As Integer = ObtenerSubGrupoIdXOrden(mNuevoNivel)
                If mSubGrupoIdAbajo > 0 Then

                    ' Modificar_Orden leaves its message in _MsgError, and rethrowing it here
                    ' sends both failures to the single logging Catch.
                    If Not Modificar_Orden(_Cols.Id, mNuevoNivel, mUsuarioId) Then
                        Throw New Exception(_MsgError)
                    End If

                    If Not Modificar_Orden(mSubGrupoIdAbajo, mNivelActual, mUsuarioId) Then
                        Throw New Exception(_MsgError)
                    End If

                    mRes = True
                End If
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Subir_Nivel")
            _MsgError = ex.Message
            mRes = False
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Mirror of Subir_Nivel that moves the subgroup one place down, meaning a higher Orden. The
    ''' &gt; 0 test passes for any positive level, so the last position is caught by the lookup
    ''' instead. Example: Orden 3 out of 3 asks for level 4, finds no row and returns False.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Dim mRes As Boolean = False
        Try
            Dim mUsuarioId As Integer = _Cols.Usuario_Id
            If Not ListKey() Then
                Return mRes
            End If

            ' Read after ListKey, so Orden is the stored value rather than whatever the caller had
            ' in _Cols.
            Dim mNivelActual As Integer = _Cols.Orden
            Dim mNuevoNivel As Integer = mNivelActual + 1

            If mNuevoNivel > 0 Then
                'Si esta en el rango de bajar de nivel entonces buscar el SG de abajo y cambiar su nivel.
                Dim mSubGrupoIdArriba As Integer = ObtenerSubGrupoIdXOrden(mNuevoNivel)
                If mSubGrupoIdArriba > 0 Then

                    If Not Modificar_Orden(_Cols.Id, mNuevoNivel, mUsuarioId) Then
                        Throw New Exception(_MsgError)
                    End If

                    If Not Modificar_Orden(mSubGrupoIdArriba, mNivelActual, mUsuarioId) Then
                        Throw New Exception(_MsgError)
                    End If

                    mRes = True
                End If
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Bajar_Nivel")
            _MsgError = ex.Message
            mRes = False
        End Try
        Return mRes
    End Function

#End Region

    ''' <summary>
    ''' Copies row 0 of table 0 into _Cols after resetting it. A DB null in Nombre, Descripcion or
    ''' Imagen becomes an empty string, while the other columns are assigned directly. Columns
    ''' missing from the loaded table, such as Usuario_Id, keep the values Initialize gives them.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Id")
            _Cols.CaracterGrupo_Id = .Item("CaracterGrupo_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Nombre")), .Item("Nombre"), "")
            _Cols.Descripcion = IIf(Not IsDBNull(.Item("Descripcion")), .Item("Descripcion"), "")
            _Cols.ElegirMultiple = .Item("ElegirMultiple")
            _Cols.Orden = .Item("Orden")
            _Cols.Imagen = IIf(Not IsDBNull(.Item("Imagen")), .Item("Imagen"), "")
        End With

    End Sub

    ''' <summary>
    ''' Returns the id of the subgroup in _Cols's group that holds the given Orden, or 0 when none
    ''' matches or the query fails. Callers treat 0 as "no neighbour". If several rows share the
    ''' same Orden, the first row returned is used.
    ''' </summary>
    Private Function ObtenerSubGrupoIdXOrden(pOrden As Integer) As Integer
        Dim mRes As Integer = 0
        Try
            Dim mQry = New AccesoDatos.TQuery(_Transaccion.Conexion)
            mQry.Selected(New AccesoDatos.TField("A", "CaracterSubGrupo_Id"))
            mQry.From(New AccesoDatos.TFrom("Caracteristica_SubGrupo", "A", True))
            mQry.Where(New AccesoDatos.TField("A", "CaracterGrupo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.CaracterGrupo_Id))
            mQry.Where(New AccesoDatos.TField("A", "CaracterSubGrupo_Orden"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pOrden))

            If mQry.Open Then
                If mQry.RowCount > 0 Then
                    _Eof = False
                    ' Loading the lookup into _Data replaces any row ListKey left there. _Cols is
                    ' not refreshed from it.
                    Clear()
                    _Data.Tables.Add(mQry.Data)
                    mRes = _Data.Tables(0).Rows(0)("CaracterSubGrupo_Id")
                End If
            Else
                Save_Msg(Me, mQry.MSG_Error, "ObtenerSubGrupoIdXOrden")

                _MsgError = mQry.MSG_Error
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Sets Orden, user and timestamp for any subgroup id. Because it takes an explicit id rather
    ''' than reading _Cols, it can also update the neighbouring subgroup during a swap.
    ''' </summary>
    Private Function Modificar_Orden(pSubGrupoId As Integer, pNuevoOrden As Integer, pUsuarioId As Integer) As Boolean
        Try
            Dim mQry As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            mQry.Table = "Caracteristica_SubGrupo"
            mQry.SetValue("CaracterSubGrupo_Orden", New AccesoDatos.TValue(pNuevoOrden))
            mQry.SetValue("Usuario_Id", New AccesoDatos.TValue(pUsuarioId))
            mQry.SetValue("Fecha_Ultima_Actualizacion", New AccesoDatos.TValue(Now))
            mQry.Where(New AccesoDatos.TField("CaracterSubGrupo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pSubGrupoId))

            If mQry.Execute Then
                Return True
            Else
                Save_Msg(Me, mQry.MSG_Error, "Modificar_Orden")

                _MsgError = mQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_Orden")

            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
