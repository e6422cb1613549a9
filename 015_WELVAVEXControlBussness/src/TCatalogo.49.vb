' Each method exposes one catalog or billing operation to callers that pass a connection string.
' Every method first calls ValidarConexion and only then builds a worker object on the shared
' _Transaccion connection. It makes one call and turns the outcome into a single return shape.
' String methods return an empty string or "ID:…" on success and the error text otherwise. DataSet
' methods return an error DataSet from GenereDSError, and record or list methods return Nothing.
' Every method closes _Transaccion.Conexion in its Finally block, so each call opens and finishes
' its own use of the connection.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.FacturacionElectronica
Imports System.Net.Mail
Imports Welvavex.Parametros
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Inventario
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.SAP

Partial Public Class TCatalogo
    Inherits TControlBusiness

    ''' <summary>
    ''' Returns the pending-document DataSet that TColaDocumentos leaves in Data. An invalid
    ''' connection, a False result and an exception each return a GenereDSError DataSet rather than
    ''' Nothing, so callers must inspect the content rather than test for null.
    ''' </summary>
    Public Function Cola_Documento_Lista_Pendientes(ByVal pConexion As String) As DataSet
        Dim lResp As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TColaDocumentos

                If Oficina.Lista_Documentos_Pendientes(Me._Transaccion) Then
                    lResp = Oficina.Data
                Else
                    lResp = Me.GenereDSError(Oficina.Msg_Error)
                End If

            Else
                lResp = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            lResp = Me.GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including the invalid-connection branch, so no method in this
            ' class leaves the connection open after returning.
            Me._Transaccion.Conexion.Close()
        End Try

        Return lResp
    End Function

    ''' <summary>
    ''' Same pattern as the pending list, but the caller's pData goes straight to
    ''' Consultar_Detalle_CXC together with the transaction. The result is read back from Data only
    ''' when that call reports True.
    ''' </summary>
    Public Function Cola_Documento_Consultar_Detalle_CXC(ByVal pConexion As String, ByVal pData As DataSet) As DataSet
        Dim lResp As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TColaDocumentos

                If Oficina.Consultar_Detalle_CXC(Me._Transaccion, pData) Then
                    lResp = Oficina.Data
                Else
                    lResp = Me.GenereDSError(Oficina.Msg_Error)
                End If

            Else
                lResp = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            lResp = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lResp
    End Function

    ''' <summary>
    ''' The string contract holds here: an empty string means the document was recorded, and any
    ''' non-empty value is an error message, including exception text.
    ''' </summary>
    Public Function Cola_Documento_Registrar_Doc_Enviado(ByVal pConexion As String, ByVal pData As DataSet) As String
        Dim lResp As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TColaDocumentos

                ' Data has to be set before Registrar_Doc_Enviado, because that call receives only
                ' the transaction. The rows to record travel through Data.
                Oficina.Data = pData

                If Not Oficina.Registrar_Doc_Enviado(Me._Transaccion) Then
                    lResp = Oficina.Msg_Error
                End If

            Else
                lResp = "Conexion invalid!"
            End If
        Catch ex As Exception
            lResp = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lResp
    End Function

    ''' <summary>
    ''' Rewrites the goals for one company and period. Remove runs with only Emp_Id and Periodo set,
    ''' and then one Insert runs per row of pDatos. The same Col object is reused and overwritten
    ''' field by field on each pass.
    ''' </summary>
    Public Function Sucursal_Meta_Guardar(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pPeriodo As String, ByVal pDatos As DataTable) As String

        Dim lResp As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TSucursalMeta(Me._Transaccion.Conexion)
                Oficina.Col.Emp_Id = pEmpresa
                Oficina.Col.Periodo = pPeriodo
                ' If Remove reports False, no row is inserted and its error text is returned.
                If Oficina.Remove Then
                    ' Each row must have the columns Suc_Id, Monto, Merma, Monto_Ticket_Promedio
                    ' and Dias_Habiles. A missing column or a DBNull value makes CInt or CDbl
                    ' throw, the loop stops at that row, and the Catch returns the exception
                    ' message. An empty pDatos runs Remove, inserts nothing and returns "".
                    For Each Fila As DataRow In pDatos.Rows
                        Oficina.Col.Suc_Id = CInt(Fila("Suc_Id"))
                        Oficina.Col.Monto = CDbl(Fila("Monto"))
                        ' The table column is named Merma, but it fills Porc_Merma on the record.
                        Oficina.Col.Porc_Merma = CDbl(Fila("Merma"))
                        Oficina.Col.Monto_Ticket_Promedio = CDbl(Fila("Monto_Ticket_Promedio"))
                        Oficina.Col.Dias_Habiles = CInt(Fila("Dias_Habiles"))
                        ' A failed Insert does not stop the loop, and lResp is simply overwritten.
                        ' If rows 2 and 4 both fail, only row 4's message comes back.
                        If Not Oficina.Insert() Then
                            lResp = Oficina.MSG_Error
                        End If
                    Next
                Else
                    lResp = Oficina.MSG_Error
                End If
            Else
                lResp = "Conexion invalid!"
            End If
        Catch ex As Exception
            lResp = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' Single-branch overload. The caller's record becomes Col, and its Emp_Id and Periodo are then
    ''' overwritten with pEmpresa and pPeriodo, so those two fields of pDatos never take effect.
    ''' </summary>
    Public Function Sucursal_Meta_Guardar(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pPeriodo As String, ByVal pDatos As TRegSucursalMeta) As String

        Dim lResp As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TSucursalMeta(Me._Transaccion.Conexion)
                Oficina.Col = pDatos
                Oficina.Col.Emp_Id = pEmpresa
                Oficina.Col.Periodo = pPeriodo

                ' Remove_Sucursal must report True before Insert is attempted. When it fails, its
                ' message is returned and nothing is inserted.
                If Oficina.Remove_Sucursal Then
                    If Not Oficina.Insert() Then
                        lResp = Oficina.MSG_Error
                    Else
                        ' On success this overload returns a non-empty string: for Suc_Id 7 it
                        ' returns "ID:7". Callers must check for the "ID:" prefix rather than test
                        ' for an empty string, unlike with the DataTable overload.
                        lResp = "ID:" & Oficina.Col.Suc_Id
                    End If
                Else
                    lResp = Oficina.MSG_Error
                End If
            Else
                lResp = "Conexion invalid!"
            End If
        Catch ex As Exception
            lResp = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' Looks up one goal by company, branch and period. An invalid connection, a False ListKey and
    ''' an exception all return Nothing, so the caller cannot tell them apart.
    ''' </summary>
    Public Function Sucursal_Meta_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPeriodo As String) As TRegSucursalMeta
        Dim lResp As TRegSucursalMeta = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TSucursalMeta(Me._Transaccion.Conexion)

                Oficina.Col.Emp_Id = pEmp_Id
                Oficina.Col.Suc_Id = pSuc_Id
                Oficina.Col.Periodo = pPeriodo

                ' Col holds the key on entry and is returned as the result only when ListKey
                ' reports True.
                If Oficina.ListKey Then
                    lResp = Oficina.Col
                End If

            End If
        Catch ex As Exception
            lResp = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lResp
    End Function

    ''' <summary>
    ''' Filtered listing that follows the DataSet contract: Data on success, and a GenereDSError
    ''' DataSet on any failure.
    ''' </summary>
    Public Function Sucursal_Meta_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim lResp As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TSucursalMeta(Me._Transaccion.Conexion)

                If Oficina.List(pParam) Then
                    lResp = Oficina.Data
                Else
                    lResp = Me.GenereDSError(Oficina.MSG_Error)
                End If
            Else
                lResp = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            lResp = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lResp
    End Function

    ''' <summary>
    ''' Returns the DataTable from Listar_X_Periodo unchanged. An invalid connection or an exception
    ''' yields Nothing rather than an error table.
    ''' </summary>
    Public Function Sucursal_Meta_Listar_X_Periodo(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pPeriodo As String, ByVal pUsuario As Integer) As DataTable
        Dim lResp As DataTable = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Coleccion As TSucursalMeta = New TSucursalMeta(Me._Transaccion.Conexion)
                lResp = Coleccion.Listar_X_Periodo(pEmpresa, pPeriodo)
            End If
        Catch ex As Exception
            lResp = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function
    ''' <summary>
    ''' Same company and period query as Sucursal_Meta_Listar_X_Periodo, but returned as typed
    ''' records from Lista, again with Nothing on failure.
    ''' </summary>
    Public Function SucursalMeta_ListaxPeriodo(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pPeriodo As String, ByVal pUsuario As Integer) As List(Of TRegSucursalMeta)
        Dim lResp As List(Of TRegSucursalMeta) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Coleccion As TSucursalMeta = New TSucursalMeta(Me._Transaccion.Conexion)
                lResp = Coleccion.Lista(pEmpresa, pPeriodo)
            End If
        Catch ex As Exception
            lResp = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' Col is read after Insert, so the returned "ID:" value carries whatever Promocion_Cupon_Id
    ''' holds once Insert has run. For example, the result is "ID:15" when that field is 15.
    ''' </summary>
    Public Function Promocion_Cupon_Insert(ByVal pConexion As String, ByVal pDatos As TRegPromocionCupon) As String

        Dim lResp As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TPromocionCupon(Me._Transaccion.Conexion)
                Oficina.Col = pDatos

                If Not Oficina.Insert() Then
                    lResp = Oficina.MSG_Error
                Else
                    lResp = "ID:" & Oficina.Col.Promocion_Cupon_Id
                End If
            Else
                lResp = "Conexion invalid!"
            End If
        Catch ex As Exception
            lResp = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' Unlike Insert, this returns an empty string on success, with no ID.
    ''' </summary>
    Public Function Promocion_Cupon_Update(ByVal pConexion As String, ByVal pDatos As TRegPromocionCupon) As String

        Dim lResp As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TPromocionCupon(Me._Transaccion.Conexion)
                Oficina.Col = pDatos

                If Not Oficina.Modify() Then
                    lResp = Oficina.MSG_Error
                End If
            Else
                lResp = "Conexion invalid!"
            End If
        Catch ex As Exception
            lResp = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' Only Emp_Id and Promocion_Cupon_Id are set on a fresh Col before Remove. That pair is all
    ''' the shown code supplies for this delete.
    ''' </summary>
    Public Function Promocion_Cupon_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Cupon_Id As Integer) As String

        Dim lResp As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TPromocionCupon(Me._Transaccion.Conexion)
                Oficina.Col.Emp_Id = pEmp_Id
                Oficina.Col.Promocion_Cupon_Id = pPromocion_Cupon_Id

                If Not Oficina.Remove() Then
                    lResp = Oficina.MSG_Error
                End If
            Else
                lResp = "Conexion invalid!"
            End If
        Catch ex As Exception
            lResp = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' Returns the filled Col when ListKey reports True. Every other outcome returns Nothing.
    ''' </summary>
    Public Function Promocion_Cupon_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Cupon_Id As Integer) As TRegPromocionCupon
        Dim lResp As TRegPromocionCupon = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TPromocionCupon(Me._Transaccion.Conexion)
                Oficina.Col.Emp_Id = pEmp_Id
                Oficina.Col.Promocion_Cupon_Id = pPromocion_Cupon_Id
                If Oficina.ListKey Then
                    lResp = Oficina.Col
                End If
            End If
        Catch ex As Exception
            lResp = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' The Long parameters are stored in Col, which is what Lista_Localizacion reads, because it
    ''' takes no arguments.
    ''' </summary>
    Public Function PromocionCupon_ListaSucursal(ByVal pConexion As String, ByVal pEmpresa_Id As Long,
                                                 ByVal pPromocion_Id As Long) As List(Of TRegPromoCuponSucursal)
        Dim lResp As List(Of TRegPromoCuponSucursal) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Coleccion As New TPromoCuponSucursal(Me._Transaccion.Conexion)

                Coleccion.Col.Promocion_Id = pPromocion_Id
                Coleccion.Col.Emp_Id = pEmpresa_Id

                lResp = Coleccion.Lista_Localizacion()
            End If
        Catch ex As Exception
            lResp = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' The whole list goes to Insertar_Lista_Sucursal in one call. The invalid-connection text here
    ''' is "Conexión inválida", not "Conexion invalid!", so callers that match on text must accept
    ''' both forms.
    ''' </summary>
    Public Function PromocionCupon_InsertarListaSucursal(ByVal pConexion As String,
                                                         ByVal pListaSuc As List(Of TRegPromoCuponSucursal)) As String
        Dim lresp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Pcs As New TPromoCuponSucursal(Me._Transaccion.Conexion)

                If Not Pcs.Insertar_Lista_Sucursal(pListaSuc) Then
                    lresp = Pcs.MSG_Error
                End If
            Else
                lresp = "Conexión inválida"
            End If
        Catch ex As Exception
            lresp = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lresp
    End Function

    ''' <summary>
    ''' Filtered list of coupon promotions. Nothing on an invalid connection or an exception,
    ''' otherwise whatever Lista returns.
    ''' </summary>
    Public Function Promocion_Cupon_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegPromocionCupon)
        Dim lResp As List(Of TRegPromocionCupon) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Coleccion As WELVAVEX.Catalogos.TPromocionCupon = New WELVAVEX.Catalogos.TPromocionCupon(Me._Transaccion.Conexion)
                lResp = Coleccion.Lista(pParam)
            End If
        Catch ex As Exception
            lResp = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' Location data comes back in Cupon.Data when Obtener_Localizacion reports True, and as a
    ''' GenereDSError DataSet otherwise.
    ''' </summary>
    Public Function Promocion_Cupon_Obtener_Localizacion(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim lresp As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Cupon As New TPromocionCupon(_Transaccion.Conexion)
                If Cupon.Obtener_Localizacion(pParam) Then
                    lresp = Cupon.Data
                Else
                    lresp = GenereDSError(Cupon.MSG_Error)
                End If
            Else
                lresp = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            lresp = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lresp
    End Function

    ''' <summary>
    ''' Only the first table of pData is passed on. A Nothing pData or one with no tables throws,
    ''' and the exception message is returned.
    ''' </summary>
    Public Function Promocion_Cupon_Salvar_Localizacion(ByVal pConexion As String, ByVal pData As DataSet) As String
        Dim lresp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Cupon As New TPromocionCupon(_Transaccion.Conexion)
                If Not Cupon.Salvar_Localizacion(pData.Tables(0)) Then
                    lresp = Cupon.MSG_Error
                End If
            Else
                lresp = "Conexión inválida"
            End If
        Catch ex As Exception
            lresp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lresp
    End Function

    ''' <summary>
    ''' Returns the list from Consultar_Articulos_Por_Asociar directly. Nothing means an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function Promocion_Cupon_Consultar_Articulos_x_Asociar(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticulo)
        Dim lResp As List(Of TRegArticulo) = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Cupon As New TPromocionCupon(Me._Transaccion.Conexion)
                lResp = Cupon.Consultar_Articulos_Por_Asociar(pParam)
            End If
        Catch ex As Exception
            lResp = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' Links articles to a coupon promotion using the given discount, percentage, amount and piece
    ''' counts. The articles come from pArticulos, or from a TClienteFrecuente query when pArticulos
    ''' is Nothing. The return is a DataSet either way: Articulos_Ya_Asociados on success, or a
    ''' GenereDSError DataSet.
    ''' </summary>
    Public Function Promocion_Cupon_Salvar_Articulos(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer, ByVal pArticulos As DataSet, ByVal pDescuento As Double, ByVal pPorcentaje As Double, ByVal pMonto As Double, ByVal pPiezasBase As Integer, ByVal pPiezasNoCobrar As Integer, ByVal pParam As ParamFilter) As DataSet
        Dim lResp As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Cupon As New TPromocionCupon(Me._Transaccion.Conexion)
                Cupon.Col.Emp_Id = pEmp_Id
                Cupon.Col.Promocion_Cupon_Id = pPromocion_Id

                ' pParam is used only in this fallback, when the caller supplied no article
                ' DataSet.
                If pArticulos Is Nothing Then
                    Dim Cliente As New TClienteFrecuente(Me._Transaccion.Conexion)
                    If Cliente.Consultar_Articulos_Por_Asociar(pParam) Then
                        ' pArticulos is replaced only when Consultar_Articulos_Por_Asociar reports
                        ' True. If it reports False, pArticulos stays Nothing and the next check
                        ' rejects the call.
                        pArticulos = Cliente.Data
                    End If
                End If

                If pArticulos IsNot Nothing Then

                    ' The articles travel through Data, because Insertar_Articulos_Asociados
                    ' receives only the pricing values.
                    Cupon.Data = pArticulos

                    If Not Cupon.Insertar_Articulos_Asociados(pDescuento, pPorcentaje, pMonto, pPiezasBase, pPiezasNoCobrar) Then
                        lResp = Me.GenereDSError(Cupon.MSG_Error)
                    Else
                        lResp = Cupon.Articulos_Ya_Asociados
                    End If

                Else
                    ' Reached when the caller passed Nothing and the TClienteFrecuente lookup did
                    ' not fill pArticulos.
                    lResp = Me.GenereDSError("No existen Artículos")
                End If
            Else
                lResp = Me.GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            lResp = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lResp
    End Function

    ''' <summary>
    ''' Follows the same Data-or-GenereDSError pattern as the location query, with pParam passed
    ''' straight to Consultar_Articulos_Asociados.
    ''' </summary>
    Public Function Promocion_Cupon_Consulta_Articulos_Asociados(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim lresp As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Promoc As New TPromocionCupon(_Transaccion.Conexion)
                If Promoc.Consultar_Articulos_Asociados(pParam) Then
                    lresp = Promoc.Data
                Else
                    lresp = GenereDSError(Promoc.MSG_Error)
                End If
            Else
                lresp = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            lresp = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lresp
    End Function

    ''' <summary>
    ''' The record goes straight to Actualizar_Datos_Articulos_Asociados, and no key fields are set
    ''' on Col first.
    ''' </summary>
    Public Function Promocion_Cupon_Actualizar_Datos_Articulos_Asociados(ByVal pConexion As String, ByVal pDatos As TRegPromoCuponArticulo) As String
        Dim lresp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Promoc As New TPromocionCupon(_Transaccion.Conexion)
                If Not Promoc.Actualizar_Datos_Articulos_Asociados(pDatos) Then
                    lresp = Promoc.MSG_Error
                End If
            Else
                lresp = "Conexión inválida"
            End If
        Catch ex As Exception
            lresp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lresp
    End Function

    ''' <summary>
    ''' Adds a single article record to a promotion. Empty string on success, otherwise MSG_Error or
    ''' the exception text.
    ''' </summary>
    Public Function Promocion_Cupon_Agregar_Articulo_Especifico(ByVal pConexion As String, ByVal pDato As TRegPromoCuponArticulo) As String
        Dim lresp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Promoc As New TPromocionCupon(_Transaccion.Conexion)
                If Not Promoc.Agregar_Articulo_Especifico_Promocion(pDato) Then
                    lresp = Promoc.MSG_Error
                End If
            Else
                lresp = "Conexión inválida"
            End If
        Catch ex As Exception
            lresp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lresp
    End Function

    ''' <summary>
    ''' The promotion key is placed on Col first, and then the article key is passed as a String
    ''' argument, unlike the Integer company and promotion keys.
    ''' </summary>
    Public Function Promocion_Cupon_Quitar_Articulo_Especifico(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim lresp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Promoc As New TPromocionCupon(_Transaccion.Conexion)
                Promoc.Col.Emp_Id = pEmp_Id
                Promoc.Col.Promocion_Cupon_Id = pPromocion_Id
                If Not Promoc.Quitar_Articulo_Especifico_Promocion(pArticulo_Id) Then
                    lresp = Promoc.MSG_Error
                End If
            Else
                lresp = "Conexión inválida"
            End If
        Catch ex As Exception
            lresp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lresp
    End Function

    ''' <summary>
    ''' Same insert contract as Promocion_Cupon_Insert, but through TPromoCupoArticulo, and the
    ''' returned ID is Col.Promocion_Id read after Insert.
    ''' </summary>
    Public Function PromocionCupoArticulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegPromoCuponArticulo) As String

        Dim lResp As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Oficina As New WELVAVEX.Catalogos.TPromoCupoArticulo(Me._Transaccion.Conexion)
                Oficina.Col = pDatos

                If Not Oficina.Insert() Then
                    lResp = Oficina.MSG_Error
                Else
                    lResp = "ID:" & Oficina.Col.Promocion_Id
                End If
            Else
                lResp = "Conexion invalid!"
            End If
        Catch ex As Exception
            lResp = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' Deletes by Emp_Id and Promocion_Id set on Col. Empty string on success, otherwise the error
    ''' message.
    ''' </summary>
    Public Function PromocionCupoArticulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromo_Id As Integer) As String
        Dim lresp As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Promoc As New TPromoCupoArticulo(_Transaccion.Conexion)
                Promoc.Col.Emp_Id = pEmp_Id
                Promoc.Col.Promocion_Id = pPromo_Id
                If Not Promoc.Remove() Then
                    lresp = Promoc.MSG_Error
                End If
            Else
                lresp = "Conexion invalid!"
            End If
        Catch ex As Exception
            lresp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lresp
    End Function

    ''' <summary>
    ''' Col is loaded with the key before ListKey and returned only when ListKey reports True.
    ''' Otherwise the result is Nothing.
    ''' </summary>
    Public Function PromocionCuponArticulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromoCupo_Id As Integer) As TRegPromoCuponArticulo
        Dim lResp As TRegPromoCuponArticulo = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Lista As New WELVAVEX.Catalogos.TPromoCupoArticulo(Me._Transaccion.Conexion)
                Lista.Col.Emp_Id = pEmp_Id
                Lista.Col.Promocion_Id = pPromoCupo_Id
                If Lista.ListKey Then
                    lResp = Lista.Col
                End If
            End If
        Catch ex As Exception
            lResp = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' Lista takes no arguments, so the company and promotion filter must be placed on Col before
    ''' the call.
    ''' </summary>
    Public Function PromocionCuponArticulo_Lista(ByVal pConexion As String, ByVal pEmpresa_Id As Integer, ByVal pPromo_Id As Integer) As List(Of TRegPromoCuponArticulo)
        Dim lResp As List(Of TRegPromoCuponArticulo) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Coleccion As New TPromoCupoArticulo(Me._Transaccion.Conexion)
                Coleccion.Col.Emp_Id = pEmpresa_Id
                Coleccion.Col.Promocion_Id = pPromo_Id

                lResp = Coleccion.Lista()
            End If
        Catch ex As Exception
            lResp = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return lResp
    End Function

    ''' <summary>
    ''' The caller's DataSet is handed to TFactura through Data before
    ''' Inserta_Documentos_Entregados, because that call takes no arguments. An empty string means
    ''' success.
    ''' </summary>
    Public Function Inserta_Documentos_Entregados(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim lResp As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Cls As New WELVAVEX.Facturacion.TFactura(Me._Transaccion.Conexion, False)
                Cls.Data = pDatos
                If Not Cls.Inserta_Documentos_Entregados Then
                    lResp = Cls.MSG_Error
                End If

            Else
                lResp = "Conexión inválida"
            End If
        Catch ex As Exception
            lResp = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return lResp
    End Function

End Class
