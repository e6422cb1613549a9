' Maps the Seg_Empresa_x_Rol table, whose rows pair a Rol_Id with an Emp_Id, onto the
' TManagerTable base. Callers set both keys through Col and then call Insert, Modify, Remove,
' ListKey or List. Each method builds its statement on the connection of the inherited
' _Transaccion, and every statement except Insert filters on both keys. Errors never reach the
' caller: each method logs through Save_Msg, copies the text into _MsgError and returns False.
' ListKey loads the row it finds back into Col through Record_Load, while List leaves its rows in
' _Data and resets Col.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.Seguridad

    Public Class TSegEmpresaXRol
        Inherits TManagerTable

        ''' <summary>
        ''' Holds the current key pair, which every statement reads when it is built, so the keys
        ''' must be set before calling any method.
        ''' </summary>
        Private _Cols As New TRegSegEmpresaXRol
        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        ''' <summary>
        ''' The setter swaps the whole record object, so a reference taken from an earlier Get no
        ''' longer affects later calls.
        ''' </summary>
        Public Property Col() As TRegSegEmpresaXRol
            Get
                Return _Cols
            End Get
            Set(ByVal value As TRegSegEmpresaXRol)
                _Cols = value
            End Set
        End Property

        ''' <summary>
        ''' Writes the current key pair together with the current time as the update stamp.
        ''' Duplicate handling is left to the database, and its error text comes back through
        ''' MSG_Error.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Try
                Dim vInsert As New TInsert(_Transaccion.Conexion)
                vInsert.Table = "Seg_Empresa_x_Rol"
                vInsert.Into("Rol_Id", New TValue(_Cols.Rol_Id))
                vInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                vInsert.Into("ExR_Fec_Actualizacion", New TValue(Now))
                If vInsert.Execute Then
                    Return True
                Else
                    ' The failure is logged with the method name as its source, and _MsgError
                    ' keeps the same text for the caller.
                    Save_Msg(Me, vInsert.MSG_Error, "Insert")
                    _MsgError = vInsert.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                ' Exceptions are swallowed here, and ex.Source rather than the method name is
                ' logged as the origin.
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Rewrites only the ExR_Fec_Actualizacion stamp on the row matching the current Rol_Id and
        ''' Emp_Id. The key columns themselves are never changed.
        ''' </summary>
        Public Overrides Function Modify() As Boolean

            Try
                Dim vUpdate As New TUpdate(_Transaccion.Conexion)
                vUpdate.Table = "Seg_Empresa_x_Rol"
                vUpdate.SetValue("ExR_Fec_Actualizacion", New TValue(Now))
                vUpdate.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                vUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                If vUpdate.Execute Then
                    Return True
                Else
                    Save_Msg(Me, vUpdate.MSG_Error, "Modify")
                    _MsgError = vUpdate.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Deletes by the same two key conditions as Modify. True reflects only that Execute
        ''' succeeded, not how many rows were removed.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Try
                Dim vDelete As New TDelete(_Transaccion.Conexion)
                vDelete.Table = "Seg_Empresa_x_Rol"
                vDelete.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                vDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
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
        ''' Looks up the row for the current key pair and, when found, copies it back into Col so
        ''' the caller reads the stored values.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean

            Try

                    Dim vQuery As New TQuery(_Transaccion.Conexion)

                    vQuery.Selected(New TField("A", "Rol_Id"))
                    vQuery.Selected(New TField("A", "Emp_Id"))

                    vQuery.From(New TFrom("Seg_Empresa_x_Rol", "A", True))
                    vQuery.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                    vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

                If vQuery.Open Then
                    ' A query that works but finds nothing counts as a miss. _Eof is set,
                    ' _MsgError gets a fixed message and Col is reinitialized, so the keys the
                    ' caller set are lost.
                    If vQuery.RowCount > 0 Then
                        _Eof = False
                        Clear()

                        _Data.Tables.Add(vQuery.Data)
                        ' Record_Load reads Tables(0).Rows(0), so it runs only after the Add and
                        ' only on this branch, where RowCount > 0 guarantees a row exists.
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
        ''' Runs the same two-key query as ListKey, but returns True on any successful open, even
        ''' with zero rows. Emptiness shows only through _Eof.
        ''' </summary>
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

            Try
                Dim vQuery As New TQuery(_Transaccion.Conexion)

                    vQuery.Selected(New TField("A", "Rol_Id"))
                    vQuery.Selected(New TField("A", "Emp_Id"))

                    vQuery.From(New TFrom("Seg_Empresa_x_Rol", "A", True))
                    vQuery.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                    vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

                If vQuery.Open Then

                    If vQuery.RowCount > 0 Then
                        _Eof = False
                    Else
                        _Eof = True
                    End If
                    Clear()
                    _Data.Tables.Add(vQuery.Data)
                    ' A successful List clears earlier error text, and Col is reset, so callers
                    ' read the results from _Data, not from Col.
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
        ''' Copies the first row of the first table into Col. It has no guard of its own, so callers
        ''' must make sure a row exists first.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            _Cols.Initialize()
            With _Data.Tables(0).Rows(0)
                _Cols.Rol_Id = .Item("Rol_Id")
                _Cols.Emp_Id = .Item("Emp_Id")
            End With
        End Sub


        ''' <summary>
        ''' Returns the constant 1 whatever the table holds.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Int64
            Return 1
        End Function

    End Class

End Namespace
