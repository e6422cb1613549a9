' Provides the catalog layer's entry points for sponsor promotions, wallet plans, wallet cards,
' plan categories and plan articles. Every method follows one pattern: it checks pConexion with
' ValidarConexion, builds a table object over the shared _Transaccion.Conexion, loads key or
' filter fields into that object's Col record (or its Data), calls a single table operation and
' turns the outcome into a return value. Failures are reported in the return value rather than
' thrown: string methods return a message, DataSet methods return a GenereDSError set, and list or
' record methods return Nothing. Every method closes _Transaccion.Conexion in its Finally block,
' so each call is self-contained and must be given its connection again.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.RECURSOS
Imports WELVAVEX.Facturacion
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.Compras
Imports WELVAVEX.SAP

Partial Public Class TCatalogo
    Inherits TControlBusiness

    ''' <summary>
    ''' Returns the article rows of one promotion for one company. Promocion_Id and Emp_Id are
    ''' placed on Col as the filter before Lista runs. An invalid connection and an exception both
    ''' produce Nothing, so callers cannot tell those cases apart from the result alone.
    ''' </summary>
    Public Function PromocionPatrocinador_ListaArticulos(pConexion As String, ByVal pEmpresa_Id As Long, ByVal pPromocion_Id As Long) As List(Of TRegPromoPatrocinadorArt)
        Dim _ItmReg As List(Of TRegPromoPatrocinadorArt) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TPromoPatrocinadorArt(_Transaccion.Conexion)

                _Tabla.Col.Promocion_Id = pPromocion_Id
                _Tabla.Col.Emp_Id = pEmpresa_Id

                _ItmReg = _Tabla.Lista()
            End If

        Catch ex As Exception
            ' The exception is swallowed here. The caller only sees Nothing and gets no message.
            _ItmReg = Nothing
        Finally
            ' This runs even when ValidarConexion returned False, so the close does not depend on
            ' the validation having succeeded.
            _Transaccion.Conexion.Close()
        End Try

        Return _ItmReg
    End Function

    ''' <summary>
    ''' Hands the whole list to Insert_Lista_Articulo in one call. An empty string means success,
    ''' and any other text is either the table's MSG_Error or an exception message.
    ''' </summary>
    Public Function PromocionPatrocinador_InsertarListaArticulos(pConexion As String, ByVal pListaSuc As List(Of TRegPromoPatrocinadorArt)) As String
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TPromoPatrocinadorArt(_Transaccion.Conexion)

                If Not _Tabla.Insertar_Lista_Articulo(pListaSuc) Then
                    _Salida = _Tabla.MSG_Error
                End If

            Else
                ' This invalid-connection text differs from the "Conexion invalid!" returned by
                ' the wallet methods further down, so callers that match on message text must
                ' expect both.
                _Salida = "Conexión inválida"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

    ''' <summary>
    ''' Deletes one promotion article through TPromoPatrocinadorArt. Before Remove runs, the full
    ''' key of company, promotion and article is set on Col.
    ''' </summary>
    Public Function PromocionPatrocinador_ArticuloDelete(pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _PromoPatArt As New WELVAVEX.Catalogos.TPromoPatrocinadorArt(_Transaccion.Conexion)

                _PromoPatArt.Col.Emp_Id = pEmp_Id
                _PromoPatArt.Col.Promocion_Id = pPromocion_Id
                _PromoPatArt.Col.Articulo_Id = pArticulo_Id

                If Not _PromoPatArt.Remove() Then
                    _Salida = _PromoPatArt.MSG_Error
                End If

            Else
                _Salida = "Conexión inválida"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

    'TratamientoPromo Patrocinador Asignar Sucursales
    Public Function Promocion_Patrocinador_Obtener_Localizacion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TPromocionPatrocinador(_Transaccion.Conexion())

                If _Tabla.ObtenerLocalizacion(pParam) Then
                    _Ds = _Tabla.Data
                Else
                    ' GenereDSError wraps the message in a DataSet, so this method's return type
                    ' stays the same whether it succeeds or fails.
                    _Ds = GenereDSError(_Tabla.MSG_Error)

                End If

            Else
                _Ds = GenereDSError("Conexión inválida")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Ds
    End Function

    ''' <summary>
    ''' Only the first table of pData reaches SalvarLocalizacionPatrocinador. If pData is Nothing or
    ''' has no tables, the access throws, and the exception message comes back through the Catch.
    ''' </summary>
    Public Function Promocion_Patrocinador_Salvar_Localizacion(pConexion As String, pData As DataSet) As String
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TPromocionPatrocinador(_Transaccion.Conexion)

                If Not _Tabla.SalvarLocalizacionPatrocinador(pData.Tables(0)) Then
                    _Salida = _Tabla.MSG_Error
                End If

            Else
                _Salida = "Conexión inválida"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

#Region "Nuevo TratamientoPromoPatrocinador"

    ''' <summary>
    ''' Removes an article through TPromocionPatrocinador rather than TPromoPatrocinadorArt. Here
    ''' only company and promotion go on Col, and the article id is passed as an argument to
    ''' RemoveArticulo.
    ''' </summary>
    Public Function Promocion_Patrocinador_BorrarArticulo(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer, pArticuloId As String) As String
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                ' Conexion() with parentheses reads the same member that the other methods use
                ' without them.
                Dim _Promocion As New WELVAVEX.Catalogos.TPromocionPatrocinador(_Transaccion.Conexion())
                _Promocion.Col.Emp_Id = pEmp_Id
                _Promocion.Col.Promocion_Id = pPromocion_Id
                If Not _Promocion.RemoveArticulo(pArticuloId) Then
                    _Salida = _Promocion.MSG_Error
                End If
            Else
                _Salida = "Conexión inválida"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

    ''' <summary>
    ''' Associates articles using only pData.Tables(0). An empty string means every step returned
    ''' success.
    ''' </summary>
    Public Function Promocion_Patrocinador_AsociarArticulo(pConexion As String, pData As DataSet) As String
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TPromocionPatrocinador(_Transaccion.Conexion)

                If Not _Tabla.AsociarArticulo(pData.Tables(0)) Then
                    _Salida = _Tabla.MSG_Error
                End If

            Else
                _Salida = "Conexión inválida"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

#End Region

    ''' <summary>
    ''' Lists the articles of a promotion using the filter in pParam. It reports errors inside the
    ''' returned DataSet, the same way the location query does.
    ''' </summary>
    Public Function Promocion_Patrocinador_ListArticulosXPromocion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TPromocionPatrocinador(_Transaccion.Conexion)

                If _Tabla.ListArticulosXPromocion(pParam) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If

            Else
                _Ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Ds
    End Function

#Region "Monedero de plan"
    '//#Monedero de Plan
    Public Function Monedero_Insert(pConexion As String, ByVal pDatos As TRegMonederoPlan) As String
        ' Inserts a wallet plan. On success it returns "ID:" followed by the Monedero_id held in
        ' Col after Insert, so if that field holds 15 the result is "ID:15". Callers recognise
        ' success by the "ID:" prefix, because a failure returns the error text instead.
        Dim _Salida As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                ' The caller's whole record becomes Col, so every field Insert reads comes from
                ' pDatos.
                _Tabla.Col = pDatos
                If _Tabla.Insert() Then
                    _Salida = "ID:" & _Tabla.Col.Monedero_id
                Else
                    _Salida = _Tabla.MSG_Error
                End If
            Else
                _Salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Salida
    End Function

    ''' <summary>
    ''' Updates a wallet plan from the caller's record. An empty string means Modify succeeded.
    ''' </summary>
    Public Function Monedero_Update(pConexion As String, ByVal pDatos As TRegMonederoPlan) As String
        Dim _Salida As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                _Tabla.Col = pDatos
                If Not _Tabla.Modify() Then _Salida = _Tabla.MSG_Error
            Else
                _Salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Salida
    End Function

    ''' <summary>
    ''' Deletes a wallet plan by its key of company and plan id, set on Col before Remove.
    ''' </summary>
    Public Function Monedero_Delete(pConexion As String, ByVal pEmp_id As Integer, ByVal pMonedero_id As Integer) As String
        Dim _Salida As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                _Tabla.Col.Emp_id = pEmp_id
                _Tabla.Col.Monedero_id = pMonedero_id
                If Not _Tabla.Remove() Then
                    _Salida = _Tabla.MSG_Error
                End If
            Else
                _Salida = "Conexión inválida"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Salida
    End Function

    ''' <summary>
    ''' Loads one wallet plan by key. Col is returned only when ListKey reports a hit. A missing
    ''' row, an invalid connection and an exception all give Nothing.
    ''' </summary>
    Public Function Monedero_ListKey(pConexion As String, ByVal pEmp_id As Integer, ByVal pMonedero_id As Integer) As TRegMonederoPlan
        Dim _Reg As TRegMonederoPlan = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                _Tabla.Col.Emp_id = pEmp_id
                _Tabla.Col.Monedero_id = pMonedero_id
                If _Tabla.ListKey() Then
                    _Reg = _Tabla.Col
                End If
            End If
        Catch ex As Exception
            _Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Reg
    End Function

    ''' <summary>
    ''' Same lookup pattern as Monedero_ListKey, but for a wallet card, whose id is a string rather
    ''' than an integer.
    ''' </summary>
    Public Function Monedero_Tarjeta_ListKey(pConexion As String, ByVal pEmp_id As Integer, ByVal pTarjeta_id As String) As TRegMonederoTarjeta
        Dim _Reg As TRegMonederoTarjeta = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoTarjeta(_Transaccion.Conexion)
                _Tabla.Col.Emp_id = pEmp_id
                _Tabla.Col.MonederoTarj_id = pTarjeta_id
                If _Tabla.ListKey() Then
                    _Reg = _Tabla.Col
                End If
            End If
        Catch ex As Exception
            _Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Reg
    End Function

    Public Function Monedero_Tarjeta_ValidaIdentificacionOtraTarjeta(pConexion As String, ByVal pEmp_id As Integer, pTarjetaId As String, pIdentificacion As String) As Boolean
        ' The result starts as False, and an invalid connection or an exception leaves it False.
        ' Because of that, a False return cannot be told apart from the table method's own False
        ' answer.
        Dim _errorValidacion As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoTarjeta(_Transaccion.Conexion)
                ' The company, card and identification are passed straight through. The meaning of
                ' True or False comes entirely from ValidaIdentificacionOtraTarjeta.
                _errorValidacion = _Tabla.ValidaIdentificacionOtraTarjeta(pEmp_id, pTarjetaId, pIdentificacion)
            End If
        Catch ex As Exception
            _errorValidacion = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _errorValidacion
    End Function

    ''' <summary>
    ''' True also comes back on an invalid connection or an exception, so only a False result
    ''' means the identification is absent.
    ''' </summary>
    Public Function Monedero_Tarjeta_ExisteIdentificacion(pConexion As String, ByVal pEmp_id As Integer, ByVal pIdentificacion As String) As Boolean
        Dim _Reg As Boolean = True
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoTarjeta(_Transaccion.Conexion)
                _Reg = _Tabla.Existe_Identificacion(pEmp_id, pIdentificacion)
            End If
        Catch ex As Exception
            _Reg = True
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Reg
    End Function

    ''' <summary>
    ''' Inserts a wallet card. On success it returns "ID:" plus the string MonederoTarj_id held in
    ''' Col after Insert; on failure it returns the error text.
    ''' </summary>
    Public Function Monedero_Tarjeta_Insert(pConexion As String, ByVal pDatos As TRegMonederoTarjeta) As String
        Dim _Salida As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoTarjeta(_Transaccion.Conexion)
                _Tabla.Col = pDatos
                If _Tabla.Insert() Then
                    _Salida = "ID:" & _Tabla.Col.MonederoTarj_id
                Else
                    _Salida = _Tabla.MSG_Error
                End If
            Else
                _Salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Salida
    End Function

    ''' <summary>
    ''' Updates a wallet card. An empty string means Modify succeeded.
    ''' </summary>
    Public Function Monedero_Tarjeta_Update(pConexion As String, ByVal pDatos As TRegMonederoTarjeta) As String
        Dim _Salida As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoTarjeta(_Transaccion.Conexion)
                _Tabla.Col = pDatos
                If Not _Tabla.Modify() Then _Salida = _Tabla.MSG_Error
            Else
                _Salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Salida
    End Function
#End Region

#Region "Monedero de plan"

    ''' <summary>
    ''' Lists wallet plans using the filter passed in pParam. Nothing comes back on an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function Monedero_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegMonederoPlan)
        Dim _ItmReg As List(Of TRegMonederoPlan) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                _ItmReg = _Tabla.Lista(pParam)
            End If

        Catch ex As Exception
            _ItmReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _ItmReg
    End Function

    ''' <summary>
    ''' Same as Monedero_Lista, but the rows come from ListaSolo_POS, a separate table query that
    ''' uses the same filter.
    ''' </summary>
    Public Function Monedero_List_Solo_POS(pConexion As String, pParam As ParamFilter) As List(Of TRegMonederoPlan)
        Dim _ItmReg As List(Of TRegMonederoPlan) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                _ItmReg = _Tabla.ListaSolo_POS(pParam)
            End If

        Catch ex As Exception
            _ItmReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _ItmReg
    End Function

    ''' <summary>
    ''' Fetches a wallet plan's location data as a DataSet. Errors are wrapped by GenereDSError, so
    ''' a DataSet is always returned.
    ''' </summary>
    Public Function Monedero_Obtener_Sucursales(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim _Ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion())

                If _Tabla.ObtenerLocalizacion(pParam) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If

            Else
                _Ds = GenereDSError("Conexión inválida")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Ds
    End Function

    ''' <summary>
    ''' Saves wallet plan locations from the first table of pData only. Any other tables in the set
    ''' are ignored.
    ''' </summary>
    Public Function Monedero_Salvar_Sucursales(pConexion As String, pData As DataSet) As String
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)

                If Not _Tabla.SalvarLocalizacion(pData.Tables(0)) Then
                    _Salida = _Tabla.MSG_Error
                End If

            Else
                _Salida = "Conexión inválida"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

    ''' <summary>
    ''' Associates articles with a wallet plan, applying one percentage to all of them.
    ''' </summary>
    Public Function Monedero_Salvar_Articulos(pConexion As String, pEmp_Id As Integer, pMonedero_Id As Integer, pPorcentaje As Double, pArticulos As DataSet) As String
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                ' The plan key and the article DataSet are loaded onto the table object before the
                ' call, because InsertarArticulosAsociados receives only the percentage as an
                ' argument.
                _Tabla.Col.Emp_id = pEmp_Id
                _Tabla.Col.Monedero_id = pMonedero_Id
                _Tabla.Data = pArticulos
                If Not _Tabla.InsertarArticulosAsociados(pPorcentaje) Then
                    _Salida = _Tabla.MSG_Error
                End If

            Else
                _Salida = "Conexión inválida"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

    ' #TRATAMIENTO PROMOCION
    ' MONEDERO DE TRATAMIENTO DE PROMOCION
    Public Function MonederoPlanCategoria_Insert(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegMonederoPlanCategoria) As String
        ' Inserts a category row for a wallet plan. Success returns "ID:" plus the Monedero_Id in
        ' Col, not the row's Consecutivo, so two categories of the same plan produce the same
        ' text.
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlanCategoria(_Transaccion.Conexion)
                _Tabla.Col = pDatos
                If _Tabla.Insert() Then
                    _Salida = "ID:" & _Tabla.Col.Monedero_Id
                Else
                    _Salida = _Tabla.MSG_Error
                End If

            Else
                _Salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

    ''' <summary>
    ''' Updates a plan category from the caller's record. An empty string means Modify succeeded.
    ''' </summary>
    Public Function MonederoPlanCategoria_Modificar(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegMonederoPlanCategoria) As String
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlanCategoria(_Transaccion.Conexion)
                _Tabla.Col = pDatos
                If Not _Tabla.Modify() Then _Salida = _Tabla.MSG_Error
            Else
                _Salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

    ''' <summary>
    ''' Deletes a plan category. The key combines the pEmp_Id argument with Monedero_Id and
    ''' Consecutivo from pDatos, and no other field of pDatos is used.
    ''' </summary>
    Public Function MonederoPlanCategoria_Delete(pConexion As String, pEmp_Id As Integer, pDatos As WELVAVEX.AccesoTablas.TRegMonederoPlanCategoria) As String
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlanCategoria(_Transaccion.Conexion)
                _Tabla.Col.Empresa_Id = pEmp_Id
                _Tabla.Col.Monedero_Id = pDatos.Monedero_Id
                _Tabla.Col.Consecutivo = pDatos.Consecutivo
                If Not _Tabla.Remove() Then
                    _Salida = _Tabla.MSG_Error
                End If

            Else
                _Salida = "Conexión inválida"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

    ''' <summary>
    ''' Updates a plan article from the caller's record. An empty string means Modify succeeded.
    ''' </summary>
    Public Function MonederoPLanArticulo_Update(pConexion As String, ByVal pDatos As TRegMonederoPlanArticulo) As String
        Dim _Salida As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlanArticulo(_Transaccion.Conexion)
                _Tabla.Col = pDatos
                If Not _Tabla.Modify() Then _Salida = _Tabla.MSG_Error
            Else
                _Salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Salida
    End Function

    ''' <summary>
    ''' Saves plan articles through Salvar_Articulos_Wizard. pParam.Id becomes the plan id and
    ''' pParam.Empresa becomes the company on Col, and pParam itself is also passed on together with
    ''' the percentage.
    ''' </summary>
    Public Function Lista_AsociarMonederoPlan_Articulos_Wizard(pConexion As String, pParam As ParamFilter, pPorcentaje As Double) As String
        Dim _Salida As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlanArticulo(_Transaccion.Conexion)
                _Tabla.Col.Monedero_Id = pParam.Id
                _Tabla.Col.Empresa_Id = (pParam.Empresa)
                If Not _Tabla.Salvar_Articulos_Wizard(pParam, pPorcentaje) Then _Salida = _Tabla.MSG_Error
            Else
                _Salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Salida
    End Function

    ''' <summary>
    ''' Inserts a list of categories for one plan. The plan and company go on Col first, and the
    ''' list goes to InsertarCategoriasMonedero.
    ''' </summary>
    Public Function Lista_AsociarMonederoPlan_Categorias(pConexion As String, pEmpresaId As Integer, pMonederoId As Integer, pDatos As List(Of TRegMonederoPlanCategoria)) As String
        Dim _Salida As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlanCategoria(_Transaccion.Conexion)
                _Tabla.Col.Monedero_Id = pMonederoId
                _Tabla.Col.Empresa_Id = pEmpresaId
                If Not _Tabla.InsertarCategoriasMonedero(pDatos) Then _Salida = _Tabla.MSG_Error
            Else
                _Salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Salida
    End Function

    ''' <summary>
    ''' Single-record form of the category association. It sets the same Col key but calls
    ''' InsertarCategoriaMonedero with one record.
    ''' </summary>
    Public Function AsociarMonederoPlan_Categorias(pConexion As String, pEmpresaId As Integer, pMonederoId As Integer, pDatos As TRegMonederoPlanCategoria) As String
        Dim _Salida As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlanCategoria(_Transaccion.Conexion)
                _Tabla.Col.Monedero_Id = pMonederoId
                _Tabla.Col.Empresa_Id = pEmpresaId
                If Not _Tabla.InsertarCategoriaMonedero(pDatos) Then _Salida = _Tabla.MSG_Error
            Else
                _Salida = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Salida
    End Function

    ''' <summary>
    ''' Saves plan categories from a DataSet through TMonederoPlan, not through
    ''' TMonederoPlanCategoria as the list-based methods above do.
    ''' </summary>
    Public Function Monedero_Salvar_Categorias(pConexion As String, pEmp_Id As Integer, pMonedero_Id As Integer, pCategorias As DataSet) As String
        Dim _Salida As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _Tabla As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                ' The key and the DataSet must be on the table object before the call, because
                ' InsertarCategoriasMonedero takes no arguments.
                _Tabla.Col.Emp_id = pEmp_Id
                _Tabla.Col.Monedero_id = pMonedero_Id
                _Tabla.Data = pCategorias
                If Not _Tabla.InsertarCategoriasMonedero() Then
                    _Salida = _Tabla.MSG_Error
                End If

            Else
                _Salida = "Conexión inválida"
            End If
        Catch ex As Exception
            _Salida = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Salida
    End Function

    ''' <summary>
    ''' Lists a plan's articles. pParam.Empresa and pParam.Id are copied onto Col as the filter, and
    ''' Lista is called without arguments.
    ''' </summary>
    Public Function MonederoPlanArticulo_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegMonederoPlanArticulo)
        Dim _Salida As List(Of TRegMonederoPlanArticulo) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Obj As New WELVAVEX.Catalogos.TMonederoPlanArticulo(_Transaccion.Conexion)
                _Obj.Col.Empresa_Id = pParam.Empresa
                _Obj.Col.Monedero_Id = pParam.Id
                _Salida = _Obj.Lista()
            End If
        Catch ex As Exception
            ' The exception is discarded, so Nothing is the only sign of a failure here, the same
            ' as when the connection is invalid.
            _Salida = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Salida
    End Function

#End Region

End Class
