' Keeps the branch list (Suc_Id) attached to each monedero of a company in Monedero_Plan_Sucursal.
' SalvarLocalizacion is the main entry point. It opens a transaction on the shared _Transaccion
' connection and reconciles the incoming list row by row: ListDetalle_Sucursal checks whether a
' row exists, then Insertar_Sucursal or Eliminar_Unica_Sucursal apply the change. Afterwards it
' stamps one timestamp on the parent plan, on these branch rows and on the product detail. The ids
' in _Cols, set through Col, drive Insert, Lista_Localizacion and the timestamp update, and every
' failure leaves its text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES
Imports Opr = WELVAVEX.AccesoDatos.OperadoresFiltros

''' <summary>
''' Table manager whose working operations are Insert, Lista_Localizacion and the list save; every
''' command it builds runs on the connection held by _Transaccion.
''' </summary>
Public Class TMonederoPlanSucursal
    Inherits TManagerTable
    ''' <summary>
    ''' Current record; Empresa_Id and Monedero_Id must be filled before calling Lista_Localizacion
    ''' or Modificar_Sucursal_Monedero, because they become the WHERE keys there.
    ''' </summary>
    Private _Cols As New TRegMonederoPlanSucursal
    Private _Bitacora As New TBitacoraSQL
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegMonederoPlanSucursal
        Get
            Return _Cols
        End Get
        Set(value As TRegMonederoPlanSucursal)
            _Cols = value
        End Set
    End Property

    Protected Overrides Function GetNext_Identity() As Long
    End Function

    ''' <summary>
    ''' Writes a single row from _Cols; on failure the message is logged with Save_Msg, kept in
    ''' _MsgError, and False is returned instead of an exception.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Op_Sql As New TInsert(_Transaccion.Conexion)
            With Op_Sql
                .Table = "Monedero_Plan_Sucursal"
                .Into("Emp_Id", New TValue(_Cols.Empresa_Id))
                .Into("Monedero_Id", New TValue(_Cols.Monedero_Id))
                .Into("Suc_Id", New TValue(_Cols.Sucursal_Id))
                ' Timestamp comes from the application clock, whereas Insertar_Sucursal takes it
                ' from the database server with Getdate().
                .Into("Monedero_Fec_Actualizacion", New TValue(Now))
            End With
            If Op_Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Op_Sql.MSG_Error, "Insert")
                _MsgError = Op_Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overloads Overrides Function List(Param As ParamFilter) As Boolean
    End Function

    Public Overrides Function ListKey() As Boolean
    End Function

    Public Overrides Function Modify() As Boolean
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    Public Overrides Function Remove() As Boolean
    End Function
    ''' <summary>
    ''' Retorna la lista de sucursales asociado a un monedero
    ''' </summary>
    Public Function Lista_Localizacion() As List(Of TRegMonederoPlanSucursal)
        ' Returns an empty list when the monedero has no branches but Nothing when the query
        ' fails, so callers must test for Nothing before using the result.
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            Dim Lista As New List(Of TRegMonederoPlanSucursal)
            With SQL
                .Selected(New TField("A", "Monedero_Id", "MonederoId"))
                .Selected(New TField("A", "Suc_Id", "Sucursal_Id"))
                .From(New TFrom("Monedero_Plan_Sucursal", "A", True))
                .Where(New TField("A", "Monedero_Id"), Opr.Igual, New TValue(_Cols.Monedero_Id))
                .Where(New TField("A", "Emp_Id"), Opr.Igual, New TValue(_Cols.Empresa_Id))
                If .Open Then
                    ' Rows are read through the aliases MonederoId and Sucursal_Id given in
                    ' Selected; only those two ids are filled in each returned record.
                    Lista = .Data.Rows.Cast(Of Object).Select(Function(A) New TRegMonederoPlanSucursal With {.Monedero_Id = A("MonederoId"), .Sucursal_Id = A("Sucursal_Id")}).ToList
                Else
                    ' Turning a failed Open into an exception routes it to the catch, which logs
                    ' it and returns Nothing.
                    Throw New Exception(.MSG_Error)
                End If
                Return Lista
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Trabaja la Transaccion
    ''' </summary>
    Public Function Insertar_Lista_Sucursal(ByVal pListaSuc As List(Of TRegMonederoPlanSucursal)) As Boolean
        Try
            ' For each entry, a stored row marked inactive is deleted and an active entry with no
            ' stored row is inserted; stored+active and missing+inactive need no change. Example:
            ' branch 5 active and absent is inserted, while branch 7 inactive and present is
            ' deleted.
            For Each dr As TRegMonederoPlanSucursal In pListaSuc
                If ListDetalle_Sucursal(dr.Monedero_Id, dr.Sucursal_Id, dr.Empresa_Id) = True Then
                    If dr.Activo = False Then
                        If Eliminar_Unica_Sucursal(dr.Monedero_Id, dr.Sucursal_Id, dr.Empresa_Id) = False Then
                            ' The helper's _MsgError is rethrown so the loop stops at the first
                            ' failure; rows already changed stay changed unless the caller rolls
                            ' back, as SalvarLocalizacion does.
                            Throw New Exception(_MsgError)
                        End If
                    End If
                Else
                    If dr.Activo = True Then
                        If Insertar_Sucursal(dr.Monedero_Id, dr.Sucursal_Id, dr.Empresa_Id) = False Then
                            Throw New Exception(_MsgError)
                        End If
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Trabaja la Transaccion
    ''' </summary>
    Public Function Modificar_Sucursal_Monedero(ByVal pFecha_Act As Date) As Boolean
        Try
            ' Touches every branch row of the monedero and company in _Cols, not only those
            ' changed by the list.
            Dim Table As New TUpdate(_Transaccion.Conexion)
            With Table
                .Table = "Monedero_Plan_Sucursal"
                .SetValue("Monedero_Fec_Actualizacion", New TValue(pFecha_Act))
                .Where(New TField("Emp_id"), Opr.Igual, New TValue(_Cols.Empresa_Id))
                .Where(New TField("Monedero_id"), Opr.Igual, New TValue(_Cols.Monedero_Id))
            End With
            If Table.Execute Then
                Return True
            Else
                _MsgError = Table.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Trabaja la Transaccion
    ''' INSERTA O MODIFICA LA LISTA DE DETALLE DE SUCURSAL PARA UN MONEDERO CREADO
    ''' </summary>
    Public Function SalvarLocalizacion(ByVal pListaSuc As List(Of TRegMonederoPlanSucursal)) As Boolean
        Try
            ' Captured once so the parent, branch and product tables all receive the identical
            ' update time.
            Dim Lo_Fecha_Actualizacion = Now
            ' The transaction must be open before any insert, delete or update below, so that one
            ' failure can undo all of them.
            _Transaccion.BeginTransaction()
            'EL LLAMADO EXCLUSIVAMENTE ES DESDE OTRA TRANSACCIONAL
            Dim mMonederoPlan As New TMonederoPlan(_Transaccion.Conexion)
            'SE VALIDA LISTA DE DETALLE SUCURSAL, SI ESUN UPDATE O INSERT
            If Insertar_Lista_Sucursal(pListaSuc) = False Then
                ' Each failed step is converted to an exception so control reaches the single
                ' rollback in the catch.
                Throw New Exception(_MsgError)
            End If
            'MODIFICA LINEA DE TIEMPO PARA LA TABLA MADRE DE MONEDEROS
            If mMonederoPlan.Modificar_Fecha_Monedero(Lo_Fecha_Actualizacion) = False Then
                Throw New Exception(_MsgError)
            End If
            'MODIFICA LINEA DE TIEMPO PARA LA TABLA DE DETALLE DE SUCURSAL
            If Modificar_Sucursal_Monedero(Lo_Fecha_Actualizacion) = False Then
                Throw New Exception(_MsgError)
            End If
            'MODIFICA LINEA DE TIEMPO PARA LA TABLA DE DETALLE DE PRODUCTOS
            If mMonederoPlan.Modificar_Detalle_Monedero(Lo_Fecha_Actualizacion) = False Then
                Throw New Exception(_MsgError)
            End If
            ' Commit happens only after the list and all three timestamp updates succeed.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rollback discards the list inserts and deletes together with any timestamp update
            ' already applied.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    'LISTA EL DETALLE SUCURSAL
    Private Function ListDetalle_Sucursal(ByVal pMonedero_Id As Long, ByVal pSuc_Id As Long, ByVal pEmpresa_Id As Long) As Boolean
        ' Existence test for one monedero/branch/company key; a failed query is rethrown, and
        ' Insertar_Lista_Sucursal's catch turns it into False.
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            With SQL
                .Selected(New TField("A", "Monedero_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Monedero_Fec_Actualizacion"))
                .From(New TFrom("Monedero_Plan_Sucursal", "A", True))
                .Where(New TField("A", "Monedero_Id"), Opr.Igual, New TValue(pMonedero_Id))
                .Where(New TField("A", "Suc_Id"), Opr.Igual, New TValue(pSuc_Id))
                .Where(New TField("A", "Emp_Id"), Opr.Igual, New TValue(pEmpresa_Id))
                If .Open Then
                    ' Any positive count means present, so duplicate rows for the same key are
                    ' treated the same as one.
                    If .RowCount > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return False
        Catch ex As Exception
            ' Rethrows with the original stack so the caller's catch receives the query error
            ' text.
            Throw
        End Try
    End Function
    'AGREGA SUCURSALES PARA UN MONEDERO
    Private Function Insertar_Sucursal(ByVal pMonedero_Id As Long, ByVal pSucId As Long, ByVal pEmpresaId As Long) As Boolean
        Try
            Dim cmd As New TInsert(_Transaccion.Conexion)
            With cmd
                .Table = "Monedero_Plan_Sucursal"
                .Into("Monedero_Id", New TValue(pMonedero_Id))
                .Into("Suc_Id", New TValue(pSucId))
                .Into("Emp_Id", New TValue(pEmpresaId))
                ' Passed as a field expression rather than a value, so the database evaluates
                ' Getdate() and stores server time.
                .Into("Monedero_Fec_Actualizacion", New TField("Getdate()"))
            End With
            If cmd.Execute Then
                Return True
            Else
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' ELIMINAR SUCURSAL DEL MONEDERO
    ''' </summary>
    Private Function Eliminar_Unica_Sucursal(ByVal pMonedero_Id As Long, ByVal pSuc_Id As Long, ByVal pEmpresaId As Long) As Boolean
        Try
            Dim mTablaBorrado As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim mSqlBorrarSucursal As New TQuery(_Transaccion.Conexion)
            Dim Delete As New TDelete(_Transaccion.Conexion)
            ' The delete matches all three keys, removing every row for that monedero, branch and
            ' company, including duplicates.
            With Delete
                .Table = "Monedero_Plan_Sucursal"
                .Where(New TField("Monedero_Id"), Opr.Igual, New TValue(pMonedero_Id))
                .Where(New TField("Suc_Id"), Opr.Igual, New TValue(pSuc_Id))
                .Where(New TField("Emp_Id"), Opr.Igual, New TValue(pEmpresaId))
                If .Execute = False Then
                    Throw New Exception(Delete.MSG_Error)
                End If
            End With
            ' True only after Execute succeeded; any failure returns False with the reason in
            ' _MsgError.
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
