' Exposes catalog maintenance for article lots, affiliate relationships, supplier categories and
' subcategories, and suppliers to callers that pass a connection string and plain record objects.
' Every method follows one sequence: ValidarConexion checks the connection string, a catalog
' object is built on the shared _Transaccion.Conexion, its Col record is filled with the whole
' record or just the key fields, one data operation runs, and the Finally block closes that
' connection. Write methods report through a string: empty on success, "ID:" plus the key for
' inserts, or an error text. Read methods return Nothing on any failure, and the supplier DataSet
' listing returns an error DataSet instead.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Accesodatos
Imports WELVAVEX.Ventas
Imports System.Data
Imports WELVAVEX.configuracion
Imports WELVAVEX.Reportes
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Compras
Imports WELVAVEX.Valor_Agregado
Imports WELVAVEX.ControlBussness.ControlCedis.TControlCedis
Imports Microsoft.VisualBasic.ApplicationServices
Imports WELVAVEX.ControlBussness.TControlBroker

Partial Public Class TCatalogo
    Inherits WELVAVEX.CONTROLBUSSNESS.TControlBusiness

    ''' <summary>
    ''' Passes the ERP and INVENTARIOS members of GalvoVel to the base class, which decides what
    ''' they select; every method here then relies on the _Transaccion it inherits from that base.
    ''' </summary>
    Public Sub New()
        MyBase.New(WELVAVEX.AccesoDatos.GalvoVel.ERP, WELVAVEX.AccesoDatos.GalvoVel.INVENTARIOS)
    End Sub

#Region "Articulo Por Lote"

    ''' <summary>
    ''' Inserts one article lot from pDatos and returns "ID:" followed by the Id_Lote left in
    ''' Obj.Col after Insert; for example, a lot saved with key 57 gives "ID:57". Any other return
    ''' value is a failure text, so callers must test for the "ID:" prefix rather than for an empty
    ''' string.
    ''' </summary>
    Public Function Articulo_Lote_Insert(pConexion As String, pDatos As TRegArticuloLote) As String
        Dim result As String = ""
        Try
            ' ValidarConexion has to succeed before _Transaccion.Conexion is used; when it fails,
            ' no catalog object is built and the fixed text "Conexion invalid!" is returned.
            If ValidarConexion(pConexion) Then
                ' The catalog object gets the inherited connection, so it works on the same
                ' connection that the Finally block closes.
                Dim Obj As New WELVAVEX.Catalogos.TArticuloLote(_Transaccion.Conexion)

                ' The caller's record becomes the object's Col, and Insert works from that record.
                Obj.Col = pDatos
                If Not Obj.Insert Then
                    ' MSG_Error holds the text the catalog object set when Insert returned False;
                    ' it is passed through unchanged.
                    result = Obj.MSG_Error
                Else
                    result = "ID:" & Obj.Col.Id_Lote
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Exceptions are not rethrown; the caller receives only the message text in the same
            ' string channel as data errors.
            result = ex.Message
        Finally
            ' Runs on every path, including an invalid connection or an exception, so each call
            ' leaves the shared connection closed and the next method call starts from a fresh
            ' ValidarConexion.
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Updates an existing lot from pDatos; an empty string means Modify succeeded, and any
    ''' non-empty result is an error text.
    ''' </summary>
    Public Function Articulo_Lote_Update(pConexion As String, pDatos As TRegArticuloLote) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TArticuloLote(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Has the same contract as Articulo_Lote_Update, but it sends the record through the catalog
    ''' object's ArticuloXLotesUpdate operation instead of Modify.
    ''' </summary>
    Public Function ArticuloXLotesUpdate(pConexion As String, pDatos As TRegArticuloLote) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TArticuloLote(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.ArticuloXLotesUpdate Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes one lot identified by company and lot id, with the same empty-string-on-success
    ''' contract as the update methods.
    ''' </summary>
    Public Function Articulo_Lote_Delete(pConexion As String, pEmpresa_Id As Integer, pArticuloLote As Integer) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TArticuloLote(_Transaccion.Conexion)

                ' Only the two key fields are set; the rest of Col keeps whatever the catalog
                ' object's constructor put there, so Remove must work from Emp_Id and Id_Lote
                ' alone.
                Obj.Col.Emp_Id = pEmpresa_Id
                Obj.Col.Id_Lote = pArticuloLote
                If Not Obj.Remove Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Looks up one lot by company and lot id and returns the object's own Col filled in by
    ''' ListKey. A missing row, an invalid connection and an exception all return Nothing, so a
    ''' caller cannot tell these cases apart.
    ''' </summary>
    Public Function ArticuloLote_ListKey(pConexion As String, pEmpresa_Id As Integer, pLote_Id As Integer) As TRegArticuloLote
        Dim reg As TRegArticuloLote = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TArticuloLote(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmpresa_Id
                Obj.Col.Id_Lote = pLote_Id
                ' The record is handed out only when ListKey reports success; otherwise reg stays
                ' Nothing.
                If Obj.ListKey Then reg = Obj.Col
            End If
        Catch ex As Exception
            ' The exception is dropped, and Nothing is the only sign that the read failed.
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg

    End Function

    ''' <summary>
    ''' Returns the list that Lista builds from the filter; an invalid connection or an exception
    ''' gives Nothing, so callers must check for Nothing before they iterate.
    ''' </summary>
    Public Function ArticuloLote_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloLote)
        Dim result As List(Of WELVAVEX.AccesoTablas.TRegArticuloLote) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TArticuloLote(_Transaccion.Conexion)
                result = Obj.Lista(pParam)
            End If
        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Finds a lot by company, article id and lot number instead of by Id_Lote, which lets a caller
    ''' resolve a lot from the values it knows.
    ''' </summary>
    Public Function ArticuloLote_ListDetalle(pConexion As String, pEmpresa_Id As Integer, pArticulo_Id As String, pLote As String) As TRegArticuloLote
        Dim reg As TRegArticuloLote = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TArticuloLote(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmpresa_Id
                Obj.Col.Articulo_Id = pArticulo_Id
                Obj.Col.Lote_Numero = pLote
                ' ListDetalle fills Col from those three fields; a False result leaves reg as
                ' Nothing.
                If Obj.ListDetalle Then reg = Obj.Col
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg

    End Function

    ''' <summary>
    ''' Same pattern as ArticuloLote_Lista, but it calls ListaLotesXArticulo, so the filter is read
    ''' by that operation rather than by Lista.
    ''' </summary>
    Public Function LotesXArticulo_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloLote)
        Dim result As List(Of WELVAVEX.AccesoTablas.TRegArticuloLote) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TArticuloLote(_Transaccion.Conexion)
                result = Obj.ListaLotesXArticulo(pParam)
            End If
        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

#End Region


#Region "AfiliadoParentesco"
    ''' <summary>
    ''' Inserts an affiliate relationship record and returns "ID:" plus Col.Id after Insert, or the
    ''' error text on failure.
    ''' </summary>
    Public Function AfiliadoParentesco_Insert(pConexion As String, pDatos As TRegAfiliadoParentesco) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TAfiliadoParentesco(_Transaccion.Conexion)

                Obj.Col = pDatos
                If Not Obj.Insert Then
                    result = Obj.MSG_Error
                Else
                    result = "ID:" & Obj.Col.Id
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Modifies an affiliate relationship from pDatos; an empty string means success.
    ''' </summary>
    Public Function AfiliadoParentesco_Update(pConexion As String, pDatos As TRegAfiliadoParentesco) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TAfiliadoParentesco(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes by a single key: pAfiliado_Id is written to Col.Id, and unlike the other catalogs no
    ''' company id is set.
    ''' </summary>
    Public Function AfiliadoParentesco_Delete(pConexion As String, pAfiliado_Id As Integer) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TAfiliadoParentesco(_Transaccion.Conexion)

                Obj.Col.Id = pAfiliado_Id
                If Not Obj.Remove Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads one relationship by its Id; Nothing covers not found, an invalid connection and
    ''' exceptions alike.
    ''' </summary>
    Public Function AfiliadoParentesco_ListKey(pConexion As String, pParentesco_Id As Integer) As TRegAfiliadoParentesco
        Dim reg As TRegAfiliadoParentesco = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TAfiliadoParentesco(_Transaccion.Conexion)
                Obj.Col.Id = pParentesco_Id
                If Obj.ListKey Then reg = Obj.Col
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg
    End Function

    ''' <summary>
    ''' Returns the filtered relationship list from Lista, or Nothing on an invalid connection or an
    ''' exception.
    ''' </summary>
    Public Function AfiliadoParentesco_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegAfiliadoParentesco)
        Dim result As List(Of WELVAVEX.AccesoTablas.TRegAfiliadoParentesco) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TAfiliadoParentesco(_Transaccion.Conexion)
                result = Obj.Lista(pParam)
            End If
        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Takes no key from the caller; ListKey_Titular runs on the Col as the constructor left it,
    ''' and the record is returned only if that call reports success.
    ''' </summary>
    Public Function AfiliadoParentesco_ListKey_Titular(pConexion As String) As TRegAfiliadoParentesco
        Dim reg As TRegAfiliadoParentesco = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TAfiliadoParentesco(_Transaccion.Conexion)
                If Obj.ListKey_Titular Then reg = Obj.Col
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg
    End Function
#End Region


#Region "Categoria Proveedor"

    ''' <summary>
    ''' Inserts a supplier category and returns "ID:" plus the Categoria_Id found in Col after
    ''' Insert.
    ''' </summary>
    Public Function Categoria_Proveedor_Insert(pConexion As String, pDatos As TRegCategoriaProveedor) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCategoriaProveedor(_Transaccion.Conexion)

                Obj.Col = pDatos
                If Not Obj.Insert Then
                    result = Obj.MSG_Error
                Else
                    result = "ID:" & Obj.Col.Categoria_Id
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Modifies a supplier category from the full record; an empty string means success.
    ''' </summary>
    Public Function Categoria_Proveedor_Update(pConexion As String, pDatos As TRegCategoriaProveedor) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCategoriaProveedor(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes a category by its two-part key, company id plus category id, both set on Col before
    ''' Remove.
    ''' </summary>
    Public Function Categoria_Proveedor_Delete(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCategoriaProveedor(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Categoria_Id = pCategoria_Id
                If Not Obj.Remove Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads one category by the same two-part key used for delete, returning Nothing on any
    ''' failure.
    ''' </summary>
    Public Function Categoria_Proveedor_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As TRegCategoriaProveedor
        Dim reg As TRegCategoriaProveedor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCategoriaProveedor(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Categoria_Id = pCategoria_Id
                If Obj.ListKey Then reg = Obj.Col
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg
    End Function

    ''' <summary>
    ''' Returns the category list that Lista builds from the filter, or Nothing on an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function Categoria_Proveedor_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegCategoriaProveedor)
        Dim result As List(Of WELVAVEX.AccesoTablas.TRegCategoriaProveedor) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TCategoriaProveedor(_Transaccion.Conexion)
                result = Obj.Lista(pParam)
            End If
        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function
#End Region


#Region "SubCategoria Proveedor"

    ''' <summary>
    ''' Inserts a supplier subcategory; the returned "ID:" text carries only SubCategoria_Id, even
    ''' though the record is keyed by three fields.
    ''' </summary>
    Public Function SubCategoria_Proveedor_Insert(pConexion As String, pDatos As TRegSubCategoriaProv) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TSubCategoriaProv(_Transaccion.Conexion)

                Obj.Col = pDatos
                If Not Obj.Insert Then
                    result = Obj.MSG_Error
                Else
                    result = "ID:" & Obj.Col.SubCategoria_Id
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Modifies a subcategory from the full record, with the empty-string-on-success contract.
    ''' </summary>
    Public Function SubCategoria_Proveedor_Update(pConexion As String, pDatos As TRegSubCategoriaProv) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TSubCategoriaProv(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes by the three-part key of company, category and subcategory; all three must match the
    ''' stored row for Remove to find it.
    ''' </summary>
    Public Function SubCategoria_Proveedor_Delete(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubCategoria_Id As Integer) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TSubCategoriaProv(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Categoria_Id = pCategoria_Id
                Obj.Col.SubCategoria_Id = pSubCategoria_Id
                If Not Obj.Remove Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads one subcategory by the same three-part key as the delete and returns Col when ListKey
    ''' succeeds, otherwise Nothing.
    ''' </summary>
    Public Function SubCategoria_Proveedor_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubCategoria_Id As Integer) As TRegSubCategoriaProv
        Dim reg As TRegSubCategoriaProv = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TSubCategoriaProv(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Categoria_Id = pCategoria_Id
                Obj.Col.SubCategoria_Id = pSubCategoria_Id
                If Obj.ListKey Then reg = Obj.Col
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg
    End Function

    ''' <summary>
    ''' Returns the subcategory list from Lista for the given filter, or Nothing on an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function SubCategoria_Proveedor_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaProv)
        Dim result As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaProv) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TSubCategoriaProv(_Transaccion.Conexion)
                result = Obj.Lista(pParam)
            End If
        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function
#End Region

#Region "Proveedor"

    ''' <summary>
    ''' Inserts a supplier and returns "ID:" plus the Prov_Id left in Col after Insert.
    ''' </summary>
    Public Function Proveedor_Insert(pConexion As String, pDatos As TRegProveedor) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedor(_Transaccion.Conexion)

                Obj.Col = pDatos
                If Not Obj.Insert Then
                    result = Obj.MSG_Error
                Else
                    result = "ID:" & Obj.Col.Prov_Id
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Inserts a supplier through Insert_Con_Agencia_Prov_Suc, passing both association flags
    ''' through unchanged; the result format matches Proveedor_Insert, so the same "ID:" prefix test
    ''' applies.
    ''' </summary>
    Public Function Proveedor_Insert_AgenciaSucursal(pConexion As String, pDatos As TRegProveedor, pAsociarAgencia As Boolean, pAsociarAgenciaSucursal As Boolean) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedor(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Insert_Con_Agencia_Prov_Suc(pAsociarAgencia, pAsociarAgenciaSucursal) Then
                    result = Obj.MSG_Error
                Else
                    result = "ID:" & Obj.Col.Prov_Id
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Modifies a supplier from the full record; an empty string means success.
    ''' </summary>
    Public Function Proveedor_Update(pConexion As String, pDatos As TRegProveedor) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedor(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes a supplier by company id and supplier id, the same key pair used by
    ''' Proveedor_ListKey.
    ''' </summary>
    Public Function Proveedor_Delete(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedor(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Prov_Id = pProv_Id
                If Not Obj.Remove Then
                    result = Obj.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads one supplier by company and supplier id, returning Col when ListKey succeeds and
    ''' Nothing otherwise.
    ''' </summary>
    Public Function Proveedor_ListKey(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer) As TRegProveedor
        Dim reg As TRegProveedor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedor(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Prov_Id = pProv_Id
                If Obj.ListKey Then reg = Obj.Col
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg
    End Function

    ''' <summary>
    ''' False means only "code not found". Any failure, an invalid connection or an
    ''' exception, returns True, so a code that was never checked is not taken as free to use.
    ''' </summary>
    Public Function Existe_Cod_Parte_Proveedor(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pCod_Parte As String) As Boolean
        Dim result As Boolean = True
        Try
            If ValidarConexion(pConexion) Then
                ' The check goes through the article-by-supplier catalog object rather than the
                ' supplier object, keyed by company, supplier and part code.
                Dim objPrv As New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                objPrv.Col.Emp_Id = pEmp_Id
                objPrv.Col.Prov_Id = pProv_Id
                objPrv.Col.Parte = pCod_Parte
                ' Only this assignment can turn result into False, and it happens only when the
                ' connection is valid and the lookup completes.
                result = objPrv.Existe_Cod_Parte_Proveedor
            End If
        Catch ex As Exception
            result = True
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Reads a supplier detail by company, chain id and supplier id; Cadena_Id is set on Col
    ''' together with the usual key pair before Detalle_Cadena runs.
    ''' </summary>
    Public Function Proveedor_Detalle_Cadena(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer, pProv_Id As Integer) As TRegProveedor
        Dim reg As TRegProveedor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedor(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Cadena_Id = pCadena_Id
                Obj.Col.Prov_Id = pProv_Id
                If Obj.Detalle_Cadena Then reg = Obj.Col
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg
    End Function

    ''' <summary>
    ''' Returns the suppliers matching the filter as a DataSet. When List fails or an exception
    ''' occurs, GenereDSError wraps the message in a DataSet, but an invalid connection still
    ''' returns Nothing, so callers must handle both forms.
    ''' </summary>
    Public Function Proveedor_ListXEmpresa(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim result As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Catalogos.TProveedor(_Transaccion.Conexion)
                If Obj.List(pParam) Then
                    ' On success the object's Data DataSet is returned directly rather than a list
                    ' of records.
                    result = Obj.Data
                Else
                    result = GenereDSError(Obj.MSG_Error)
                End If
            End If
        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function
#End Region

End Class
