' Order-dispatch queries and timing calculations for the TExpress business class, all running on
' the inherited _Transaccion connection. The public list and detail methods validate the
' connection string with ValidarConexion, fill filter fields on a table object's Col record, run a
' list or key lookup, and close the shared connection in Finally; they return Nothing when
' validation fails or any exception occurs. CalculaDiferenciasColores takes an order list and its
' sub-order list, both already loaded by the caller. It annotates each order in place with elapsed
' time, remaining margin and a color class taken from call-center parameters.
' Orden_Con_Movimientos is the only method here that rethrows errors instead of swallowing them.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Imports WELVAVEX.EXPRESS
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Precio
Imports WELVAVEX.Inventario
Imports WELVAVEX.CentroDistribucion
Imports Welvavex.Parametros
Imports WELVAVEX.Facturacion
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Compras
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.RECURSOS
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.SAP
Imports WELVAVEX.Dashboard

Partial Public Class TExpress
    Inherits TControlBusiness

#Region "Metodos Normales"

    ''' <summary>
    ''' Changes the passed orders in place and returns the same list. Every order needs a sub-order
    ''' with the same Orden_Id in pLista_SubOrdenes, because the matched record's Estatus_Id is read
    ''' without a null check.
    ''' </summary>
    Private Function CalculaDiferenciasColores(pEmpresa As Integer, pCC_Id As Integer, pSucursal As Integer, pFechaAct As DateTime, pLista_Ordenes As List(Of TRegExp_Orden_Encabezado_Par), pLista_SubOrdenes As List(Of TRegExp_Suborden_Encabezado_Par)) As List(Of TRegExp_Orden_Encabezado_Par)

        ' A Nothing order list skips all work and is returned as Nothing.
        If IsNothing(pLista_Ordenes) Then

        Else

            Dim vSubOrden As New TRegExp_Suborden_Encabezado_Par
            Dim vFechaIncio As DateTime
            Dim vFechaProceso As DateTime
            Dim vFechaOptimo As DateTime
            Dim vFechaDespacho As DateTime

            Dim vTTiempo As New TTiempo(_Transaccion.Conexion)
            vTTiempo.Col.Emp_id = pEmpresa
            Dim vTiempos As List(Of TRegTiempo) = vTTiempo.Obtener_Tiempos_Por_Empresa
            ' The "D" row supplies the thresholds for orders not in status O or I, and the "O" row
            ' supplies them for orders in O or I. In each pair, Cambio is the first class boundary
            ' and Maximo is the second boundary and the reference for Disponible. A missing row
            ' leaves the value at the DateTime default from FirstOrDefault.
            vFechaIncio = (From A In vTiempos Where A.Estatus_Id = "D" Select A.Maximo).FirstOrDefault
            vFechaProceso = (From A In vTiempos Where A.Estatus_Id = "D" Select A.Cambio).FirstOrDefault
            vFechaOptimo = (From A In vTiempos Where A.Estatus_Id = "O" Select A.Maximo).FirstOrDefault
            vFechaDespacho = (From A In vTiempos Where A.Estatus_Id = "O" Select A.Cambio).FirstOrDefault

            Dim vParamCC As TRegParametroCallCenter
            Dim vTParamCC As New WELVAVEX.EXPRESS.TParametroCallCenter(_Transaccion.Conexion)
            vTParamCC.Col.Emp_id = pEmpresa
            vTParamCC.Col.CC_Id = pCC_Id
            ' ListKey fills Col with the call-center record whose ParClase_E, ParClase_I,
            ' ParClase_M and ParClase_T codes become each order's claseTraj.
            vTParamCC.ListKey()
            vParamCC = vTParamCC.Col
            Dim vParamSuc As New TRegParamSucursal
            Dim vTParamSuc As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
            Dim vSuc As Integer = 0

            ' Obtenemos la diferencia de tiempo para cada sub_orden
            For Each vOrden As TRegExp_Orden_Encabezado_Par In pLista_Ordenes

                ' Branch parameters are reloaded only when Suc_Factura differs from the previous
                ' order's. A list grouped by branch therefore costs one Load per group. An order
                ' whose branch is 0 at the start keeps the initial empty record.
                If vSuc <> vOrden.Suc_Factura Then

                    vSuc = vOrden.Suc_Factura
                    If vTParamSuc.Load(vOrden.Emp_Id, vSuc) Then
                        vParamSuc = vTParamSuc.Param
                    End If

                End If

                ' Pickup orders take the branch's coordinates, since their location is the branch
                ' itself.
                If vOrden.Tipo_Entrega = "PU" Then
                    vOrden.Latitud = vParamSuc.Latitud
                    vOrden.Longitud = vParamSuc.Longitud

                End If


                ' An order becomes "RA" when any sub-order names it as Padre_Id, unless it is
                ' already "DA", which is never overwritten.
                If vOrden.Apoyo <> "DA" Then
                    If pLista_SubOrdenes.Where(Function(A) A.Padre_Id = vOrden.Orden_Id).Select(Function(B) B.Orden_Id).Count > 0 Then
                        vOrden.Apoyo = "RA"
                    End If
                End If

                vSubOrden = pLista_SubOrdenes.Where(Function(A) A.Orden_Id = vOrden.Orden_Id).Select(Function(B) B).FirstOrDefault

                vOrden.Estatus_Suborden = vSubOrden.Estatus_Id

                If vSubOrden.Estatus_Id = "O" Or vSubOrden.Estatus_Id = "I" Then

                    ' Obtenemos la diferencia de tiempos
                    vOrden.Duracion = DateAdd("s", DateDiff("s", vOrden.Fec_Activar, pFechaAct), DateValue("1900/01/01"))
                    If vOrden.Estatus_id = "O" Or vOrden.Estatus_id = "I" Then
                        ' Disponible is the absolute gap to the threshold. With Duracion 00:25 and
                        ' vFechaOptimo 00:30, it becomes 00:05. The sign is kept separately in
                        ' Disponible_Positivo.
                        vOrden.Disponible = DateAdd("s", Math.Abs(DateDiff("s", vOrden.Duracion, vFechaOptimo)), DateValue("1900/01/01"))
                    Else
                        vOrden.Disponible = DateAdd("s", Math.Abs(DateDiff("s", vOrden.Duracion, vFechaIncio)), DateValue("1900/01/01"))
                    End If
                ElseIf vSubOrden.Estatus_Id = "D" Then
                    ' For dispatched sub-orders, time is counted from Fec_Despacho instead of
                    ' activation. Sub-orders in other statuses leave Duracion and Disponible as
                    ' they arrived, yet the classification below still reads them.
                    vOrden.Duracion = DateAdd("s", DateDiff("s", vSubOrden.Fec_Despacho, pFechaAct), DateValue("1900/01/01"))
                    If vOrden.Estatus_id = "O" Or vOrden.Estatus_id = "I" Then
                        vOrden.Disponible = DateAdd("s", Math.Abs(DateDiff("s", vOrden.Duracion, vFechaOptimo)), DateValue("1900/01/01"))
                    Else
                        vOrden.Disponible = DateAdd("s", Math.Abs(DateDiff("s", vOrden.Duracion, vFechaIncio)), DateValue("1900/01/01"))
                    End If

                End If

                If vOrden.Estatus_id = "O" Or vOrden.Estatus_id = "I" Then
                    ' True while the order is still under its threshold. In the example above,
                    ' 00:25 against 00:30 gives 300 s, so the value is True, and it becomes False
                    ' once the threshold is reached or passed.
                    vOrden.Disponible_Positivo = DateDiff("s", vOrden.Duracion, vFechaOptimo) > 0

                Else
                    vOrden.Disponible_Positivo = DateDiff("s", vOrden.Duracion, vFechaIncio) > 0
                End If

                ' Definimos las clase a la que pertenece

                If vOrden.Estatus_id = "O" Or vOrden.Estatus_id = "I" Then
                    'Definimos el Estatus de Finalizacion por Default en Option
                    If vSubOrden.Estatus_Id = "M" Then
                        ' A sub-order in status "M" always gets class E, whatever the time.
                        ' Otherwise, Duracion below Cambio gives I, below Maximo gives M, and
                        ' anything else gives T. With Cambio 00:10, Maximo 00:30 and Duracion
                        ' 00:25, the result is ParClase_M.
                        vOrden.claseTraj = vParamCC.ParClase_E
                    ElseIf vOrden.Duracion < vFechaDespacho Then
                        vOrden.claseTraj = vParamCC.ParClase_I
                    ElseIf vOrden.Duracion < vFechaOptimo Then
                        vOrden.claseTraj = vParamCC.ParClase_M
                    Else
                        vOrden.claseTraj = vParamCC.ParClase_T
                    End If

                Else
                    'Definimos el Estatus de Finalizacion por Default en InProcess

                    If vSubOrden.Estatus_Id = "M" Then
                        ' Same ladder as for O/I orders, but using the "D" row's Cambio and
                        ' Maximo.
                        vOrden.claseTraj = vParamCC.ParClase_E
                    ElseIf vOrden.Duracion < vFechaProceso Then
                        vOrden.claseTraj = vParamCC.ParClase_I
                    ElseIf vOrden.Duracion < vFechaIncio Then
                        vOrden.claseTraj = vParamCC.ParClase_M
                    Else
                        vOrden.claseTraj = vParamCC.ParClase_T
                    End If

                End If

            Next vOrden

        End If

        ' The caller gets back the same list reference it passed in, now annotated.
        Return pLista_Ordenes

    End Function

    ''' <summary>
    ''' Lists sub-orders for one company, branch and call center, filtered by activation date
    ''' through Fec_Activar and by the state string handed to ListaPorOrden.
    ''' </summary>
    Public Function Listar_SubOrdenes_Muestra_Despacho_RO(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, pSucursal As Integer, pEstados_Orden As String, pFecha As Date) As List(Of TRegExp_Suborden_Encabezado_Par)
        Dim Lista As List(Of TRegExp_Suborden_Encabezado_Par) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TExp_Suborden_Encabezado_Par(_Transaccion.Conexion)

                mTabla.Col.Emp_Id = pEmpresa
                mTabla.Col.Suc_Id = pSucursal
                mTabla.Col.CC_ID = pCallCenter
                mTabla.Col.Fec_Activar = pFecha

                Dim mList As New List(Of TRegExp_Suborden_Encabezado_Par)

                ' pEstados_Orden is passed through untouched. How it is parsed is decided inside
                ' ListaPorOrden.
                Lista = mTabla.ListaPorOrden(pEstados_Orden)

            Else
                Lista = Nothing
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            ' The shared connection is closed on every path, including success, so any later work
            ' in the same object must reopen it.
            _Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function
    ''' <summary>
    ''' Lists one order's sub-orders with Suc_Id fixed at -1, so the caller cannot choose a branch
    ''' here.
    ''' </summary>
    Public Function ExpSuborden_Encabezado_Par_Listar(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, pOrden As Integer) As List(Of TRegExp_Suborden_Encabezado_Par)
        Dim Lista As List(Of TRegExp_Suborden_Encabezado_Par) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TExp_Suborden_Encabezado_Par(_Transaccion.Conexion)
                mTabla.Col.Emp_Id = pEmpresa
                mTabla.Col.Suc_Id = -1
                mTabla.Col.CC_ID = pCallCenter
                mTabla.Col.Orden_Id = pOrden
                Dim mList As New List(Of TRegExp_Suborden_Encabezado_Par)
                Lista = mTabla.ListaPorOrden()
            Else
                Lista = Nothing
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function
    ''' <summary>
    ''' pEspar picks the source. True reads the Par table directly; False reads
    ''' TExp_Suborden_Encabezado and copies each record into a Par record so both paths return the
    ''' same type.
    ''' </summary>
    Public Function ExpSuborden_Encabezado_Listar_Gen(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, pOrden As Integer, pEspar As Boolean) As List(Of TRegExp_Suborden_Encabezado_Par)
        Dim Lista As List(Of TRegExp_Suborden_Encabezado_Par) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mList As New List(Of TRegExp_Suborden_Encabezado_Par)
                If pEspar Then
                    Dim mTabla As New TExp_Suborden_Encabezado_Par(_Transaccion.Conexion)
                    mTabla.Col.Emp_Id = pEmpresa
                    mTabla.Col.Suc_Id = -1
                    mTabla.Col.CC_ID = pCallCenter
                    mTabla.Col.Orden_Id = pOrden
                    mList = mTabla.ListaPorOrden()
                Else
                    Dim mTabla As New TExp_Suborden_Encabezado(_Transaccion.Conexion)
                    mTabla.Col.Emp_Id = pEmpresa
                    mTabla.Col.Suc_Id = -1
                    mTabla.Col.CC_ID = pCallCenter
                    mTabla.Col.Orden_Id = pOrden
                    ' Only the fields listed below are copied. Any other field of
                    ' TRegExp_Suborden_Encabezado_Par keeps its default in the False branch.
                    Dim xMr As Object = New List(Of TRegExp_Suborden_Encabezado)
                    xMr = mTabla.ListaPorOrden(pOrden)
                    For Each xReg As TRegExp_Suborden_Encabezado In xMr
                        Dim Reg As New TRegExp_Suborden_Encabezado_Par
                        Reg.Emp_Id = xReg.Emp_Id
                        Reg.Suc_Id = xReg.Suc_Id
                        Reg.Orden_Id = xReg.Orden_Id
                        Reg.CC_ID = xReg.CC_ID
                        Reg.Suborden_Total = xReg.Suborden_Total
                        Reg.Estatus_Id = xReg.Estatus_Id
                        Reg.Fec_Activar = xReg.Fec_Activar
                        Reg.Fec_Despacho = xReg.Fec_Despacho
                        Reg.Mov_Bodega = xReg.Mov_Bodega
                        Reg.Mov_Id = xReg.Mov_Id
                        Reg.Fec_Imprime = xReg.Fec_Imprime
                        Reg.EstatusNombre = xReg.EstatusNombre
                        mList.Add(Reg)
                    Next
                End If
                Lista = mList
            Else
                Lista = Nothing
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function
    ''' <summary>
    ''' True only when some sub-order has a Mov_Id above zero and is not in status "B". An error
    ''' is passed on to the caller.
    ''' </summary>
    Private Function Orden_Con_Movimientos(pEmpresa As Integer, pCallcenter As Integer, pOrden As Integer) As Boolean
        Dim vTienemov As Boolean = False
        Try

            Dim mTabla As New TExp_Suborden_Encabezado_Par(_Transaccion.Conexion)

            mTabla.Col.Emp_Id = pEmpresa
            mTabla.Col.Suc_Id = -1
            mTabla.Col.CC_ID = pCallcenter
            mTabla.Col.Orden_Id = pOrden

            Dim Lista As Object = New List(Of TRegExp_Suborden_Encabezado_Par)

            ' Unlike the public listers, this method does not call ValidarConexion, so the
            ' connection must already be usable when it runs.
            Lista = mTabla.ListaPorOrden("")

            If Not IsNothing(Lista) Then
                If Lista.Count > 0 Then

                    For Each row As TRegExp_Suborden_Encabezado_Par In Lista
                        If row.Mov_Id > 0 AndAlso row.Estatus_Id <> "B" Then
                            vTienemov = True
                            Exit For
                        End If
                    Next

                End If
            End If

        Catch ex As Exception
            ' The exception goes to the caller with its original stack, and Finally still closes
            ' the connection first.
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vTienemov
    End Function
    ''' <summary>
    ''' Fetches one order header by company, call center and order number through a key lookup.
    ''' </summary>
    Public Function Exp_Orden_Encabezado_Par_Detalle(pConexion As String, pEmpresa As Integer, pCallcenter As Integer, pOrden As Long) As TRegExp_Orden_Encabezado_Par
        Dim Reg As TRegExp_Orden_Encabezado_Par = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                mTabla.Col.Emp_Id = pEmpresa
                mTabla.Col.CC_Id = pCallcenter
                mTabla.Col.Orden_Id = pOrden
                Dim mEncabezado As New TRegExp_Orden_Encabezado_Par
                ' Reg is set only when ListKey reports a hit. A missing order, a failed connection
                ' check or an error all return Nothing.
                If mTabla.ListKey() Then
                    Reg = mTabla.Col
                End If
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function


#End Region


End Class
