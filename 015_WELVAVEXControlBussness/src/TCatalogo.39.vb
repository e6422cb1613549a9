' Provides create, update, delete, key lookup and filtered listing for supplier discount
' definitions, price-change headers, delivery addresses, inventory no-count days and workshops,
' each method a thin wrapper over a table class from AccesoTablas. Every method takes the same
' path: ValidarConexion with the caller's connection string, then a fresh table object built on
' _Transaccion.Conexion, then one operation on that object, then a Finally that closes
' _Transaccion.Conexion. Because that connection is shared class state and is closed at the end of
' each call, no open connection or table object carries over from one call to the next. Exceptions
' never reach the caller: write methods return them as strings, DataSet methods as GenereDSError
' datasets, and key or typed-list lookups as Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Indicadores
Imports Newtonsoft.Json

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Proveedor_Definicion_Descuentos"
    ''' <summary>
    ''' Returns an empty string on success and the table object's MSG_Error otherwise. The whole
    ''' record comes from pDatos, so pDatos must already carry Emp_Id and DefDesc_Id, the pair the
    ''' delete and key lookup use to address a row. Nothing here sets them.
    ''' </summary>
    Public Function Prov_Def_Descuentos_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegProvDefDescuento) _
    As String
        Dim nResult As String = ""

        Try
            ' When validation fails, no table object is built and the fixed text "Conexion
            ' invalid!" is returned. Callers can tell it from a table error only by comparing the
            ' text.
            If ValidarConexion(pConexion) Then
                Dim objTable As New TProvDefDescuento(_Transaccion.Conexion)

                objTable.Col = pDatos

                ' Modify reports failure through its Boolean, with the reason left in MSG_Error. A
                ' True result leaves nResult as the empty string that signals success.
                If Not objTable.Modify() Then
                    nResult = objTable.MSG_Error
                End If
            Else
                nResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' The exception becomes its message, so the method never throws, and an empty string
            ' stays the only success signal.
            nResult = ex.Message
        Finally
            ' Runs on every path, including a failed validation and a caught exception. Each call
            ' therefore leaves the shared connection closed, and the next call must validate
            ' again.
            _Transaccion.Conexion.Close()
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Deletes by the two-part key. Only Emp_Id and DefDesc_Id are set on the new table object's
    ''' Col before Remove runs.
    ''' </summary>
    Public Function Prov_Def_Descuentos_Delete(pConexion As String, pEmp_Id As Integer, pDefDesc_Id As Integer) As _
    String
        Dim nResult As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTable As New TProvDefDescuento(_Transaccion.Conexion)

                objTable.Col.Emp_Id = pEmp_Id
                objTable.Col.DefDesc_Id = pDefDesc_Id

                If Not objTable.Remove() Then
                    nResult = objTable.MSG_Error
                End If
            Else
                nResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            nResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Returns the record when ListKey finds the row. Nothing covers three cases alike: row not
    ''' found, invalid connection and caught exception, so callers cannot tell them apart.
    ''' </summary>
    Public Function Prov_Def_Descuentos_ListKey(pConexion As String, pEmp_Id As Integer, pDefDesc_Id As Integer) _
    As TRegProvDefDescuento

        Dim nResult As TRegProvDefDescuento = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim objTable As New TProvDefDescuento(_Transaccion.Conexion)

                objTable.Col.Emp_Id = pEmp_Id
                objTable.Col.DefDesc_Id = pDefDesc_Id

                ' Col is returned only after a successful ListKey. It is the same object whose two
                ' key fields were set just above.
                If objTable.ListKey() Then
                    nResult = objTable.Col
                End If
            End If
        Catch ex As Exception
            ' The exception message is dropped here, unlike the write methods, which return it as
            ' their result.
            nResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Typed-list counterpart of Prov_Def_Descuentos_List. It returns whatever Lista gives without
    ''' checking MSG_Error, and Nothing when validation fails or an exception is caught.
    ''' </summary>
    Public Function Prov_Def_Descuentos_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) _
    As List(Of TRegProvDefDescuento)
        Dim nResult As List(Of TRegProvDefDescuento) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim bjTable As New TProvDefDescuento(_Transaccion.Conexion)

                nResult = bjTable.Lista(pParam)
            End If
        Catch ex As Exception
            nResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Returns a dataset on every path: objTable.Data on success, otherwise GenereDSError built
    ''' from MSG_Error, from the connection text or from the exception message. Callers must inspect
    ''' the dataset rather than test for Nothing.
    ''' </summary>
    Public Function Prov_Def_Descuentos_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) _
    As DataSet
        Dim nResult As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objTable As New TProvDefDescuento(_Transaccion.Conexion)

                If objTable.List(pParam) Then
                    nResult = objTable.Data
                Else
                    ' List's False result is turned into a dataset carrying MSG_Error, so the
                    ' failure reaches the caller in the same return type as a success.
                    nResult = GenereDSError(objTable.MSG_Error)
                End If
            Else
                nResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            nResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Uses explicit filter arguments instead of a ParamFilter. pArticulo_Id is a string while
    ''' pEmp_Id and pProv_Id are integers, and all three go unchanged to Lista_Articulo_x_Proveedor.
    ''' </summary>
    Public Function Prov_Def_Descuentos_Lista_Articulo_x_Proveedor(pConexion As String, pEmp_Id As Integer, _
        pProv_Id As Integer, pArticulo_Id As String) As DataSet
        Dim nResult As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objTable As New TProvDefDescuento(_Transaccion.Conexion)

                If objTable.Lista_Articulo_x_Proveedor(pEmp_Id, pProv_Id, pArticulo_Id) Then
                    nResult = objTable.Data
                Else
                    nResult = GenereDSError(objTable.MSG_Error)
                End If
            Else
                nResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            nResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Adds pAgencia_Id and the Double pMonto to the supplier and article filter. The selection
    ''' itself, including any use of pMonto, lives in Lista_AXP_X_Fechas; this wrapper only forwards
    ''' the arguments and maps failure to GenereDSError.
    ''' </summary>
    Public Function Prov_Def_Descuentos_Lista_AxP_x_Fechas(pConexion As String, pEmp_Id As Integer, _
       pProv_Id As Integer, pAgencia_Id As Integer, pArticulo_Id As String, pMonto As Double) As DataSet

        Dim nResult As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objTable As New TProvDefDescuento(_Transaccion.Conexion)

                If objTable.Lista_AXP_X_Fechas(pEmp_Id, pProv_Id, pAgencia_Id, pArticulo_Id, pMonto) Then
                    nResult = objTable.Data
                Else
                    nResult = GenereDSError(objTable.MSG_Error)
                End If
            Else
                nResult = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            nResult = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return nResult
    End Function
#End Region


#Region "Cambio_Precios_Encabezado"

    ''' <summary>
    ''' Inserts a price-change header. On success it returns "ID:" followed by Precios_id read back
    ''' from Col after Insert, for example "ID:42" when the table object assigns 42. On failure it
    ''' returns the bare MSG_Error.
    ''' </summary>
    Public Function Cambio_Precio_Encabezado_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCambioPrecios) _
    As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TCambioPrecios(_Transaccion.Conexion)

                objTabla.Col = pDatos

                If objTabla.Insert Then
                    ' Callers split the result at the colon to get the new id. Taller_Insert uses
                    ' "ID=" instead, so the same parsing code cannot read both.
                    Result = "ID:" & objTabla.Col.Precios_id.ToString
                Else
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Unlike the insert, a successful update returns an empty string. pDatos must carry Emp_id,
    ''' Suc_id and Precios_id, the three fields the delete and key lookup use as the key.
    ''' </summary>
    Public Function Cambio_Precio_Encabezado_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCambioPrecios) As _
    String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TCambioPrecios(_Transaccion.Conexion)

                objTabla.Col = pDatos

                If Not objTabla.Modify Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' The header key has three parts: Emp_id, Suc_id and Precios_id, which here arrives as an
    ''' Int64.
    ''' </summary>
    Public Function Cambio_Precio_Encabezado_Delete(pConexion As String, pEmp_id As Int32, pSuc_id As Int32, _
        pPrecios_id As Int64) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TCambioPrecios(_Transaccion.Conexion)

                ' Only the three key fields are set before Remove; no other field of the header is
                ' filled in.
                objTabla.Col.Emp_id = pEmp_id
                objTabla.Col.Suc_id = pSuc_id
                objTabla.Col.Precios_id = pPrecios_id


                If Not objTabla.Remove Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Takes the same three-part key as the delete. It returns Nothing when the row is not found,
    ''' the connection is invalid or an exception is caught.
    ''' </summary>
    Public Function Cambio_Precio_Encabezado_ListKey(pConexion As String, pEmp_id As Int32, pSuc_id As Int32, pPrecios_id As Int64) _
    As WELVAVEX.AccesoTablas.TRegCambioPrecios
        Dim Result As WELVAVEX.AccesoTablas.TRegCambioPrecios = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TCambioPrecios(_Transaccion.Conexion)

                objTabla.Col.Emp_id = pEmp_id
                objTabla.Col.Suc_id = pSuc_id
                objTabla.Col.Precios_id = pPrecios_id

                If objTabla.ListKey Then
                    Result = objTabla.Col
                End If
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    Public Function Cambio_Precio_Encabezado_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) _
    As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TCambioPrecios(_Transaccion.Conexion)

                ' Same DataSet contract as the supplier discount listing: failure comes back as a
                ' GenereDSError dataset, never as Nothing.
                If objTabla.List(pParam) Then
                    Result = objTabla.Data
                Else
                    Result = GenereDSError(objTabla.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Runs Aplicar on the whole record from pDatos and returns an empty string on success. Its
    ''' invalid-connection text is the accented "Conexión inválida!", unlike the "Conexion invalid!"
    ''' used by the insert, update and delete methods, so text comparisons must accept both.
    ''' </summary>
    Public Function Cambio_Precio_Aplicar(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCambioPrecios) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TCambioPrecios(_Transaccion.Conexion)

                objTabla.Col = pDatos

                If Not objTabla.Aplicar() Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexión inválida!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Annuls a price change by its three-part key and records pUsuario_Id in Usuario_Anula.
    ''' pPrecio_Id is an Int32, so an id above 2,147,483,647, which Delete and ListKey accept as
    ''' Int64, cannot be passed here.
    ''' </summary>
    Public Function Cambio_Precio_Anular(pConexion As String, pEmp_Id As Int32, pSuc_Id As Int32, pPrecio_Id As Int32, _
        pUsuario_Id As Int32, pPrecio_Corporativo As Boolean) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TCambioPrecios(_Transaccion.Conexion)

                objTabla.Col.Emp_id = pEmp_Id
                objTabla.Col.Suc_id = pSuc_Id
                objTabla.Col.Precios_id = pPrecio_Id
                objTabla.Col.Usuario_Anula = pUsuario_Id
                ' The stored flag is the negation of the argument. Passing pPrecio_Corporativo =
                ' True sets Precio_Coporativo to False, and passing False sets it to True, before
                ' Anular runs.
                objTabla.Col.Precio_Coporativo = Not pPrecio_Corporativo

                If Not objTabla.Anular Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexión inválida!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Checks a caller-supplied dataset of articles within the scope of pEmp_Id and pSuc_Id. Only
    ''' those two key fields are set before the check; the article rows come entirely from
    ''' pDsArticulos.
    ''' </summary>
    Public Function Cambio_Precio_Verifica_Articulos(pConexion As String, pEmp_Id As Int32, pSuc_Id As Int32, pDsArticulos As DataSet) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then


                Dim objTabla As New TCambioPrecios(_Transaccion.Conexion)

                objTabla.Col.Emp_id = pEmp_Id
                objTabla.Col.Suc_id = pSuc_Id


                ' When Verifica_Articulos_Excel returns False, a GenereDSError dataset carries
                ' MSG_Error. An invalid connection still returns Nothing. Failures and
                ' exceptions produce a GenereDSError dataset, but unlike the List methods
                ' callers must still test for Nothing.
                If objTabla.Verifica_Articulos_Excel(pDsArticulos) Then
                    Result = objTabla.Data
                Else
                    Result = GenereDSError(objTabla.MSG_Error)
                End If

                ' Clears only the local reference. The shared connection is still closed in
                ' Finally as usual.
                objTabla = Nothing
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

#End Region

#Region "Entrega_Direcciones"
    ''' <summary>
    ''' Inserts a delivery address and returns "ID:" plus Entrega_id read back from Col, for example
    ''' "ID:15". The &amp; operator converts the numeric id to text, so no ToString call is needed
    ''' here, unlike the price-change insert.
    ''' </summary>
    Public Function Entrega_Direcciones_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegDirecciones) As _
        String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TDirecciones(_Transaccion.Conexion)

                objTabla.Col = pDatos

                If Not objTabla.Insert Then
                    Result = objTabla.MSG_Error
                Else
                    Result = "ID:" & objTabla.Col.Entrega_id
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns an empty string on success. pDatos must identify the row by Emp_id and Entrega_id,
    ''' the pair used by the delete and the key lookup.
    ''' </summary>
    Public Function Entrega_Direcciones_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegDirecciones) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TDirecciones(_Transaccion.Conexion)

                objTabla.Col = pDatos

                If Not objTabla.Modify Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    Public Function Entrega_Direcciones_Delete(pConexion As String, pEmp_id As Integer, pEntrega_id As Integer) _
    As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TDirecciones(_Transaccion.Conexion)

                ' Remove sees only the Emp_id and Entrega_id pair; the rest of the address is not
                ' filled in.
                objTabla.Col.Emp_id = pEmp_id
                objTabla.Col.Entrega_id = pEntrega_id

                If Not objTabla.Remove Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Nothing again covers not found, invalid connection and caught exception alike.
    ''' </summary>
    Public Function Entrega_Direcciones_ListKey(pConexion As String, pEmp_id As Integer, pEntrega_id As Integer) _
    As WELVAVEX.AccesoTablas.TRegDirecciones
        Dim Result As WELVAVEX.AccesoTablas.TRegDirecciones = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TDirecciones(_Transaccion.Conexion)

                objTabla.Col.Emp_id = pEmp_id
                objTabla.Col.Entrega_id = pEntrega_id

                If objTabla.ListKey Then
                    Result = objTabla.Col
                End If
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Lista's result is passed through without checking MSG_Error. Nothing comes back only when
    ''' validation fails or an exception is caught, and in the second case the exception message is
    ''' lost.
    ''' </summary>
    Public Function Entrega_Direcciones_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegDirecciones)
        Dim Result As List(Of WELVAVEX.AccesoTablas.TRegDirecciones) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TDirecciones(_Transaccion.Conexion)

                Result = objTabla.Lista(pParam)
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function
#End Region

#Region "Inv_Conteo_DiasNoContar"
    ''' <summary>
    ''' Unlike the other inserts, success returns an empty string with no generated id. The row is
    ''' addressed entirely by values the caller supplies in pDatos.
    ''' </summary>
    Public Function Inv_Conteo_DiasNoContar_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegConteoDiasNoContar) As _
    String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TConteoDiasNoContar(_Transaccion.Conexion)

                objTabla.Col = pDatos

                If Not objTabla.Insert Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    Public Function Inv_Conteo_DiasNoContar_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegConteoDiasNoContar) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TConteoDiasNoContar(_Transaccion.Conexion)

                objTabla.Col = pDatos

                If Not objTabla.Modify Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' pNoCont_Dia and pNoCont_Mes map to Col.Dia and Col.Mes, so the key is Emp_id, Dia and Mes.
    ''' For example, Dia 25 with Mes 12 addresses a single row. No year field is set, so that row
    ''' covers that day-and-month pair.
    ''' </summary>
    Public Function Inv_Conteo_DiasNoContar_Delete(pConexion As String, pEmp_id As Integer, pNoCont_Dia As Integer, _
        pNoCont_Mes As Integer) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TConteoDiasNoContar(_Transaccion.Conexion)

                ' Only the three key fields are set before Remove.
                objTabla.Col.Emp_id = pEmp_id
                objTabla.Col.Dia = pNoCont_Dia
                objTabla.Col.Mes = pNoCont_Mes

                If Not objTabla.Remove Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Looks up by the same Emp_id, Dia and Mes triple as the delete. Returns Nothing when the row
    ''' is not found, the connection is invalid or an exception is caught.
    ''' </summary>
    Public Function Inv_Conteo_DiasNoContar_ListKey(pConexion As String, pEmp_id As Integer, pNoCont_Dia As Integer, pNoCont_Mes As Integer) As WELVAVEX.AccesoTablas.TRegConteoDiasNoContar
        Dim Result As WELVAVEX.AccesoTablas.TRegConteoDiasNoContar = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TConteoDiasNoContar(_Transaccion.Conexion)

                objTabla.Col.Emp_id = pEmp_id
                objTabla.Col.Dia = pNoCont_Dia
                objTabla.Col.Mes = pNoCont_Mes

                If objTabla.ListKey Then
                    Result = objTabla.Col
                End If
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    Public Function Inv_Conteo_DiasNoContar_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) _
        As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TConteoDiasNoContar(_Transaccion.Conexion)

                ' On failure this returns a GenereDSError dataset built from MSG_Error rather than
                ' Nothing, like the other List methods.
                If objTabla.List(pParam) Then
                    Result = objTabla.Data
                Else
                    Result = GenereDSError(objTabla.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function
#End Region

#Region "Taller"
    ''' <summary>
    ''' Returns "ID=" followed by Taller_Id after a successful Insert, for example "ID=7", whereas
    ''' the other inserts here use "ID:". A failed insert returns the bare MSG_Error.
    ''' </summary>
    Public Function Taller_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTaller) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TTaller(_Transaccion.Conexion)

                objTabla.Col = pDatos

                If Not objTabla.Insert Then
                    Result = objTabla.MSG_Error
                Else
                    Result = "ID=" & objTabla.Col.Taller_Id
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns an empty string on success. pDatos must carry Emp_Id and Taller_Id, the key used by
    ''' the delete and the key lookup.
    ''' </summary>
    Public Function Taller_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTaller) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TTaller(_Transaccion.Conexion)

                objTabla.Col = pDatos

                If Not objTabla.Modify Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    Public Function Taller_Delete(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TTaller(_Transaccion.Conexion)

                ' Remove receives only Emp_Id and Taller_Id; no other workshop field is set.
                objTabla.Col.Emp_Id = pEmp_Id
                objTabla.Col.Taller_Id = pTaller_Id

                If Not objTabla.Remove Then
                    Result = objTabla.MSG_Error
                End If
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' The key lookup returns the filled Col on success and Nothing otherwise, with no way to tell
    ''' a missing row from an error.
    ''' </summary>
    Public Function Taller_ListKey(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer) As WELVAVEX.AccesoTablas.TRegTaller
        Dim Result As WELVAVEX.AccesoTablas.TRegTaller = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TTaller(_Transaccion.Conexion)

                objTabla.Col.Emp_Id = pEmp_Id
                objTabla.Col.Taller_Id = pTaller_Id

                If objTabla.ListKey Then
                    Result = objTabla.Col
                End If
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    Public Function Taller_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TTaller(_Transaccion.Conexion)

                ' On failure this returns a GenereDSError dataset rather than Nothing, the same
                ' contract as the other DataSet listings.
                If objTabla.List(pParam) Then
                    Result = objTabla.Data
                Else
                    Result = GenereDSError(objTabla.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' A second listing over the same table, passing the same ParamFilter type to
    ''' Lista_Para_Busqueda_X_Sucursal. It keeps the List contract: failures come back as
    ''' GenereDSError datasets, never as Nothing.
    ''' </summary>
    Public Function Taller_Lista_Para_Busqueda_X_Sucursal(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) _
        As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim objTabla As New TTaller(_Transaccion.Conexion)

                If objTabla.Lista_Para_Busqueda_X_Sucursal(pParam) Then
                    Result = objTabla.Data
                Else
                    Result = GenereDSError(objTabla.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ' As in every DataSet method here, a caught exception becomes a GenereDSError dataset
            ' holding its message, so callers still receive a dataset.
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function
#End Region

End Class
