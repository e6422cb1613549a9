' Reads and writes rows of the Lic_Grupo table for the single record held in Col, building each
' statement with the TInsert, TUpdate, TDelete and TQuery builders on the connection of the
' inherited _Transaccion. Callers set the key fields of Col (system id and group id) before
' calling Modify, Remove, ListKey or the check methods, while Insert fills in the group id itself
' from GetNext_Identity. A successful keyed lookup stores its result table in the inherited _Data
' and copies the first row into Col through Record_Load, whereas List only stores the table. On
' failure the methods return False or an empty table and leave the text in _MsgError, and most of
' them also log it through Save_Msg.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos


Namespace WELVAVEX.Seguridad

    Public Class TSegGrupos
        Inherits TManagerTable

        ''' <summary>
        ''' Current record, from which every statement takes its key and values. Several paths
        ''' reinitialize it, so its key fields must be set again before the next keyed call.
        ''' </summary>
        Private _Cols As New TRegLicGrupo

#Region "Funciones Standart"
        Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Public Property Col() As TRegLicGrupo
            Get
                Return _Cols
            End Get
            Set(ByVal value As TRegLicGrupo)
                _Cols = value
            End Set
        End Property

        ''' <summary>
        ''' Inserts Col as a new row. The group id is overwritten first with the next free value, so
        ''' after the call Col carries the id that was written, and that assignment stays even if
        ''' the insert then fails. The update timestamp comes from the local clock through Now()
        ''' rather than from the database.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Try
                Dim Dml As New TInsert(_Transaccion.Conexion)
                ' GetNext_Identity throws when its query cannot open, and the Catch below turns
                ' that into a False result with the message in _MsgError.
                _Cols._Grupo_Id = Me.GetNext_Identity

                Dml.Table = "Lic_Grupo"
                Dml.Into("Sistema_id", New TValue(_Cols._Grupo_sis_id))
                Dml.Into("Grupo_Id", New TValue(_Cols._Grupo_id))
                Dml.Into("Grupo_Nombre", New TValue(_Cols._Grupo_nombre))
                Dml.Into("Tipo_Licencia", New TValue(_Cols._Grupo_tipo_lic))
                Dml.Into("Grupo_Fecha_Ult_Actualziacion", New TValue(Now()))
                Dml.Into("Usuario_Id_Actualiza", New TValue(_Cols._Grupo_usuario_id_actualiza))

                If Dml.Execute Then
                    Return True
                Else
                    Save_Msg(Me, Dml.MSG_Error, "Insert")
                    _MsgError = Dml.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Updates the name, licence type, timestamp and updating user of the row chosen by system
        ''' id and group id. The two key columns appear only in the filter and are never changed
        ''' here.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Try
                Dim dml As New TUpdate(_Transaccion.Conexion)

                dml.Table = "Lic_Grupo"

                dml.SetValue("Grupo_Nombre", New TValue(_Cols._Grupo_nombre))
                dml.SetValue("Tipo_Licencia", New TValue(_Cols._Grupo_tipo_lic))
                dml.SetValue("Grupo_Fecha_Ult_Actualziacion", New TValue(Now()))
                dml.SetValue("Usuario_Id_Actualiza", New TValue(_Cols._Grupo_usuario_id_actualiza))
                dml.Where(New TField("Sistema_id"), Nothing, New TValue(_Cols._Grupo_sis_id))
                dml.Where(New TField("Grupo_Id"), Nothing, New TValue(_Cols._Grupo_id))
                If dml.Execute Then
                    Return True
                Else
                    Save_Msg(Me, dml.MSG_Error, "Modify")
                    _MsgError = dml.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the row chosen by Col's key. A failed Execute is turned into an exception so
        ''' that the single Catch does the logging, which then records ex.Source instead of a method
        ''' name.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Try
                Dim dml As New TDelete(_Transaccion.Conexion)
                dml.Table = "Lic_Grupo"
                dml.Where(New TField("Sistema_id"), Nothing, New TValue(_Cols._Grupo_sis_id))
                dml.Where(New TField("Grupo_Id"), Nothing, New TValue(_Cols._Grupo_id))
                If Not dml.Execute Then Throw New Exception(dml.MSG_Error)
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Fetches one group by system id and group id. Unlike List, it returns False when no row
        ''' matches, setting _Eof and the 'No hay datos' message and reinitializing Col. On a hit,
        ''' Col is filled from the first row.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean
            Try
                Dim sql As New TQuery(_Transaccion.Conexion)
                sql.Selected(New TField("A", "Sistema_id"))
                sql.Selected(New TField("A", "Grupo_Id"))
                sql.Selected(New TField("A", "Grupo_Nombre"))
                sql.Selected(New TField("A", "Tipo_Licencia"))
                sql.From(New TFrom("Lic_Grupo", "A"))
                sql.Where(New TField("A", "Sistema_id"), Nothing, New TValue(_Cols._Grupo_sis_id))
                sql.Where(New TField("A", "Grupo_Id"), Nothing, New TValue(_Cols._Grupo_id))

                If sql.Open Then
                    If sql.RowCount > 0 Then
                        _Eof = False
                        ' Clear is called before the new table is added because Record_Load always
                        ' reads Tables(0).
                        Me.Clear()
                        _Data.Tables.Add(sql.Data)
                        Me.Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, sql.MSG_Error, "ListKey")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Lists groups, optionally narrowed by Param. TParam.Codigo filters on Param.Id,
        ''' TParam.Nombre filters on Param.Nombre through a TConjunto, and any other type adds no
        ''' extra filter. Rows are sorted by name. The method returns True even when no row matches,
        ''' so check _Eof for that.
        ''' </summary>
        Public Overrides Function List(Param As ParamFilter) As Boolean
            Try
                Dim sql As New TQuery(_Transaccion.Conexion)

                ' Name and licence type are aliased to Nombre and TipoLicencia, which differ from
                ' the column names Record_Load reads. For that reason this result is kept only in
                ' _Data, and Col is reinitialized instead of loaded.
                sql.Selected(New TField("A", "Sistema_id", "Sistema_id"))
                sql.Selected(New TField("A", "Grupo_Id", "Grupo_Id"))
                sql.Selected(New TField("A", "Grupo_Nombre", "Nombre"))
                sql.Selected(New TField("A", "Tipo_Licencia", "TipoLicencia"))
                sql.From(New TFrom("Lic_Grupo", "A", True))
                ' Only groups whose id passes the Mayor comparison with 0 are listed, so a row
                ' with group id 0 or lower is left out.
                sql.Where(New TField("A", "Grupo_Id"), OperadoresFiltros.Mayor, New TValue(0))


                If Param.TipoFiltro = TParam.Codigo Then
                    sql.Where(New TField("A", "Grupo_Id"), Nothing, New TValue(Param.Id))
                Else
                    If Param.TipoFiltro = TParam.Nombre Then
                        sql.Where(New TField("A", "Grupo_Nombre"), OperadoresFiltros.IGUAL, New TConjunto(Param.Nombre))
                    End If
                End If
                sql.OrdenBy(New TField("A", "Grupo_Nombre"), Nothing)

                If sql.Open Then
                    _Eof = (sql.RowCount <= 0)
                    Me.Clear()
                    _Data.Tables.Add(sql.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, sql.MSG_Error, "List")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function
#End Region

#Region "Funciones Complementarias"
        ''' <summary>
        ''' Looks up groups by system id alone. Any number of rows can match, and all of them stay
        ''' in _Data, but Col receives only the first. Returns False with _Eof set when the system
        ''' has no group.
        ''' </summary>
        Public Function VerificarSistemaPerteneceGrupo() As Boolean
            Try
                Dim sql As New TQuery(_Transaccion.Conexion)
                sql.Selected(New TField("A", "Sistema_id"))
                sql.Selected(New TField("A", "Grupo_Id"))
                sql.Selected(New TField("A", "Grupo_Nombre"))
                sql.Selected(New TField("A", "Tipo_Licencia"))
                sql.From(New TFrom("Lic_Grupo", "A"))
                sql.Where(New TField("A", "Sistema_id"), Nothing, New TValue(_Cols._Grupo_sis_id))

                If sql.Open Then
                    If sql.RowCount > 0 Then
                        _Eof = False
                        Me.Clear()
                        _Data.Tables.Add(sql.Data)
                        Me.Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, sql.MSG_Error, "VerificarSistemaPerteneceGrupo")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Passes on the result of VerificarCliente_x_Grupo. On False it moves the base MSG_Error
        ''' text into _MsgError without logging it again.
        ''' </summary>
        Public Function VerificarGrupoTieneLicencia() As Boolean
            Try
                If Not VerificarCliente_x_Grupo() Then Throw New Exception(MyBase.MSG_Error)
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns True only when Lic_Cliente_x_Grupo holds no client for Col's system and group. A
        ''' linked client gives False with 'Si hay datos' and a reinitialized Col, so the key must
        ''' be set again before any further keyed call.
        ''' </summary>
        Public Function VerificarCliente_x_Grupo() As Boolean
            Try
                Dim sql As New TQuery(_Transaccion.Conexion)
                sql.Selected(New TField("A", "Cliente_Id"))
                sql.From(New TFrom("Lic_Cliente_x_Grupo", "A", True))
                sql.Where(New TField("A", "Sistema_id"), Nothing, New TValue(_Cols._Grupo_sis_id))
                sql.Where(New TField("A", "Grupo_Id"), Nothing, New TValue(_Cols._Grupo_id))
                If sql.Open Then
                    If sql.RowCount < 1 Then
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "Si hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, sql.MSG_Error, "VerificarClientexSistema")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the Sis_Activo_Venta, Sis_Activo_Renta and Sis_Activo_Demo columns of the
        ''' systems joined to the groups with id pGrupoID. Because Insert draws group ids from the
        ''' maximum over the whole table, an id written by Insert belongs to one system only. With
        ''' no rows, a failed open or an exception, the fresh empty DataTable is returned, and only
        ''' the exception case sets _MsgError.
        ''' </summary>
        Public Function Get_Sistema_Activacion_x_Grupo(ByVal pGrupoID As Integer) As DataTable
            Dim Dta As New DataTable
            Try

                Dim JGrupo As New TJoin(TTipoJoin.Inner, "Lic_Grupo", "G", True)
                JGrupo.Where(New TField("S", "Sistema_id"), Nothing, New TField("G", "Sistema_id"))

                Dim sql As New TQuery(_Transaccion.Conexion)
                sql.Selected(New TField("S", "Sis_Activo_Venta"))
                sql.Selected(New TField("S", "Sis_Activo_Renta"))
                sql.Selected(New TField("S", "Sis_Activo_Demo"))
                sql.From(New TFrom("Lic_Sistema", "S", True))
                sql.From(JGrupo)
                sql.Where(New TField("G", "Grupo_Id"), Nothing, New TValue(pGrupoID))
                If sql.Open Then
                    If sql.Data.Rows.Count > 0 Then
                        Dta = sql.Data
                    End If
                End If
                Return Dta
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Dta
            End Try
        End Function

#End Region

#Region "Estruturas Internar"
        ''' <summary>
        ''' Copies the first row of _Data.Tables(0) into Col after reinitializing it. Callers must
        ''' have added a table with at least one row and with the original column names. A NULL in
        ''' any of the four columns makes CInt or CStr throw, which the calling method's Try
        ''' catches.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            _Cols.Initialize()
            With _Data.Tables(0).Rows(0)
                _Cols._Grupo_sis_id = CInt(.Item("Sistema_id"))
                _Cols._Grupo_id = CInt(.Item("Grupo_Id"))
                _Cols._Grupo_nombre = CStr(.Item("Grupo_Nombre"))
                _Cols._Grupo_tipo_lic = CInt(.Item("Tipo_Licencia"))
            End With
        End Sub

        ''' <summary>
        ''' Computes the next group id as the maximum Grupo_Id over all of Lic_Grupo plus one,
        ''' regardless of system. For example, with ids 3 and 7 stored it returns 8, and on an empty
        ''' table MAX is NULL so it returns 1. It has no Try of its own, so errors reach the caller.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TMax(New TField("A", "Grupo_Id"), "Maximo"))
            Sql.From(New TFrom("Lic_Grupo", "A", True))
            If Sql.Open Then
                If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    ' Maximo arrives as an Object, so the + 1 relies on late binding to add to
                    ' whatever numeric type the provider returns before the result widens to Long.
                    Return Sql.Data.Rows(0).Item("Maximo") + 1
                End If
            End If
            ' Reached only when the query fails to open; its error is then raised to the caller.
            Throw New Exception(Sql.MSG_Error)
        End Function
#End Region

    End Class

End Namespace
