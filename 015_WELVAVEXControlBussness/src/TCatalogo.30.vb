' Provides create, update, delete, key lookup and list operations for deposit accounts, cards,
' card ranges, card authorizers and the authorizer-to-card link, as methods of the partial
' TCatalogo business class. Each method checks the connection string with the inherited
' ValidarConexion, builds a new table object over Me._Transaccion.Conexion, and passes it the
' record or key through its Col property. It then calls Insert, Modify, Remove, ListKey or a list
' query on that object. No exception leaves these methods: write methods return a message string,
' lookups and typed lists return Nothing, and DataSet queries return what GenereDSError builds.
' Every Finally block closes the shared connection, and Option Strict Off allows implicit
' conversions such as the String and Integer range values later assigned to Rango_Inicial.
Option Strict Off

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Reportes
Imports System.Data.SqlClient
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos.Extenciones
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Compras
Imports WELVAVEX.ASIENTOSLDCOM

Partial Public Class TCatalogo
    Inherits TControlBusiness


#Region "Banco_Cuenta_Deposito"

    ''' <summary>
    ''' Inserts pDatos as a deposit account row. Returns "ID:" plus Cuenta_Id on success, MSG_Error
    ''' when Insert fails, "Conexion invalid!" when ValidarConexion fails, or the exception text.
    ''' Tarjeta_Insert and Autorizador_Tarjeta_Insert keep the same contract.
    ''' </summary>
    Public Function Banco_Cuenta_Deposito_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegBancoCuentaDeposito) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                ' A new table object is built on each call over the connection that
                ' ValidarConexion has just prepared, so no table state carries over from one call
                ' to the next.
                Dim Tabla As New WELVAVEX.Catalogos.TBancoCuentaDeposito(Me._Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Insert() Then
                    Msg = Tabla.MSG_Error
                Else
                    ' Cuenta_Id, the number Insert gave the new account within its bank, is read
                    ' from Col after Insert returns True, so a key of 7 gives "ID:7". A leading
                    ' "ID:" is what marks success to the caller.
                    Msg = "ID:" & Tabla.Col.Cuenta_Id
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            ' Any exception from building the table or from Insert becomes the returned text, so
            ' the caller gets a message string instead of an exception.
            Msg = ex.Message
        Finally
            ' Runs on every exit path, including when ValidarConexion returned False or Insert
            ' threw, so the shared connection is closed before the message is returned and the
            ' next call must validate again.
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Returns an empty string on success, because Msg is only assigned on failure, on an invalid
    ''' connection or on an exception. Callers should test for the empty string, not for an "ID:"
    ''' prefix.
    ''' </summary>
    Public Function Banco_Cuenta_Deposito_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegBancoCuentaDeposito) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TBancoCuentaDeposito(Me._Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Modify() Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' The parameters run bank, company, account, while Banco_Cuenta_Deposito_ListKey takes
    ''' company, bank, account. Positional callers must follow each signature. An empty string means
    ''' the row was removed.
    ''' </summary>
    Public Function Banco_Cuenta_Deposito_Delete(pConexion As String, pBanco_Id As Integer, pEmp_Id As Integer, pCuenta_Id As Integer) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TBancoCuentaDeposito(Me._Transaccion.Conexion)
                ' Only the three key fields of the new Col are set before Remove. The other fields
                ' of Col keep their defaults.
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Banco_Id = pBanco_Id
                Tabla.Col.Cuenta_Id = pCuenta_Id
                If Not Tabla.Remove Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Returns Nothing when the key is not found, when the connection is invalid and when an
    ''' exception occurs, so callers cannot tell these cases apart.
    ''' </summary>
    Public Function Banco_Cuenta_Deposito_ListKey(pConexion As String, pEmp_Id As Integer, pBanco_Id As Integer, pCuenta_Id As Integer) As WELVAVEX.AccesoTablas.TRegBancoCuentaDeposito
        Dim Reg As WELVAVEX.AccesoTablas.TRegBancoCuentaDeposito = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TBancoCuentaDeposito(Me._Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Banco_Id = pBanco_Id
                Tabla.Col.Cuenta_Id = pCuenta_Id
                ' ListKey works from the key written into Col just above. On True, the table's Col
                ' is returned as the found record.
                If Tabla.ListKey Then
                    Reg = Tabla.Col
                End If
            End If
        Catch ex As Exception
            ' The exception message is discarded here, unlike the String-returning methods, which
            ' pass it back to the caller.
            Reg = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function


    ''' <summary>
    ''' pParam is passed unchanged to Tabla.Lista. An invalid connection or an exception yields
    ''' Nothing rather than an empty list, so callers must check for Nothing before iterating.
    ''' </summary>
    Public Function Banco_Cuenta_Deposito_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegBancoCuentaDeposito)
        Dim Lista As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegBancoCuentaDeposito) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TBancoCuentaDeposito(Me._Transaccion.Conexion)
                Lista = Tabla.Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function
#End Region


#Region "Tarjeta"

    Public Function Tarjeta_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTarjeta) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjeta(Me._Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Insert() Then
                    Msg = Tabla.MSG_Error
                Else
                    Msg = "ID:" & Tabla.Col.Tarjeta_Id
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Uses the same result convention as the other Update methods: an empty string on success,
    ''' otherwise MSG_Error, "Conexion invalid!" or the exception text.
    ''' </summary>
    Public Function Tarjeta_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTarjeta) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjeta(Me._Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Modify() Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' A card is identified by company and card id alone, so these are the only two Col fields set
    ''' before Remove.
    ''' </summary>
    Public Function Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pTarjeta_Id As Integer) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjeta(Me._Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Tarjeta_Id = pTarjeta_Id
                If Not Tabla.Remove Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' A missing card, a rejected connection and an exception all produce Nothing.
    ''' </summary>
    Public Function Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pTarjeta_Id As Integer) As WELVAVEX.AccesoTablas.TRegTarjeta
        Dim Reg As WELVAVEX.AccesoTablas.TRegTarjeta = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjeta(Me._Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Tarjeta_Id = pTarjeta_Id
                If Tabla.ListKey Then
                    Reg = Tabla.Col
                End If
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function


    ''' <summary>
    ''' Filtering comes only from pParam; this method adds no company or branch restriction of its
    ''' own.
    ''' </summary>
    Public Function Tarjeta_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegTarjeta)
        Dim Lista As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegTarjeta) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjeta(Me._Transaccion.Conexion)
                Lista = Tabla.Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function

    ''' <summary>
    ''' Unlike the typed lists, this query reports failures inside the returned DataSet built by
    ''' GenereDSError. The caller therefore always receives a DataSet on the shown paths and must
    ''' inspect it to tell results from an error. The arguments are company, branch and authorizer,
    ''' in that order.
    ''' </summary>
    Public Function Tarjeta_X_Autorizador_Lista(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal Autorizador_id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjeta(Me._Transaccion.Conexion)
                ' ListaXAutorizador leaves its rows in Tabla.Data and reports success with True.
                ' On False, its MSG_Error text is turned into the error DataSet instead.
                If Tabla.ListaXAutorizador(pEmp_id, pSuc_id, Autorizador_id) Then
                    ds = Tabla.Data
                Else
                    ds = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function
#End Region

#Region "TARJETA ActivaXAutorizador"

    ''' <summary>
    ''' This is the DataSet form of the active-card-by-authorizer query.
    ''' Tarjeta_ListaActivaxAutorizador_Lista runs the typed-list form with the same pParam.
    ''' </summary>
    Public Function Tarjeta_ListaActivaxAutorizador(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjeta(Me._Transaccion.Conexion)
                If Tabla.ListaTarjetaActivaxAutorizador(pParam) Then
                    ds = Tabla.Data
                Else
                    ds = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            ' An exception becomes an error DataSet too, so callers of the DataSet methods handle
            ' every failure the same way.
            ds = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Unlike Tarjeta_ListaActivaxAutorizador, failures here become Nothing instead of an error
    ''' DataSet.
    ''' </summary>
    Public Function Tarjeta_ListaActivaxAutorizador_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegTarjeta)
        Dim Lista As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegTarjeta) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjeta(Me._Transaccion.Conexion)
                Lista = Tabla.ListaTarjetaActivaxAutorizadorLista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function

#End Region

#Region "TarjetaRango"

    ''' <summary>
    ''' Unlike Tarjeta_Insert, success returns an empty string with no "ID:" prefix, so callers must
    ''' not look for one here.
    ''' </summary>
    Public Function TarjetaRango_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTarjetaRango) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjetaRango(Me._Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Insert() Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    Public Function TarjetaRango_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTarjetaRango) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjetaRango(Me._Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Modify() Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' A range row is removed by company, card and Rango_Inicial, which arrives here as a String.
    ''' </summary>
    Public Function TarjetaRango_Delete(pConexion As String, pEmp_Id As Integer, pTarjeta_Id As Integer, pRango_Inicial As String) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjetaRango(Me._Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Tarjeta_Id = pTarjeta_Id
                Tabla.Col.Rango_Inicial = pRango_Inicial
                If Not Tabla.Remove Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Here Rango_Inicial arrives as an Integer, while TarjetaRango_Delete passes a String. Option
    ''' Strict Off lets both assignments compile through implicit conversion.
    ''' </summary>
    Public Function TarjetaRango_ListKey(pConexion As String, pEmp_Id As Integer, pTarjeta_Id As Integer, pRango_Inicial As Integer) As WELVAVEX.AccesoTablas.TRegTarjetaRango
        Dim Reg As WELVAVEX.AccesoTablas.TRegTarjetaRango = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjetaRango(Me._Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Tarjeta_Id = pTarjeta_Id
                Tabla.Col.Rango_Inicial = pRango_Inicial
                If Tabla.ListKey Then
                    Reg = Tabla.Col
                End If
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function


    Public Function TarjetaRango_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegTarjetaRango)
        Dim Lista As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegTarjetaRango) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjetaRango(Me._Transaccion.Conexion)
                Lista = Tabla.Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function


    ''' <summary>
    ''' Runs the table's Lista_Tarjetas query and returns its Data. Otherwise it returns an error
    ''' DataSet holding MSG_Error, the connection message or the exception text.
    ''' </summary>
    Public Function TarjetaRango_Lista_Rangos(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TTarjetaRango(Me._Transaccion.Conexion)
                If Tabla.Lista_Tarjetas(pParam) Then
                    ds = Tabla.Data
                Else
                    ds = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

#End Region

#Region "Autorizador_Tarjeta"

    Public Function Autorizador_Tarjeta_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorTarjeta(Me._Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Insert() Then
                    Msg = Tabla.MSG_Error
                Else
                    Msg = "ID:" & Tabla.Col.Autorizador_Id
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    Public Function Autorizador_Tarjeta_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorTarjeta(Me._Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Modify() Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' An authorizer is removed by company and Autorizador_Id only.
    ''' </summary>
    Public Function Autorizador_Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorTarjeta(Me._Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Autorizador_Id = pAutorizador_Id
                If Not Tabla.Remove Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' The lookup key is company plus Autorizador_Id. Nothing is returned when the row is absent
    ''' and on any failure.
    ''' </summary>
    Public Function Autorizador_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta
        Dim Reg As WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorTarjeta(Me._Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Autorizador_Id = pAutorizador_Id
                If Tabla.ListKey Then
                    Reg = Tabla.Col
                End If
            End If
        Catch ex As Exception
            Reg = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Reg
    End Function


    ''' <summary>
    ''' Filter-based list. The Autorizador_Tarjeta_Lista overloads take explicit ids instead of a
    ''' ParamFilter.
    ''' </summary>
    Public Function Autorizador_Tarjeta_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta)
        Dim Lista As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorTarjeta(Me._Transaccion.Conexion)
                Lista = Tabla.Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function


    ''' <summary>
    ''' This five-argument overload also narrows the list by pCaja_id. The four-argument overload
    ''' further down leaves that parameter out. The compiler picks between them by argument count,
    ''' so adding or removing an argument changes which table query runs.
    ''' </summary>
    Public Function Autorizador_Tarjeta_Lista(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pTarjeta_id As Integer) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta)
        Dim Lista As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorTarjeta(Me._Transaccion.Conexion)
                Lista = Tabla.Lista(pEmp_id, pSuc_id, pCaja_id, pTarjeta_id)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function

    'Adicion de validacion para Autorizador_X_tarjeta, Se hace por aqui, ya que al hacer la validacion se hace por la tabla de 
    'Autorizador_tarjeta y no por la Auotozar_X_Tarjeta
    Public Function Autorizador_Tarjeta_PanelBasico(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        ' Starts as True so that an invalid connection, which skips the query, gives the same
        ' result as an exception.
        Dim [Error] As Boolean = True
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorTarjeta(Me._Transaccion.Conexion)
                ' False can only come from Panel_Basico returning False, because its result is
                ' passed through unchanged.
                [Error] = Tabla.Panel_Basico(pParam)
            End If
        Catch ex As Exception
            [Error] = True
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return [Error]
    End Function

    'Adicion de funcion para llenar la tabla AutorizadorxTarjeta
    Public Function Autorizador_Tarjeta_Lista(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pTarjeta_id As Integer) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta)
        ' Same as the five-argument overload above but without pCaja_id, so it calls the three-id
        ' Lista of the table.
        Dim Lista As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorTarjeta(Me._Transaccion.Conexion)
                Lista = Tabla.Lista(pEmp_id, pSuc_id, pTarjeta_id)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function

    ''' <summary>
    ''' Lists the authorizers of one company through ListaAutorizador. On failure it returns
    ''' Nothing, not an empty list.
    ''' </summary>
    Public Function Autorizador_Lista(pConexion As String, pEmp_id As Integer) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta)
        Dim Lista As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorTarjeta(Me._Transaccion.Conexion)
                Lista = Tabla.ListaAutorizador(pEmp_id)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function


    ''' <summary>
    ''' Obtiene_Errores_AutorizadorTarjeta takes no arguments, so it can only get the authorizer
    ''' from the key fields written into Col below. Without these assignments it would run with the
    ''' default key values.
    ''' </summary>
    Public Function Autorizador_Tarjeta_Obtiene_Errores(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.ListaAutorizadorTarjetaErrores)
        Dim Lista As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.ListaAutorizadorTarjetaErrores) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorTarjeta(Me._Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Autorizador_Id = pAutorizador_Id
                Lista = Tabla.Obtiene_Errores_AutorizadorTarjeta()
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function

#End Region

#Region "CRUD PARA AUTORIZADOR_X_TARJETA"

    ''' <summary>
    ''' Success returns an empty string. Unlike Autorizador_Tarjeta_Insert, no id is echoed back
    ''' with an "ID:" prefix.
    ''' </summary>
    Public Function Autorizador_X_Tarjeta_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorXTarjeta) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorXTarjeta(Me._Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Insert() Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Returns an empty string on success, otherwise MSG_Error, "Conexion invalid!" or the
    ''' exception text.
    ''' </summary>
    Public Function Autorizador_X_Tarjeta_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorXTarjeta) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorXTarjeta(Me._Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Modify() Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' The link is keyed by company, card and authorizer, with card before authorizer in the
    ''' parameter list. Col fields are set by name, so the order only matters to callers.
    ''' </summary>
    Public Function Autorizador_X_Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pTarjeta As Integer, pAutorizador As Integer) As String
        Dim Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Catalogos.TAutorizadorXTarjeta(Me._Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Tarjeta_Id = pTarjeta
                Tabla.Col.Autorizador_Id = pAutorizador
                If Not Tabla.Remove Then
                    Msg = Tabla.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If

        Catch ex As Exception
            Msg = ex.Message
        Finally
            ' Closes the connection on every path, as in each method above, so the next call must
            ' again pass a connection string that ValidarConexion accepts.
            Me._Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function

#End Region


End Class
