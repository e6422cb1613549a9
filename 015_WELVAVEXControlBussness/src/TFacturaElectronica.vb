''' <summary>
''' Wraps electronic-invoicing operations in business classes that run them over the inherited
''' transaction's connection and turn failures into return values rather than exceptions.
''' TFacturaElectronica drives contingency-queue processing company by company and verifies
''' exoneration data. TFacturaFE adds a second transaction built from the LDFE setting and hands
''' both connections to TFactura_FE for listing and updating invoices. The processing and invoice
''' methods close their connections in Finally. Callers detect failure as False, Nothing, or a
''' non-empty message string.
''' </summary>
Public Class TFacturaElectronica
    Inherits TControlBusiness

    Sub New()
        MyBase.New(WELVAVEX.AccesoDatos.GalvoVel.LD)
    End Sub

    ''' <summary>
    ''' Returns True only when the company query opened and every per-company run succeeded. A
    ''' failing company does not stop the loop; it only sets the result to False. With no queued
    ''' rows the result stays True, and an exception yields False.
    ''' </summary>
    Public Function Procesa_Cola_Contingencia() As Boolean
        Dim xResult As Boolean = False

        Try
            ' One processor instance is reused for all companies, and only Emp_Id is reassigned
            ' before each call.
            Dim x_Factura_Electronica As New WELVAVEX.FacturacionElectronica.TFacturaElectronica(_Transaccion.Conexion)
            ' 021 processes the queue of one company (Emp_Id): each company with queued documents in turn.
            Dim x_Empresas As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' Distinct gives one row per company even when it has several queued documents, so
            ' each company is processed once.
            x_Empresas.Distinct = True
            x_Empresas.Selected(New WELVAVEX.AccesoDatos.TField("Emp_Id"))
            x_Empresas.From(New WELVAVEX.AccesoDatos.TFrom("FE_Cola_Contingencia", True))
            If Not x_Empresas.Open Then Throw New Exception(x_Empresas.MSG_Error)
            xResult = True
            For Each x_Empresa As DataRow In x_Empresas.Data.Rows
                x_Factura_Electronica.Emp_Id = x_Empresa("Emp_Id")
                If Not x_Factura_Electronica.Procesa_Cola_Contingencia() Then xResult = False
            Next

        Catch ex As Exception
            xResult = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return xResult

    End Function

    Public Function Validar_Conexion_Fija(pConexion As String) As Boolean

        Return ValidarConexionFija(pConexion)

    End Function

    ''' <summary>
    ''' Returns a message instead of throwing: an exception becomes its text, and when
    ''' ValidarConexion rejects pConexion no verification runs and "Conexion invalid!" is
    ''' returned.
    ''' </summary>
    Public Function Exoneracion_Verifica_Datos(pConexion As String, pEmp_id As Integer, pNumeroDocumento As String, pFecha As DateTime) As String
        Dim xMsg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim xManagerFE As New WELVAVEX.FacturacionElectronica.TFacturaElectronica(_Transaccion.Conexion)

                xMsg = xManagerFE.Exoneracion_Verifica_Datos(pEmp_id, pNumeroDocumento, pFecha)
            Else
                xMsg = "Conexion invalid!"
            End If
        Catch ex As Exception
            xMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return xMsg

    End Function

End Class

Public Class TFacturaFE
    Inherits TControlBusiness

    Protected _Transaccion_FE As AccesoDatos.TTransaction

    Sub New()
        MyBase.New(WELVAVEX.AccesoDatos.GalvoVel.LD)
        ' Its connection is passed to TFactura_FE ahead of the inherited one, and both are closed
        ' after each call.
        _Transaccion_FE = New AccesoDatos.TTransaction(AccesoDatos.GalvoVel.LDFE.ToString(), "")
    End Sub

    ''' <summary>
    ''' pConexion is not read. Because any exception becomes Nothing, callers must treat Nothing as
    ''' a failure, not as an empty list.
    ''' </summary>
    Public Function Factura_Lista(pConexion As String, pEmisor As Integer, pTipoDocumento As String, pFechaInicio As DateTime,
pFechaFinal As DateTime, pEstado As Integer, pSucursal As Integer) As List(Of WELVAVEX.AccesoTablas.TRegFacturaFE)
        Dim xResult As List(Of WELVAVEX.AccesoTablas.TRegFacturaFE) = Nothing

        Try
            Dim xdata As New FacturacionElectronica.TFactura_FE(_Transaccion_FE.Conexion, _Transaccion.Conexion)

            xResult = xdata.Lista(pEmisor, pTipoDocumento, pFechaInicio, pFechaFinal, pEstado, pSucursal)

        Catch ex As Exception
            xResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FE.Conexion.Close()
        End Try

        Return xResult

    End Function

    ''' <summary>
    ''' Returns an empty string on success, otherwise the manager's MSG_Error or the exception text.
    ''' Only IdFactura is set on Col before Update runs.
    ''' </summary>
    Public Function Factura_Update(pConexion As String, pFactura As Integer) As String
        Dim xMsgErr As String = ""
        Try

            Dim xManager As New FacturacionElectronica.TFactura_FE(_Transaccion_FE.Conexion, _Transaccion.Conexion)

            xManager.Col.IdFactura = pFactura

            If Not xManager.Update() Then
                xMsgErr = xManager.MSG_Error
            End If

        Catch ex As Exception
            xMsgErr = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FE.Conexion.Close()
        End Try

        Return xMsgErr
    End Function

End Class
