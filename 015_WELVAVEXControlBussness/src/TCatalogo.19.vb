' Exposes catalog operations for customer observation types, frequent-customer redemptions,
' currencies, exchange rates and custom fields as thin wrappers over the WELVAVEX.Catalogos table
' objects. Every method follows the same path: check pConexion with ValidarConexion, build a fresh
' table object on the shared _Transaccion.Conexion, load key fields or a whole record into its
' Col, call one operation, and translate the outcome. Write methods return a String that is empty
' on success and otherwise holds the table object's MSG_Error, "Conexion invalid!" or an exception
' message. Read methods swallow every failure and fall back to a default value such as Nothing, -1
' or 0. Each method closes _Transaccion.Conexion in its Finally block, so no call leaves it open
' for the next.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness


    ''' <summary>
    ''' Deletes by company and customer only. Unlike ClienteTipoObservacion_Delete_XTipo it never
    ''' assigns Tipo_Id, so Remove sees whatever Tipo_Id a fresh TClienteTipoObservacion record
    ''' holds. The result is "" when Remove succeeds, Crud.MSG_Error when it returns False,
    ''' "Conexion invalid!" when validation fails, or the exception text.
    ''' </summary>
    Public Function ClienteTipoObservacion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_Id As Integer) As String
        ' Assigning the function name presets the result to the success value; later branches
        ' overwrite it only on failure.
        ClienteTipoObservacion_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                ' A new table object is built on each call around the shared connection, so
                ' nothing from earlier calls carries over in it.
                Dim Crud As New WELVAVEX.Catalogos.TClienteTipoObservacion(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.Cliente_Id = pCliente_Id
                ' Remove reports failure by returning False and leaving the reason in MSG_Error,
                ' which then becomes the return value.
                If Not Crud.Remove Then
                    ClienteTipoObservacion_Delete = Crud.MSG_Error
                End If
            Else
                ' Unlike the other failure texts, this one does not come from the table object or
                ' an exception.
                ClienteTipoObservacion_Delete = "Conexion invalid!"
            End If
        Catch x As Exception
            ClienteTipoObservacion_Delete = x.Message
        Finally
            ' Runs on every path, including a failed validation and a thrown exception, so the
            ' shared connection is closed after each call whatever the outcome.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same flow as ClienteTipoObservacion_Delete, but it narrows the key to one observation type
    ''' by also setting Tipo_Id before Remove.
    ''' </summary>
    Public Function ClienteTipoObservacion_Delete_XTipo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_Id As Integer, ByVal pTipo_Id As Integer) As String
        ClienteTipoObservacion_Delete_XTipo = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TClienteTipoObservacion(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.Cliente_Id = pCliente_Id
                Crud.Col.Tipo_Id = pTipo_Id
                If Not Crud.Remove Then
                    ClienteTipoObservacion_Delete_XTipo = Crud.MSG_Error
                End If
            Else
                ClienteTipoObservacion_Delete_XTipo = "Conexion invalid!"
            End If
        Catch x As Exception
            ClienteTipoObservacion_Delete_XTipo = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up one record by the full three-part key. It returns Crud.Col, as filled by ListKey,
    ''' only when ListKey returns True. A missing row, a failed validation and an exception all
    ''' yield Nothing, so callers cannot tell them apart and get no error text.
    ''' </summary>
    Public Function ClienteTipoObservacion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_Id As Integer, ByVal pTipo_Id As Integer) As WELVAVEX.AccesoTablas.TRegClienteTipoObservacion
        ClienteTipoObservacion_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TClienteTipoObservacion(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.Cliente_Id = pCliente_Id
                Crud.Col.Tipo_Id = pTipo_Id
                If Crud.ListKey Then
                    ClienteTipoObservacion_ListKey = Crud.Col
                End If
            End If
        Catch x As Exception
            ' The exception is discarded here; its message is not passed back.
            ClienteTipoObservacion_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever Crud.Lista builds from pParam. Any failure, including an invalid
    ''' connection, returns Nothing rather than an empty list, so callers should test for Nothing
    ''' before iterating.
    ''' </summary>
    Public Function ClienteTipoObservacion_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegClienteTipoObservacion)
        ClienteTipoObservacion_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TClienteTipoObservacion(_Transaccion.Conexion)
                ClienteTipoObservacion_Lista = Crud.Lista(pParam)
            End If
        Catch x As Exception
            ClienteTipoObservacion_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ninguno doubles as the failure value. An invalid connection or an exception returns the same
    ''' result as a genuine lack of restriction, so callers that need to tell them apart must check
    ''' the connection separately.
    ''' </summary>
    Public Function ClienteTipoObservacion_Obtener_Restriccion(ByVal pConexion As String, ByVal pParam As ParamFilter) As TTipoRestriccionFacturaObservacion
        ClienteTipoObservacion_Obtener_Restriccion = TTipoRestriccionFacturaObservacion.Ninguno
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TClienteTipoObservacion(_Transaccion.Conexion)
                ClienteTipoObservacion_Obtener_Restriccion = Crud.Obtener_Restriccion(pParam)
            End If
        Catch x As Exception
            ClienteTipoObservacion_Obtener_Restriccion = TTipoRestriccionFacturaObservacion.Ninguno
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' -1 marks failure (invalid connection or exception); any other value comes straight from
    ''' Crud.Obtener_Grupo(pParam).
    ''' </summary>
    Public Function ClienteTipoObservacion_Grupo(ByVal pConexion As String, ByVal pParam As ParamFilter) As Integer
        ClienteTipoObservacion_Grupo = -1
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TClienteTipoObservacion(_Transaccion.Conexion)
                ClienteTipoObservacion_Grupo = Crud.Obtener_Grupo(pParam)
            End If
        Catch x As Exception
            ClienteTipoObservacion_Grupo = -1
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts frequent-customer redemptions from a DataSet. pDatos goes into Crud.Data and the
    ''' company and frequent-customer ids go into Crud.Col, so Insert is called with both set. The
    ''' return string follows the class's write convention: "" on success, otherwise the error text.
    ''' </summary>
    Public Function Cliente_Frecuente_Canje_Insert(ByVal pConexion As String, ByVal pEmp_Id As Integer, pCF_Id As Integer, ByVal pDatos As DataSet) As String
        Cliente_Frecuente_Canje_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TClienteFrecuenteCanje(_Transaccion.Conexion)
                Crud.Data = pDatos
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.CF_Id = pCF_Id
                If Not Crud.Insert Then
                    Cliente_Frecuente_Canje_Insert = Crud.MSG_Error
                End If
            Else
                Cliente_Frecuente_Canje_Insert = "Conexion invalid!"
            End If
        Catch x As Exception
            Cliente_Frecuente_Canje_Insert = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' pDatos replaces Crud.Col entirely, so every field Modify reads, key fields included, must be
    ''' filled in by the caller.
    ''' </summary>
    Public Function Cliente_Frecuente_Canje_Update(ByVal pConexion As String, ByVal pDatos As TRegClienteFrecuenteCanje) As String
        Cliente_Frecuente_Canje_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TClienteFrecuenteCanje(_Transaccion.Conexion)
                Crud.Col = pDatos
                If Not Crud.Modify Then
                    Cliente_Frecuente_Canje_Update = Crud.MSG_Error
                End If
            Else
                Cliente_Frecuente_Canje_Update = "Conexion invalid!"
            End If
        Catch x As Exception
            Cliente_Frecuente_Canje_Update = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The third key part, Articulo_Canje_Id, is a String while the other two are Integers; all
    ''' three are set before Remove.
    ''' </summary>
    Public Function Cliente_Frecuente_Canje_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCF_Id As Integer, ByVal pArticulo_Canje_Id As String) As String
        Cliente_Frecuente_Canje_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TClienteFrecuenteCanje(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.CF_Id = pCF_Id
                Crud.Col.Articulo_Canje_Id = pArticulo_Canje_Id
                If Not Crud.Remove Then
                    Cliente_Frecuente_Canje_Delete = Crud.MSG_Error
                End If
            Else
                Cliente_Frecuente_Canje_Delete = "Conexion invalid!"
            End If
        Catch x As Exception
            Cliente_Frecuente_Canje_Delete = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches or on any failure; otherwise it returns the record
    ''' ListKey loaded into Crud.Col.
    ''' </summary>
    Public Function Cliente_Frecuente_Canje_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCF_Id As Integer, ByVal pArticulo_Canje_Id As String) As WELVAVEX.AccesoTablas.TRegClienteFrecuenteCanje
        Cliente_Frecuente_Canje_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TClienteFrecuenteCanje(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.CF_Id = pCF_Id
                Crud.Col.Articulo_Canje_Id = pArticulo_Canje_Id
                If Crud.ListKey Then
                    Cliente_Frecuente_Canje_ListKey = Crud.Col
                End If
            End If
        Catch x As Exception
            Cliente_Frecuente_Canje_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the List-returning readers, this one reports failures in-band. Every path assigns a
    ''' DataSet: either Crud.Data filled by List, or one built by GenereDSError from the error text.
    ''' Callers therefore inspect the DataSet instead of checking for Nothing.
    ''' </summary>
    Public Function Cliente_Frecuente_Canje_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Cliente_Frecuente_Canje_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TClienteFrecuenteCanje(_Transaccion.Conexion)
                If Crud.List(pParam) Then
                    Cliente_Frecuente_Canje_List = Crud.Data
                Else
                    ' When List returns False, its MSG_Error is wrapped by GenereDSError rather
                    ' than dropped.
                    Cliente_Frecuente_Canje_List = GenereDSError(Crud.MSG_Error)
                End If
            Else
                Cliente_Frecuente_Canje_List = GenereDSError("Conexion invalid!")
            End If
        Catch x As Exception
            Cliente_Frecuente_Canje_List = GenereDSError(x.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The only writer here whose success result is not empty. After Insert it returns "ID:"
    ''' followed by Crud.Col.Moneda_Id, for example "ID:7" when Col holds Moneda_Id 7 after the
    ''' insert. Callers must treat a leading "ID:" as success instead of testing for "".
    ''' </summary>
    Public Function Moneda_Insert(ByVal pConexion As String, ByVal pDatos As TRegMoneda) As String
        Moneda_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMoneda(_Transaccion.Conexion)
                Crud.Col = pDatos
                If Not Crud.Insert Then
                    Moneda_Insert = Crud.MSG_Error
                Else
                    ' Reads Moneda_Id from Crud.Col after Insert, so the reported id is whatever
                    ' the record holds once Insert has run.
                    Moneda_Insert = "ID:" & Crud.Col.Moneda_Id
                End If
            Else
                Moneda_Insert = "Conexion invalid!"
            End If
        Catch x As Exception
            Moneda_Insert = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' pDatos replaces Crud.Col wholesale before Modify, and the method returns "" on success.
    ''' </summary>
    Public Function Moneda_Update(ByVal pConexion As String, ByVal pDatos As TRegMoneda) As String
        Moneda_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMoneda(_Transaccion.Conexion)
                Crud.Col = pDatos
                If Not Crud.Modify Then
                    Moneda_Update = Crud.MSG_Error
                End If
            Else
                Moneda_Update = "Conexion invalid!"
            End If
        Catch x As Exception
            Moneda_Update = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Identifies the currency by company and Moneda_Id only.
    ''' </summary>
    Public Function Moneda_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMoneda_Id As Integer) As String
        Moneda_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMoneda(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.Moneda_Id = pMoneda_Id
                If Not Crud.Remove Then
                    Moneda_Delete = Crud.MSG_Error
                End If
            Else
                Moneda_Delete = "Conexion invalid!"
            End If
        Catch x As Exception
            Moneda_Delete = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads a single currency by company and id; it returns Nothing on no match or on any failure.
    ''' </summary>
    Public Function Moneda_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMoneda_Id As Integer) As WELVAVEX.AccesoTablas.TRegMoneda
        Moneda_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMoneda(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.Moneda_Id = pMoneda_Id
                If Crud.ListKey Then
                    Moneda_ListKey = Crud.Col
                End If
            End If
        Catch x As Exception
            Moneda_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Moneda_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegMoneda)
        Moneda_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMoneda(_Transaccion.Conexion)
                Moneda_Lista = Crud.Lista(pParam)
            End If
        Catch x As Exception
            Moneda_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates filtering to Crud.ListNoLocal(pParam); it returns Nothing on an invalid connection
    ''' or an exception.
    ''' </summary>
    Public Function Moneda_ListNoLocal(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegMoneda)
        Moneda_ListNoLocal = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMoneda(_Transaccion.Conexion)
                Moneda_ListNoLocal = Crud.ListNoLocal(pParam)
            End If
        Catch x As Exception
            Moneda_ListNoLocal = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only Emp_Id is set before ListBase, so the company alone selects the record. The returned
    ''' value is Crud.Col after ListBase succeeds, and Nothing otherwise.
    ''' </summary>
    Public Function Moneda_ListBase(ByVal pConexion As String, ByVal pEmp_Id As Integer) As WELVAVEX.AccesoTablas.TRegMoneda
        Moneda_ListBase = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMoneda(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                If Crud.ListBase Then
                    Moneda_ListBase = Crud.Col
                End If
            End If
        Catch x As Exception
            Moneda_ListBase = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' pId is a Long but is assigned to Moneda_Id, the same field the Integer-keyed methods fill.
    ''' ListExtranjera then runs with the company and that id, and Crud.Col is returned only when it
    ''' succeeds.
    ''' </summary>
    Public Function Moneda_ListExtranjera(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pId As Long) As WELVAVEX.AccesoTablas.TRegMoneda
        Moneda_ListExtranjera = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMoneda(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.Moneda_Id = pId
                If Crud.ListExtranjera Then
                    Moneda_ListExtranjera = Crud.Col
                End If
            End If
        Catch x As Exception
            Moneda_ListExtranjera = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes an exchange-rate record taken whole from pDatos, with the same empty-on-success
    ''' string convention as the other writers.
    ''' </summary>
    Public Function Moneda_Cambio_Insert(ByVal pConexion As String, ByVal pDatos As TRegMonedaCambio) As String
        Moneda_Cambio_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
                Crud.Col = pDatos
                If Not Crud.Insert Then
                    Moneda_Cambio_Insert = Crud.MSG_Error
                End If
            Else
                Moneda_Cambio_Insert = "Conexion invalid!"
            End If
        Catch x As Exception
            Moneda_Cambio_Insert = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Moneda_Cambio_Update(ByVal pConexion As String, ByVal pDatos As TRegMonedaCambio) As String
        Moneda_Cambio_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
                Crud.Col = pDatos
                If Not Crud.Modify Then
                    Moneda_Cambio_Update = Crud.MSG_Error
                End If
            Else
                Moneda_Cambio_Update = "Conexion invalid!"
            End If
        Catch x As Exception
            Moneda_Cambio_Update = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes an exchange-rate row by company and its Id, not by currency and date.
    ''' </summary>
    Public Function Moneda_Cambio_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal p_Id As Integer) As String
        Moneda_Cambio_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.Id = p_Id
                If Not Crud.Remove Then
                    Moneda_Cambio_Delete = Crud.MSG_Error
                End If
            Else
                Moneda_Cambio_Delete = "Conexion invalid!"
            End If
        Catch x As Exception
            Moneda_Cambio_Delete = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' One of two overloads with this name. This one takes company and Id and calls
    ''' ListConsecutivo, while the four-argument overload takes currency and date and calls ListKey.
    ''' Both return Crud.Col on success and Nothing otherwise.
    ''' </summary>
    Public Function Moneda_Cambio_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal p_Id As Integer) As WELVAVEX.AccesoTablas.TRegMonedaCambio
        Moneda_Cambio_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.Id = p_Id
                If Crud.ListConsecutivo Then
                    Moneda_Cambio_ListKey = Crud.Col
                End If
            End If
        Catch x As Exception
            Moneda_Cambio_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Chosen when a DateTime is passed. It looks up the rate by company, Moneda_Id and Fecha_Id
    ''' through ListKey, with pFecha assigned to Fecha_Id unchanged.
    ''' </summary>
    Public Function Moneda_Cambio_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMoneda_Id As Integer, ByVal pFecha As DateTime) As WELVAVEX.AccesoTablas.TRegMonedaCambio
        Moneda_Cambio_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmp_Id
                Crud.Col.Moneda_Id = pMoneda_Id
                Crud.Col.Fecha_Id = pFecha
                If Crud.ListKey Then
                    Moneda_Cambio_ListKey = Crud.Col
                End If
            End If
        Catch x As Exception
            Moneda_Cambio_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns Crud.Lista(pParam), or Nothing on any failure.
    ''' </summary>
    Public Function Moneda_Cambio_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegMonedaCambio)
        Moneda_Cambio_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
                Moneda_Cambio_Lista = Crud.Lista(pParam)
            End If
        Catch x As Exception
            Moneda_Cambio_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Although it works through TMonedaCambio, it returns currency records (TRegMoneda). It passes
    ''' the company id directly to List_NoLocal instead of going through Col or a ParamFilter.
    ''' </summary>
    Public Function Moneda_Cambio_ListNoLocal(ByVal pConexion As String, ByVal pEmp_id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegMoneda)
        Moneda_Cambio_ListNoLocal = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
                Moneda_Cambio_ListNoLocal = Crud.List_NoLocal(pEmp_id)
            End If
        Catch x As Exception
            Moneda_Cambio_ListNoLocal = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Now as the date to Devuelve_Diferencial, so the result depends on the local clock at
    ''' call time. 0 is returned on an invalid connection or an exception, the same value a real
    ''' zero would give.
    ''' </summary>
    Public Function Moneda_Cambio_Ultimo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMoneda_Id As Integer) As Double
        Moneda_Cambio_Ultimo = 0
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
                Moneda_Cambio_Ultimo = Crud.Devuelve_Diferencial(pEmp_Id, Now, pMoneda_Id)
            End If
        Catch x As Exception
            Moneda_Cambio_Ultimo = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Converts pMonto from pMoneda_Origen to pMoneda_Destino for pFecha through Crud.Aplica_Cambio
    ''' and returns its result. A failure returns 0, which cannot be told apart from converting an
    ''' amount of 0.
    ''' </summary>
    Public Function Moneda_Cambio_Convertir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMoneda_Origen As Integer, ByVal pMoneda_Destino As Integer, ByVal pFecha As Date, ByVal pMonto As Double) As Double
        Moneda_Cambio_Convertir = 0
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
                Moneda_Cambio_Convertir = Crud.Aplica_Cambio(pEmp_Id, pMoneda_Origen, pMoneda_Destino, pFecha, pMonto)
            End If
        Catch x As Exception
            Moneda_Cambio_Convertir = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' List_Moneda takes no arguments; its inputs are the Emp_Id and Moneda_Id placed in Crud.Col
    ''' just before, so those assignments must stay ahead of the call.
    ''' </summary>
    Public Function Moneda_Cambio_ListMoneda(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMoneda_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegMoneda)
        Moneda_Cambio_ListMoneda = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
                With Crud.Col
                    .Emp_Id = pEmp_Id
                    .Moneda_Id = pMoneda_Id
                End With
                Moneda_Cambio_ListMoneda = Crud.List_Moneda()
            End If
        Catch x As Exception
            Moneda_Cambio_ListMoneda = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores a custom field definition taken from pDatos; it returns "" on success and the error
    ''' text otherwise.
    ''' </summary>
    Public Function Custom_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCampoCustom) As String
        Custom_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TCampoCustom(_Transaccion.Conexion)
                Crud.Col = pDatos
                If Not Crud.Insert Then
                    Custom_Insert = Crud.MSG_Error
                End If
            Else
                Custom_Insert = "Conexion invalid!"
            End If
        Catch x As Exception
            Custom_Insert = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Custom_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCampoCustom) As String
        Custom_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TCampoCustom(_Transaccion.Conexion)
                Crud.Col = pDatos
                If Not Crud.Modify Then
                    Custom_Update = Crud.MSG_Error
                End If
            Else
                Custom_Update = "Conexion invalid!"
            End If
        Catch x As Exception
            Custom_Update = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' A custom field is keyed by company, table and field ids, and all three go into Col before
    ''' Remove.
    ''' </summary>
    Public Function Custom_Delete(ByVal pConexion As String, pEmpId As Integer, pTabla As Integer, pCampo As Integer) As String
        Custom_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TCampoCustom(_Transaccion.Conexion)
                Crud.Col.Emp_Id = pEmpId
                Crud.Col.Tabla_Id = pTabla
                Crud.Col.Campo_Id = pCampo
                If Not Crud.Remove Then
                    Custom_Delete = Crud.MSG_Error
                End If
            Else
                Custom_Delete = "Conexion invalid!"
            End If
        Catch x As Exception
            Custom_Delete = x.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' When pReg is Nothing, the lookup runs against the Col the new TCampoCustom already has
    ''' instead of failing early; otherwise pReg supplies the key fields. It returns Crud.Col when
    ''' ListKey succeeds, and Nothing otherwise.
    ''' </summary>
    Public Function Custom_ListKey(ByVal pConexion As String, ByVal pReg As WELVAVEX.AccesoTablas.TRegCampoCustom) As WELVAVEX.AccesoTablas.TRegCampoCustom
        Custom_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Crud As New WELVAVEX.Catalogos.TCampoCustom(_Transaccion.Conexion)
                ' This guard keeps Crud.Col from being replaced with Nothing, which ListKey would
                ' then read.
                If pReg IsNot Nothing Then
                    Crud.Col = pReg
                End If
                If Crud.ListKey Then
                    Custom_ListKey = Crud.Col
                End If
            End If
        Catch x As Exception
            Custom_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

End Class
