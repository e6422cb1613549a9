' Exposes create, update, delete, single-record and list operations for four nested catalog levels
' and for chain records, each as a self-contained call that takes a connection string. Every
' method follows one order: ValidarConexion(pConexion) gates the work, a fresh object from
' Catalogos is built on the shared _Transaccion.Conexion, one operation runs on it, and the
' Finally block closes that connection before the method returns. Record data moves in and out
' through the catalog object's Col, and tabular results through its Data. Exceptions raised inside
' each Try are caught and turned into results: write methods return an error text, typed lookups
' and lists return Nothing, and DataSet lists return the DataSet built by GenereDSError.
Partial Public Class TCatalogo
    Inherits TControlBusiness
    ''' <summary>
    ''' Returns text in every branch: "ID:" plus the new key on success, otherwise the catalog's
    ''' MSG_Error, the fixed text "Conexion invalid!" or the caught exception's message, so a caller
    ''' recognises success only by the "ID:" prefix.
    ''' </summary>
    Public Function Nivel1_Insert(pConexion As String, pDatos As AccesoTablas.TRegNivel1) As String
        Nivel1_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' A new TNivel1 is built per call, so no record state carries over between calls;
                ' only the connection held by _Transaccion is shared with the rest of the class.
                Dim _Nivel1 As New Catalogos.TNivel1(_Transaccion.Conexion)
                ' The whole incoming record becomes the catalog's Col, so Insert works from
                ' exactly the fields the caller filled in pDatos.
                _Nivel1.Col = pDatos
                If Not _Nivel1.Insert Then
                    Nivel1_Insert = _Nivel1.MSG_Error
                Else
                    ' The key is read from Col after Insert has returned True, so it shows
                    ' whatever Nivel1_id the insert left there; for example, a Col holding 17
                    ' yields the text "ID:17".
                    Nivel1_Insert = "ID:" & _Nivel1.Col.Nivel1_id
                End If
            Else
                Nivel1_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel1_Insert = ex.Message
        Finally
            ' Runs after success, failure and exception alike, so the shared connection is closed
            ' at the end of every call, including when ValidarConexion rejected the connection
            ' string.
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unlike Insert, success here returns the empty string, so a caller treats any non-empty
    ''' result as error text.
    ''' </summary>
    Public Function Nivel1_Update(pConexion As String, pDatos As AccesoTablas.TRegNivel1) As String
        Nivel1_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel1 As New Catalogos.TNivel1(_Transaccion.Conexion)
                _Nivel1.Col = pDatos
                ' Modify works from the record placed in Col, so the key fields inside pDatos
                ' decide which row is changed.
                If Not _Nivel1.Modify Then
                    Nivel1_Update = _Nivel1.MSG_Error
                End If
            Else
                Nivel1_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel1_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The level-1 key is Emp_id plus Nivel1_id; only these two fields of Col are set before
    ''' Remove, and every other field keeps whatever the new TNivel1 gave it.
    ''' </summary>
    Public Function Nivel1_Delete(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer) As String
        Nivel1_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel1 As New Catalogos.TNivel1(_Transaccion.Conexion)
                ' Writing into Col directly relies on the TNivel1 constructor having created Col;
                ' if it were Nothing, the assignment would throw and the caught message would be
                ' returned as the result.
                _Nivel1.Col.Emp_id = pEmp_id
                _Nivel1.Col.Nivel1_id = pNivel1_id
                If Not _Nivel1.Remove Then
                    Nivel1_Delete = _Nivel1.MSG_Error
                End If
            Else
                Nivel1_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel1_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the record found by key, or Nothing when validation fails, when ListKey reports no
    ''' match, or when an exception occurs; the caller cannot tell these three cases apart.
    ''' </summary>
    Public Function Nivel1_ListKey(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer) As AccesoTablas.TRegNivel1
        Nivel1_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel1 As New Catalogos.TNivel1(_Transaccion.Conexion)
                _Nivel1.Col.Emp_id = pEmp_id
                _Nivel1.Col.Nivel1_id = pNivel1_id
                ' ListKey takes its key from the two fields just set, and only when it returns
                ' True is Col, as it stands afterwards, handed back as the result.
                If _Nivel1.ListKey Then
                    Nivel1_ListKey = _Nivel1.Col
                End If
            End If
        Catch ex As Exception
            Nivel1_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Hands back whatever TNivel1.Lista builds for pParam; Nothing signals a rejected connection
    ''' or a caught exception.
    ''' </summary>
    Public Function Nivel1_Lista(pConexion As String, pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegNivel1)
        Nivel1_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Nivel1_Lista = (New Catalogos.TNivel1(_Transaccion.Conexion)).Lista(pParam)
            End If
        Catch ex As Exception
            Nivel1_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same flow as Nivel1_Insert, but the "ID:" suffix comes from Nivel2_id alone, so the text
    ''' does not carry the parent Nivel1_id.
    ''' </summary>
    Public Function Nivel2_Insert(pConexion As String, pDatos As AccesoTablas.TRegNivel2) As String
        Nivel2_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel2 As New Catalogos.TNivel2(_Transaccion.Conexion)
                _Nivel2.Col = pDatos
                If Not _Nivel2.Insert Then
                    Nivel2_Insert = _Nivel2.MSG_Error
                Else
                    Nivel2_Insert = "ID:" & _Nivel2.Col.Nivel2_id
                End If
            Else
                Nivel2_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel2_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    Public Function Nivel2_Update(pConexion As String, pDatos As AccesoTablas.TRegNivel2) As String
        Nivel2_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel2 As New Catalogos.TNivel2(_Transaccion.Conexion)
                _Nivel2.Col = pDatos
                If Not _Nivel2.Modify Then
                    Nivel2_Update = _Nivel2.MSG_Error
                End If
            Else
                Nivel2_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel2_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' A level-2 key adds Nivel2_id to the level-1 pair: Emp_id 1, Nivel1_id 3 and Nivel2_id 5 make
    ''' one key, while the same Nivel2_id 5 under Nivel1_id 4 is a different key passed to Remove.
    ''' </summary>
    Public Function Nivel2_Delete(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer, pNivel2_id As Integer) As String
        Nivel2_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel2 As New Catalogos.TNivel2(_Transaccion.Conexion)
                _Nivel2.Col.Emp_id = pEmp_id
                _Nivel2.Col.Nivel1_id = pNivel1_id
                _Nivel2.Col.Nivel2_id = pNivel2_id
                If Not _Nivel2.Remove Then
                    Nivel2_Delete = _Nivel2.MSG_Error
                End If
            Else
                Nivel2_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel2_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lookup by the full three-part key, with the same Nothing-on-failure behaviour as
    ''' Nivel1_ListKey.
    ''' </summary>
    Public Function Nivel2_ListKey(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer, pNivel2_id As Integer) As AccesoTablas.TRegNivel2
        Nivel2_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel2 As New Catalogos.TNivel2(_Transaccion.Conexion)
                _Nivel2.Col.Emp_id = pEmp_id
                _Nivel2.Col.Nivel1_id = pNivel1_id
                _Nivel2.Col.Nivel2_id = pNivel2_id
                ' Col is returned only after ListKey succeeds, so a partly filled key record is
                ' never handed back.
                If _Nivel2.ListKey Then
                    Nivel2_ListKey = _Nivel2.Col
                End If
            End If
        Catch ex As Exception
            Nivel2_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Typed list for level 2; the filter is passed through unchanged and the result is Nothing on
    ''' any failure.
    ''' </summary>
    Public Function Nivel2_Lista(pConexion As String, pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegNivel2)
        Nivel2_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Nivel2_Lista = (New Catalogos.TNivel2(_Transaccion.Conexion)).Lista(pParam)
            End If
        Catch ex As Exception
            Nivel2_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Differs from Nivel2_Lista only in calling Lista_Todos on TNivel2; pParam is passed
    ''' unchanged, and failures still give Nothing rather than an error text.
    ''' </summary>
    Public Function Nivel2_Lista_Todos(pConexion As String, pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegNivel2)
        Nivel2_Lista_Todos = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Nivel2_Lista_Todos = (New Catalogos.TNivel2(_Transaccion.Conexion)).Lista_Todos(pParam)
            End If
        Catch ex As Exception
            Nivel2_Lista_Todos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The returned ID carries only Nivel3_id, so a caller who needs the full key must take Emp_id,
    ''' Nivel1_id and Nivel2_id from the pDatos it sent.
    ''' </summary>
    Public Function Nivel3_Insert(pConexion As String, pDatos As AccesoTablas.TRegNivel3) As String
        Nivel3_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel3 As New Catalogos.TNivel3(_Transaccion.Conexion)
                _Nivel3.Col = pDatos
                If Not _Nivel3.Insert Then
                    Nivel3_Insert = _Nivel3.MSG_Error
                Else
                    Nivel3_Insert = "ID:" & _Nivel3.Col.Nivel3_id
                End If
            Else
                Nivel3_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel3_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Update result follows the rule shared by all Update methods: the empty string on success,
    ''' text otherwise.
    ''' </summary>
    Public Function Nivel3_Update(pConexion As String, pDatos As AccesoTablas.TRegNivel3) As String
        Nivel3_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel3 As New Catalogos.TNivel3(_Transaccion.Conexion)
                _Nivel3.Col = pDatos
                If Not _Nivel3.Modify Then
                    Nivel3_Update = _Nivel3.MSG_Error
                End If
            Else
                Nivel3_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel3_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' A four-part key: Emp_id, Nivel1_id, Nivel2_id and Nivel3_id are all set before Remove, and
    ''' each level's key repeats every parent id above it.
    ''' </summary>
    Public Function Nivel3_Delete(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer, pNivel2_id As Integer, pNivel3_id As Integer) As String
        Nivel3_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel3 As New Catalogos.TNivel3(_Transaccion.Conexion)
                _Nivel3.Col.Emp_id = pEmp_id
                _Nivel3.Col.Nivel1_id = pNivel1_id
                _Nivel3.Col.Nivel2_id = pNivel2_id
                _Nivel3.Col.Nivel3_id = pNivel3_id
                If Not _Nivel3.Remove Then
                    Nivel3_Delete = _Nivel3.MSG_Error
                End If
            Else
                Nivel3_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel3_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lookup by the four-part key; Nothing covers a rejected connection, no match and an exception
    ''' alike.
    ''' </summary>
    Public Function Nivel3_ListKey(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer, pNivel2_id As Integer, pNivel3_id As Integer) As AccesoTablas.TRegNivel3
        Nivel3_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel3 As New Catalogos.TNivel3(_Transaccion.Conexion)
                _Nivel3.Col.Emp_id = pEmp_id
                _Nivel3.Col.Nivel1_id = pNivel1_id
                _Nivel3.Col.Nivel2_id = pNivel2_id
                _Nivel3.Col.Nivel3_id = pNivel3_id
                If _Nivel3.ListKey Then
                    Nivel3_ListKey = _Nivel3.Col
                End If
            End If
        Catch ex As Exception
            Nivel3_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    Public Function Nivel3_Lista(pConexion As String, pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegNivel3)
        Nivel3_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Nivel3_Lista = (New Catalogos.TNivel3(_Transaccion.Conexion)).Lista(pParam)
            End If
        Catch ex As Exception
            Nivel3_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Delegates to TNivel3's Lista_Tdoos method with pParam unchanged, keeping the
    ''' Nothing-on-failure result of the other typed lists.
    ''' </summary>
    Public Function Nivel3_Lista_Todos(pConexion As String, pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegNivel3)
        Nivel3_Lista_Todos = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Nivel3_Lista_Todos = (New Catalogos.TNivel3(_Transaccion.Conexion)).Lista_Tdoos(pParam)
            End If
        Catch ex As Exception
            Nivel3_Lista_Todos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The deepest level follows the same insert flow; success text is "ID:" plus Nivel4_id only.
    ''' </summary>
    Public Function Nivel4_Insert(pConexion As String, pDatos As AccesoTablas.TRegNivel4) As String
        Nivel4_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel4 As New Catalogos.TNivel4(_Transaccion.Conexion)
                _Nivel4.Col = pDatos
                If Not _Nivel4.Insert Then
                    Nivel4_Insert = _Nivel4.MSG_Error
                Else
                    Nivel4_Insert = "ID:" & _Nivel4.Col.Nivel4_id
                End If
            Else
                Nivel4_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel4_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Col receives the full level-4 record, so the key fields inside pDatos select the row Modify
    ''' changes.
    ''' </summary>
    Public Function Nivel4_Update(pConexion As String, pDatos As AccesoTablas.TRegNivel4) As String
        Nivel4_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel4 As New Catalogos.TNivel4(_Transaccion.Conexion)
                _Nivel4.Col = pDatos
                If Not _Nivel4.Modify Then
                    Nivel4_Update = _Nivel4.MSG_Error
                End If
            Else
                Nivel4_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel4_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The deepest key has five parts; omitting any parent id here would leave that Col field at
    ''' its constructed value when Remove runs.
    ''' </summary>
    Public Function Nivel4_Delete(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer, pNivel2_id As Integer, pNivel3_id As Integer, pNivel4_id As Integer) As String
        Nivel4_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel4 As New Catalogos.TNivel4(_Transaccion.Conexion)
                _Nivel4.Col.Emp_id = pEmp_id
                _Nivel4.Col.Nivel1_id = pNivel1_id
                _Nivel4.Col.Nivel2_id = pNivel2_id
                _Nivel4.Col.Nivel3_id = pNivel3_id
                _Nivel4.Col.Nivel4_id = pNivel4_id
                If Not _Nivel4.Remove Then
                    Nivel4_Delete = _Nivel4.MSG_Error
                End If
            Else
                Nivel4_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Nivel4_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Five-part lookup, handing back Col only after ListKey returns True.
    ''' </summary>
    Public Function Nivel4_ListKey(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer, pNivel2_id As Integer, pNivel3_id As Integer, pNivel4_id As Integer) As AccesoTablas.TRegNivel4
        Nivel4_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Nivel4 As New Catalogos.TNivel4(_Transaccion.Conexion)
                _Nivel4.Col.Emp_id = pEmp_id
                _Nivel4.Col.Nivel1_id = pNivel1_id
                _Nivel4.Col.Nivel2_id = pNivel2_id
                _Nivel4.Col.Nivel3_id = pNivel3_id
                _Nivel4.Col.Nivel4_id = pNivel4_id
                If _Nivel4.ListKey Then
                    Nivel4_ListKey = _Nivel4.Col
                End If
            End If
        Catch ex As Exception
            Nivel4_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Typed list for level 4; Nothing means a rejected connection or a caught exception.
    ''' </summary>
    Public Function Nivel4_Lista(pConexion As String, pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegNivel4)
        Nivel4_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Nivel4_Lista = (New Catalogos.TNivel4(_Transaccion.Conexion)).Lista(pParam)
            End If
        Catch ex As Exception
            Nivel4_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#Region "cadena"
    ''' <summary>
    ''' Chain records use Emp_Id and Cadena_Id spelled with a capital I, and success returns "ID:"
    ''' plus Cadena_Id, for example "ID:8" when Col holds 8 after Insert.
    ''' </summary>
    Public Function cadena_Insert(pConexion As String, pDatos As AccesoTablas.TRegCadena) As String
        cadena_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Cadena As New Catalogos.TCadena(_Transaccion.Conexion)
                _Cadena.Col = pDatos
                If Not _Cadena.Insert Then
                    cadena_Insert = _Cadena.MSG_Error
                Else
                    cadena_Insert = "ID:" & _Cadena.Col.Cadena_Id
                End If
            Else
                cadena_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            cadena_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The empty string means the chain record was modified; any other text is MSG_Error, the
    ''' rejection text or an exception message.
    ''' </summary>
    Public Function cadena_Update(pConexion As String, pDatos As AccesoTablas.TRegCadena) As String
        cadena_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Cadena As New Catalogos.TCadena(_Transaccion.Conexion)
                _Cadena.Col = pDatos
                If Not _Cadena.Modify Then
                    cadena_Update = _Cadena.MSG_Error
                End If
            Else
                cadena_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            cadena_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The chain key is the pair Emp_Id and Cadena_Id, set on Col before Remove.
    ''' </summary>
    Public Function cadena_Delete(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer) As String
        cadena_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Cadena As New Catalogos.TCadena(_Transaccion.Conexion)
                _Cadena.Col.Emp_Id = pEmp_Id
                _Cadena.Col.Cadena_Id = pCadena_Id
                If Not _Cadena.Remove Then
                    cadena_Delete = _Cadena.MSG_Error
                End If
            Else
                cadena_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            cadena_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the chain record, or Nothing for a rejected connection, no match or an exception.
    ''' </summary>
    Public Function cadena_ListKey(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer) As AccesoTablas.TRegCadena
        cadena_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Cadena As New Catalogos.TCadena(_Transaccion.Conexion)
                _Cadena.Col.Emp_Id = pEmp_Id
                _Cadena.Col.Cadena_Id = pCadena_Id
                If _Cadena.ListKey Then
                    cadena_ListKey = _Cadena.Col
                End If
            End If
        Catch ex As Exception
            cadena_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unlike the typed lists, this reports failure inside the returned DataSet through
    ''' GenereDSError, so every branch returns a DataSet and callers must inspect its contents
    ''' rather than test for Nothing.
    ''' </summary>
    Public Function cadena_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        cadena_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Cadena As New Catalogos.TCadena(_Transaccion.Conexion)
                ' List signals success by its Boolean and leaves the rows in Data; on False,
                ' MSG_Error is wrapped instead.
                If _Cadena.List(pParam) Then
                    cadena_List = _Cadena.Data
                Else
                    cadena_List = GenereDSError(_Cadena.MSG_Error)
                End If
            Else
                cadena_List = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            cadena_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Typed counterpart of cadena_List: the same filter gives a list of records, but failure here
    ''' gives Nothing, not an error DataSet.
    ''' </summary>
    Public Function Cadena_Lista(pConexion As String, pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegCadena)
        Cadena_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Cadena_Lista = (New Catalogos.TCadena(_Transaccion.Conexion)).Lista(pParam)
            End If
        Catch ex As Exception
            Cadena_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads through ListTipoAsientos into Data; the rejection text here is "Conexion inválida",
    ''' not the "Conexion invalid!" used by the other methods, so callers that match the text must
    ''' allow for both.
    ''' </summary>
    Public Function CadenaTipoAsientos_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        CadenaTipoAsientos_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' The fully qualified WELVAVEX.Catalogos.TCadena is used here, while the other
                ' chain methods write Catalogos.TCadena.
                Dim _Catalogo As New WELVAVEX.Catalogos.TCadena(_Transaccion.Conexion)
                ' On False the catalog's MSG_Error is wrapped by GenereDSError, so the caller
                ' always receives a DataSet.
                If _Catalogo.ListTipoAsientos(pParam) Then
                    CadenaTipoAsientos_List = _Catalogo.Data
                Else
                    CadenaTipoAsientos_List = GenereDSError(_Catalogo.MSG_Error)
                End If
            Else
                CadenaTipoAsientos_List = GenereDSError("Conexion inválida")
            End If
        Catch ex As Exception
            CadenaTipoAsientos_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends the caller's whole DataSet through Data to InsertTipoAsientos; success returns the
    ''' empty string with no ID, because the rows to write come from pDatos rather than from a
    ''' single Col.
    ''' </summary>
    Public Function CadenaTipoAsientos_Insert(pConexion As String, pDatos As DataSet) As String
        CadenaTipoAsientos_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Crm As New WELVAVEX.Catalogos.TCadena(_Transaccion.Conexion)
                ' Data must be set before InsertTipoAsientos runs, since that is the only input
                ' the object receives from this method.
                _Crm.Data = pDatos
                If Not _Crm.InsertTipoAsientos Then
                    CadenaTipoAsientos_Insert = _Crm.MSG_Error
                End If
            Else
                CadenaTipoAsientos_Insert = "Conexion inválida"
            End If
        Catch ex As Exception
            CadenaTipoAsientos_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same DataSet pattern as cadena_List, but the read goes through List_ImagenFondo, so errors
    ''' again arrive as a GenereDSError DataSet.
    ''' </summary>
    Public Function cadena_List_ImagenFondo(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        cadena_List_ImagenFondo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Cadena As New Catalogos.TCadena(_Transaccion.Conexion)
                If _Cadena.List_ImagenFondo(pParam) Then
                    cadena_List_ImagenFondo = _Cadena.Data
                Else
                    cadena_List_ImagenFondo = GenereDSError(_Cadena.MSG_Error)
                End If
            Else
                cadena_List_ImagenFondo = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            cadena_List_ImagenFondo = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses Modify_ImagenFondo rather than Modify, running a different update on TCadena from the
    ''' same full record; success is the empty string.
    ''' </summary>
    Public Function cadena_Update_ImagenFondo(pConexion As String, pDatos As AccesoTablas.TRegCadena) As String
        cadena_Update_ImagenFondo = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Cadena As New Catalogos.TCadena(_Transaccion.Conexion)
                _Cadena.Col = pDatos
                If Not _Cadena.Modify_ImagenFondo Then
                    cadena_Update_ImagenFondo = _Cadena.MSG_Error
                End If
            Else
                cadena_Update_ImagenFondo = "Conexion invalid!"
            End If
        Catch ex As Exception
            cadena_Update_ImagenFondo = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same DataSet pattern, with the read done by List_ImagenFondoPreventa and failures wrapped by
    ''' GenereDSError.
    ''' </summary>
    Public Function cadena_List_ImagenFondoPreventa(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        cadena_List_ImagenFondoPreventa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Cadena As New Catalogos.TCadena(_Transaccion.Conexion)
                If _Cadena.List_ImagenFondoPreventa(pParam) Then
                    cadena_List_ImagenFondoPreventa = _Cadena.Data
                Else
                    cadena_List_ImagenFondoPreventa = GenereDSError(_Cadena.MSG_Error)
                End If
            Else
                cadena_List_ImagenFondoPreventa = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            cadena_List_ImagenFondoPreventa = GenereDSError(ex.Message)
        Finally
            ' Closing here ends the call on the shared connection, as in every other method,
            ' whatever the outcome of the read.
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region


End Class
