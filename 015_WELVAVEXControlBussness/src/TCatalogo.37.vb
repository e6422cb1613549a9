' Provides create, update, delete and query operations for commissions, commissions per branch and
' per seller, table-synchronization settings, per-register synchronization and tax-to-account
' chains, each handing the work to a table object built on the shared _Transaccion.Conexion. Every
' method follows the same path: ValidarConexion checks pConexion, a new table object is created,
' key or record values are loaded into its Col or Data where needed, and one data call runs.
' Failures are never raised to the caller. String methods return an error message, with an empty
' string meaning success; DataSet methods return a DataSet built by GenereDSError; record and list
' methods return Nothing. Each Finally block closes the shared connection, so callers must not
' rely on it staying open after any of these methods returns.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Imports Welvavex.Parametros


Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Comision"

    ''' <summary>
    ''' Returns the commission rows that match pParam, taken from the table object's Data once List
    ''' succeeds. Callers always receive a DataSet, because a failed List, an invalid connection or
    ''' an exception is packed into one by GenereDSError, so the contents must be inspected to tell
    ''' real rows from an error.
    ''' </summary>
    Public Function COMI_Comision_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim mResult As DataSet = Nothing
        Try
            ' The table object is built on _Transaccion.Conexion rather than on pConexion, so in
            ' this method the caller's string is used only for this check.
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision(_Transaccion.Conexion)
                If mTabla.List(pParam) Then
                    mResult = mTabla.Data
                Else
                    mResult = GenereDSError(mTabla.MSG_Error)
                End If
            Else
                mResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mResult = GenereDSError(ex.Message)
        Finally
            ' Runs even when validation failed or an exception was caught, so the shared
            ' connection is closed after every call whatever the outcome.
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' List-of-records version of the commission query, returning the result of Lista directly. It
    ''' returns Nothing when validation fails or an exception occurs, so a Nothing result does not
    ''' separate a bad connection from a failure inside Lista.
    ''' </summary>
    Public Function COMI_Comision_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegComision)
        Dim mResult As List(Of TRegComision) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision(_Transaccion.Conexion)
                mResult = mTabla.Lista(pParam)
            End If
        Catch ex As Exception
            ' The exception text is dropped here, unlike the DataSet versions, which pass it on
            ' through GenereDSError.
            mResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

#End Region

#Region "Comision X Sucursal"

    ''' <summary>
    ''' Inserts commission-per-branch rows, supplied as a DataSet, for one company, branch and
    ''' commission. Returns an empty string on success, otherwise the table object's error text, the
    ''' fixed invalid-connection text or the exception message.
    ''' </summary>
    Public Function COMI_Comision_X_Sucursal_Insert(pConexion As String, pDatos As DataSet, pEmp_Id As Int32, pSuc_Id As Int32, pComision_Id As Int32) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Sucursal(_Transaccion.Conexion)
                ' The three key values are put on Col and the rows on Data, all before Insert
                ' runs, so both are in place when the insert starts.
                mTabla.Col.Emp_Id = pEmp_Id
                mTabla.Col.Suc_Id = pSuc_Id
                mTabla.Col.Comision_Id = pComision_Id
                mTabla.Data = pDatos
                If Not mTabla.Insert Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                ' This fixed text is the same in every string-returning method, and the DataSet
                ' methods hand the same text to GenereDSError, so callers can compare against it.
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' The exception is turned into its message and not rethrown, so the caller gets a
            ' non-empty string instead of an exception.
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Replaces the table object's Col with the caller's record, so Modify works on exactly the
    ''' values passed in, key fields included.
    ''' </summary>
    Public Function COMI_Comision_X_Sucursal_Update(pConexion As String, pDatos As TRegComision_X_Sucursal) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Sucursal(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Modify Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Deletes one commission range row for a branch using a four-part key: the three identifiers
    ''' plus the range minimum, which is stored in Col.Minimo. For example, pEmp_Id 1, pSuc_Id 2,
    ''' pComision_Id 5 and pRango_Min 100 set those four Col fields before Remove runs.
    ''' </summary>
    Public Function COMI_Comision_X_Sucursal_Delete(pConexion As String, pEmp_Id As Int32, pSuc_Id As Int32, pComision_Id As Int32, pRango_Min As Int32) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Sucursal(_Transaccion.Conexion)
                mTabla.Col.Emp_Id = pEmp_Id
                mTabla.Col.Suc_Id = pSuc_Id
                mTabla.Col.Comision_Id = pComision_Id
                mTabla.Col.Minimo = pRango_Min
                If Not mTabla.Remove Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Looks up a commission-per-branch record by company, branch and commission only; Col.Minimo
    ''' is not set before ListKey. Returns the Col that ListKey filled, or Nothing when ListKey
    ''' reports false, the connection is invalid or an exception occurs.
    ''' </summary>
    Public Function COMI_Comision_X_Sucursal_ListKey(pConexion As String, pEmp_Id As Int32, pSuc_Id As Int32, pComision_Id As Int32) As TRegComision_X_Sucursal
        Dim mResult As TRegComision_X_Sucursal = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Sucursal(_Transaccion.Conexion)
                mTabla.Col.Emp_Id = pEmp_Id
                mTabla.Col.Suc_Id = pSuc_Id
                mTabla.Col.Comision_Id = pComision_Id
                ' Col holds the search key before ListKey and is the returned result after it, so
                ' one object serves as both input and output.
                If mTabla.ListKey Then
                    mResult = mTabla.Col
                End If
            End If
        Catch ex As Exception
            mResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Same DataSet contract as the commission list: the filtered rows on success, otherwise a
    ''' GenereDSError DataSet that carries the message.
    ''' </summary>
    Public Function COMI_Comision_X_Sucursal_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim mResult As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Sucursal(_Transaccion.Conexion)
                If mTabla.List(pParam) Then
                    mResult = mTabla.Data
                Else
                    mResult = GenereDSError(mTabla.MSG_Error)
                End If
            Else
                mResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Bulk insert from typed records. Company, branch and commission are set on Col once, and the
    ''' whole list goes to Insert_List in a single call; a false result returns MSG_Error.
    ''' </summary>
    Public Function COMI_Comision_X_Sucursal_Insert_List(pConexion As String, pDatos As List(Of TRegComision_X_Sucursal), pEmp_Id As Int32, pSuc_Id As Int32, pComision_id As Int32) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Sucursal(_Transaccion.Conexion)
                mTabla.Col.Emp_Id = pEmp_Id
                mTabla.Col.Suc_Id = pSuc_Id
                mTabla.Col.Comision_Id = pComision_id
                If Not mTabla.Insert_List(pDatos) Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Returns the records from Lista, or Nothing on an invalid connection or exception, with no
    ''' error text kept.
    ''' </summary>
    Public Function COMI_Comision_X_Sucursal_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegComision_X_Sucursal)
        Dim mResult As List(Of TRegComision_X_Sucursal) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Sucursal(_Transaccion.Conexion)
                mResult = mTabla.Lista(pParam)
            End If
        Catch ex As Exception
            mResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

#End Region

#Region "Comision X Vendedor"

    ''' <summary>
    ''' Works like the per-branch insert but for sellers: key values on Col, rows on Data, then
    ''' Insert, with an empty string meaning success.
    ''' </summary>
    Public Function COMI_Comision_X_Vendedor_Insert(pConexion As String, pDatos As DataSet, pEmp_Id As Int32, pSuc_Id As Int32, pComision_id As Int32) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Vendedor(_Transaccion.Conexion)
                mTabla.Col.Emp_Id = pEmp_Id
                mTabla.Col.Suc_Id = pSuc_Id
                mTabla.Col.Comision_Id = pComision_id
                mTabla.Data = pDatos
                If Not mTabla.Insert Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' The caller's record becomes Col as a whole, and Modify then acts on it.
    ''' </summary>
    Public Function COMI_Comision_X_Vendedor_Update(pConexion As String, pDatos As TRegComision_X_Vendedor) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Vendedor(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Modify Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' The parameter order here is company, commission, branch, seller, which differs from the
    ''' insert methods' company, branch, commission. Positional callers must follow this order, or
    ''' the identifiers end up in the wrong key fields. All four values are on Col before Remove
    ''' runs.
    ''' </summary>
    Public Function COMI_Comision_X_Vendedor_Delete(pConexion As String, pEmp_Id As Int32, pComision_Id As Int32, pSuc_Id As Int32, pVendedor_Id As Int32) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Vendedor(_Transaccion.Conexion)
                mTabla.Col.Emp_Id = pEmp_Id
                mTabla.Col.Comision_Id = pComision_Id
                mTabla.Col.Suc_Id = pSuc_Id
                mTabla.Col.Vendedor_Id = pVendedor_Id
                If Not mTabla.Remove Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Uses the same parameter order as the seller delete. Unlike the per-branch lookup, the full
    ''' four-part key, including Vendedor_Id, is set before ListKey, and the filled Col is returned
    ''' on success.
    ''' </summary>
    Public Function COMI_Comision_X_Vendedor_ListKey(pConexion As String, pEmp_Id As Int32, pComision_Id As Int32, pSuc_Id As Int32, pVendedor_Id As Int32) As TRegComision_X_Vendedor
        Dim mResult As TRegComision_X_Vendedor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Vendedor(_Transaccion.Conexion)
                mTabla.Col.Emp_Id = pEmp_Id
                mTabla.Col.Comision_Id = pComision_Id
                mTabla.Col.Suc_Id = pSuc_Id
                mTabla.Col.Vendedor_Id = pVendedor_Id
                If mTabla.ListKey Then
                    mResult = mTabla.Col
                End If
            End If
        Catch ex As Exception
            mResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Filtered seller-commission rows under the same DataSet and GenereDSError contract as the
    ''' other List methods.
    ''' </summary>
    Public Function COMI_Comision_X_Vendedor_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim mResult As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Vendedor(_Transaccion.Conexion)
                If mTabla.List(pParam) Then
                    mResult = mTabla.Data
                Else
                    mResult = GenereDSError(mTabla.MSG_Error)
                End If
            Else
                mResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Sets the shared company, branch and commission on Col once, then passes every seller record
    ''' to Insert_List in a single call.
    ''' </summary>
    Public Function COMI_Comision_X_Vendedor_Insert_List(pConexion As String, pDatos As List(Of TRegComision_X_Vendedor), pEmp_Id As Int32, pSuc_Id As Int32, pComision_id As Int32) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Vendedor(_Transaccion.Conexion)
                mTabla.Col.Emp_Id = pEmp_Id
                mTabla.Col.Suc_Id = pSuc_Id
                mTabla.Col.Comision_Id = pComision_id
                If Not mTabla.Insert_List(pDatos) Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Returns the seller-commission records from Lista, or Nothing when the connection is invalid
    ''' or an exception occurs.
    ''' </summary>
    Public Function COMI_Comision_X_Vendedor_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegComision_X_Vendedor)
        Dim mResult As List(Of TRegComision_X_Vendedor) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TComision_X_Vendedor(_Transaccion.Conexion)
                mResult = mTabla.Lista(pParam)
            End If
        Catch ex As Exception
            mResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

#End Region

#Region "Sincroniza_Tablas"

    ''' <summary>
    ''' Inserts one synchronization-table setting from a typed record assigned whole to Col; an
    ''' empty string means success.
    ''' </summary>
    Public Function PV_Sincroniza_Tablas_Insert(pConexion As String, pDatos As TRegSincroniza_Tablas) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincroniza_Tablas(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Insert Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' The caller's record replaces Col before Modify, so every field it carries is the value used
    ''' for the update.
    ''' </summary>
    Public Function PV_Sincroniza_Tablas_Update(pConexion As String, pDatos As TRegSincroniza_Tablas) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincroniza_Tablas(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Modify Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Synchronization settings are addressed by table name alone: only Col.Nombre is set before
    ''' Remove.
    ''' </summary>
    Public Function PV_Sincroniza_Tablas_Delete(pConexion As String, pTabla_Nombre As String) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincroniza_Tablas(_Transaccion.Conexion)
                mTabla.Col.Nombre = pTabla_Nombre
                If Not mTabla.Remove Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Runs Actualizar_Tablas_X_Caja with the filter and reports only success or the error text; no
    ''' data comes back to the caller.
    ''' </summary>
    Public Function PV_Cajas_X_Tabla_Actualizar(pConexion As String, pParam As ParamFilter) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincroniza_Tablas(_Transaccion.Conexion)
                If Not mTabla.Actualizar_Tablas_X_Caja(pParam) Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Finds a synchronization setting by table name and returns the Col filled by ListKey, or
    ''' Nothing when it is not found or on any failure.
    ''' </summary>
    Public Function PV_Sincroniza_Tablas_ListKey(pConexion As String, pTabla_Nombre As String) As TRegSincroniza_Tablas
        Dim mResult As TRegSincroniza_Tablas = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincroniza_Tablas(_Transaccion.Conexion)
                mTabla.Col.Nombre = pTabla_Nombre
                If mTabla.ListKey Then
                    mResult = mTabla.Col
                End If
            End If
        Catch ex As Exception
            mResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' The only method in this region without the PV_ prefix. It forwards to the table object's
    ''' method of the same name and, like the other list methods, yields Nothing on an invalid
    ''' connection or exception.
    ''' </summary>
    Public Function Lista_Tablas_x_Caja_Ordenadas(pConexion As String, pParam As ParamFilter) As List(Of TRegSincroniza_Tablas)
        Dim mResult As List(Of TRegSincroniza_Tablas) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincroniza_Tablas(_Transaccion.Conexion)
                mResult = mTabla.Lista_Tablas_x_Caja_Ordenadas(pParam)
            End If
        Catch ex As Exception
            mResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    Public Function PV_Sincroniza_Tablas_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim mResult As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincroniza_Tablas(_Transaccion.Conexion)
                If mTabla.List(pParam) Then
                    mResult = mTabla.Data
                Else
                    mResult = GenereDSError(mTabla.MSG_Error)
                End If
            Else
                mResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Calls List_Cajas_X_Tabla instead of List. On success the table object's Data holds the
    ''' result, which is returned under the same DataSet and GenereDSError contract.
    ''' </summary>
    Public Function PV_Cajas_X_Tabla_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim mResult As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincroniza_Tablas(_Transaccion.Conexion)
                If mTabla.List_Cajas_X_Tabla(pParam) Then
                    mResult = mTabla.Data
                Else
                    mResult = GenereDSError(mTabla.MSG_Error)
                End If
            Else
                mResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' The caller's DataSet is assigned to Data before GuardarSincronizaciones runs, so that call
    ''' works from these rows; a false result returns MSG_Error.
    ''' </summary>
    Public Function PV_Cajas_X_Tabla_Sincronizar(pConexion As String, pDatos As DataSet) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincroniza_Tablas(_Transaccion.Conexion)
                mTabla.Data = pDatos
                If Not mTabla.GuardarSincronizaciones Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

#End Region

#Region "Sincronizar Tablas Por Caja"

    ''' <summary>
    ''' Lista_Tablas_X_Caja takes no arguments, so register, company and branch must be placed on
    ''' Col first. Their order among themselves does not matter, but all three must come before the
    ''' call. Returns Nothing on an invalid connection or exception.
    ''' </summary>
    Public Function PVSincronizaTablasCaja_ListaTablasXCaja(pConexion As String, pEmpresaId As Integer, pSucursalId As Integer, pCajaId As Integer) As List(Of TRegSincronizaTablasCaja)
        Dim mResult As List(Of TRegSincronizaTablasCaja) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincronizaTablasCaja(_Transaccion.Conexion)
                mTabla.Col.Caja_Id = pCajaId
                mTabla.Col.Emp_Id = pEmpresaId
                mTabla.Col.Suc_Id = pSucursalId
                mResult = mTabla.Lista_Tablas_X_Caja()
            End If
        Catch ex As Exception
            mResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Forces synchronization of one table for a register: the caller's record becomes Col and
    ''' ForzarSincronizacionTabla acts on it, with an empty string returned on success.
    ''' </summary>
    Public Function PVSincronizaTablasCaja_ForzarSincronizacionTabla(pConexion As String, pTabla As TRegSincronizaTablasCaja) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TSincronizaTablasCaja(_Transaccion.Conexion)
                mTabla.Col = pTabla
                If Not mTabla.ForzarSincronizacionTabla() Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

#End Region

#Region "Cadena Impuesto Cuenta Contable"

    ''' <summary>
    ''' Unlike the commission inserts, no key values are set on Col here, so everything Insert needs
    ''' has to be in the DataSet placed on Data.
    ''' </summary>
    Public Function Cadena_Impuesto_Cuenta_Conta_Insert(pConexion As String, pDatos As DataSet) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TImpuesto_Cuenta_Conta(_Transaccion.Conexion)
                mTabla.Data = pDatos
                If Not mTabla.Insert Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' The whole record is assigned to Col, so Modify uses the key and values exactly as the caller
    ''' supplied them.
    ''' </summary>
    Public Function Cadena_Impuesto_Cuenta_Conta_Update(pConexion As String, pDatos As TRegImpuesto_Cuenta_Conta) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TImpuesto_Cuenta_Conta(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Modify Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

    ''' <summary>
    ''' Uses a four-part key of company, chain, tax and Tipo. For example, pEmp_id 1, pCadena_id 4,
    ''' pImpuesto_id 2 and pTipo 1 set those Col fields before Remove runs; the same tax with
    ''' another Tipo gives a different key value.
    ''' </summary>
    Public Function Cadena_Impuesto_Cuenta_Conta_Delete(pConexion As String, pEmp_id As Int32, pCadena_id As Int32, pImpuesto_id As Int32, pTipo As Integer) As String
        Dim mResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TImpuesto_Cuenta_Conta(_Transaccion.Conexion)
                mTabla.Col.Emp_id = pEmp_id
                mTabla.Col.Cadena_id = pCadena_id
                mTabla.Col.Impuesto_id = pImpuesto_id
                mTabla.Col.Tipo = pTipo
                If Not mTabla.Remove Then
                    mResult = mTabla.MSG_Error
                End If
            Else
                mResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            mResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mResult
    End Function

#End Region

End Class
