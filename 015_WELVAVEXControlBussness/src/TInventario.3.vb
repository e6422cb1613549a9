' Exposes inventory adjustments, cost adjustments and local orders through one
' connection-string-driven business class. Each public function follows the same steps. It checks
' the connection string with ValidarConexion, builds a fresh TAjuste, TAjusteCosto or TOrdenLocal
' on the inherited _Transaccion.Conexion, loads the inputs into that object's Col record or Data
' DataSet, and calls one operation whose Boolean result it translates. Reads return the object's
' Data or a DataSet from GenereDSError carrying the message. Writes return an empty string on
' success or the error text. Every function closes that connection in Finally, so no data object
' or open connection survives a call.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario

Partial Public Class TInventario
    Inherits TControlBusiness

#Region "Ajuste"
    ''' <summary>
    ''' The filter goes to TAjuste.List unchanged and nothing in Col is set, so the filter alone
    ''' decides the rows. A False result, a rejected connection string and an exception all come
    ''' back as an error DataSet built by GenereDSError, so callers inspect the returned DataSet
    ''' rather than catch exceptions.
    ''' </summary>
    Public Function Ajuste_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim dts As DataSet = Nothing

        Try
            ' The data object is built on _Transaccion.Conexion only after ValidarConexion returns
            ' True. The Else branch only builds an error result.
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TAjuste(Me._Transaccion.Conexion)

                If lOb.List(pParam) Then
                    dts = lOb.Data
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            dts = Me.GenereDSError(ex.Message)
        Finally
            ' Finally runs on success, failure and exception alike, so the connection held by this
            ' instance is closed before any result is returned. The connection belongs to the
            ' instance, not to the call, and the next call must pass ValidarConexion again before
            ' using it.
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

    'Lista los ajustes que se han realizado en las fechas ingresadas 
    Public Function Ajuste_ListaXFechas(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pBodegaId As Integer, ByVal pEstado As String, ByVal pFechaDesde As Date, ByVal pFechaHasta As Date) As DataSet
        Dim dts As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TAjuste(Me._Transaccion.Conexion)

                ' The filter values travel in the Col record, not as arguments. Company, branch,
                ' warehouse and state must be assigned before ListaXFechas, which receives only
                ' the two dates.
                lOb.Col.Emp_Id = pEmpId
                lOb.Col.Suc_Id = pSucId
                lOb.Col.Bodega_Id = pBodegaId
                lOb.Col.Estado = pEstado
                ' True means Data now holds the adjustments in the date range. False leaves the
                ' reason in MSG_Error, which becomes the error DataSet below.
                If lOb.ListaXFechas(pFechaDesde, pFechaHasta) Then
                    dts = lOb.Data
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            dts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

    ''' <summary>
    ''' The whole adjustment arrives as a DataSet and is placed in Data before Aplicar, so Aplicar
    ''' works from that DataSet, not from Col. The result is an empty string when Aplicar returns
    ''' True. Otherwise it is TAjuste's MSG_Error, the invalid-connection text or the exception
    ''' message, so any non-empty string means the adjustment was not applied.
    ''' </summary>
    Public Function Ajuste_Aplicar(ByVal pConexion As String, ByVal pAjuste As DataSet) As String
        Dim lmsgError As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lAjuste As New TAjuste(Me._Transaccion.Conexion)
                lAjuste.Data = pAjuste
                If Not lAjuste.Aplicar Then
                    lmsgError = lAjuste.MSG_Error
                End If
            Else
                lmsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lmsgError = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lmsgError
    End Function

#End Region

#Region "Ajuste Costo"
    ''' <summary>
    ''' On success the result is "ID:" followed by Ajuste_Id, read back from Col after Insert, so
    ''' Insert has to fill in the new key. For example, a new adjustment numbered 57 returns
    ''' "ID:57". A failure returns MSG_Error without that prefix, so the prefix is what separates
    ''' the two outcomes.
    ''' </summary>
    Public Function Ajuste_Costo_Insert(ByVal pConexion As String, ByVal pDatos As TRegAjusteCosto) As String
        Dim lmsgError As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TAjusteCosto(Me._Transaccion.Conexion)
                ' The caller's record becomes Col, so every field Insert reads comes from pDatos
                ' as supplied.
                lOb.Col = pDatos

                If lOb.Insert() Then
                    lmsgError = "ID:" & lOb.Col.Ajuste_Id.ToString
                Else
                    lmsgError = lOb.MSG_Error
                End If
            Else
                lmsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            lmsgError = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lmsgError
    End Function

    ''' <summary>
    ''' The full record is handed to Modify as Col. Unlike the insert, success returns an empty
    ''' string, not an ID, because the key is already in the record.
    ''' </summary>
    Public Function Ajuste_Costo_Update(ByVal pConexion As String, ByVal pDatos As TRegAjusteCosto) As String
        Dim lmsgError As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TAjusteCosto(Me._Transaccion.Conexion)
                lOb.Col = pDatos

                If Not lOb.Modify() Then
                    lmsgError = lOb.MSG_Error
                End If
            Else
                lmsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            lmsgError = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lmsgError
    End Function

    ''' <summary>
    ''' The adjustment to remove is identified by company, branch and adjustment number set on a
    ''' fresh Col. No warehouse is part of this key, whereas Orden_Local_Delete also needs a
    ''' warehouse.
    ''' </summary>
    Public Function Ajuste_Costo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pAjuste_Id As Long) As String
        Dim lmsgError As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TAjusteCosto(Me._Transaccion.Conexion)

                lOb.Col.Emp_Id = pEmp_Id
                lOb.Col.Suc_Id = pSuc_Id
                lOb.Col.Ajuste_Id = pAjuste_Id

                If Not lOb.Remove() Then
                    lmsgError = lOb.MSG_Error
                End If
            Else
                lmsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            lmsgError = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lmsgError
    End Function

    ''' <summary>
    ''' Returns the Col record after ListKey_Con_Precio filled it from the three key fields. It
    ''' returns Nothing when the connection string is rejected, when the lookup returns False or on
    ''' any exception. No error text reaches the caller, so Nothing is the only sign of failure.
    ''' </summary>
    Public Function Ajuste_Costo_ListKey_Con_Precio(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pAjuste_Id As Long) As TRegAjusteCosto
        Dim lAC As TRegAjusteCosto = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TAjusteCosto(Me._Transaccion.Conexion)

                lOb.Col.Emp_Id = pEmp_Id
                lOb.Col.Suc_Id = pSuc_Id
                lOb.Col.Ajuste_Id = pAjuste_Id

                If lOb.ListKey_Con_Precio() Then
                    ' The record returned is the data object's own Col, now filled by the lookup.
                    ' It is not a new record.
                    lAC = lOb.Col
                End If
            End If
        Catch ex As Exception
            lAC = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lAC
    End Function


    ''' <summary>
    ''' Same flow and failure signal as Ajuste_Costo_ListKey_Con_Precio, but the lookup goes through
    ''' ListKey instead of ListKey_Con_Precio.
    ''' </summary>
    Public Function Ajuste_Costo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pAjuste_Id As Long) As TRegAjusteCosto
        Dim lAC As TRegAjusteCosto = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TAjusteCosto(Me._Transaccion.Conexion)

                lOb.Col.Emp_Id = pEmp_Id
                lOb.Col.Suc_Id = pSuc_Id
                lOb.Col.Ajuste_Id = pAjuste_Id

                ' A False result leaves lAC as Nothing; MSG_Error is not read here.
                If lOb.ListKey() Then
                    lAC = lOb.Col
                End If
            End If
        Catch ex As Exception
            lAC = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lAC
    End Function

    ''' <summary>
    ''' The filter is passed straight to TAjusteCosto.List. Every failure, including an exception,
    ''' is returned as an error DataSet, never as Nothing from this method.
    ''' </summary>
    Public Function Ajuste_Costo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim dts As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TAjusteCosto(Me._Transaccion.Conexion)

                If lOb.List(pParam) Then
                    dts = lOb.Data
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error)
                End If
            Else
                dts = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            dts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function


    ''' <summary>
    ''' Retorna los Ajustes de Costo por Fecha
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmpId">Identificador de la Empresa</param>
    ''' <param name="pSucId">Identificador de la Sucursal</param>
    ''' <param name="pEstado">Estado</param>
    ''' <param name="pFechaDesde">Fecha Inicio</param>
    ''' <param name="pFechaHasta">Fecha Fin</param>
    ''' <returns>Dataset | Nothing</returns>
    Public Function Ajuste_Costo_ListaXFechas(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pEstado As String, ByVal pFechaDesde As Date, ByVal pFechaHasta As Date) As DataSet
        Dim dts As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TAjusteCosto(Me._Transaccion.Conexion)

                ' Company, branch and state go into Col, and List_X_Fecha receives only the dates.
                ' Unlike Ajuste_ListaXFechas, no warehouse filter is set here.
                lOb.Col.Emp_Id = pEmpId
                lOb.Col.Suc_Id = pSucId
                lOb.Col.Estado = pEstado
                If lOb.List_X_Fecha(pFechaDesde, pFechaHasta) Then
                    dts = lOb.Data
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            dts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function


    ''' <summary>
    ''' Unlike Ajuste_Aplicar, the cost adjustment arrives as a single record assigned to Col, not
    ''' as a DataSet. Aplicar works from that record. An empty string means it was applied; any
    ''' other text is the reason it was not.
    ''' </summary>
    Public Function Ajuste_Costo_Aplicar(ByVal pConexion As String, ByVal pAjuste As TRegAjusteCosto) As String
        Dim lmsgError As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lAjuste As New TAjusteCosto(Me._Transaccion.Conexion)

                lAjuste.Col = pAjuste

                If Not lAjuste.Aplicar Then
                    lmsgError = lAjuste.MSG_Error
                End If
            Else
                lmsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lmsgError = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lmsgError
    End Function


#End Region


#Region "Orden Local"
    ''' <summary>
    ''' The order record is assigned to Col, so Detalle_Lista_Entrada_Inventario takes its keys from
    ''' pDatos. On success the detail lines are returned in Data; on failure MSG_Error is wrapped by
    ''' GenereDSError.
    ''' </summary>
    Public Function Orden_Local_Detalle_Lista_Entrada_Inventario(ByVal pConexion As String, ByVal pDatos As TRegOrdenLocal) As DataSet
        Dim lds As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)
                lOb.Col = pDatos

                If lOb.Detalle_Lista_Entrada_Inventario() Then
                    lds = lOb.Data
                Else
                    lds = Me.GenereDSError(lOb.MSG_Error)
                End If
            Else
                lds = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            lds = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lds
    End Function


    ''' <summary>
    ''' Returns the integer produced by List_ObtenerTipo for the given company, branch and order; no
    ''' warehouse is set. A rejected connection string or an exception both leave the result at 0. A
    ''' returned 0 therefore cannot be told apart from a failed lookup.
    ''' </summary>
    Public Function Orden_Local_ObtenerTipo(ByVal pConexion As String, ByVal pEmpresaId As Integer, ByVal pSucursalId As Integer, ByVal pOrdenId As Integer) As Integer


        Dim tipo As Integer = 0

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim linv As New TOrdenLocal(Me._Transaccion.Conexion)
                linv.Col.Emp_Id = pEmpresaId
                linv.Col.Orden_Id = pOrdenId
                linv.Col.Suc_Id = pSucursalId

                tipo = linv.List_ObtenerTipo()
            End If
        Catch ex As Exception
            tipo = 0
        Finally
            Me._Transaccion.Conexion.Close()
        End Try


        Return tipo

    End Function

    ''' <summary>
    ''' The order, with whatever tables TOrdenLocal expects, arrives as a DataSet placed in Data.
    ''' After a successful Insert, Orden_Id is read from Col and joined with "&amp;", which turns
    ''' the Integer into text; an order numbered 12 returns "ID:12". Failures return MSG_Error
    ''' without the prefix.
    ''' </summary>
    Public Function Orden_Local_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim lmsgError As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)
                lOb.Data = pDatos

                If Not lOb.Insert() Then
                    lmsgError = lOb.MSG_Error
                Else
                    lmsgError = "ID:" & lOb.Col.Orden_Id
                End If
            Else
                lmsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lmsgError = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lmsgError
    End Function

    ''' <summary>
    ''' Modify works from the DataSet placed in Data. Success returns an empty string, not an ID.
    ''' </summary>
    Public Function Orden_Local_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim lmsgError As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)
                lOb.Data = pDatos

                If Not lOb.Modify() Then
                    lmsgError = lOb.MSG_Error
                End If
            Else
                lmsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lmsgError = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lmsgError
    End Function


    ''' <summary>
    ''' The key for removal has four parts: company, branch, warehouse and order. All four are set
    ''' on a fresh Col before Remove.
    ''' </summary>
    Public Function Orden_Local_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pOrden_Id As Integer) As String
        Dim lmsgError As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)

                lOb.Col.Emp_Id = pEmp_Id
                lOb.Col.Suc_Id = pSuc_Id
                lOb.Col.Bodega_Id = pBodega_Id
                lOb.Col.Orden_Id = pOrden_Id

                If Not lOb.Remove() Then
                    lmsgError = lOb.MSG_Error
                End If
            Else
                lmsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lmsgError = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lmsgError
    End Function


    ''' <summary>
    ''' The four key fields plus Tipo are set on Col before Consultar_Generar_Entrada. On success
    ''' the result is Data. When the call returns False or the connection string is rejected, there
    ''' is no Else branch, so the method returns Nothing. Only an exception produces an error
    ''' DataSet, so callers must handle both Nothing and an error DataSet.
    ''' </summary>
    Public Function Orden_Local_Consultar_Generar_Entrada(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pOrden_Id As Integer, ByVal pTipo As Integer) As DataSet
        Dim lds As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lconsultar As New TOrdenLocal(Me._Transaccion.Conexion)
                lconsultar.Col.Emp_Id = pEmp_Id
                lconsultar.Col.Suc_Id = pSuc_Id
                lconsultar.Col.Bodega_Id = pBodega_Id
                lconsultar.Col.Orden_Id = pOrden_Id
                lconsultar.Col.Tipo = pTipo

                If lconsultar.Consultar_Generar_Entrada Then
                    lds = lconsultar.Data
                End If

            End If

        Catch ex As Exception
            lds = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lds
    End Function

    ''' <summary>
    ''' Uses the same five fields as Orden_Local_Consultar_Generar_Entrada, including Tipo, and
    ''' returns ListKey's Data. As there, a False result or a rejected connection returns Nothing,
    ''' and only an exception returns an error DataSet.
    ''' </summary>
    Public Function Orden_Local_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pOrden_Id As Integer, ByVal pTipo As Integer) As DataSet
        Dim lds As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)
                lOb.Col.Emp_Id = pEmp_Id
                lOb.Col.Suc_Id = pSuc_Id
                lOb.Col.Bodega_Id = pBodega_Id
                lOb.Col.Orden_Id = pOrden_Id
                lOb.Col.Tipo = pTipo

                If lOb.ListKey() Then
                    lds = lOb.Data
                End If
            End If
        Catch ex As Exception
            lds = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lds
    End Function

    ''' <summary>
    ''' ListOrdenConteoInterfaz receives the same five key fields through Col. A False result is
    ''' turned into an error DataSet. A rejected connection string has no Else branch and returns
    ''' Nothing.
    ''' </summary>
    Public Function Orden_Local_ListConteo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pOrden_Id As Integer, ByVal pTipo As Integer) As DataSet
        Dim lds As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)
                lOb.Col.Emp_Id = pEmp_Id
                lOb.Col.Suc_Id = pSuc_Id
                lOb.Col.Bodega_Id = pBodega_Id
                lOb.Col.Orden_Id = pOrden_Id
                lOb.Col.Tipo = pTipo

                If lOb.ListOrdenConteoInterfaz() Then
                    lds = lOb.Data
                Else
                    lds = Me.GenereDSError(lOb.MSG_Error)
                End If
            End If
        Catch ex As Exception
            lds = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lds
    End Function

    ''' <summary>
    ''' The company, branch and Id in the filter are copied into Col before List runs. List
    ''' therefore receives the key both through Col and through pParam, so the filter's Empresa,
    ''' Sucursal and Id must already be filled.
    ''' </summary>
    Public Function Orden_Local_List(ByVal pConexion As String, ByVal pParam As AccesoTablas.ParamFilter) As DataSet
        Dim dts As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)
                lOb.Col.Emp_Id = pParam.Empresa
                lOb.Col.Suc_Id = pParam.Sucursal
                lOb.Col.Orden_Id = pParam.Id

                If lOb.List(pParam) Then
                    dts = lOb.Data
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            dts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

    ''' <summary>
    ''' Returns a single DataTable: the first table of Data on success, or the first table of the
    ''' error DataSet otherwise. An exception, including Tables(0) failing when Data has no tables,
    ''' makes the result Nothing and not an error table.
    ''' </summary>
    Public Function Orden_Local_Estadistica_Venta(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataTable
        Dim dts As DataTable = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)

                If lOb.Estadistica_Venta(pParam) Then
                    ' Only the first table of Data is returned; any further tables in the DataSet
                    ' are dropped.
                    dts = lOb.Data.Tables(0)
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error).Tables(0)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!").Tables(0)
            End If
        Catch ex As Exception
            dts = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

    ''' <summary>
    ''' Same single-table flow as Orden_Local_Estadistica_Venta, with the rows from
    ''' Estadistica_Venta_Detalle. On an exception it returns Nothing.
    ''' </summary>
    Public Function Orden_Local_Estadistica_Venta_Detalle(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataTable
        Dim dts As DataTable = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)

                If lOb.Estadistica_Venta_Detalle(pParam) Then
                    dts = lOb.Data.Tables(0)
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error).Tables(0)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!").Tables(0)
            End If
        Catch ex As Exception
            dts = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

    ''' <summary>
    ''' Same single-table flow, with the rows from Estadistica_Costo. A failed call gives the first
    ''' table of an error DataSet, and an exception gives Nothing.
    ''' </summary>
    Public Function Orden_Local_Estadistica_Costo(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataTable
        Dim dts As DataTable = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)

                If lOb.Estadistica_Costo(pParam) Then
                    dts = lOb.Data.Tables(0)
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error).Tables(0)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!").Tables(0)
            End If
        Catch ex As Exception
            dts = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function


    ''' <summary>
    ''' Same single-table flow, with the rows from Estadistica_Temporada. The filter is passed
    ''' unchanged and nothing is set on Col.
    ''' </summary>
    Public Function Orden_Local_Estadistica_Temporada(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataTable
        Dim dts As DataTable = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)

                If lOb.Estadistica_Temporada(pParam) Then
                    dts = lOb.Data.Tables(0)
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error).Tables(0)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!").Tables(0)
            End If
        Catch ex As Exception
            dts = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

    ''' <summary>
    ''' Same single-table flow, with the rows from Historico_Compras. Callers must handle both an
    ''' error table and Nothing.
    ''' </summary>
    Public Function Orden_Local_Historico_Compras(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataTable
        Dim dts As DataTable = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)

                If lOb.Historico_Compras(pParam) Then
                    dts = lOb.Data.Tables(0)
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error).Tables(0)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!").Tables(0)
            End If
        Catch ex As Exception
            dts = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

    ''' <summary>
    ''' Company, branch and state are set on Col, and the two DateTime limits go to ListXFechas with
    ''' their time parts intact. No warehouse is set for orders here.
    ''' </summary>
    Public Function Orden_Local_ListXFechas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pEstado As String,
                                       ByVal pFecha_Inicial As DateTime, ByVal pFecha_Final As DateTime) As DataSet
        Dim dts As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)

                lOb.Col.Emp_Id = pEmp_Id
                lOb.Col.Suc_Id = pSuc_Id
                lOb.Col.Estado = pEstado
                If lOb.ListXFechas(pFecha_Inicial, pFecha_Final) Then
                    dts = lOb.Data
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            dts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

    ''' <summary>
    ''' Takes no date range. Only company, branch and state are placed in Col before
    ''' ListaDashboardInvWeb fills Data.
    ''' </summary>
    Public Function Orden_Local_ListaDashboardInvWeb(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pEstado As String) As DataSet
        Dim dts As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)

                lOb.Col.Emp_Id = pEmp_Id
                lOb.Col.Suc_Id = pSuc_Id
                lOb.Col.Estado = pEstado
                If lOb.ListaDashboardInvWeb() Then
                    dts = lOb.Data
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            dts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

    ''' <summary>
    ''' Company, branch and state travel in Col. The dates, supplier and order number are passed as
    ''' arguments to ListXFechasProveedor, not set on Col, so the order id here does not go through
    ''' Col.Orden_Id.
    ''' </summary>
    Public Function Orden_Local_ListXFechas_Proveedor(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pEstado As String,
                                       ByVal pFecha_Inicial As DateTime, ByVal pFecha_Final As DateTime, ByVal pProveedor As Integer, ByVal pOrden_Id As Integer) As DataSet
        Dim dts As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim lOb As New TOrdenLocal(Me._Transaccion.Conexion)

                lOb.Col.Emp_Id = pEmp_Id
                lOb.Col.Suc_Id = pSuc_Id
                lOb.Col.Estado = pEstado
                ' A False result is reported through MSG_Error as an error DataSet, in the same
                ' way as Orden_Local_ListXFechas.
                If lOb.ListXFechasProveedor(pFecha_Inicial, pFecha_Final, pProveedor, pOrden_Id) Then
                    dts = lOb.Data
                Else
                    dts = Me.GenereDSError(lOb.MSG_Error)
                End If
            Else
                dts = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            dts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function
#End Region


End Class
