' Reads and writes journal-entry definitions in CON_Asiento_Definicion, which map a company,
' branch, entry type and account key to an accounting account and debit/credit side, and writes
' posted entry lines to CON_Asiento_Detalle. Both classes take their input rows from the first
' table of the inherited _Data set, and the list methods add their results to that same set. Every
' public method reports success as a Boolean and leaves its error text in _MsgError. The account
' lookup methods also return the found account code through _MsgError, so callers read it there
' only after a True result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
''' <summary>
''' Members are matched against Asiento_Tipo by name through ToString, not by number, so renaming a
''' member changes the stored key it finds.
''' </summary>
Public Enum Asiento_Tipo
    COM = 0
    COM_EXT = 1 'COMPRA EXTERIOR
    FACT_CON = 2
    FACT_CRE = 3
    INV_DESP = 4
    INV_MOV = 5
    INV_PROD = 6
    INV_SUC = 7
    APART = 8
    SERV_EXT = 9
    COM_EXT_CON = 10
    RET_DIV = 11
End Enum

''' <summary>
''' Also compared by member name through ToString, so each name must equal the text stored in
''' Asiento_Cuenta_id.
''' </summary>
Public Enum Cuenta_id
    COM_DESC_EXE = 0
    COM_DESC_GRA = 1
    COM_EXE = 2
    COM_GRA = 3
    IMP_VENTAS = 4
    INV_COSTO = 5
    INV_DESP = 6
    INV_MOV_ID = 7
    INV_PROD = 8
    INV_SUC = 9
    VEN_DESC_EXE = 10
    VEN_DESC_GRA = 11
    VEN_EFECTIVO = 12
    VEN_EXE = 13
    VEN_GRA = 14
    VEN_TARJETA = 15
    DESC_PP = 16
End Enum
Public Class TAsiento_Definicion
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Upserts every row of _Data.Tables(0): it tries an UPDATE keyed on Emp_id, Suc_id,
    ''' Asiento_Tipo and Asiento_Cuenta_id, and INSERTs only when no row matched. Each row needs the
    ''' columns Emp_Id, Suc_id, Tipo, Cuenta_id, Tipo_Cuenta, Cuenta_Conta, Cuenta_Conta_Nombre,
    ''' DEBCRE, Usuario_Id and Fecha.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' One transaction wraps all rows, so a failure on any row rolls back the updates and
            ' inserts already made for earlier rows.
            _Transaccion.BeginTransaction()
            Dim Query_Insert As New TInsert(_Transaccion.Conexion)
            Dim Query_Update As New TUpdate(_Transaccion.Conexion)
            Dim Fila As DataRow
            For Each Fila In _Data.Tables(0).Rows
                Query_Update.Clear()

                Query_Update.Table = "CON_Asiento_Definicion"
                Query_Update.SetValue("Asiento_TipoCTa", New TValue(Fila.Item("Tipo_Cuenta")))
                Query_Update.SetValue("Asiento_Cuenta_Conta", New TValue(Fila.Item("Cuenta_Conta")))
                Query_Update.SetValue("Asiento_Cuenta_Conta_Nombre", New TValue(Fila.Item("Cuenta_Conta_Nombre")))
                Query_Update.SetValue("Asiento_DEBCRE", New TValue(Fila.Item("DEBCRE")))
                ' Usuario_Id and Fecha fill the modify audit columns here, but the create audit
                ' columns when the insert branch runs.
                Query_Update.SetValue("Asiento_Usuario_Modifica", New TValue(Fila.Item("Usuario_Id")))
                Query_Update.SetValue("Asiento_Fecha_Modifica", New TValue(Fila.Item("Fecha")))
                Query_Update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Fila.Item("Emp_Id")))
                Query_Update.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Fila.Item("Suc_id")))
                Query_Update.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(Fila.Item("Tipo")))
                Query_Update.Where(New TField("Asiento_Cuenta_id"), OperadoresFiltros.Igual, New TValue(Fila.Item("Cuenta_id")))
                If Query_Update.Execute() Then
                    ' Zero affected rows means this key has no definition yet. For example, a new
                    ' Tipo "FACT_CON" with Cuenta_id "VEN_EFECTIVO" for a branch gets inserted,
                    ' while an existing one is only updated.
                    If Query_Update.RowAfected = 0 Then
                        Query_Insert.Clear()
                        Query_Insert.Table = "CON_Asiento_Definicion"
                        Query_Insert.Into("Emp_id", New TValue(Fila.Item("Emp_Id")))
                        Query_Insert.Into("Suc_id", New TValue(Fila.Item("Suc_id")))
                        Query_Insert.Into("Asiento_Tipo", New TValue(Fila.Item("Tipo")))
                        Query_Insert.Into("Asiento_Cuenta_id", New TValue(Fila.Item("Cuenta_id")))
                        Query_Insert.Into("Asiento_TipoCTa", New TValue(Fila.Item("Tipo_Cuenta")))
                        Query_Insert.Into("Asiento_Cuenta_Conta", New TValue(Fila.Item("Cuenta_Conta")))
                        Query_Insert.Into("Asiento_Cuenta_Conta_Nombre", New TValue(Fila.Item("Cuenta_Conta_Nombre")))
                        Query_Insert.Into("Asiento_DEBCRE", New TValue(Fila.Item("DEBCRE")))
                        Query_Insert.Into("Asiento_Usuario_Crea", New TValue(Fila.Item("Usuario_Id")))
                        Query_Insert.Into("Asiento_Fecha_Crea", New TValue(Fila.Item("Fecha")))
                        If Not Query_Insert.Execute Then
                            Throw New System.Exception(Query_Insert.MSG_Error)
                        End If
                    Else
                        'MODIFICO
                    End If
                Else
                    ' Throwing sends control to the Catch block, which logs the message and rolls
                    ' back the whole batch.
                    Throw New System.Exception(Query_Update.MSG_Error)
                End If
            Next
            ' Commit runs only after every row was updated or inserted. An empty input table
            ' commits nothing and returns True.
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Lists every definition of the company and branch in Param, with its type, account key,
    ''' account code, account name and debit/credit side. The result table is added to _Data, and
    ''' _Eof is True when no rows came back.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try
            Dim Sql_Query As New TQuery(_Transaccion.Conexion)
            Sql_Query.Selected(New TField("A", "Asiento_Tipo"))
            Sql_Query.Selected(New TField("A", "Asiento_Cuenta_id"))
            Sql_Query.Selected(New TField("A", "Asiento_Cuenta_Conta"))
            Sql_Query.Selected(New TField("A", "Asiento_Cuenta_Conta_Nombre"))
            Sql_Query.Selected(New TField("A", "Asiento_DEBCRE"))

            Sql_Query.From(New TFrom("CON_Asiento_Definicion", "A", True))

            Sql_Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql_Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            If Sql_Query.Open Then
                ' _Eof is computed from RowCount before Me.Clear runs, so clearing does not change
                ' it.
                _Eof = (Sql_Query.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql_Query.Data)
                _MsgError = ""
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql_Query.MSG_Error, "List")
                _MsgError = Sql_Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the definitions of one entry type for a company and branch, and adds them to _Data
    ''' without clearing earlier tables first. The type is compared as text, so pass a name such as
    ''' "FACT_CRE".
    ''' </summary>
    Public Function ListKey_Tipos(pEmp_Id As Integer, Suc_Id As Integer, pTipo As String) As Boolean

        Try
            Dim Sql_Query As New TQuery(_Transaccion.Conexion)
            Sql_Query.Selected(New TField("A", "Emp_id"))
            Sql_Query.Selected(New TField("A", "Suc_id"))
            Sql_Query.Selected(New TField("A", "Asiento_Tipo"))
            Sql_Query.Selected(New TField("A", "Asiento_Cuenta_id"))
            Sql_Query.Selected(New TField("A", "Asiento_TipoCTa"))
            Sql_Query.Selected(New TField("A", "Asiento_Cuenta_Conta"))
            Sql_Query.Selected(New TField("A", "Asiento_DEBCRE"))

            Sql_Query.From(New TFrom("CON_Asiento_Definicion", "A", True))

            Sql_Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Sql_Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Suc_Id))
            Sql_Query.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))

            If Sql_Query.Open Then
                ' An empty result adds no table and returns False with "No hay datos", so a False
                ' here can mean either no rows or a query error.
                If Sql_Query.RowCount > 0 Then
                    _Data.Tables.Add(Sql_Query.Data)
                    Return True

                Else
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                _MsgError = Sql_Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Finds the account defined for cash sales under the cash-invoice entry type of a company and
    ''' branch. On success, the account code is placed in _MsgError.
    ''' </summary>
    Public Function Obtener_Cuenta_Recibos(pEmp_Id As Integer, pSuc_Id As Integer) As Boolean
        Try
            Dim Sql_Query As New TQuery(_Transaccion.Conexion)
            Sql_Query.Selected(New TField("Asiento_Cuenta_Conta"))
            Sql_Query.From(New TFrom("Con_Asiento_Definicion", True))
            Sql_Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Sql_Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            ' ToString yields the member name, so the filter becomes Asiento_Tipo = "FACT_CON" and
            ' Asiento_Cuenta_Id = "VEN_EFECTIVO".
            Sql_Query.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(Asiento_Tipo.FACT_CON.ToString))
            Sql_Query.Where(New TField("Asiento_Cuenta_Id"), OperadoresFiltros.Igual, New TValue(Cuenta_id.VEN_EFECTIVO.ToString))

            If Sql_Query.Open Then
                If Sql_Query.RowCount > 0 Then
                    ' Only the first matching row is read. If duplicates exist, the others are
                    ' ignored.
                    _MsgError = CStr(Sql_Query.Data.Rows(0).Item("Asiento_Cuenta_Conta"))
                    Return True
                Else
                    _MsgError = "La cuenta no ha sido definida"
                    Return False
                End If
            Else
                _MsgError = Sql_Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as Obtener_Cuenta_Recibos, but for type "FACT_CRE" and account key "DESC_PP".
    ''' The found code is again returned in _MsgError.
    ''' </summary>
    Public Function Obtener_Cuenta_Notas_Pronto_Pago(pEmp_Id As Integer, pSuc_Id As Integer) As Boolean
        Try
            Dim Sql_Query As New TQuery(_Transaccion.Conexion)
            Sql_Query.Selected(New TField("Asiento_Cuenta_Conta"))
            Sql_Query.From(New TFrom("Con_Asiento_Definicion", True))
            Sql_Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Sql_Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Sql_Query.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(Asiento_Tipo.FACT_CRE.ToString))
            Sql_Query.Where(New TField("Asiento_Cuenta_Id"), OperadoresFiltros.Igual, New TValue(Cuenta_id.DESC_PP.ToString))

            If Sql_Query.Open Then
                If Sql_Query.RowCount > 0 Then
                    _MsgError = CStr(Sql_Query.Data.Rows(0).Item("Asiento_Cuenta_Conta"))
                    Return True
                Else
                    _MsgError = "La cuenta no ha sido definida"
                    Return False
                End If
            Else
                _MsgError = Sql_Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks that a card, identified by authorizer and card number, has all three of its accounts
    ''' defined under the "GENERAL" entry type for the company and branch.
    ''' </summary>
    Public Function Asiento_Verifica_Cuenta_Tarjeta(pEmp_Id As Integer, pSuc_Id As Integer, pTarjeta As Integer, pAutorizador As Integer) As Boolean
        Try
            ' The three account keys combine a prefix (TARJ_, GAST_TARJ_, RET_TARJ_) with the
            ' authorizer and card numbers. For example, authorizer 2 and card 5 give keys ending
            ' in _2_5. They are joined with commas into one set for the En filter.
            Dim TAR1 As String = "TARJ_" & pAutorizador.ToString & "_" & pTarjeta.ToString & "'"
            Dim TAR2 As String = "'GAST_TARJ_" & pAutorizador.ToString & "_" & pTarjeta.ToString & "'"
            Dim TAR3 As String = "'RET_TARJ_" & pAutorizador.ToString & "_" & pTarjeta.ToString & ""

            Dim Sql_Query As New TQuery(_Transaccion.Conexion)
            Sql_Query.Selected(New TField("Asiento_Cuenta_Conta"))
            Sql_Query.From(New TFrom("Con_Asiento_Definicion", True))
            Sql_Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Sql_Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Sql_Query.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue("GENERAL"))

            Sql_Query.Where(New TField("Asiento_Cuenta_Id"), OperadoresFiltros.En, New TConjuntoString(TAR1 & "," & TAR2 & "," & TAR3))

            If Sql_Query.Open Then
                ' Success needs exactly three matching rows, one for each key. Fewer rows, or
                ' more, report the account as undefined.
                If Sql_Query.RowCount = 3 Then
                    ' Rows come back in no set order, so the code placed in _MsgError is just
                    ' whichever matching account comes first.
                    _MsgError = CStr(Sql_Query.Data.Rows(0).Item("Asiento_Cuenta_Conta"))
                    Return True
                Else
                    _MsgError = "La cuenta no ha sido definida"
                    Return False
                End If
            Else
                _MsgError = Sql_Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()

    End Sub
    ''' <summary>
    ''' Returns the constant 1, because these tables are keyed by company, branch, type and account
    ''' rather than by a generated identity.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class

'-----------------------------
Public Class TAsiento_Detalle
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Inserts each row of _Data.Tables(0) as one entry line, reading Emp_id, Cadena_id, Suc_id,
    ''' Tipo, Documento, Cuenta_ID, Cuenta_Conta, DEBCRE, Fecha and Monto. It stops at the first row
    ''' that fails and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' A single TInsert is reused for every row, which is why Clear is called at the start
            ' of each pass.
            Dim Sql As New TInsert(_Transaccion.Conexion)

            Dim Fila As DataRow
            For Each Fila In _Data.Tables(0).Rows

                Sql.Clear()
                Sql.Table = "CON_Asiento_Detalle"
                Sql.Into("Emp_id", New TValue(Fila.Item("Emp_id")))
                Sql.Into("Cadena_id", New TValue(Fila.Item("Cadena_id")))
                Sql.Into("Suc_id", New TValue(Fila.Item("Suc_id")))
                Sql.Into("Asiento_Tipo", New TValue(Fila.Item("Tipo")))
                Sql.Into("Asiento_Documento", New TValue(Fila.Item("Documento")))
                Sql.Into("Asiento_Cuenta_ID", New TValue(Fila.Item("Cuenta_ID")))
                Sql.Into("Asiento_Cuenta_Conta", New TValue(Fila.Item("Cuenta_Conta")))
                Sql.Into("Asiento_DEBCRE", New TValue(Fila.Item("DEBCRE")))
                Sql.Into("Asiento_Fecha", New TValue(Fila.Item("Fecha")))
                Sql.Into("Asiento_Monto", New TValue(Fila.Item("Monto")))
                ' New lines are always written with closing id 0.
                Sql.Into("Asiento_Cierre_id", New TValue(0))

                ' A failed insert is logged and stored in _MsgError before returning. Rows
                ' inserted earlier in this loop are not touched by this method.
                If Not Sql.Execute() Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If

            Next
            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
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

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Lists nothing and always reports False. Detail lines are only written through Insert.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return False
    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1

    End Function

End Class
