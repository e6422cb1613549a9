' Reads and writes rows of the Caracteristica_SubGrupo_Detalle table through the inherited table
' manager, with the Col record holding the current row as both input and output. Insert, Modify,
' Modify_Imagen and Remove build statements from that record. On failure they log the message,
' keep it in _MsgError and return False. The two list methods return a List, or Nothing on error.
' ListKey loads the row whose Id is set in the record and refreshes the record through
' Record_Load. Subir_Nivel and Bajar_Nivel swap Orden values with the neighbouring row of the same
' subgroup and need Id and Usuario_Id set beforehand. Every statement runs on the connection of
' the inherited _Transaccion.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TCaracteristicaSubGrupoDetalle
    Inherits AccesoTablas.TManagerTable

    ''' <summary>
    ''' Shared by every method: Insert, Modify, Modify_Imagen and Remove read from it, while ListKey
    ''' and Insert write back into it, so replacing it through Col changes what all later calls act
    ''' on.
    ''' </summary>
    Private _Cols As New AccesoTablas.TRegCaracteristicaSubGrupoDetalle()
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As AccesoTablas.TRegCaracteristicaSubGrupoDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal value As AccesoTablas.TRegCaracteristicaSubGrupoDetalle)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Sends subgroup, name, description, order and user from the record, stamped with the current
    ''' local time; Id is not sent, so the database assigns it and it is read back afterwards.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim vInsert As New AccesoDatos.TInsert(_Transaccion.Conexion)
            vInsert.Table = "Caracteristica_SubGrupo_Detalle"

            vInsert.Into("CaracterSubGrupo_Id", New AccesoDatos.TValue(_Cols.CaracterSubGrupo_Id))
            vInsert.Into("CaracterSubGrupoDet_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            vInsert.Into("CaracterSubGrupoDet_Descripcion", New AccesoDatos.TValue(_Cols.Descripcion))
            vInsert.Into("CaracterSubGrupoDet_Orden", New AccesoDatos.TValue(_Cols.Orden))
            vInsert.Into("Usuario_Id", New AccesoDatos.TValue(_Cols.Usuario_Id))
            vInsert.Into("Fecha_Ultima_Actualizacion", New AccesoDatos.TValue(Now))

            If vInsert.Execute Then
                Dim vSql As New AccesoDatos.TQuery(_Transaccion.Conexion)
                ' @@IDENTITY returns the last identity generated in this session, that is on this
                ' connection.
                vSql.Selected(New TField("@@IDENTITY"))
                If vSql.Open Then
                    ' Copies the new identity into the record so later Modify or Remove calls
                    ' target the inserted row; if the identity query does not open, True is still
                    ' returned and Id keeps its previous value, and a DBNull identity makes CInt
                    ' throw, which the catch turns into False after the row was written.
                    _Cols.Id = CInt(vSql.Data.Rows(0)(0))
                End If
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, vInsert.MSG_Error, "Insert")
                _MsgError = vInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates only name, description, user and timestamp of the row matching _Cols.Id; subgroup
    ''' and Orden are left as stored, and Imagen changes only through Modify_Imagen.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim vUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            vUpdate.Table = "Caracteristica_SubGrupo_Detalle"

            vUpdate.SetValue("CaracterSubGrupoDet_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            vUpdate.SetValue("CaracterSubGrupoDet_Descripcion", New AccesoDatos.TValue(_Cols.Descripcion))
            vUpdate.SetValue("Usuario_Id", New AccesoDatos.TValue(_Cols.Usuario_Id))
            vUpdate.SetValue("Fecha_Ultima_Actualizacion", New AccesoDatos.TValue(Now))

            vUpdate.Where(New AccesoDatos.TField("CaracterSubGrupoDet_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))
            If vUpdate.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, vUpdate.MSG_Error, "Modify")
                _MsgError = vUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by _Cols.Id alone; no other field of the record is used.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim vDelete As New AccesoDatos.TDelete(_Transaccion.Conexion)
            vDelete.Table = "Caracteristica_SubGrupo_Detalle"

            vDelete.Where(New AccesoDatos.TField("CaracterSubGrupoDet_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))
            If vDelete.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, vDelete.MSG_Error, "Remove")
                _MsgError = vDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the row whose id is _Cols.Id. The aliases Id, Nombre, Descripcion, Orden and Imagen
    ''' are the names Record_Load reads, so renaming one here requires the same change there.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim vQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Id", "Id"))
            vQuery.Selected(New TField("A", "CaracterSubGrupo_Id"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Nombre", "Nombre"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Descripcion", "Descripcion"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Orden", "Orden"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Imagen", "Imagen"))
            vQuery.From(New TFrom("Caracteristica_SubGrupo_Detalle", "A", True))
            vQuery.Where(New AccesoDatos.TField("CaracterSubGrupoDet_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))
            If vQuery.Open Then
                If vQuery.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0), so the fresh result has to be the first table
                    ' once Clear has run.
                    Me.Clear()
                    _Data.Tables.Add(vQuery.Data)
                    Record_Load()
                    Return True
                Else
                    ' No match marks end of data and resets the record through Initialize, so
                    ' values the caller had put in the record are not kept.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "ListKey")
                _MsgError = vQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the details of every subgroup that belongs to group pGrupoId, found by joining the
    ''' parent subgroup table B on the subgroup id and filtering on B's group id; no ordering is
    ''' applied.
    ''' </summary>
    Public Function Lista_Grupo(pGrupoId As Integer) As List(Of TRegCaracteristicaSubGrupoDetalle)
        Try
            Dim vQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim vJoin As New AccesoDatos.TJoin(TTipoJoin.Inner, "Caracteristica_SubGrupo", "B", True)
            vJoin.Where(New TField("B", "CaracterSubGrupo_Id"), OperadoresFiltros.Igual, New TField("A", "CaracterSubGrupo_Id"))
            Dim vList As New List(Of TRegCaracteristicaSubGrupoDetalle)

            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Id", "Id"))
            vQuery.Selected(New TField("A", "CaracterSubGrupo_Id"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Nombre", "Nombre"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Descripcion", "Descripcion"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Orden", "Orden"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Imagen", "Imagen"))
            vQuery.From(New TFrom("Caracteristica_SubGrupo_Detalle", "A", True))
            vQuery.From(vJoin)
            vQuery.Where(New TField("B", "CaracterGrupo_Id"), OperadoresFiltros.Igual, New TValue(pGrupoId))

            If vQuery.Open Then
                ' Only Imagen is guarded against DBNull here; a null in any other mapped column
                ' fails the conversion, and the catch then makes the method return Nothing.
                vList = (From A In vQuery.Data.Rows
                         Select New TRegCaracteristicaSubGrupoDetalle With {.CaracterSubGrupo_Id = A("CaracterSubGrupo_Id"),
                                                                            .Descripcion = A("Descripcion"),
                                                                            .Id = A("Id"),
                                                                            .Imagen = If(A("Imagen") Is DBNull.Value, "", A("Imagen")),
                                                                            .Nombre = A("Nombre"),
                                                                            .Orden = A("Orden")
                                                                            }).ToList()
            Else
                ' Turning a failed Open into an exception routes it through the shared catch, so
                ' callers see Nothing for an error and an empty list for a group with no details.
                Throw New Exception(vQuery.MSG_Error)
            End If

            Return vList
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Always limited to pSubGrupoId. TipoFiltro ID adds an exact id match, Nombre adds a Parecido
    ''' match on the name, and any other type returns the whole subgroup. For example, subgroup 5
    ''' with an ID filter of 12 yields only rows with id 12 inside subgroup 5.
    ''' </summary>
    Public Function Lista_SubGrupo(pSubGrupoId As Integer, Param As AccesoTablas.ParamFilter) As List(Of TRegCaracteristicaSubGrupoDetalle)
        Try
            Dim vQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim vList As New List(Of TRegCaracteristicaSubGrupoDetalle)

            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Id", "Id"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Nombre", "Nombre"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Descripcion", "Descripcion"))
            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Orden", "Orden"))
            vQuery.From(New TFrom("Caracteristica_SubGrupo_Detalle", "A", True))
            vQuery.Where(New TField("A", "CaracterSubGrupo_Id"), OperadoresFiltros.Igual, New TValue(pSubGrupoId))

            If Param.TipoFiltro = TParam.ID Then
                vQuery.Where(New TField("A", "CaracterSubGrupoDet_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                vQuery.Where(New TField("A", "CaracterSubGrupoDet_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            ' Ascending Orden gives the same sequence that Subir_Nivel and Bajar_Nivel move rows
            ' through.
            vQuery.OrdenBy(New TField("A", "CaracterSubGrupoDet_Orden"), TipoOrden.Ascendente)
            If vQuery.Open Then
                ' Only Id, Nombre, Descripcion and Orden are filled; CaracterSubGrupo_Id and
                ' Imagen keep the defaults of a new record.
                vList = (From A In vQuery.Data.Rows
                         Select New TRegCaracteristicaSubGrupoDetalle With {
                             .Id = A("Id"),
                             .Nombre = A("Nombre"),
                             .Descripcion = A("Descripcion"),
                             .Orden = A("Orden")
                         }).ToList()
            Else
                Throw New Exception(vQuery.MSG_Error)
            End If
            Return vList
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes only Imagen plus the user and timestamp for the row with _Cols.Id, leaving name,
    ''' description and order untouched.
    ''' </summary>
    Public Function Modify_Imagen() As Boolean
        Try
            Dim vUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            vUpdate.Table = "Caracteristica_SubGrupo_Detalle"

            vUpdate.SetValue("CaracterSubGrupoDet_Imagen", New AccesoDatos.TValue(_Cols.Imagen))
            vUpdate.SetValue("Usuario_Id", New AccesoDatos.TValue(_Cols.Usuario_Id))
            vUpdate.SetValue("Fecha_Ultima_Actualizacion", New AccesoDatos.TValue(Now))

            vUpdate.Where(New AccesoDatos.TField("CaracterSubGrupoDet_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))
            If vUpdate.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, vUpdate.MSG_Error, "Modify_Imagen")
                _MsgError = vUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Moves the current row one place up by swapping its Orden with the row holding Orden minus
    ''' one in the same subgroup; the method returns False with no change when there is no such row.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Dim vResult As Boolean = False

        Try
            ' Read before ListKey because ListKey ends in Record_Load, which calls Initialize and
            ' never sets Usuario_Id.
            Dim vUsuarioId As Integer = _Cols.Usuario_Id

            ' Reloading takes Orden and CaracterSubGrupo_Id from the database rather than from
            ' whatever the caller left in the record.
            If Not ListKey() Then Return vResult

            Dim vOrden As Integer = _Cols.Orden
            Dim vOrdenNew As Integer = vOrden - 1

            ' Worked case: Orden 3 gives 2, and if the row with Orden 2 has id 7, the current row
            ' gets 2 and row 7 gets 3. Orden 1 gives 0 and stops here. With gaps, such as orders 1
            ' and 3, moving 3 finds no 2 and returns False.
            If vOrdenNew > 0 Then
                ' Also replaces the manager's loaded table with this lookup, so afterwards _Data
                ' no longer holds the ListKey row.
                Dim vCaracterSubGrupoDetId As Integer = ObtenerSubGrupoDetalleIdXOrden(vOrdenNew)

                If vCaracterSubGrupoDetId > 0 Then
                    ' The current row is updated first; if the second update then fails, the first
                    ' has already executed and the thrown _MsgError makes the result False. The
                    ' record keeps its old Orden either way, so ListKey must be called again to
                    ' see the new one.
                    If Not Modificar_Orden(_Cols.Id, vOrdenNew, vUsuarioId) Then
                        Throw New Exception(_MsgError)
                    End If
                    If Not Modificar_Orden(vCaracterSubGrupoDetId, vOrden, vUsuarioId) Then
                        Throw New Exception(_MsgError)
                    End If
                    vResult = True
                End If
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Subir_Nivel")
            _MsgError = ex.Message
            vResult = False
        End Try

        Return vResult
    End Function
    ''' <summary>
    ''' Mirror of Subir_Nivel using Orden plus one, e.g. Orden 4 swaps with the row holding 5.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Dim vResult As Boolean = False

        Try
            Dim vUsuarioId As Integer = _Cols.Usuario_Id

            If Not ListKey() Then Return vResult

            Dim vOrden As Integer = _Cols.Orden
            Dim vOrdenNew As Integer = vOrden + 1

            ' Stays true for any Orden of zero or more, so the last position is detected only when
            ' the lookup below returns 0.
            If vOrdenNew > 0 Then
                Dim vCaracterSubGrupoDetId As Integer = ObtenerSubGrupoDetalleIdXOrden(vOrdenNew)

                If vCaracterSubGrupoDetId > 0 Then
                    If Not Modificar_Orden(_Cols.Id, vOrdenNew, vUsuarioId) Then
                        Throw New Exception(_MsgError)
                    End If
                    If Not Modificar_Orden(vCaracterSubGrupoDetId, vOrden, vUsuarioId) Then
                        Throw New Exception(_MsgError)
                    End If
                    vResult = True
                End If
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Bajar_Nivel")
            _MsgError = ex.Message
            vResult = False
        End Try

        Return vResult
    End Function
    ''' <summary>
    ''' Fills the record from the first row of the first table by the aliased column names. It
    ''' assumes a row exists, which ListKey checks before calling it. Nombre, Descripcion and Imagen
    ''' map DBNull to an empty string, while Id, CaracterSubGrupo_Id and Orden are assigned
    ''' directly.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Id")
            _Cols.CaracterSubGrupo_Id = .Item("CaracterSubGrupo_Id")
            _Cols.Nombre = If(.Item("Nombre") Is DBNull.Value, "", .Item("Nombre"))
            _Cols.Descripcion = If(.Item("Descripcion") Is DBNull.Value, "", .Item("Descripcion"))
            _Cols.Orden = .Item("Orden")
            _Cols.Imagen = If(.Item("Imagen") Is DBNull.Value, "", .Item("Imagen"))
        End With
    End Sub
    ''' <summary>
    ''' Finds the id of the row in the record's subgroup with Orden pOrden. If several rows share
    ''' that order, the first returned is used. It returns 0 both when none exists and on error, and
    ''' logs only the error.
    ''' </summary>
    Private Function ObtenerSubGrupoDetalleIdXOrden(ByVal pOrden As Integer) As Integer
        Dim vResult As Integer = 0

        Try
            Dim vQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            vQuery.Selected(New TField("A", "CaracterSubGrupoDet_Id"))
            vQuery.From(New TFrom("Caracteristica_SubGrupo_Detalle", "A", True))

            vQuery.Where(New AccesoDatos.TField("A", "CaracterSubGrupo_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.CaracterSubGrupo_Id))
            vQuery.Where(New AccesoDatos.TField("A", "CaracterSubGrupoDet_Orden"), OperadoresFiltros.Igual, New AccesoDatos.TValue(pOrden))

            If vQuery.Open Then
                If vQuery.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(vQuery.Data)
                    ' Read by its real column name, since this query gives no alias.
                    vResult = CInt(_Data.Tables(0).Rows(0).Item("CaracterSubGrupoDet_Id"))
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "ObtenerSubGrupoDetalleIdXOrden")
                _MsgError = vQuery.MSG_Error
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

        Return vResult
    End Function
    ''' <summary>
    ''' Sets Orden and the audit fields of the given row without using _Cols; on failure it logs,
    ''' stores _MsgError and returns False, which the level methods re-throw.
    ''' </summary>
    Private Function Modificar_Orden(ByVal pSubGrupoDetalleId As Integer, ByVal pNuevoOrden As Integer, ByVal pUsuarioId As Integer) As Boolean
        Try
            Dim vUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            vUpdate.Table = "Caracteristica_SubGrupo_Detalle"

            vUpdate.SetValue("CaracterSubGrupoDet_Orden", New AccesoDatos.TValue(pNuevoOrden))
            vUpdate.SetValue("Usuario_Id", New AccesoDatos.TValue(pUsuarioId))
            vUpdate.SetValue("Fecha_Ultima_Actualizacion", New AccesoDatos.TValue(Now))

            vUpdate.Where(New AccesoDatos.TField("CaracterSubGrupoDet_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(pSubGrupoDetalleId))
            If vUpdate.Execute() Then Return True
            MENSAJES.Metodos.Save_Msg(Me, vUpdate.MSG_Error, "Modificar_Orden")
            _MsgError = vUpdate.MSG_Error
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modificar_Orden")
            _MsgError = ex.Message
        End Try

        Return False
    End Function
End Class
