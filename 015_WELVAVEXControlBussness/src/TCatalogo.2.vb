' Exposes catalog operations for suppliers, supplier contacts, laboratory sales discounts
' (general, per chain and per article) and companies, as a thin layer over one table class per
' entity. Each method creates a new table object on the connection of the inherited _Transaccion.
' It loads the arguments into the object's Col record or passes a ParamFilter, makes a single
' call, and maps the outcome to its return value. Writes return a string: empty means success,
' "ID:" plus the key means a successful insert, and any other text is an error. Reads return a
' record, a list or a DataSet, with Nothing or an error DataSet on failure. Every method except
' Empresa_List_Sin_Usuario gates its work on ValidarConexion. Every method closes the shared
' connection in Finally, so it is left closed after each call whatever the outcome.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Proveedor"

    ''' <summary>
    ''' Every member follows one pattern. It validates the key, builds a fresh table object on the
    ''' shared transaction connection, runs one operation and closes the connection in Finally. This
    ''' list returns Nothing when the key is rejected and passes a caught exception on to the
    ''' caller.
    ''' </summary>
    Public Function Proveedor_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegProveedor)
        Proveedor_Lista = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                ' A new table object is built for every call, so nothing loaded into Col or held
                ' in MSG_Error carries over from an earlier call to this class.
                Dim _cb As TProveedor = New TProveedor(Me._Transaccion.Conexion)

                Proveedor_Lista = _cb.Lista(pParam)

            End If
        Catch ex As Exception
            ' Throw with no operand rethrows the same exception and keeps its stack trace, and
            ' Finally still closes the connection before the exception reaches the caller. Among
            ' the Lista wrappers in this file, this is the only one that rethrows; each of the
            ' others turns an exception into Nothing.
            Throw
        Finally
            ' Close runs on every path: after success, after a rejected key where no table object
            ' was built, and while a rethrown exception is leaving. Every method in the file ends
            ' the same way.
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Proveedor_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Proveedor_List = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TProveedor = New TProveedor(Me._Transaccion.Conexion)

                ' When the key is rejected, the result stays Nothing. A List failure or a caught
                ' exception yields an error DataSet from GenereDSError, so callers must handle
                ' both Nothing and an error DataSet.
                If _cb.List(pParam) Then
                    ' Data() is read only after List returns True, so the DataSet comes from the
                    ' List call just made on this same object.
                    Proveedor_List = _cb.Data()
                Else
                    Proveedor_List = GenereDSError(_cb.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Proveedor_List = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function


    Public Function Proveedor_Validar_Activo(ByVal pConexion As String,
                                            ByVal pEmp_Id As Integer,
                                            ByVal pProv_Id As Integer) As Boolean
        ' False covers three cases: the supplier check returned False, ValidarConexion rejected
        ' the key, or an exception was caught and swallowed. Callers cannot tell these apart.
        Proveedor_Validar_Activo = False

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TProveedor = New TProveedor(Me._Transaccion.Conexion)

                ' The ids are set on Col and also passed as strings. For example, CStr turns
                ' Emp_Id 3 and Prov_Id 120 into "3" and "120". Which of the two copies the check
                ' reads is decided inside TProveedor.
                _cb.Col.Emp_Id = pEmp_Id
                _cb.Col.Prov_Id = pProv_Id
                If _cb.Proveedor_Validar_Activo(CStr(pEmp_Id), CStr(pProv_Id)) Then
                    Proveedor_Validar_Activo = True
                End If
            End If
        Catch ex As Exception
            Proveedor_Validar_Activo = False
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Proveedor Contacto"
    Public Function Proveedor_Contacto_Insert(ByVal pConexion As String, ByVal pDatos As TRegProveedorContacto) As String
        ' This is the return rule shared by every Insert here. A rejected key gives "Conexion
        ' invalid!", a False from Insert gives MSG_Error, a caught exception gives its message,
        ' and success gives "ID:" plus the key.
        Proveedor_Contacto_Insert = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TProveedorContacto = New TProveedorContacto(Me._Transaccion.Conexion)

                ' pDatos becomes the table object's whole Col record, so every field the caller
                ' filled, keys included, is what Insert works with.
                _cb.Col = pDatos
                If Not _cb.Insert Then
                    Proveedor_Contacto_Insert = _cb.MSG_Error
                Else
                    ' The id is read from Col after Insert returns True. If Contacto_Id is 15 at
                    ' that point, the result is "ID:15", and callers must strip the "ID:" prefix
                    ' to get the number.
                    Proveedor_Contacto_Insert = "ID:" & _cb.Col.Contacto_Id
                End If
            Else
                Proveedor_Contacto_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Proveedor_Contacto_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Proveedor_Contacto_Update(ByVal pConexion As String, ByVal pDatos As TRegProveedorContacto) As String
        ' Unlike Insert, success leaves the empty string in place. An empty return is therefore
        ' the success signal here, and any non-empty text is an error.
        Proveedor_Contacto_Update = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TProveedorContacto = New TProveedorContacto(Me._Transaccion.Conexion)

                _cb.Col = pDatos
                ' Modify is called with no arguments, so the row to change and its new values both
                ' come from the Col record the caller supplied.
                If Not _cb.Modify Then
                    Proveedor_Contacto_Update = _cb.MSG_Error
                End If
            Else
                Proveedor_Contacto_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Proveedor_Contacto_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Proveedor_Contacto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pProv_Id As Integer, ByVal pContacto_Id As Integer) As String
        Proveedor_Contacto_Delete = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TProveedorContacto = New TProveedorContacto(Me._Transaccion.Conexion)

                ' Remove takes no arguments, so the three-part key of company, supplier and
                ' contact reaches it only through these Col fields.
                _cb.Col.Emp_Id = pEmp_Id
                _cb.Col.Prov_Id = pProv_Id
                _cb.Col.Contacto_Id = pContacto_Id
                If Not _cb.Remove Then
                    Proveedor_Contacto_Delete = _cb.MSG_Error
                End If
            Else
                Proveedor_Contacto_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Proveedor_Contacto_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Proveedor_Contacto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pProv_Id As Integer, ByVal pContacto_Id As Integer) As TRegProveedorContacto
        Proveedor_Contacto_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TProveedorContacto = New TProveedorContacto(Me._Transaccion.Conexion)

                _cb.Col.Emp_Id = pEmp_Id
                _cb.Col.Prov_Id = pProv_Id
                _cb.Col.Contacto_Id = pContacto_Id
                ' On True, the table object's Col is returned. A False from ListKey, a rejected
                ' key and a caught exception all give Nothing, so Nothing does not say which of
                ' these happened.
                If _cb.ListKey Then
                    Proveedor_Contacto_ListKey = _cb.Col
                End If
            End If
        Catch ex As Exception
            Proveedor_Contacto_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Proveedor_Contacto_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegProveedorContacto)
        Proveedor_Contacto_Lista = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TProveedorContacto = New TProveedorContacto(Me._Transaccion.Conexion)

                Proveedor_Contacto_Lista = _cb.Lista(pParam)

            End If
        Catch ex As Exception
            ' Unlike Proveedor_Lista, an exception here is swallowed and reported as Nothing, the
            ' same result as a rejected key.
            Proveedor_Contacto_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Proveedor_Contacto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Proveedor_Contacto_List = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TProveedorContacto = New TProveedorContacto(Me._Transaccion.Conexion)

                If _cb.List(pParam) Then
                    Proveedor_Contacto_List = _cb.Data()
                Else
                    Proveedor_Contacto_List = GenereDSError(_cb.MSG_Error)
                End If
            Else
                ' Unlike Proveedor_List, a rejected key here also yields an error DataSet, so this
                ' method does not return the initial Nothing on that path.
                Proveedor_Contacto_List = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ' A caught exception is reported in the same DataSet form as a List failure, with the
            ' exception message in place of MSG_Error.
            Proveedor_Contacto_List = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Laboratorio/Descuento Venta"

    Public Function LaboratorioDescuento_Insert(ByVal pConexion As String, ByVal pDatos As TRegLaboratorioDescuentoVenta) As String
        LaboratorioDescuento_Insert = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorio = New TDescuentoVentaLaboratorio(Me._Transaccion.Conexion)

                _cb.Col = pDatos
                ' Same return rule as the contact Insert, but the key reported on success is
                ' Col.Id. For example, an Id of 42 after Insert gives "ID:42".
                If Not _cb.Insert Then
                    LaboratorioDescuento_Insert = _cb.MSG_Error
                Else
                    LaboratorioDescuento_Insert = "ID:" & _cb.Col.Id
                End If
            Else
                LaboratorioDescuento_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            LaboratorioDescuento_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function
    Public Function LaboratorioDescuento_Update(ByVal pConexion As String, ByVal pDatos As TRegLaboratorioDescuentoVenta) As String
        LaboratorioDescuento_Update = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorio = New TDescuentoVentaLaboratorio(Me._Transaccion.Conexion)

                _cb.Col = pDatos
                ' An empty result means Modify returned True. Failure text comes from MSG_Error,
                ' "Conexion invalid!" or an exception message.
                If Not _cb.Modify Then
                    LaboratorioDescuento_Update = _cb.MSG_Error
                End If
            Else
                LaboratorioDescuento_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            LaboratorioDescuento_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function LaboratorioDescuento_Delete(ByVal pConexion As String, ByVal pEmpresa_Id As Integer, ByVal pLab_Id As Integer) As String
        LaboratorioDescuento_Delete = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorio = New TDescuentoVentaLaboratorio(Me._Transaccion.Conexion)
                ' Removal is keyed by company id plus Id, and the value passed as pLab_Id is
                ' stored in Col.Id.
                _cb.Col.Emp_Id = pEmpresa_Id
                _cb.Col.Id = pLab_Id
                If Not _cb.Remove Then
                    LaboratorioDescuento_Delete = _cb.MSG_Error
                End If
            Else
                LaboratorioDescuento_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            LaboratorioDescuento_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function
    Public Function LaboratorioDescuento_ListKey(ByVal pConexion As String, ByVal pLaboratorio_Id As Integer) As TRegLaboratorioDescuentoVenta
        LaboratorioDescuento_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorio = New TDescuentoVentaLaboratorio(Me._Transaccion.Conexion)

                ' The lookup sets only Col.Id from pLaboratorio_Id. No company id is passed here,
                ' unlike the Delete method above.
                _cb.Col.Id = pLaboratorio_Id
                If _cb.ListKey Then
                    LaboratorioDescuento_ListKey = _cb.Col
                End If
            End If
        Catch ex As Exception
            LaboratorioDescuento_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function
    Public Function LaboratorioDescuento_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegLaboratorioDescuentoVenta)
        LaboratorioDescuento_Lista = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorio = New TDescuentoVentaLaboratorio(Me._Transaccion.Conexion)

                LaboratorioDescuento_Lista = _cb.Lista(pParam)

            End If
        Catch ex As Exception
            ' Failure of any kind becomes Nothing, so a caller cannot distinguish a rejected key
            ' from an exception.
            LaboratorioDescuento_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function
    Public Function LaboratorioDescuento_Lista_DescConCasa(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegLaboratorioDescuentoVenta)
        LaboratorioDescuento_Lista_DescConCasa = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorio = New TDescuentoVentaLaboratorio(Me._Transaccion.Conexion)

                ' This has the same shape as LaboratorioDescuento_Lista but calls the table's
                ' Lista_DescConCasa with the same ParamFilter. Any difference in the rows returned
                ' is decided by that table method.
                LaboratorioDescuento_Lista_DescConCasa = _cb.Lista_DescConCasa(pParam)

            End If
        Catch ex As Exception
            LaboratorioDescuento_Lista_DescConCasa = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "Laboratorio/Descuento Venta Por Casa"

    Public Function LaboratorioXCadena_Insert(ByVal pConexion As String, ByVal pDatos As TRegLaboratorioDescuentoVentaCadena) As String
        LaboratorioXCadena_Insert = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioCadena = New TDescuentoVentaLaboratorioCadena(Me._Transaccion.Conexion)

                ' Col is assigned before the duplicate check so that ExisteCadenaAsociada sees the
                ' caller's record. Insert is attempted only when that check returns False.
                _cb.Col = pDatos
                If Not _cb.ExisteCadenaAsociada Then
                    If Not _cb.Insert Then
                        LaboratorioXCadena_Insert = _cb.MSG_Error
                    Else
                        LaboratorioXCadena_Insert = "ID:" & _cb.Col.Id
                    End If
                Else
                    ' When the check finds an existing association, nothing is written. This
                    ' non-empty text without an "ID:" prefix reaches the caller like any other
                    ' error message.
                    LaboratorioXCadena_Insert = "Existe una cadena asociada a ese cliente"
                End If
            Else
                LaboratorioXCadena_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            LaboratorioXCadena_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function


    Public Function LaboratorioXCadena_Delete(ByVal pConexion As String, ByVal pLabXCadena_Id As Integer) As String
        LaboratorioXCadena_Delete = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioCadena = New TDescuentoVentaLaboratorioCadena(Me._Transaccion.Conexion)

                ' This Delete takes a single id, unlike the two- and three-part keys used by the
                ' contact, general discount and per-article Delete methods.
                _cb.Col.Id = pLabXCadena_Id
                If Not _cb.Remove Then
                    LaboratorioXCadena_Delete = _cb.MSG_Error
                End If
            Else
                LaboratorioXCadena_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            LaboratorioXCadena_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function LaboratorioXCadena_ListKey(ByVal pConexion As String, ByVal pLabXCadena_Id As Integer) As TRegLaboratorioDescuentoVentaCadena
        LaboratorioXCadena_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioCadena = New TDescuentoVentaLaboratorioCadena(Me._Transaccion.Conexion)

                _cb.Col.Id = pLabXCadena_Id
                ' On True, the table object's Col is returned; otherwise the result stays Nothing,
                ' as it also does after a rejected key or an exception.
                If _cb.ListKey Then
                    LaboratorioXCadena_ListKey = _cb.Col
                End If
            End If
        Catch ex As Exception
            LaboratorioXCadena_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' False means "no association found", but it is also returned for a rejected key. A caught
    ''' exception is passed on to the caller. A False result is therefore not proof that the pair is free.
    ''' </summary>
    Public Function ExisteCadenaAsociadaLaboratorio(ByVal pConexion As String, ByVal pCadena_Id As Integer, ByVal pCliente_Id As Integer) As Boolean
        ExisteCadenaAsociadaLaboratorio = False

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioCadena = New TDescuentoVentaLaboratorioCadena(Me._Transaccion.Conexion)

                ' Only Cadena and Cliente are set. This lets a caller run the same
                ' ExisteCadenaAsociada check that LaboratorioXCadena_Insert runs before inserting,
                ' without building a full record.
                _cb.Col.Cadena = pCadena_Id
                _cb.Col.Cliente = pCliente_Id

                ExisteCadenaAsociadaLaboratorio = _cb.ExisteCadenaAsociada
            End If
        Catch ex As Exception
            Throw

        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function LaboratorioXCadena_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegLaboratorioDescuentoVentaCadena)
        LaboratorioXCadena_Lista = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioCadena = New TDescuentoVentaLaboratorioCadena(Me._Transaccion.Conexion)

                LaboratorioXCadena_Lista = _cb.Lista(pParam)
            End If
        Catch ex As Exception
            ' Exceptions here become Nothing, while ExisteCadenaAsociadaLaboratorio in this region
            ' rethrows. Callers of the two methods need different error handling.
            LaboratorioXCadena_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function


    Public Function LaboratorioXCadena_ListKey_Cliente(ByVal pConexion As String, ByVal pLaboratorio_Id As Integer, ByVal pCadena_Id As Integer) As TRegLaboratorioDescuentoVentaCadena
        LaboratorioXCadena_ListKey_Cliente = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioCadena = New TDescuentoVentaLaboratorioCadena(Me._Transaccion.Conexion)

                ' The laboratory id goes into Col.DescuentoVenta and the chain id into Col.Cadena,
                ' and then ListKey_Cliente is called with those two fields set. On True, Col is
                ' returned.
                _cb.Col.DescuentoVenta = pLaboratorio_Id
                _cb.Col.Cadena = pCadena_Id
                If _cb.ListKey_Cliente Then
                    LaboratorioXCadena_ListKey_Cliente = _cb.Col
                End If
            End If
        Catch ex As Exception
            LaboratorioXCadena_ListKey_Cliente = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "Laboratorio/Descuento Venta Por Articulo"

    Public Function LaboratorioXArticulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegLaboratorioDescuentoArticulo) As String
        LaboratorioXArticulo_Insert = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioArticulo = New TDescuentoVentaLaboratorioArticulo(Me._Transaccion.Conexion)

                ' The same return rule applies as for the other Insert methods. On success, Col.Id
                ' is reported, so an Id of 7 gives "ID:7".
                _cb.Col = pDatos
                If Not _cb.Insert Then
                    LaboratorioXArticulo_Insert = _cb.MSG_Error
                Else
                    LaboratorioXArticulo_Insert = "ID:" & _cb.Col.Id
                End If
            Else
                LaboratorioXArticulo_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            LaboratorioXArticulo_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function LaboratorioXArticulo_Update(ByVal pConexion As String, ByVal pDatos As TRegLaboratorioDescuentoArticulo) As String
        LaboratorioXArticulo_Update = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioArticulo = New TDescuentoVentaLaboratorioArticulo(Me._Transaccion.Conexion)

                _cb.Col = pDatos
                ' Modify reads everything from the supplied record, and an empty result means it
                ' returned True.
                If Not _cb.Modify Then
                    LaboratorioXArticulo_Update = _cb.MSG_Error
                End If
            Else
                LaboratorioXArticulo_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            LaboratorioXArticulo_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function LaboratorioXArticulo_Delete(ByVal pConexion As String, ByVal pId As Integer, ByVal pDescuento_Id As Integer) As String
        LaboratorioXArticulo_Delete = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioArticulo = New TDescuentoVentaLaboratorioArticulo(Me._Transaccion.Conexion)

                ' The row is keyed by its own Id plus the discount id it belongs to. Both are set
                ' on Col because Remove takes no arguments.
                _cb.Col.Id = pId
                _cb.Col.DescuentoVenta = pDescuento_Id
                If Not _cb.Remove Then
                    LaboratorioXArticulo_Delete = _cb.MSG_Error
                End If
            Else
                LaboratorioXArticulo_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            LaboratorioXArticulo_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function LaboratorioXArticulo_ListKey(ByVal pConexion As String, ByVal pId As Integer) As TRegLaboratorioDescuentoArticulo
        LaboratorioXArticulo_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioArticulo = New TDescuentoVentaLaboratorioArticulo(Me._Transaccion.Conexion)

                _cb.Col.Id = pId
                ' Only Col.Id is set before ListKey. On True, the table object's Col is returned;
                ' otherwise the result is Nothing.
                If _cb.ListKey Then
                    LaboratorioXArticulo_ListKey = _cb.Col
                End If
            End If
        Catch ex As Exception
            LaboratorioXArticulo_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function LaboratorioXArticulo_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegLaboratorioDescuentoArticulo)
        LaboratorioXArticulo_Lista = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioArticulo = New TDescuentoVentaLaboratorioArticulo(Me._Transaccion.Conexion)

                ' Whatever Lista returns for pParam is passed through unchanged. A rejected key or
                ' a caught exception leaves Nothing.
                LaboratorioXArticulo_Lista = _cb.Lista(pParam)

            End If
        Catch ex As Exception
            LaboratorioXArticulo_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other members of this region, the id goes straight to the table method as an
    ''' argument instead of through Col.
    ''' </summary>
    Public Function ExistenArticulos(ByVal pConexion As String, ByVal pId As Integer) As Boolean
        ExistenArticulos = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TDescuentoVentaLaboratorioArticulo = New TDescuentoVentaLaboratorioArticulo(Me._Transaccion.Conexion)

                ' This returns False for "no articles" and also for a rejected key. A caught
                ' exception is passed on to the caller.
                ExistenArticulos = _cb.ExistenArticulos(pId)
            End If
        Catch ex As Exception
            Throw
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Empresa"


    Public Function Empresa_Insert(ByVal pConexion As String, ByVal pDatos As TRegEmpresa, ByVal pUsuario As TRegSegUsuario) As String
        Empresa_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TEmpresa = New TEmpresa(Me._Transaccion.Conexion)
                _cb.Col = pDatos
                ' The user record is attached only here and in Empresa_Lista. The Update, Delete
                ' and ListKey methods for companies leave Usuario unset on the table object.
                _cb.Usuario = pUsuario
                If Not _cb.Insert Then
                    Empresa_Insert = _cb.MSG_Error
                Else
                    ' The new company's key is read from Col.Emp_Id after Insert returns True. For
                    ' example, an Emp_Id of 5 gives "ID:5".
                    Empresa_Insert = "ID:" & _cb.Col.Emp_Id
                End If
            Else
                Empresa_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Empresa_Insert = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Empresa_Update(ByVal pConexion As String, ByVal pDatos As TRegEmpresa) As String
        Empresa_Update = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TEmpresa = New TEmpresa(Me._Transaccion.Conexion)
                _cb.Col = pDatos
                ' An empty result means Modify returned True. Because no user is attached, Modify
                ' runs with whatever Usuario the new TEmpresa object starts with.
                If Not _cb.Modify Then
                    Empresa_Update = _cb.MSG_Error
                End If
            Else
                Empresa_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Empresa_Update = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Empresa_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer) As String
        Empresa_Delete = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TEmpresa = New TEmpresa(Me._Transaccion.Conexion)
                ' Removal is keyed by the company id alone, set on Col because Remove takes no
                ' arguments.
                _cb.Col.Emp_Id = pEmp_Id
                If Not _cb.Remove Then
                    Empresa_Delete = _cb.MSG_Error
                End If
            Else
                Empresa_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Empresa_Delete = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Empresa_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer) As TRegEmpresa
        Empresa_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _cb As TEmpresa = New TEmpresa(Me._Transaccion.Conexion)

                _cb.Col.Emp_Id = pEmp_Id

                ' On True, the table object's Col is returned. A missing row, a rejected key and
                ' an exception all give Nothing.
                If _cb.ListKey Then
                    Empresa_ListKey = _cb.Col
                End If
            End If
        Catch ex As Exception
            Empresa_ListKey = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Empresa_List_Sin_Usuario(ByVal pParam As ParamFilter) As DataSet
        Empresa_List_Sin_Usuario = Nothing

        Try
            ' This method takes no key and never calls ValidarConexion, so the table object is
            ' built on _Transaccion.Conexion as it stands. Finally still closes that connection
            ' afterwards.
            Dim _cb As TEmpresa = New TEmpresa(Me._Transaccion.Conexion)

            If _cb.List_Sin_Usuario(pParam) Then
                Empresa_List_Sin_Usuario = _cb.Data()
            Else
                ' The outcome follows Proveedor_List, but no rejected-key path exists here. A
                ' failed List_Sin_Usuario or a caught exception both give an error DataSet.
                Empresa_List_Sin_Usuario = GenereDSError(_cb.MSG_Error)
            End If
        Catch ex As Exception
            Empresa_List_Sin_Usuario = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function


    Function Empresa_Lista(pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As List(Of TRegEmpresa)
        Empresa_Lista = Nothing

        Try
            ' The key comes from pUsuario.Llave. If pUsuario is Nothing, reading Llave throws a
            ' NullReferenceException, which the Catch turns into Nothing like any other failure.
            If Me.ValidarConexion(pUsuario.Llave) Then
                Dim _cb As TEmpresa = New TEmpresa(Me._Transaccion.Conexion)
                ' The user is attached to the table object before Lista runs, so that call has
                ' both the user record and pParam available.
                _cb.Usuario = pUsuario
                Empresa_Lista = _cb.Lista(pParam)

            End If
        Catch ex As Exception
            Empresa_Lista = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
    End Function


#End Region

End Class
