' Maps the Seg_Empresa_x_Usuario table, whose rows link an Emp_Id to a Usuario_Id, onto the
' TManagerTable base. Callers set both keys through Col before calling Insert, Remove, ListKey or
' List. Each of these builds its statement on the inherited _Transaccion connection, and the
' delete and the queries filter on both keys. Failures are logged with Save_Msg, stored in
' _MsgError and reported as False. A successful ListKey fills Col from the found row through
' Record_Load, whereas List keeps its rows in _Data and reinitializes Col.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.Seguridad

    Public Class TSegEmpresaXUsuario
        Inherits TManagerTable

        ''' <summary>
        ''' Carries the key pair that each statement reads at build time, so assign it before any
        ''' call.
        ''' </summary>
        Private _Cols As New TRegSegEmpresaXUsuario
        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        ''' <summary>
        ''' Replacing the record through the setter detaches any reference obtained earlier from
        ''' Get.
        ''' </summary>
        Public Property Col() As TRegSegEmpresaXUsuario
            Get
                Return _Cols
            End Get
            Set(ByVal value As TRegSegEmpresaXUsuario)
                _Cols = value
            End Set
        End Property

        ''' <summary>
        ''' Inserts the current Emp_Id and Usuario_Id with the current time in
        ''' ExU_Fec_Actualizacion. A duplicate pair is rejected or accepted by the database, not
        ''' checked here.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Try
                Dim vInsert As New TInsert(_Transaccion.Conexion)
                vInsert.Table = "Seg_Empresa_x_Usuario"
                vInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                vInsert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                vInsert.Into("ExU_Fec_Actualizacion", New TValue(Now))
                If vInsert.Execute Then
                    Return True
                Else
                    ' The method name is logged as the source, while _MsgError keeps the
                    ' statement's error text for the caller.
                    Save_Msg(Me, vInsert.MSG_Error, "Insert")
                    _MsgError = vInsert.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        Public Overrides Function Modify() As Boolean

            Try

                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Deletes the row matching both key values. Success means only that Execute returned True,
        ''' with no count of rows affected.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Try
                Dim vDelete As New TDelete(_Transaccion.Conexion)
                vDelete.Table = "Seg_Empresa_x_Usuario"
                vDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                vDelete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                If vDelete.Execute Then
                    Return True
                Else
                    Save_Msg(Me, vDelete.MSG_Error, "Remove")
                    _MsgError = vDelete.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Fetches the row for the current key pair and loads it into Col when one exists.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean

            Try

                Dim vQuery As New TQuery(_Transaccion.Conexion)

                vQuery.Selected(New TField("A", "Emp_Id"))
                vQuery.Selected(New TField("A", "Usuario_Id"))

                vQuery.From(New TFrom("seg_empresa_x_usuario", "A", True))
                vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                vQuery.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If vQuery.Open Then
                    ' On zero rows the method returns False with a fixed message and _Eof set. It
                    ' also reinitializes Col, which discards the keys the caller supplied.
                    If vQuery.RowCount > 0 Then
                        _Eof = False
                        Clear()

                        _Data.Tables.Add(vQuery.Data)
                        ' Runs only after the Add and behind the RowCount check, because
                        ' Record_Load reads Tables(0).Rows(0) without verifying a row exists.
                        Record_Load()

                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, vQuery.MSG_Error, "ListKey")
                    _MsgError = vQuery.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Uses the same two-key filter as ListKey but succeeds even with no matches, leaving
        ''' emptiness to be read from _Eof.
        ''' </summary>
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

            Try
                Dim vQuery As New TQuery(_Transaccion.Conexion)

                vQuery.Selected(New TField("A", "Emp_Id"))
                vQuery.Selected(New TField("A", "Usuario_Id"))

                vQuery.From(New TFrom("seg_empresa_x_usuario", "A", True))
                vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                vQuery.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If vQuery.Open Then

                    If vQuery.RowCount > 0 Then
                        _Eof = False
                    Else
                        _Eof = True
                    End If
                    Clear()
                    _Data.Tables.Add(vQuery.Data)
                    ' Success clears earlier error text, and Col is reset, so the results are read
                    ' from _Data.
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, vQuery.MSG_Error, "List")
                    _MsgError = vQuery.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Reads both keys from the first row of the first table into Col. Callers must make sure
        ''' that row exists.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            _Cols.Initialize()
            With _Data.Tables(0).Rows(0)
                _Cols.Emp_Id = .Item("Emp_Id")
                _Cols.Usuario_Id = .Item("Usuario_Id")
            End With
        End Sub


        ''' <summary>
        ''' Always returns 1, independent of the table contents.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Int64
            Return 1
        End Function

    End Class

End Namespace
