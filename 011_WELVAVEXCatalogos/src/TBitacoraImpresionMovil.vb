' Writes and reads mobile audit records: dispatch-invoice log rows in Bitacora_Despacho_Factura
' and article-lookup rows in Bitacora_Consulta_Articulo_Movil, and marks an article inactive for
' purchase. Insert and ListKey exchange data through the record held in Col. ListKey loads the
' query result into the inherited _Data set and then calls Record_Load, which copies the first row
' back into that record. Each method returns a Boolean. On failure it leaves the text in _MsgError
' rather than raising, so callers must check the result and read the message.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports dobles = WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TBitacoraImpresionMovil : Inherits TManagerTable

    ''' <summary>
    ''' Shared row buffer for this table. Insert reads its values, ListKey uses them as filters, and
    ''' Record_Load overwrites them with the row it finds.
    ''' </summary>
    Private _Cols As TRegBitacoraImpresionMovil
    Public Sub New(pConexion As Acceso_Generico)
        Call MyBase.New(pConexion)
        _Cols = New TRegBitacoraImpresionMovil
    End Sub

    Public Property Col As TRegBitacoraImpresionMovil
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegBitacoraImpresionMovil)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Builds one INSERT from the current Col values and returns the Execute result. An exception
    ''' or a failed execute leaves its text in _MsgError instead of propagating.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim iSql As New dobles.TInsert(_Transaccion.Conexion)
            With iSql
                .Table = "Bitacora_Despacho_Factura"
                .Into("Emp_Id", New dobles.TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New dobles.TValue(_Cols.Suc_Id))
                ' The Factura_Id column is filled from the record's Articulo_Id property. ListKey
                ' and Record_Load use the same pairing, so the mapping must be changed in all
                ' three places together.
                .Into("Factura_Id", New dobles.TValue(_Cols.Articulo_Id))
                .Into("Centro_Id", New dobles.TValue(_Cols.Centro_Id))
                .Into("Bitacora_Resultado", New dobles.TValue(_Cols.Resultado))
                .Into("Bitacora_Descripcion", New dobles.TValue(_Cols.Descripcion))
                ' The creation timestamp comes from the application clock at insert time, not from
                ' any value in Col.
                .Into("Bitacora_Fecha_Crea", New dobles.TValue(Now))
                .Into("Bitacora_Usuario_Crea", New dobles.TValue(_Cols.Usuario_Crea))
            End With

            If iSql.Execute() Then
                Return True
            Else
                _MsgError = iSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    Public Overrides Function List(pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Looks up log entries matching Emp_Id, Suc_Id, Factura_Id, Centro_Id and Bitacora_Resultado
    ''' from Col. It returns True only when at least one row comes back, and in that case the first
    ''' row is loaded into Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            ' Inner join to Seg_Usuario on the creating user, which supplies Usuario_Nombre. A log
            ' row whose Bitacora_Usuario_Crea has no matching Usuario_Id is not returned.
            Dim Join As New TJoin(dobles.TTipoJoin.Inner, "Seg_Usuario", "B", True)
            Join.Where(New dobles.TField("A", "Bitacora_Usuario_Crea"), dobles.OperadoresFiltros.Igual, New dobles.TField("B", "Usuario_Id"))

            Dim sSql As New dobles.TQuery(_Transaccion.Conexion)
            With sSql
                .Selected(New dobles.TField("A", "Emp_Id"))
                .Selected(New dobles.TField("A", "TipoDoc_Id"))
                .Selected(New dobles.TField("A", "Suc_Id"))
                .Selected(New dobles.TField("A", "Caja_Id"))
                .Selected(New dobles.TField("A", "Factura_Id"))
                .Selected(New dobles.TField("A", "Centro_Id"))
                .Selected(New dobles.TField("A", "Tipo_Factura_Id"))
                .Selected(New dobles.TField("A", "Bitacora_Resultado"))
                .Selected(New dobles.TField("A", "Bitacora_Descripcion"))
                .Selected(New dobles.TField("A", "Bitacora_Fecha_Crea"))
                .Selected(New dobles.TField("A", "Bitacora_Usuario_Crea"))
                .Selected(New dobles.TField("B", "Usuario_Nombre"))
                .From(New dobles.TFrom("Bitacora_Despacho_Factura", "A", True))
                .From(Join)
                ' Every filter value is read from Col. Col must therefore be filled with the key
                ' values before ListKey is called.
                .Where(New dobles.TField("A", "Emp_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(_Cols.Emp_Id))
                .Where(New dobles.TField("A", "Suc_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(_Cols.Suc_Id))
                .Where(New dobles.TField("A", "Factura_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(_Cols.Articulo_Id))
                .Where(New dobles.TField("A", "Centro_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(_Cols.Centro_Id))
                .Where(New dobles.TField("A", "Bitacora_Resultado"), dobles.OperadoresFiltros.Igual, New dobles.TValue(_Cols.Resultado))
            End With

            If sSql.Open Then

                If sSql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, so that the result sits at index
                    ' 0, where Record_Load reads it.
                    Clear()

                    ' The result table is renamed before it is stored in the shared data set.
                    sSql.Data.TableName = "Bitacora"
                    _Data.Tables.Add(sSql.Data)

                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' On an empty result the record is reset, so Col keeps no stale values from an
                    ' earlier load.
                    _Cols.Initialize()

                    Return False
                End If
            Else
                ' A query failure is both saved through Save_Msg and kept in _MsgError. The
                ' exception path below does the same, but uses ex.Source as the context.
                MENSAJES.Metodos.Save_Msg(Me, sSql.MSG_Error, "ListKey")
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves the user's login from pParam.Usuario, then logs one article-lookup row with that
    ''' login. If the user is not found, nothing is inserted and the method returns False.
    ''' </summary>
    Public Function Insertar_Bitacora_ConsultaArticuloMovil(pParam As ParamFilter) As Boolean
        Try
            Dim sSql As New dobles.TQuery(_Transaccion.Conexion)

            sSql.Selected(New dobles.TField("A", "Usuario_Id"))
            sSql.Selected(New dobles.TField("A", "Usuario_Login"))
            sSql.From(New dobles.TFrom("Seg_Usuario", "A", True))
            sSql.Where(New dobles.TField("A", "Usuario_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(pParam.Usuario))

            If sSql.Open Then
                If sSql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sSql.Data)

                    With _Data.Tables(0).Rows(0)
                        ' The login is written back into pParam.Nombre. The caller's filter object
                        ' is therefore changed as a side effect, even when the insert that follows
                        ' fails.
                        pParam.Nombre = .Item("Usuario_Login")
                    End With

                    ' The insert runs only after a user row exists. Its values come from pParam,
                    ' with the timestamp taken from Now.
                    Dim iSql As New dobles.TInsert(_Transaccion.Conexion)
                    With iSql
                        .Table = "Bitacora_Consulta_Articulo_Movil"
                        .Into("Emp_Id", New dobles.TValue(pParam.Empresa))
                        .Into("Suc_Id", New dobles.TValue(pParam.Sucursal))
                        .Into("Bodega_Id", New dobles.TValue(pParam.Bodega))
                        .Into("Articulo_Id", New dobles.TValue(pParam.Articulo))
                        .Into("Tipo_Registro", New dobles.TValue(pParam.Tipo_Servicio))
                        .Into("Bitacora_Fecha_Registra", New dobles.TValue(Now))
                        .Into("Bitacora_Usuario_Login", New dobles.TValue(pParam.Nombre))
                    End With

                    If iSql.Execute() Then
                        Return True
                    Else
                        _MsgError = iSql.MSG_Error
                        Return False
                    End If
                Else
                    ' An unknown user sets _Eof and returns a fixed message. Unlike the
                    ' query-failure branch, this case is not passed to Save_Msg.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, sSql.MSG_Error, "Insertar_Bitacora_ConsultaArticuloMovil")
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deactivates an article for purchase in two steps: first Articulo_x_Compra, then
    ''' Articulo_X_Bodega, both keyed on empresa, sucursal, bodega and article. The second update is
    ''' attempted only if the first succeeds.
    ''' </summary>
    Public Function ModificarAxC_Inactivo(Param As ParamFilter) As Boolean
        Try
            Dim sSql As New dobles.TQuery(_Transaccion.Conexion)
            sSql.Selected(New dobles.TField("Articulo_Id"))
            sSql.Selected(New dobles.TField("AxC_Activo"))
            sSql.From(New dobles.TFrom("Articulo_x_Compra", True))
            sSql.Where(New dobles.TField("Emp_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Empresa))
            sSql.Where(New dobles.TField("Suc_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Sucursal))
            sSql.Where(New dobles.TField("Bodega_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Bodega))
            sSql.Where(New dobles.TField("Articulo_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Articulo))

            If sSql.Open Then
                If sSql.RowCount > 0 Then
                    ' Only the first matching row is checked. For example, AxC_Activo = 1 goes on
                    ' to the updates, while AxC_Activo = 0 ends with the "already inactive"
                    ' message and nothing is written.
                    If sSql.Data.Rows(0).Item("AxC_Activo") <> 0 Then
                        Dim uSql As New dobles.TUpdate(_Transaccion.Conexion)
                        ' The update object is cleared here and again before the second table. It
                        ' is reused for both statements, so settings from the first must not carry
                        ' over.
                        uSql.Clear()

                        With uSql
                            .Table = "Articulo_x_Compra"
                            .SetValue("AxC_Activo", New dobles.TValue(0))
                            .SetValue("AxC_Fec_Actualizacion", New dobles.TValue(Now))
                            .Where(New dobles.TField("Emp_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Empresa))
                            .Where(New dobles.TField("Suc_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Sucursal))
                            .Where(New dobles.TField("Bodega_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Bodega))
                            .Where(New dobles.TField("Articulo_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Articulo))
                        End With

                        If uSql.Execute() Then
                            uSql.Clear()
                            With uSql
                                .Table = "Articulo_X_Bodega"
                                .SetValue("AxB_Activo", New dobles.TValue(0))
                                .SetValue("AxB_Fec_Actualizacion", New dobles.TValue(Now))
                                .Where(New dobles.TField("Emp_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Empresa))
                                .Where(New dobles.TField("Suc_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Sucursal))
                                .Where(New dobles.TField("Bodega_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Bodega))
                                .Where(New dobles.TField("Articulo_Id"), dobles.OperadoresFiltros.Igual, New dobles.TValue(Param.Articulo))
                            End With

                            ' If this second update fails, the method itself does not undo the
                            ' Articulo_x_Compra change made just before. The method then returns
                            ' False with the update's message.
                            If uSql.Execute Then
                                Return True
                            Else
                                _MsgError = uSql.MSG_Error
                                Return False
                            End If
                        Else
                            _MsgError = uSql.MSG_Error
                            Return False
                        End If
                    Else
                        _MsgError = "Artículo ya se encuentra inactivo para la compra"
                        Return False
                    End If
                Else
                    ' No matching Articulo_x_Compra row means the article key is rejected, and
                    ' neither table is touched.
                    _MsgError = "Artículo consultado no es válido"
                    Return False
                End If
            Else
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets Col and then copies row 0 of the first table in _Data into it. Only the first row is
    ''' loaded, even when ListKey returned several. Usuario_Nombre is available only because ListKey
    ''' selected it through the join.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            ' Mirrors the mapping used in Insert: the Factura_Id column goes into the Articulo_Id
            ' property.
            _Cols.Articulo_Id = .Item("Factura_Id")
            _Cols.Centro_Id = .Item("Centro_Id")
            _Cols.Resultado = .Item("Bitacora_Resultado")
            _Cols.Descripcion = .Item("Bitacora_Descripcion")
            _Cols.Fecha_Crea = .Item("Bitacora_Fecha_Crea")
            _Cols.Usuario_Crea = .Item("Bitacora_Usuario_Crea")
            _Cols.Usuario_Nombre = .Item("Usuario_Nombre")
        End With
    End Sub

    ''' <summary>
    ''' Returns -1 without querying the database.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return -1
    End Function

End Class
