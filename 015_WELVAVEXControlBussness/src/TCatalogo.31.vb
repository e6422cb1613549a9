' Exposes the Autorizador X Tarjeta, Sucursal, Caja, TarjetaOperacion and TarjetaRespuesta catalog
' operations of TCatalogo as one-shot calls, each taking a connection string. Every method follows
' the same sequence: ValidarConexion checks the connection string, a table object from
' WELVAVEX.Catalogos is built over the shared _Transaccion.Conexion, its Col record is filled or
' replaced, one table operation runs, and a Finally block closes that shared connection. Each call
' closes the connection before returning, so a caller cannot count on it staying open from one
' call to the next. Results come back in three shapes: a record or list that is Nothing on any
' failure, a message string that is empty on success, or a DataSet whose failures are built by
' GenereDSError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos.Funciones
Imports Newtonsoft.Json


Partial Public Class TCatalogo

    Inherits TControlBusiness

#Region "Autorizador X Tarjeta"

    ''' <summary>
    ''' Looks up one row by the key company, authorizer and card. It writes that key into the table
    ''' object's Col and, when ListKey reports True, returns that same Col. Nothing comes back in
    ''' three cases: an invalid connection, ListKey returning False, or an exception. The return
    ''' value does not tell these cases apart.
    ''' </summary>
    Public Function Autorizador_X_Tarjeta_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pTarjeta_Id As Integer) As TRegAutorizadorXTarjeta

        ' Starts as Nothing and changes only on a successful ListKey, so every failing path falls
        ' through to return Nothing.
        Dim registros As TRegAutorizadorXTarjeta = Nothing

        Try
            'Verificando conexion 
            If ValidarConexion(pConexion) Then

                'Creando instancia de la tabla 
                Dim Autorizador_X_Tarjeta As New WELVAVEX.Catalogos.TAutorizadorXTarjeta(_Transaccion.Conexion)

                ' The key goes onto Col before ListKey runs; the returned record is whatever
                ' ListKey leaves in that Col.
                Autorizador_X_Tarjeta.Col.Emp_Id = pEmp_Id
                Autorizador_X_Tarjeta.Col.Autorizador_Id = pAutorizador_Id
                Autorizador_X_Tarjeta.Col.Tarjeta_Id = pTarjeta_Id

                'Recuperando registro
                If Autorizador_X_Tarjeta.ListKey Then
                    registros = Autorizador_X_Tarjeta.Col
                End If

            End If

        Catch ex As Exception
            ' The exception is swallowed and its message discarded; the caller sees only Nothing,
            ' the same as for a missing row.
            registros = Nothing

        Finally
            ' Finally runs on every path, including an invalid connection and a caught exception,
            ' so the shared connection is closed after each call whatever the outcome.
            _Transaccion.Conexion.Close()

        End Try

        Return registros

    End Function

    ''' <summary>
    ''' Passes the ParamFilter unchanged to the table object's Lista and returns its list. An
    ''' invalid connection or an exception yields Nothing rather than an empty list, so callers must
    ''' test for Nothing before iterating.
    ''' </summary>
    Public Function Autorizador_X_Tarjeta_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegAutorizadorXTarjeta)

        Dim registros As List(Of TRegAutorizadorXTarjeta) = Nothing

        Try

            'Verificando conexión 
            If ValidarConexion(pConexion) Then

                'Creando instancia de la tabla  
                Dim Autorizador_X_Tarjeta As New WELVAVEX.Catalogos.TAutorizadorXTarjeta(_Transaccion.Conexion)

                'Obteniendo registros
                registros = Autorizador_X_Tarjeta.Lista(pParam)

            End If

        Catch ex As Exception
            registros = Nothing

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return registros

    End Function

    ''' <summary>
    ''' Same flow as Autorizador_X_Tarjeta_Lista but calls ListTodos with the same ParamFilter; how
    ''' its rows differ from Lista is decided by the table class.
    ''' </summary>
    Public Function Autorizador_X_Tarjeta_ListTodos(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegAutorizadorXTarjeta)

        Dim registros As List(Of TRegAutorizadorXTarjeta) = Nothing

        Try

            'Verificando conexión 
            If ValidarConexion(pConexion) Then

                'Creando instancia de la tabla  
                Dim Autorizador_X_Tarjeta As New WELVAVEX.Catalogos.TAutorizadorXTarjeta(_Transaccion.Conexion)

                'Obteniendo registros
                registros = Autorizador_X_Tarjeta.ListTodos(pParam)

            End If

        Catch ex As Exception
            registros = Nothing

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return registros

    End Function

    ''' <summary>
    ''' Hands the whole record to Subir_Nivel through Col and returns an empty string on success.
    ''' Otherwise it returns the table's MSG_Error, the invalid-connection text or the exception
    ''' message. For example, with a valid connection where Subir_Nivel returns False, MSG becomes
    ''' MSG_Error; when it returns True, MSG stays String.Empty.
    ''' </summary>
    Public Function Autorizador_X_Tarjeta_SubirNivel(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorXTarjeta) As String

        Dim MSG As String = String.Empty

        Try
            'Verificando conexión 
            If ValidarConexion(pConexion) Then

                'Creando instancia de la tabla  
                Dim Autorizador_X_Tarjeta As New WELVAVEX.Catalogos.TAutorizadorXTarjeta(_Transaccion.Conexion)
                ' Col is replaced by the caller's record, so every field the caller set, not only
                ' the key, reaches Subir_Nivel.
                Autorizador_X_Tarjeta.Col = pDatos

                ' Subir_Nivel reports failure as False and leaves the reason in MSG_Error, which
                ' is read only in that case.
                If Not Autorizador_X_Tarjeta.Subir_Nivel() Then
                    MSG = Autorizador_X_Tarjeta.MSG_Error
                End If

            Else
                ' Unlike the ListKey and list methods, an invalid connection is reported here as
                ' text instead of a silent Nothing.
                MSG = "Conexión inválida!"

            End If

        Catch ex As Exception
            ' The exception text is returned as the failure message, so a thrown error and a
            ' table-level MSG_Error look alike to the caller.
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Mirror of Autorizador_X_Tarjeta_SubirNivel that calls Bajar_Nivel. It keeps the same
    ''' contract: an empty string means success, and any other string is the reason for failure.
    ''' </summary>
    Public Function Autorizador_X_Tarjeta_BajarNivel(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorXTarjeta) As String

        Dim MSG As String = String.Empty

        Try
            'Verificando conexión 
            If ValidarConexion(pConexion) Then

                'Creando instancia de la tabla  
                Dim Autorizador_X_Tarjeta As New WELVAVEX.Catalogos.TAutorizadorXTarjeta(_Transaccion.Conexion)
                ' As in SubirNivel, the caller's whole record becomes Col before Bajar_Nivel runs.
                Autorizador_X_Tarjeta.Col = pDatos

                If Not Autorizador_X_Tarjeta.Bajar_Nivel() Then
                    MSG = Autorizador_X_Tarjeta.MSG_Error
                End If

            Else
                MSG = "Conexión inválida!"

            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return MSG

    End Function

#End Region

#Region "Autorizador X Sucursal"

    ''' <summary>
    ''' Inserts the caller's record through the table object's Insert; an empty result means
    ''' success. From this region on, the invalid-connection text is spelled differently from the
    ''' Tarjeta region. Callers should therefore test for a non-empty string rather than match the
    ''' message.
    ''' </summary>
    Public Function Autorizador_X_Sucursal_Insert(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorXSucursal) As String
        Dim MSG As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Sucursal As New WELVAVEX.Catalogos.TAutorizadorXSucursal(_Transaccion.Conexion)


                ' The whole record, key included, comes from pDatos; nothing is defaulted or
                ' validated here before Insert.
                Autorizador_X_Sucursal.Col = pDatos

                If Not Autorizador_X_Sucursal.Insert Then
                    MSG = Autorizador_X_Sucursal.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Updates through Modify. pDatos is the only input Modify receives through Col, so it has to
    ''' carry the key of the row to change as well as the new values.
    ''' </summary>
    Public Function Autorizador_X_Sucursal_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorXSucursal) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Sucursal As New WELVAVEX.Catalogos.TAutorizadorXSucursal(_Transaccion.Conexion)

                Autorizador_X_Sucursal.Col = pDatos

                If Not Autorizador_X_Sucursal.Modify Then
                    MSG = Autorizador_X_Sucursal.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG
    End Function

    ''' <summary>
    ''' Only Emp_Id and Autorizador_Id are placed on Col before Remove. Suc_id, which
    ''' Autorizador_X_Sucursal_ListKey uses as a third key part, is not supplied here. The rows
    ''' Remove acts on are therefore decided by the table class from these two fields.
    ''' </summary>
    Public Function Autorizador_X_Sucursal_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Sucursal As New WELVAVEX.Catalogos.TAutorizadorXSucursal(_Transaccion.Conexion)

                Autorizador_X_Sucursal.Col.Emp_Id = pEmp_Id
                Autorizador_X_Sucursal.Col.Autorizador_Id = pAutorizador_Id


                ' Remove reports failure as False; its reason is copied from MSG_Error and
                ' returned.
                If Not Autorizador_X_Sucursal.Remove Then
                    MSG = Autorizador_X_Sucursal.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG
    End Function

    ''' <summary>
    ''' Same contract as Autorizador_X_Tarjeta_ListKey, with the key company, authorizer and Suc_id.
    ''' It returns the filled Col on success and Nothing on an invalid connection, a missing row or
    ''' an exception.
    ''' </summary>
    Public Function Autorizador_X_Sucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pSuc_Id As Integer) As TRegAutorizadorXSucursal

        Dim registros As TRegAutorizadorXSucursal = Nothing

        Try


            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Sucursal As New WELVAVEX.Catalogos.TAutorizadorXSucursal(_Transaccion.Conexion)


                Autorizador_X_Sucursal.Col.Emp_Id = pEmp_Id
                Autorizador_X_Sucursal.Col.Autorizador_Id = pAutorizador_Id
                ' The property is spelled Suc_id on this record; Visual Basic is case-insensitive,
                ' so the spelling does not change which member is set.
                Autorizador_X_Sucursal.Col.Suc_id = pSuc_Id

                If Autorizador_X_Sucursal.ListKey Then
                    registros = Autorizador_X_Sucursal.Col
                End If

            End If

        Catch ex As Exception
            registros = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return registros

    End Function

    ''' <summary>
    ''' Returns the table's Lista result for the filter. It returns Nothing, not an empty list, on
    ''' an invalid connection or an exception.
    ''' </summary>
    Public Function Autorizador_X_Sucursal_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegAutorizadorXSucursal)

        Dim registros As List(Of TRegAutorizadorXSucursal) = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Sucursal As New WELVAVEX.Catalogos.TAutorizadorXSucursal(_Transaccion.Conexion)
                registros = Autorizador_X_Sucursal.Lista(pParam)


            End If

        Catch ex As Exception
            registros = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return registros

    End Function

#End Region

#Region "Autorizador X Caja"

    ''' <summary>
    ''' Inserts a Caja assignment from the caller's record, with the usual empty-string-on-success
    ''' result.
    ''' </summary>
    Public Function Autorizador_X_Caja_Insert(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorXCaja) As String
        Dim MSG As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Caja As New WELVAVEX.Catalogos.TAutorizadorXCaja(_Transaccion.Conexion)


                Autorizador_X_Caja.Col = pDatos

                If Not Autorizador_X_Caja.Insert Then
                    MSG = Autorizador_X_Caja.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG
    End Function

    ''' <summary>
    ''' Updates through Modify with the caller's whole record as Col; pDatos must identify the row
    ''' itself.
    ''' </summary>
    Public Function Autorizador_X_Caja_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorXCaja) As String
        Dim MSG As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Caja As New WELVAVEX.Catalogos.TAutorizadorXCaja(_Transaccion.Conexion)


                Autorizador_X_Caja.Col = pDatos

                If Not Autorizador_X_Caja.Modify Then
                    MSG = Autorizador_X_Caja.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG
    End Function

    ''' <summary>
    ''' Sets company, authorizer and Suc_id on Col before Remove. Caja_id, the fourth key part used
    ''' by Autorizador_X_Caja_ListKey, is not set, so Remove receives only these three fields.
    ''' </summary>
    Public Function Autorizador_X_Caja_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pSuc_id As Integer) As String
        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Caja As New WELVAVEX.Catalogos.TAutorizadorXCaja(_Transaccion.Conexion)

                Autorizador_X_Caja.Col.Emp_Id = pEmp_Id
                Autorizador_X_Caja.Col.Autorizador_Id = pAutorizador_Id
                Autorizador_X_Caja.Col.Suc_id = pSuc_id


                If Not Autorizador_X_Caja.Remove Then
                    MSG = Autorizador_X_Caja.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Looks up one Caja assignment by a four-part key. Nothing is returned on an invalid
    ''' connection, a missing row or an exception.
    ''' </summary>
    Public Function Autorizador_X_Caja_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pSuc_Id As Integer, ByVal pId As Integer) As TRegAutorizadorXCaja

        Dim registros As TRegAutorizadorXCaja = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Caja As New WELVAVEX.Catalogos.TAutorizadorXCaja(_Transaccion.Conexion)


                Autorizador_X_Caja.Col.Emp_Id = pEmp_Id
                Autorizador_X_Caja.Col.Autorizador_Id = pAutorizador_Id
                Autorizador_X_Caja.Col.Suc_id = pSuc_Id
                ' pId is stored as Caja_id, completing the key company, authorizer, Suc_id,
                ' Caja_id.
                Autorizador_X_Caja.Col.Caja_id = pId

                If Autorizador_X_Caja.ListKey Then
                    registros = Autorizador_X_Caja.Col
                End If


            End If

        Catch ex As Exception
            registros = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return registros

    End Function

    ''' <summary>
    ''' Returns a DataSet rather than typed records. On success it is the table's Data after List;
    ''' otherwise it is a DataSet from GenereDSError built from MSG_Error, the invalid-connection
    ''' text or the exception message. Failures therefore come back inside the return value, not as
    ''' Nothing or as a thrown exception.
    ''' </summary>
    Public Function Autorizador_X_Caja_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim data As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Caja As New WELVAVEX.Catalogos.TAutorizadorXCaja(_Transaccion.Conexion)

                ' List signals success as a Boolean and leaves the rows in Data, so Data is read
                ' only after a True result.
                If Autorizador_X_Caja.List(pParam) Then
                    data = Autorizador_X_Caja.Data
                Else
                    data = GenereDSError(Autorizador_X_Caja.MSG_Error)
                End If


            Else
                data = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            ' Turning the exception into an error DataSet keeps this method from throwing; callers
            ' must inspect the DataSet to detect failure.
            data = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return data
    End Function

#End Region

#Region "Autorizador X Tarjeta Terminal"

    ''' <summary>
    ''' Forwards the six identifiers to Datos_Terminal in the same order. All six are Integer, so a
    ''' swapped argument would still compile but query a different combination of company, Suc,
    ''' Caja, authorizer, card and operation. The result is Data on success or a GenereDSError
    ''' DataSet on any failure.
    ''' </summary>
    Public Function Autorizador_X_Caja_Datos_Terminal(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pAutorizador_id As Integer, ByVal pTarjeta_id As Integer, ByVal pOperacion_id As Integer) As DataSet
        Dim Data As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Caja As New WELVAVEX.Catalogos.TAutorizadorXCaja(_Transaccion.Conexion)


                ' Datos_Terminal fills Data only on success; a False result carries its reason in
                ' MSG_Error.
                If Autorizador_X_Caja.Datos_Terminal(pEmp_Id, pSuc_Id, pCaja_Id, pAutorizador_id, pTarjeta_id, pOperacion_id) Then
                    Data = Autorizador_X_Caja.Data
                Else
                    Data = GenereDSError(Autorizador_X_Caja.MSG_Error)
                End If


            Else
                Data = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Data = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Data
    End Function

    ''' <summary>
    ''' Same flow and argument order as Autorizador_X_Caja_Datos_Terminal, but it calls
    ''' Datos_Terminal_Verificacion. The local is named Terminal, yet it is the same
    ''' TAutorizadorXCaja table type.
    ''' </summary>
    Public Function Autorizador_X_Caja_Datos_Terminal_Verificacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pTarjeta_Id As Integer, ByVal pOperacion_Id As Integer) As DataSet
        Dim Data As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Terminal As New WELVAVEX.Catalogos.TAutorizadorXCaja(_Transaccion.Conexion)


                If Terminal.Datos_Terminal_Verificacion(pEmp_Id, pSuc_Id, pCaja_Id, pAutorizador_Id, pTarjeta_Id, pOperacion_Id) Then
                    Data = Terminal.Data
                Else
                    Data = GenereDSError(Terminal.MSG_Error)
                End If

            Else
                ' This region uses the accented invalid-connection text while its neighbours use
                ' the other spelling, so text matching on the message is unreliable.
                Data = GenereDSError("Conexión inválida!")

            End If

        Catch ex As Exception
            Data = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Data
    End Function

    ''' <summary>
    ''' Uses four identifiers, company, Suc_Id, Caja_Id and authorizer, with no card or operation.
    ''' It returns Data or an error DataSet built by GenereDSError.
    ''' </summary>
    Public Function Autorizador_X_Caja_Terminal_x_Autorizador(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pAutorizador_id As Integer) As DataSet
        Dim Data As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Caja As New WELVAVEX.Catalogos.TAutorizadorXCaja(_Transaccion.Conexion)


                ' The argument order passed to Terminal_x_Autorizador differs from this method's
                ' own parameter order: authorizer is last in both, but the call must keep company,
                ' Suc, Caja before it.
                If Autorizador_X_Caja.Terminal_x_Autorizador(pEmp_Id, pSuc_Id, pCaja_Id, pAutorizador_id) Then
                    Data = Autorizador_X_Caja.Data
                Else
                    Data = GenereDSError(Autorizador_X_Caja.MSG_Error)
                End If


            Else
                Data = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Data = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Data
    End Function

    ''' <summary>
    ''' Lists authorizer terminal assignments by Caja through Autorizador_Terminal_Caja_List,
    ''' filtered by the ParamFilter. Results and failures use the same DataSet contract as
    ''' Autorizador_X_Caja_List.
    ''' </summary>
    Public Function Autorizador_X_Caja_Terminal_Caja_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim data As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Caja As New WELVAVEX.Catalogos.TAutorizadorXCaja(_Transaccion.Conexion)

                If Autorizador_X_Caja.Autorizador_Terminal_Caja_List(pParam) Then
                    data = Autorizador_X_Caja.Data
                Else
                    data = GenereDSError(Autorizador_X_Caja.MSG_Error)
                End If


            Else
                data = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            data = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Same as Autorizador_X_Caja_Terminal_Caja_List but calls Autorizador_Terminal_Operacion_List,
    ''' returning Data or an error DataSet.
    ''' </summary>
    Public Function Autorizador_X_Caja_Terminal_Operacion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim data As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Autorizador_X_Caja As New WELVAVEX.Catalogos.TAutorizadorXCaja(_Transaccion.Conexion)

                If Autorizador_X_Caja.Autorizador_Terminal_Operacion_List(pParam) Then
                    data = Autorizador_X_Caja.Data
                Else
                    data = GenereDSError(Autorizador_X_Caja.MSG_Error)
                End If


            Else
                data = GenereDSError("Conexión inválida!")
            End If

        Catch ex As Exception
            data = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return data
    End Function

#End Region

#Region "Autorizador X TarjetaOperacion"

    ''' <summary>
    ''' Inserts a TarjetaOperacion row for an authorizer from the caller's whole record; an empty
    ''' string means success.
    ''' </summary>
    Public Function AutorizadorTarjetaOperacion_Insert(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorTarjetaOperacion) As String
        Dim MSG As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim AutorizadorTarjetaOperacion As New WELVAVEX.Catalogos.TAutorizadorTarjetaOperacion(_Transaccion.Conexion)


                AutorizadorTarjetaOperacion.Col = pDatos

                If Not AutorizadorTarjetaOperacion.Insert Then
                    MSG = AutorizadorTarjetaOperacion.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG
    End Function

    ''' <summary>
    ''' Updates through Modify; pDatos supplies both the key of the row and the new values through
    ''' Col.
    ''' </summary>
    Public Function AutorizadorTarjetaOperacion_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorTarjetaOperacion) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim AutorizadorTarjetaOperacion As New WELVAVEX.Catalogos.TAutorizadorTarjetaOperacion(_Transaccion.Conexion)


                AutorizadorTarjetaOperacion.Col = pDatos

                If Not AutorizadorTarjetaOperacion.Modify Then
                    MSG = AutorizadorTarjetaOperacion.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG
    End Function

    ''' <summary>
    ''' Only Emp_id and Autorizador_Id are set before Remove. TarjetaOperacion_id, which
    ''' AutorizadorTarjetaOperacion_ListKey uses as the third key part, is left as Col holds it.
    ''' </summary>
    Public Function AutorizadorTarjetaOperacion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim AutorizadorTarjetaOperacion As New WELVAVEX.Catalogos.TAutorizadorTarjetaOperacion(_Transaccion.Conexion)

                AutorizadorTarjetaOperacion.Col.Emp_id = pEmp_Id
                AutorizadorTarjetaOperacion.Col.Autorizador_Id = pAutorizador_Id


                If Not AutorizadorTarjetaOperacion.Remove Then
                    MSG = AutorizadorTarjetaOperacion.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Looks up one row by company, authorizer and operation. It returns the filled Col on success
    ''' and Nothing on an invalid connection, a missing row or an exception.
    ''' </summary>
    Public Function AutorizadorTarjetaOperacion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pOperacion_Id As Integer) As TRegAutorizadorTarjetaOperacion

        Dim registros As TRegAutorizadorTarjetaOperacion = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim AutorizadorTarjetaOperacion As New WELVAVEX.Catalogos.TAutorizadorTarjetaOperacion(_Transaccion.Conexion)

                AutorizadorTarjetaOperacion.Col.Emp_id = pEmp_Id
                AutorizadorTarjetaOperacion.Col.Autorizador_Id = pAutorizador_Id
                ' pOperacion_Id is stored as TarjetaOperacion_id, the third part of the key read
                ' by ListKey.
                AutorizadorTarjetaOperacion.Col.TarjetaOperacion_id = pOperacion_Id

                If AutorizadorTarjetaOperacion.ListKey Then
                    registros = AutorizadorTarjetaOperacion.Col
                End If

            End If

        Catch ex As Exception
            registros = Nothing

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return registros

    End Function

    ''' <summary>
    ''' Returns the table's Lista for the filter, or Nothing on an invalid connection or an
    ''' exception; callers must check for Nothing.
    ''' </summary>
    Public Function AutorizadorTarjetaOperacion_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegAutorizadorTarjetaOperacion)

        Dim registros As List(Of TRegAutorizadorTarjetaOperacion) = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim AutorizadorTarjetaOperacion As New WELVAVEX.Catalogos.TAutorizadorTarjetaOperacion(_Transaccion.Conexion)
                registros = AutorizadorTarjetaOperacion.Lista(pParam)


            End If

        Catch ex As Exception
            registros = Nothing

        Finally
            _Transaccion.Conexion.Close()


        End Try

        Return registros

    End Function

    ''' <summary>
    ''' Same contract as Autorizador_X_Tarjeta_SubirNivel, applied to the TarjetaOperacion table. It
    ''' passes the whole record to Subir_Nivel and returns an empty string on success or the failure
    ''' text.
    ''' </summary>
    Public Function AutorizadorTarjetaOperacion_SubirNivel(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorTarjetaOperacion) As String

        Dim MSG As String = String.Empty

        Try
            'Verificando conexión 
            If ValidarConexion(pConexion) Then

                'Creando instancia de la tabla  
                Dim AutorizadorTarjetaOperacion As New WELVAVEX.Catalogos.TAutorizadorTarjetaOperacion(_Transaccion.Conexion)
                AutorizadorTarjetaOperacion.Col = pDatos

                ' A False result from Subir_Nivel is turned into its MSG_Error text; True leaves
                ' MSG empty.
                If Not AutorizadorTarjetaOperacion.Subir_Nivel() Then
                    MSG = AutorizadorTarjetaOperacion.MSG_Error
                End If

            Else
                MSG = "Conexión inválida!"

            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Counterpart of AutorizadorTarjetaOperacion_SubirNivel that calls Bajar_Nivel, with the same
    ''' empty-string-on-success result.
    ''' </summary>
    Public Function AutorizadorTarjetaOperacion_BajarNivel(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorTarjetaOperacion) As String

        Dim MSG As String = String.Empty

        Try
            'Verificando conexión 
            If ValidarConexion(pConexion) Then

                'Creando instancia de la tabla  
                Dim AutorizadorTarjetaOperacion As New WELVAVEX.Catalogos.TAutorizadorTarjetaOperacion(_Transaccion.Conexion)
                AutorizadorTarjetaOperacion.Col = pDatos

                If Not AutorizadorTarjetaOperacion.Bajar_Nivel() Then
                    MSG = AutorizadorTarjetaOperacion.MSG_Error
                End If

            Else
                MSG = "Conexión inválida!"

            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return MSG

    End Function

#End Region

#Region "Autorizador X TarjetaRespuesta"

    ''' <summary>
    ''' Inserts a TarjetaRespuesta row from the caller's record. It returns MSG_Error, the
    ''' invalid-connection text or the exception message on failure and an empty string on success.
    ''' </summary>
    Public Function AutorizadorTarjetaRespuesta_Insert(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorTarjetaRespuesta) As String
        Dim MSG As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim AutorizadorTarjetaRespuesta As New WELVAVEX.Catalogos.TAutorizadorTarjetaRespuesta(_Transaccion.Conexion)


                AutorizadorTarjetaRespuesta.Col = pDatos

                If Not AutorizadorTarjetaRespuesta.Insert Then
                    MSG = AutorizadorTarjetaRespuesta.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG
    End Function

    ''' <summary>
    ''' Updates a TarjetaRespuesta row through Modify; the caller's record is the only source of
    ''' both key and values.
    ''' </summary>
    Public Function AutorizadorTarjetaRespuesta_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorTarjetaRespuesta) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim AutorizadorTarjetaRespuesta As New WELVAVEX.Catalogos.TAutorizadorTarjetaRespuesta(_Transaccion.Conexion)


                AutorizadorTarjetaRespuesta.Col = pDatos

                If Not AutorizadorTarjetaRespuesta.Modify Then
                    MSG = AutorizadorTarjetaRespuesta.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG
    End Function

    ''' <summary>
    ''' Deletes using only Emp_id and Autorizador_Id on Col. Which TarjetaRespuesta rows that
    ''' selects is decided by the table class's Remove.
    ''' </summary>
    Public Function AutorizadorTarjetaRespuesta_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim AutorizadorTarjetaRespuesta As New WELVAVEX.Catalogos.TAutorizadorTarjetaRespuesta(_Transaccion.Conexion)

                AutorizadorTarjetaRespuesta.Col.Emp_id = pEmp_Id
                AutorizadorTarjetaRespuesta.Col.Autorizador_Id = pAutorizador_Id


                If Not AutorizadorTarjetaRespuesta.Remove Then
                    MSG = AutorizadorTarjetaRespuesta.MSG_Error
                End If


            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message

        Finally
            ' As in every method here, the shared connection is closed on return whether Remove
            ' succeeded, failed or threw.
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

#End Region

End Class
