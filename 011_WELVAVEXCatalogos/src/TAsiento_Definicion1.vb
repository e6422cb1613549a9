' Keeps rows of the CON_Asiento_Definicion table, which map a company, branch, type and account id
' to an accounting account and a DEBCRE value. Every operation works through the shared _Cols
' record buffer: callers fill its key fields before a read or write, and single-row reads copy
' their result back into it through Record_Load. Guardar_Asientos is the batch entry point: it
' checks whether the company and branch already have rows, then copies each row of a DataSet into
' _Cols and calls Modify or Insert. Failures never throw out of the public methods; they return
' False and leave the reason in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Torverix


Public Class TAsiento_Definicion1
    Inherits TManagerTable

#Region "Declaraci?n de variables"
    ''' <summary>
    ''' Current record buffer shared by every method: the key fields select rows for reads, updates
    ''' and deletes, and the other fields are the values written.
    ''' </summary>
    Private _Cols As TRegAsiento_Definicion
    ''' <summary>
    ''' Mode flag passed to Modificar_Insertar_Registros when no rows exist yet, so that each
    ''' incoming row is inserted directly.
    ''' </summary>
    Private Asiento_Insertar As Boolean = False
    ''' <summary>
    ''' Declared as String, so True is stored as the text "True"; Guardar_Asientos turns it back
    ''' into the Boolean True with CBool to select update-or-insert mode.
    ''' </summary>
    Private Asiento_Modificar As String = True

#End Region

#Region "Propiedades"
    Public Property Col() As TRegAsiento_Definicion
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAsiento_Definicion)
            _Cols = value
        End Set
    End Property



#End Region

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegAsiento_Definicion
    End Sub


    ''' <summary>
    ''' Writes twelve columns taken from _Cols. Consecutivo is never written here, so its value is
    ''' whatever the table assigns on insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Ins As New TInsert(_Transaccion.Conexion)

            Ins.Table = "CON_Asiento_Definicion"

            Ins.Into("Emp_id", New TValue(_Cols.Emp_id))
            Ins.Into("Suc_id", New TValue(_Cols.Suc_id))
            Ins.Into("Asiento_Tipo", New TValue(_Cols.Tipo))
            Ins.Into("Asiento_Cuenta_id", New TValue(_Cols.Asiento_Cuenta_id))
            Ins.Into("Asiento_TipoCTa", New TValue(_Cols.TipoCTa))
            Ins.Into("Asiento_Cuenta_Conta", New TValue(_Cols.Cuenta_Conta))
            Ins.Into("Asiento_Cuenta_Conta_Nombre", New TValue(_Cols.Cuenta_Conta_Nombre))
            Ins.Into("Asiento_DEBCRE", New TValue(_Cols.DEBCRE))
            Ins.Into("Asiento_Usuario_Crea", New TValue(_Cols.Usuario_Crea))
            Ins.Into("Asiento_Fecha_Crea", New TValue(_Cols.Fecha_Crea))
            Ins.Into("Asiento_Usuario_Modifica", New TValue(_Cols.Usuario_Modifica))
            Ins.Into("Asiento_Fecha_Modifica", New TValue(_Cols.Fecha_Modifica))
            ' A failed execution copies the builder's message into _MsgError instead of throwing,
            ' so callers must check the return value.
            If Ins.Execute Then
                Return True
            Else
                _MsgError = Ins.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates only the eight non-key columns, which include the creation user and date, so those
    ''' values are overwritten with whatever _Cols holds at the time.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim UpD As New TUpdate(_Transaccion.Conexion)
            UpD.Table = "CON_Asiento_Definicion"
            UpD.SetValue("Asiento_TipoCTa", New TValue(_Cols.TipoCTa))
            UpD.SetValue("Asiento_Cuenta_Conta", New TValue(_Cols.Cuenta_Conta))
            UpD.SetValue("Asiento_Cuenta_Conta_Nombre", New TValue(_Cols.Cuenta_Conta_Nombre))
            UpD.SetValue("Asiento_DEBCRE", New TValue(_Cols.DEBCRE))
            UpD.SetValue("Asiento_Usuario_Crea", New TValue(_Cols.Usuario_Crea))
            UpD.SetValue("Asiento_Fecha_Crea", New TValue(_Cols.Fecha_Crea))
            UpD.SetValue("Asiento_Usuario_Modifica", New TValue(_Cols.Usuario_Modifica))
            UpD.SetValue("Asiento_Fecha_Modifica", New TValue(_Cols.Fecha_Modifica))

            ' These four equality filters form the record key (company, branch, type, account id)
            ' used the same way by Remove and ListKey.
            UpD.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            UpD.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            UpD.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            UpD.Where(New TField("Asiento_Cuenta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Asiento_Cuenta_id))
            If UpD.Execute Then
                Return True
            Else
                _MsgError = UpD.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes the rows that match the same four-column key as Modify; if any key field in _Cols is
    ''' left unset, it filters on that field's current value.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "CON_Asiento_Definicion"

            Del.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Del.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Del.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Del.Where(New TField("Asiento_Cuenta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Asiento_Cuenta_id))

            If Del.Execute Then
                Return True
            Else
                _MsgError = Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one definition by its full four-column key, then copies the first returned row into
    ''' _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim SL As New TQuery(_Transaccion.Conexion)
            SL.Selected(New TField("A", "Consecutivo")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Emp_id")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Suc_id")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Tipo")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Cuenta_id")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_TipoCTa")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Cuenta_Conta")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Cuenta_Conta_Nombre")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_DEBCRE")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Usuario_Crea")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Fecha_Crea")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Usuario_Modifica")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Fecha_Modifica")) 'CON_Asiento_Definicion
            SL.From(New TFrom("CON_Asiento_Definicion", "A", True))

            SL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SL.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            SL.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            SL.Where(New TField("A", "Asiento_Cuenta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Asiento_Cuenta_id))

            If SL.Open Then
                ' With no rows, _Eof is set, _Cols is reset and the method returns False with a
                ' fixed message, even though the query itself succeeded.
                If SL.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(SL.Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = SL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every definition for the company and branch in _Cols. The Param argument is not used
    ''' in the filter.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim SL As New TQuery(_Transaccion.Conexion)
            SL.Selected(New TField("A", "Consecutivo")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Emp_id")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Suc_id")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Tipo")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Cuenta_id")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_TipoCTa")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Cuenta_Conta")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Cuenta_Conta_Nombre")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_DEBCRE")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Usuario_Crea")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Fecha_Crea")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Usuario_Modifica")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Fecha_Modifica")) 'CON_Asiento_Definicion
            SL.From(New TFrom("CON_Asiento_Definicion", "A", True))

            SL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SL.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))


            If SL.Open Then
                ' An empty result still returns True; callers must read _Eof to tell whether any
                ' rows came back.
                _Eof = SL.RowCount <= 0

                Me.Clear()
                _Data.Tables.Add(SL.Data)

                _MsgError = ""
                ' The rows stay in _Data, and _Cols is reset rather than loaded, so after a List
                ' call the buffer no longer holds the company and branch that were used to filter.
                _Cols.Initialize()

                Return True
            Else
                _MsgError = SL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever no exception escapes, including when individual rows fail to save. In
    ''' that case the most recent failure message is left in _MsgError.
    ''' </summary>
    Public Function Guardar_Asientos(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pDS As DataSet, ByVal pUsuario_ID As Integer) As Boolean
        Try

            ' Tiene_Registros also returns False when its query fails, so a lookup error sends the
            ' batch down the insert-only path.
            If Tiene_Registros(pEmp_Id, pSuc_Id) Then
                ' Existing rows for the company and branch mean each incoming row is updated first
                ' and inserted only if the update reports failure.
                Modificar_Insertar_Registros(pDS, CBool(Asiento_Modificar))
            Else
                Modificar_Insertar_Registros(pDS, Asiento_Insertar)
            End If
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Like ListKey but without the account id filter, so it matches every account of one type.
    ''' Only the first returned row is copied into _Cols.
    ''' </summary>
    Public Function ListKey_Tipos() As Boolean
        Try
            Dim SL As New TQuery(_Transaccion.Conexion)
            SL.Selected(New TField("A", "Consecutivo")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Emp_id")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Suc_id")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Tipo")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Cuenta_id")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_TipoCTa")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Cuenta_Conta")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Cuenta_Conta_Nombre")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_DEBCRE")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Usuario_Crea")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Fecha_Crea")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Usuario_Modifica")) 'CON_Asiento_Definicion
            SL.Selected(New TField("A", "Asiento_Fecha_Modifica")) 'CON_Asiento_Definicion
            SL.From(New TFrom("CON_Asiento_Definicion", "A", True))

            SL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SL.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            SL.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            If SL.Open Then
                If SL.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(SL.Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = SL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Reads row 0 of the first table in _Data. In the methods shown, it is called only after a
    ''' row-count check, so the row exists.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        ' Each cell is assigned without a DBNull check, so a NULL column value would raise an
        ' error here rather than leave a default in _Cols.
        With _Data.Tables(0).Rows(0)
            _Cols.Consecutivo = .Item("Consecutivo")
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Tipo = .Item("Asiento_Tipo")
            _Cols.Asiento_Cuenta_id = .Item("Asiento_Cuenta_id")
            _Cols.TipoCTa = .Item("Asiento_TipoCTa")
            _Cols.Cuenta_Conta = .Item("Asiento_Cuenta_Conta")
            _Cols.Cuenta_Conta_Nombre = .Item("Asiento_Cuenta_Conta_Nombre")
            _Cols.DEBCRE = .Item("Asiento_DEBCRE")
            _Cols.Usuario_Crea = .Item("Asiento_Usuario_Crea")
            _Cols.Fecha_Crea = .Item("Asiento_Fecha_Crea")
            _Cols.Usuario_Modifica = .Item("Asiento_Usuario_Modifica")
            _Cols.Fecha_Modifica = .Item("Asiento_Fecha_Modifica")
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1 and does not query the table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Checks for any row at all for the company and branch by selecting a single column. It does
    ''' not change _Cols or _Data.
    ''' </summary>
    Public Function Tiene_Registros(ByVal pEmp_Id As Integer, ByVal pSuc_ID As Integer) As Boolean
        Try
            Dim SL As New TQuery(_Transaccion.Conexion)
            SL.Selected(New TField("A", "Asiento_Cuenta_id")) 'CON_Asiento_Definicion

            SL.From(New TFrom("CON_Asiento_Definicion", "A", True))

            SL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            SL.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_ID))

            If SL.Open Then
                ' Any positive row count counts as existing. For example, one stored account for
                ' company 1 and branch 2 makes this True for (1, 2).
                If SL.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                _MsgError = SL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites _Cols field by field for each row, so when the loop ends the buffer holds the
    ''' last row processed. The boolean results of Modify and Insert are not checked; only _MsgError
    ''' records a failure.
    ''' </summary>
    Public Sub Modificar_Insertar_Registros(ByRef pDS As DataSet, ByVal pModificar As Boolean)

        ' Reads only the first table of the DataSet, and its rows must have every column named
        ' below, or Item raises an error that Guardar_Asientos catches.
        For Each row As DataRow In pDS.Tables(0).Rows

            ' Consecutivo is not copied from the incoming row, because neither Insert nor Modify
            ' writes it.
            _Cols.Emp_id = row.Item("Emp_Id")
            _Cols.Suc_id = row.Item("Suc_id")
            _Cols.Tipo = row.Item("Asiento_Tipo")
            _Cols.Asiento_Cuenta_id = row.Item("Asiento_Cuenta_id")
            _Cols.TipoCTa = row.Item("Asiento_TipoCTa")
            _Cols.Cuenta_Conta = row.Item("Asiento_Cuenta_Conta")
            _Cols.Cuenta_Conta_Nombre = row.Item("Asiento_Cuenta_Conta_Nombre")
            _Cols.DEBCRE = row.Item("Asiento_DEBCRE")
            _Cols.Usuario_Crea = row.Item("Asiento_Usuario_Crea")
            _Cols.Fecha_Crea = row.Item("Asiento_Fecha_Crea")
            _Cols.Usuario_Modifica = row.Item("Asiento_Usuario_Modifica")
            _Cols.Fecha_Modifica = row.Item("Asiento_Fecha_Modifica")

            If pModificar Then
                ' An update that returns False, from a builder error or an exception, leads to an
                ' insert attempt with the same values.
                If Not Modify() Then Insert()
            Else
                Insert()
            End If

        Next
    End Sub

End Class
