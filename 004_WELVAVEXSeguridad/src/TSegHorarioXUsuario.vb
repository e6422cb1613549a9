' Maps rows of the Seg_Horario_x_Usuario table onto the TManagerTable insert, modify, remove and
' query operations, where each row pairs a user id with a schedule id. Every operation builds its
' statement from the values currently held in Col and runs it on the connection of the inherited
' _Transaccion. None of these methods lets an exception out. On failure each logs through
' Save_Msg, stores the text in _MsgError and returns False. ListKey and List call Clear and then
' place the result table in _Data, and Record_Load copies its first row back into Col.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.Seguridad
    Public Class TSegHorarioXUsuario
        Inherits TManagerTable

        'LLENAR CON LA LISTAS DE CAMPOS
        Private _Cols As New TRegSegHorarioXUsuario
        Public Property Col() As TRegSegHorarioXUsuario
            Get
                Return _Cols
            End Get
            Set(ByVal value As TRegSegHorarioXUsuario)
                _Cols = value
            End Set
        End Property


        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Public Overrides Function Insert() As Boolean
            Try
                Dim InsUsuario As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                With InsUsuario
                    .Table = "Seg_Horario_x_Usuario"
                    .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                    .Into("Horario_Id", New TValue(_Cols.Horario_Id))
                    ' The update timestamp comes from the local clock when the statement is built,
                    ' not from Col.
                    .Into("HxU_Fec_Actualizacion", New TValue(Now))
                    If .Execute Then
                        Return True
                    Else
                        ' When Execute fails, the method name is logged as the source, whereas the
                        ' catch below logs ex.Source instead.
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, InsUsuario.MSG_Error, "Insert")
                        _MsgError = InsUsuario.MSG_Error
                        Return False
                    End If
                End With
            Catch ex As Exception
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function


        Public Overrides Function Modify() As Boolean
            Try
                Dim UpdUsuario As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                With UpdUsuario
                    .Table = "Seg_Horario_x_Usuario"
                    .SetValue("Horario_Id", New TValue(_Cols.Horario_Id))
                    .SetValue("HxU_Fec_Actualizacion", New TValue(Now))
                    ' Only Usuario_Id filters the update, so every row of that user gets the new
                    ' schedule. For example, user 7 holding schedules 2 and 3, modified with
                    ' Horario_Id 5, ends with both rows set to 5.
                    .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                    If .Execute Then
                        Return True
                    Else
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Modify")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                End With
            Catch ex As Exception
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function


        Public Overrides Function Remove() As Boolean
            Try
                Dim Del As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                With Del
                    .Table = "Seg_Horario_x_Usuario"
                    ' Both ids filter the delete, so only the pairing held in Col is removed and
                    ' the user's other schedules stay.
                    .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                    .Where(New TField("Horario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))
                    If .Execute Then
                        Return True
                    Else
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                End With
            Catch ex As Exception
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function


        Public Overrides Function ListKey() As Boolean
            Try
                Dim Consulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                With Consulta
                    .Selected(New TField("A", "Usuario_Id"))
                    .Selected(New TField("A", "Horario_Id"))
                    .From(New TFrom("Seg_Horario_x_Usuario", "A"))
                    .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                    .Where(New TField("A", "Horario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))
                    If .Open() Then
                        ' False comes back both when the query fails and when it finds nothing.
                        ' Only the empty case sets _Eof to True and resets Col, so callers can
                        ' tell the two apart by _Eof.
                        If .RowCount > 0 Then
                            _Eof = False
                            ' Clear empties _Data before the new table is added, which keeps the
                            ' result at Tables(0), where Record_Load reads it.
                            Me.Clear()
                            _Data.Tables.Add(Consulta.Data)
                            Me.Record_Load()
                            Return True
                        Else
                            _Eof = True
                            _MsgError = "No hay datos"
                            _Cols.Initialize()
                            Return False
                        End If
                    Else
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                        _MsgError = Consulta.MSG_Error
                        Return False
                    End If
                End With
            Catch ex As Exception
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function


        Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

            Try
                Dim Consulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                With Consulta
                    .Selected(New TField("A", "Usuario_Id"))
                    .Selected(New TField("A", "Horario_Id"))
                    .From(New TFrom("Seg_Horario_x_Usuario", "A"))
                    .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                    .Where(New TField("A", "Horario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))

                    If .Open Then
                        ' Unlike ListKey, an empty result still returns True, and _Eof signals
                        ' that no rows came back.
                        _Eof = (.RowCount <= 0)

                        Me.Clear()
                        _Data.Tables.Add(Consulta.Data)
                        _MsgError = ""
                        ' Col is reset rather than loaded, so after List the rows must be read
                        ' from _Data, not from Col.
                        _Cols.Initialize()
                        Return True
                    Else
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Consulta.MSG_Error, "List")
                        _MsgError = Consulta.MSG_Error
                        Return False
                    End If
                End With
            Catch ex As Exception
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function


        ''' <summary>
        ''' Reads only row 0 of table 0, so it must run after a query that returned at least one
        ''' row. CInt converts each column into the integer ids held in Col.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            _Cols.Initialize()
            With _Data.Tables(0).Rows(0)
                _Cols.Usuario_Id = CInt(.Item("Usuario_Id"))
                _Cols.Horario_Id = CInt(.Item("Horario_Id"))
            End With

        End Sub


        ''' <summary>
        ''' Returns the constant 1 without consulting the table. Insert takes both key columns from
        ''' Col and does not use a generated id.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Return 1
        End Function

    End Class


End Namespace
