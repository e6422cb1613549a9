' Wraps single catalog operations for custom specifications, Evento, EventoTipo, custom invoice
' observations and their columns, and article characteristics behind the TCatalogo facade. Each
' method passes the caller's connection key to ValidarConexion. Only when that returns True does
' it build a catalog object over the shared _Transaccion.Conexion, load keys or a whole record
' into Col (or a DataSet into Data), and run one operation. A Finally block closes that same
' connection on every path. Write methods return an empty string or an error text, key lookups
' return the record or Nothing, and listings return the object's Data or an error DataSet built by
' GenereDSError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "especificacion custom"
    ''' <summary>
    ''' Looks up one custom specification by its three-part key (company, specification, custom id)
    ''' and returns Nothing when the key is not found, the connection is rejected, or anything
    ''' throws, so callers cannot tell these cases apart.
    ''' </summary>
    Public Function EspecificacionCustom_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pEspec_Id As Integer, ByVal pEspec_Custom_Id As Integer) As TRegEspecificacionCustom
        Dim regreso As TRegEspecificacionCustom = Nothing
        Try
            ' When ValidarConexion returns False, nothing is queried and regreso stays Nothing;
            ' the Finally block still closes _Transaccion.Conexion.
            If ValidarConexion(pConexion) Then
                Dim objeto As New TEspecificacionCustom(_Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Espec_Id = pEspec_Id
                objeto.Col.Especif_Custom_Id = pEspec_Custom_Id
                ' The returned record is the same Col object whose key fields were set just above,
                ' in whatever state ListKey left it; it is returned only when ListKey reports
                ' True.
                If objeto.ListKey Then regreso = objeto.Col
            End If
        Catch ex As Exception
            ' The exception text is discarded here, unlike the Evento write methods, which return
            ' ex.Message.
            regreso = Nothing
        Finally : _Transaccion.Conexion.Close()
        End Try

        Return regreso
    End Function
    ''' <summary>
    ''' Returns the typed list from TEspecificacionCustom.Lista directly, not a DataSet, so errors
    ''' surface as Nothing rather than through GenereDSError.
    ''' </summary>
    Public Function EspecificacionCustom_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEspecificacionCustom)
        Dim regreso As List(Of TRegEspecificacionCustom) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objeto As New TEspecificacionCustom(_Transaccion.Conexion)
                regreso = objeto.Lista(pParam)
            End If
        Catch ex As Exception
            regreso = Nothing
        Finally : _Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
#End Region
#Region "EVENTO"
    ''' <summary>
    ''' Success is signalled by an empty string; any non-empty result is an error text, taken from
    ''' MSG_Error, the fixed invalid-connection text, or an exception message.
    ''' </summary>
    Public Function Evento_Insert(ByVal pConexion As String, ByVal pDatos As TRegEvento) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEvento(Me._Transaccion.Conexion)
                objeto.Col = pDatos
                ' The caller's TRegEvento instance is assigned to Col as-is, so any values Insert
                ' writes into Col are visible in the caller's object afterwards.
                If Not objeto.Insert() Then regreso = objeto.MSG_Error
            Else
                ' The invalid-connection text here differs in wording from the FacturaObservacion
                ' listings and the ArticuloCaracteristicas methods, so callers should test for a
                ' non-empty result rather than compare against one literal.
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            ' Closing here covers the success, failure and exception paths alike, so each call
            ' leaves the shared connection closed for the next method.
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    Public Function Evento_Update(ByVal pConexion As String, ByVal pDatos As TRegEvento) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEvento(Me._Transaccion.Conexion)
                objeto.Col = pDatos
                If Not objeto.Modify() Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    ''' <summary>
    ''' The event id is a Long, unlike the Integer ids of EventoTipo. Only Emp_id and Evento_id are
    ''' set on Col before Remove runs.
    ''' </summary>
    Public Function Evento_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pEvento_id As Long) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEvento(Me._Transaccion.Conexion)
                objeto.Col.Emp_id = pEmp_id
                objeto.Col.Evento_id = pEvento_id
                If Not objeto.Remove Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    ''' <summary>
    ''' Returns Nothing both when the event is missing and when the connection is rejected or an
    ''' exception occurs.
    ''' </summary>
    Public Function Evento_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pEvento_id As Long) As TRegEvento
        Dim regreso As TRegEvento = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEvento(Me._Transaccion.Conexion)
                objeto.Col.Emp_id = pEmp_id
                objeto.Col.Evento_id = pEvento_id

                ' Col already carries the two key fields set above, and that same object is handed
                ' back to the caller when ListKey succeeds.
                If objeto.ListKey Then
                    regreso = objeto.Col
                End If
            End If
        Catch ex As Exception
            regreso = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    ''' <summary>
    ''' Never returns an empty result on failure: a rejected connection, a failed List, and an
    ''' exception each produce a DataSet built by GenereDSError from the corresponding message.
    ''' </summary>
    Public Function Evento_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim regreso As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEvento(Me._Transaccion.Conexion)
                ' The ParamFilter is passed straight to TEvento.List; on success the rows are read
                ' from objeto.Data rather than from the return value.
                If objeto.List(pParam) Then
                    regreso = objeto.Data
                Else
                    regreso = GenereDSError(objeto.MSG_Error)
                End If
            Else
                regreso = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            regreso = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    ''' <summary>
    ''' The connection key comes from pUsuario.Llave, so a Nothing user throws a
    ''' NullReferenceException inside the Try and is returned as an error DataSet.
    ''' </summary>
    Public Function Evento_ListCombo(ByVal pUsuario As TRegSegUsuario, ByVal pEmp_Id As Integer) As DataSet
        Dim Dts As DataSet = Nothing
        Try
            ' This method has no Else branch, so a rejected key returns Nothing instead of an
            ' error DataSet, unlike Evento_List.
            If Me.ValidarConexion(pUsuario.Llave) Then
                Dim objeto As New WELVAVEX.Catalogos.TEvento(Me._Transaccion.Conexion)
                ' The user record is attached to the table object before ListCombo runs, together
                ' with the company id set on Col.
                objeto.Usuario = pUsuario
                objeto.Col.Emp_id = pEmp_Id
                If objeto.ListCombo() Then
                    Dts = objeto.Data
                Else
                    Dts = GenereDSError(objeto.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Dts = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Dts
    End Function
    ''' <summary>
    ''' The event id arrives as an Integer and widens implicitly into the Long Evento_id field. Like
    ''' Evento_ListCombo, this returns Nothing when validation fails.
    ''' </summary>
    Public Function Evento_x_Id(ByVal pUsuario As TRegSegUsuario, ByVal pEmp_Id As Integer, ByVal pEvento_Id As Integer) As DataSet
        Dim Dts As DataSet = Nothing
        Try
            If Me.ValidarConexion(pUsuario.Llave) Then
                Dim objeto As New WELVAVEX.Catalogos.TEvento(Me._Transaccion.Conexion)
                objeto.Usuario = pUsuario
                objeto.Col.Emp_id = pEmp_Id
                objeto.Col.Evento_id = pEvento_Id
                ' Lista_x_Evento receives its filter only through the Col fields set just above,
                ' so both Emp_id and Evento_id must be assigned before this call.
                If objeto.Lista_x_Evento() Then
                    Dts = objeto.Data
                Else
                    Dts = GenereDSError(objeto.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Dts = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Dts
    End Function
    ''' <summary>
    ''' Searches events by description within one company. The description string is copied into Col
    ''' unchanged and passed to Lista_Evento_x_Descripcion.
    ''' </summary>
    Public Function Evento_ListaDescripcion(ByVal pUsuario As TRegSegUsuario, ByVal pEmp_Id As Integer, ByVal pDescripcion As String) As DataSet
        Dim Dts As DataSet = Nothing
        Try
            If Me.ValidarConexion(pUsuario.Llave) Then
                Dim objeto As New WELVAVEX.Catalogos.TEvento(Me._Transaccion.Conexion)
                objeto.Usuario = pUsuario
                objeto.Col.Emp_id = pEmp_Id
                ' Any trimming or wildcard handling of the description is left to
                ' Lista_Evento_x_Descripcion; nothing is done to it here.
                objeto.Col.Descripcion = pDescripcion
                If objeto.Lista_Evento_x_Descripcion() Then
                    Dts = objeto.Data
                Else
                    Dts = GenereDSError(objeto.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Dts = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return Dts
    End Function
#End Region
#Region "EVENTO_TIPO"
    ''' <summary>
    ''' Follows the same empty-string-on-success contract as Evento_Insert, applied to a
    ''' TRegEventoTipo record.
    ''' </summary>
    Public Function Evento_Tipo_Insert(ByVal pConexion As String, ByVal pDatos As TRegEventoTipo) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEventoTipo(Me._Transaccion.Conexion)
                objeto.Col = pDatos
                If Not objeto.Insert() Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    Public Function Evento_Tipo_Update(ByVal pConexion As String, ByVal pDatos As TRegEventoTipo) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEventoTipo(Me._Transaccion.Conexion)
                objeto.Col = pDatos
                If Not objeto.Modify() Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    ''' <summary>
    ''' Deletes by company plus event type id; both keys are Integer, unlike the Long event id used
    ''' by Evento_Delete.
    ''' </summary>
    Public Function Evento_Tipo_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pEvento_Tipo_id As Integer) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEventoTipo(Me._Transaccion.Conexion)
                objeto.Col.Emp_id = pEmp_id
                objeto.Col.Evento_Tipo_id = pEvento_Tipo_id
                If Not objeto.Remove Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing key, a rejected connection, or any exception alike.
    ''' </summary>
    Public Function Evento_Tipo_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pEvento_Tipo_id As Integer) As TRegEventoTipo
        Dim regreso As TRegEventoTipo = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEventoTipo(Me._Transaccion.Conexion)
                objeto.Col.Emp_id = pEmp_id
                objeto.Col.Evento_Tipo_id = pEvento_Tipo_id

                If objeto.ListKey Then
                    regreso = objeto.Col
                End If
            End If
        Catch ex As Exception
            regreso = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    ''' <summary>
    ''' Runs TEventoTipo.List with the filter as-is and returns objeto.Data on success.
    ''' </summary>
    Public Function Evento_Tipo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim regreso As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEventoTipo(Me._Transaccion.Conexion)
                If objeto.List(pParam) Then
                    regreso = objeto.Data
                Else
                    regreso = GenereDSError(objeto.MSG_Error)
                End If
            Else
                regreso = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            regreso = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    ''' <summary>
    ''' Differs from Evento_Tipo_List only in calling TEventoTipo.Lista instead of List; the
    ''' validation, error-DataSet and closing steps are identical.
    ''' </summary>
    Public Function Evento_Tipo_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim regreso As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New WELVAVEX.Catalogos.TEventoTipo(Me._Transaccion.Conexion)
                If objeto.Lista(pParam) Then
                    regreso = objeto.Data
                Else
                    regreso = GenereDSError(objeto.MSG_Error)
                End If
            Else
                regreso = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            regreso = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
#End Region

    ''' <summary>
    ''' This is the one insert in the file whose success result is not empty. The caller must check
    ''' for the "ID:" prefix to detect success.
    ''' </summary>
    Public Function FacturaObservacionCustom_Insert(ByVal pConexion As String, ByVal pDatos As TRegFacturaObservacionCustom) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionCustom(Me._Transaccion.Conexion)
                objeto.Col = pDatos
                ' After a successful Insert, the value in Col.Observ_Custom_Id is appended to
                ' "ID:"; for example, a value of 17 yields "ID:17". Any other text is an error
                ' message.
                If Not objeto.Insert() Then regreso = objeto.MSG_Error Else regreso = "ID:" & objeto.Col.Observ_Custom_Id
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    Public Function FacturaObservacionCustom_Update(ByVal pConexion As String, ByVal pDatos As TRegFacturaObservacionCustom) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionCustom(Me._Transaccion.Conexion)
                objeto.Col = pDatos
                If Not objeto.Modify() Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    ''' <summary>
    ''' The delete key has three parts: company, observation and custom id. All three are set on Col
    ''' before Remove runs.
    ''' </summary>
    Public Function FacturaObservacionCustom_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pObserv_Id As Integer, ByVal pObserv_Custom_Id As Integer) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionCustom(Me._Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Observ_Id = pObserv_Id
                objeto.Col.Observ_Custom_Id = pObserv_Custom_Id
                If Not objeto.Remove Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    ''' <summary>
    ''' The key uses the same three parts as the delete. Nothing is returned when the row is
    ''' missing, the connection is rejected, or an exception occurs.
    ''' </summary>
    Public Function FacturaObservacionCustom_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pObserv_Id As Integer, ByVal pObserv_Custom_Id As Integer) As TRegFacturaObservacionCustom
        Dim regreso As TRegFacturaObservacionCustom = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionCustom(Me._Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Observ_Id = pObserv_Id
                objeto.Col.Observ_Custom_Id = pObserv_Custom_Id
                If objeto.ListKey Then regreso = objeto.Col
            End If
        Catch ex As Exception : regreso = Nothing
        Finally : Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    ''' <summary>
    ''' Checks for a match by custom name within a company and observation, not by custom id.
    ''' </summary>
    Public Function FacturaObservacionCustom_Existe(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pObserv_Id As Integer, ByVal pObserv_Custom_Nombre As String) As Boolean
        Dim regreso As Boolean = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionCustom(Me._Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Observ_Id = pObserv_Id
                objeto.Col.Observ_Custom_Nombre = pObserv_Custom_Nombre
                ' The result comes straight from Existe. Because a rejected connection and any
                ' exception also yield False, a False result does not prove the name is absent.
                regreso = objeto.Existe()

            End If
        Catch ex As Exception : regreso = False
        Finally : Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    ''' <summary>
    ''' Only the company and observation ids are placed in Col, so InactivaCustom receives no custom
    ''' id from this method. False covers both a failed call and a rejected connection.
    ''' </summary>
    Public Function FacturaObservacionCustom_Inactivar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pObserv_Id As Integer) As Boolean
        Dim regreso As Boolean = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionCustom(Me._Transaccion.Conexion)
                objeto.Col.Emp_Id = pEmp_Id
                objeto.Col.Observ_Id = pObserv_Id
                regreso = objeto.InactivaCustom()
            End If
        Catch ex As Exception : regreso = False
        Finally : Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    ''' <summary>
    ''' Follows the same List/Data/GenereDSError pattern as the event listings, but with accented
    ''' Spanish invalid-connection text.
    ''' </summary>
    Public Function FacturaObservacionCustom_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim regreso As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionCustom(Me._Transaccion.Conexion)
                If objeto.List(pParam) Then
                    regreso = objeto.Data
                Else
                    regreso = GenereDSError(objeto.MSG_Error)
                End If
            Else
                regreso = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            regreso = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    ''' <summary>
    ''' Returns an empty string when TFacturaObservacionColumna.Insert succeeds; unlike the
    ''' custom-observation insert, no id is reported back.
    ''' </summary>
    Public Function FacturaObservacionColumna_Insert(ByVal pConexion As String, ByVal pDatos As TRegFacturaObservacionColumna) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionColumna(Me._Transaccion.Conexion)
                objeto.Col = pDatos
                If Not objeto.Insert() Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    Public Function FacturaObservacionColumna_Update(ByVal pConexion As String, ByVal pDatos As TRegFacturaObservacionColumna) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionColumna(Me._Transaccion.Conexion)
                objeto.Col = pDatos
                If Not objeto.Modify() Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    ''' <summary>
    ''' Remove receives only Observ_Id in Col; no column id is set, even though the key lookup below
    ''' uses both Observ_Id and Observ_Columna_Id.
    ''' </summary>
    Public Function FacturaObservacionColumna_Delete(ByVal pConexion As String, ByVal pObserv_Id As Integer) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionColumna(Me._Transaccion.Conexion)
                objeto.Col.Observ_Id = pObserv_Id
                If Not objeto.Remove Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion invalid!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    ''' <summary>
    ''' Looks up by observation id plus column id, without a company id, and returns Nothing on any
    ''' failure.
    ''' </summary>
    Public Function FacturaObservacionColumna_ListKey(ByVal pConexion As String, ByVal pObserv_Id As Integer, ByVal pObserv_Columna_Id As Integer) As TRegFacturaObservacionColumna
        Dim regreso As TRegFacturaObservacionColumna = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionColumna(Me._Transaccion.Conexion)
                objeto.Col.Observ_Id = pObserv_Id
                objeto.Col.Observ_Columna_Id = pObserv_Columna_Id
                If objeto.ListKey Then regreso = objeto.Col
            End If
        Catch ex As Exception : regreso = Nothing
        Finally : Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

    ''' <summary>
    ''' Listing of observation columns; on failure it returns an error DataSet rather than Nothing.
    ''' </summary>
    Public Function FacturaObservacionColumna_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim regreso As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TFacturaObservacionColumna(Me._Transaccion.Conexion)
                If objeto.List(pParam) Then
                    regreso = objeto.Data
                Else
                    regreso = GenereDSError(objeto.MSG_Error)
                End If
            Else
                regreso = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            regreso = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function

#Region "Caracteristicas"
    ''' <summary>
    ''' Saves a whole DataSet of article characteristics in one call, with pParam passed through to
    ''' ArticuloCaracteristicas_Guarda.
    ''' </summary>
    Public Function ArticuloCaracteristicas_Update(ByVal pConexion As String, ByVal pParam As ParamFilter, pDatos As DataSet) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TArticuloCaracteristicas(Me._Transaccion.Conexion)
                ' Data must be assigned before the save call, because
                ' ArticuloCaracteristicas_Guarda receives only pParam and reads the rows from the
                ' object.
                objeto.Data = pDatos
                If Not objeto.ArticuloCaracteristicas_Guarda(pParam) Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion inválida!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally : Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    ''' <summary>
    ''' Inserts a single characteristic record through Insert_unitario, with the usual
    ''' empty-string-on-success result.
    ''' </summary>
    Public Function ArticuloCaracteristicas_Insert_Unitario(ByVal pConexion As String, ByVal pDatos As TRegArticuloCaracteristicas) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TArticuloCaracteristicas(Me._Transaccion.Conexion)
                objeto.Col = pDatos
                If Not objeto.Insert_unitario() Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion inválida!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally : Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    ''' <summary>
    ''' Unlike the other Caracteristicas methods, the keys and the DataSet are passed as arguments
    ''' rather than through Col or Data. False covers a failed removal, a rejected connection, and
    ''' an exception alike.
    ''' </summary>
    Public Function ArticuloCaracteristicas_Eliminar_Unitario(ByVal pConexion As String, pEmp_Id As Integer, pArt_Id As String, pCaractId As Integer, pDs As DataSet) As Boolean
        Dim regreso As Boolean = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TArticuloCaracteristicas(Me._Transaccion.Conexion)
                regreso = objeto.Eliminar_Unitario(pEmp_Id, pArt_Id, pCaractId, pDs)
            End If
        Catch ex As Exception : regreso = False
        Finally : Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
    ''' <summary>
    ''' Updates a single characteristic record through Modify_Unitario; an error text comes from
    ''' MSG_Error or the caught exception.
    ''' </summary>
    Public Function ArticuloCaracteristicas_Modify_Unitario(ByVal pConexion As String, ByVal pDatos As TRegArticuloCaracteristicas) As String
        Dim regreso As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim objeto As New TArticuloCaracteristicas(Me._Transaccion.Conexion)
                objeto.Col = pDatos
                If Not objeto.Modify_Unitario() Then regreso = objeto.MSG_Error
            Else
                regreso = "Conexion inválida!"
            End If
        Catch ex As Exception
            regreso = ex.Message
        Finally : Me._Transaccion.Conexion.Close()
        End Try
        Return regreso
    End Function
#End Region

End Class
