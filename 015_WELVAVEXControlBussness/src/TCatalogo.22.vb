' Provides entry points for sales-discount detail tables (branch, department, category, supplier,
' article, excluded article, card) and for promotion rules. Every method follows the same steps:
' it validates the connection key, builds a WELVAVEX.Catalogos table object on
' Me._Transaccion.Conexion, loads key or record fields into its Col, and runs one table operation.
' Reads return records, or Nothing when anything goes wrong. Writes return a status string: empty
' or "ID:" text on success, otherwise the table's MSG_Error, the exception message, or an
' invalid-connection text. The Finally block of each method closes the shared connection, so no
' method leaves it open for the next call.
Imports WELVAVEX.AccesoTablas

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "NO DEBEN EXISTIR"

    ''' <summary>
    ''' Lists branch rows for the discount id pParam.Id through Lista_Descuento, which also receives
    ''' the whole filter. Unlike the other list methods, it sets no company id on Col. A rejected
    ''' connection and a caught exception both give Nothing, so the return value alone cannot tell
    ''' them apart.
    ''' </summary>
    Public Function DescuentoSucursal_List(pConexion As String, pParam As ParamFilter) As List(Of TRegDescVenta_Sucursal)
        Dim mRes As List(Of TRegDescVenta_Sucursal) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim ds As New WELVAVEX.Catalogos.TDescVentaSucursal(Me._Transaccion.Conexion)
                ds.Col.Descuento_ID = pParam.Id

                mRes = ds.Lista_Descuento(pParam)

            End If
        Catch ex As Exception
            ' The exception is discarded here, so the caller only ever sees Nothing and gets no
            ' error text.
            mRes = Nothing
        Finally

            ' Finally runs on every exit path, including when ValidarConexion returned False, so
            ' the close happens even when no table object was built.
            Me._Transaccion.Conexion.Close()
        End Try

        Return mRes
    End Function

    ''' <summary>
    ''' Saves a whole DataSet of branch rows for one company and discount, passing pEsCedi through
    ''' to Save. Success is an empty string. Any other value is the table's MSG_Error, the exception
    ''' text, or "Conexión inválida".
    ''' </summary>
    Public Function DescuentoSucursal_Save(pConexion As String, pData As DataSet, pEmp_Id As Integer, pDescuento_Id As Integer, pEsCedi As Boolean) As String
        Dim mRes As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescVentaSucursal(Me._Transaccion.Conexion)
                ' Data, Emp_ID and Descuento_ID are all set on the table before Save, because Save
                ' itself is handed only the pEsCedi flag.
                mTable.Data = pData
                mTable.Col.Emp_ID = pEmp_Id
                mTable.Col.Descuento_ID = pDescuento_Id
                If Not mTable.Save(pEsCedi) Then
                    mRes = mTable.MSG_Error
                Else
                    'Positivo
                End If
            Else
                ' The invalid-connection text is not the same across methods: "Conexión inválida",
                ' "Conexion invalid!" and "Conexión inválida!" all occur. Callers should not match
                ' one exact message.
                mRes = "Conexión inválida"
            End If
        Catch ex As Exception
            ' A thrown exception is reported through the return value as ex.Message and is not
            ' rethrown.
            mRes = ex.Message

        Finally

            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

#End Region

#Region "Descuentos"
#Region "Departamento"
    ''' <summary>
    ''' Lists department rows of one discount. The company comes from pParam.Empresa and the
    ''' discount id from pParam.Id, and pParam is also passed to Lista. Returns Nothing on a
    ''' rejected connection or any exception.
    ''' </summary>
    Public Function DescuentoDepartamento_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegDescuentoVentaDepto)
        Dim mRes As List(Of TRegDescuentoVentaDepto) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaDepartamento(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pParam.Empresa
                mTable.Col.Descuento_Id = pParam.Id
                mRes = mTable.Lista(pParam)
            End If
        Catch ex As Exception
            mRes = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Inserts one department row from pDatos. Success is reported as "ID:" followed by
    ''' Col.Descuento_Id as read after Insert; for example, Descuento_Id 15 gives "ID:15". An empty
    ''' string is not the success value here. Failure returns MSG_Error or the exception text, and a
    ''' rejected connection returns "Conexion invalid!".
    ''' </summary>
    Public Function DescuentoVentaDepartamento_Insert(pConexion As String, pDatos As TRegDescuentoVentaDepto) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaDepartamento(Me._Transaccion.Conexion)

                ' Col takes pDatos as a whole, so the key fields as well as the data come from the
                ' caller's record. The delete methods, by contrast, set each key field one by one.
                mTable.Col = pDatos

                If Not mTable.Insert() Then
                    mRes = mTable.MSG_Error
                Else
                    mRes = "ID:" & mTable.Col.Descuento_Id
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Removes one department from a discount. The row is identified by Emp_Id, Descuento_Id and
    ''' Depto_Id, all set on Col before Remove. Success is an empty string.
    ''' </summary>
    Public Function DescuentoVentaDepartamento_Delete(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer, pDepto_Id As Integer) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaDepartamento(Me._Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Descuento_Id = pDescuento_Id
                mTable.Col.Depto_Id = pDepto_Id

                If Not mTable.Remove() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexión inválida"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
#End Region

#Region "Categorias"

    ''' <summary>
    ''' Same steps as the department list: company and discount id come from pParam.Empresa and
    ''' pParam.Id, and pParam is also handed to Lista.
    ''' </summary>
    Public Function DescuentoCategoria_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegDescuentoVentaCategoria)
        Dim mRes As List(Of TRegDescuentoVentaCategoria) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaCategoria(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pParam.Empresa
                mTable.Col.Descuento_Id = pParam.Id
                mRes = mTable.Lista(pParam)
            End If
        Catch ex As Exception
            mRes = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Inserts one category row. Returns "ID:" plus Col.Descuento_Id on success, and the table or
    ''' exception message on failure.
    ''' </summary>
    Public Function DescuentoVentaCategoria_Insert(pConexion As String, pDatos As TRegDescuentoVentaCategoria) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaCategoria(Me._Transaccion.Conexion)

                mTable.Col = pDatos

                If Not mTable.Insert() Then
                    mRes = mTable.MSG_Error
                Else
                    mRes = "ID:" & mTable.Col.Descuento_Id
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Modifies a category row from pDatos. Unlike the insert, it returns an empty string on
    ''' success rather than "ID:" text, so callers of the two need different success checks.
    ''' </summary>
    Public Function DescuentoVentaCategoria_Modificar(pConexion As String, pDatos As TRegDescuentoVentaCategoria) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaCategoria(Me._Transaccion.Conexion)

                mTable.Col = pDatos

                If Not mTable.Modify() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Category rows are deleted by Consecutivo, not by a category id. Only Descuento_Id and
    ''' Consecutivo are read from pDatos, the company comes from pEmp_Id, and every other field of
    ''' pDatos is ignored.
    ''' </summary>
    Public Function DescuentoVentaCategoria_Delete(pConexion As String, pEmp_Id As Integer, pDatos As TRegDescuentoVentaCategoria) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaCategoria(Me._Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Descuento_Id = pDatos.Descuento_Id
                mTable.Col.Consecutivo = pDatos.Consecutivo

                If Not mTable.Remove() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexión inválida"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

#End Region

#Region "Proveedor"
    ''' <summary>
    ''' Lists supplier rows for pParam.Empresa and pParam.Id, with pParam also passed to Lista.
    ''' Returns Nothing on a rejected connection or an exception.
    ''' </summary>
    Public Function DescuentoProveedor_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegDescuentoVentaProveedor)
        Dim mRes As List(Of TRegDescuentoVentaProveedor) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaProveedor(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pParam.Empresa
                mTable.Col.Descuento_Id = pParam.Id
                mRes = mTable.Lista(pParam)
            End If
        Catch ex As Exception
            mRes = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Inserts one supplier row. The success text is "ID:" plus Col.Descuento_Id as read after
    ''' Insert.
    ''' </summary>
    Public Function DescuentoVentaProveedor_Insert(pConexion As String, pDatos As TRegDescuentoVentaProveedor) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaProveedor(Me._Transaccion.Conexion)

                mTable.Col = pDatos

                If Not mTable.Insert() Then
                    mRes = mTable.MSG_Error
                Else
                    mRes = "ID:" & mTable.Col.Descuento_Id
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Removes one supplier from a discount by company, discount and supplier id. Success is an
    ''' empty string.
    ''' </summary>
    Public Function DescuentoVentaProveedor_Delete(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer, pProveedor_Id As Integer) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaProveedor(Me._Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Descuento_Id = pDescuento_Id
                mTable.Col.Proveedor_Id = pProveedor_Id

                If Not mTable.Remove() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexión inválida"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

#End Region

#Region "Articulo Excluido"

    ''' <summary>
    ''' Lista is called here with no argument, unlike the department, category, supplier and card
    ''' lists. Only the Emp_Id and Descuento_Id set on Col narrow the result, and the rest of pParam
    ''' is unused.
    ''' </summary>
    Public Function DescuentoArticuloExcluido_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegDescuentoVentaArticuloExcluido)
        Dim mRes As List(Of TRegDescuentoVentaArticuloExcluido) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaArticuloExcluido(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pParam.Empresa
                mTable.Col.Descuento_Id = pParam.Id
                mRes = mTable.Lista()
            End If
        Catch ex As Exception
            mRes = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Inserts one excluded-article row and reports "ID:" plus Col.Descuento_Id on success.
    ''' </summary>
    Public Function DescuentoVentaArticuloExcluido_Insert(pConexion As String, pDatos As TRegDescuentoVentaArticuloExcluido) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaArticuloExcluido(Me._Transaccion.Conexion)

                mTable.Col = pDatos

                If Not mTable.Insert() Then
                    mRes = mTable.MSG_Error
                Else
                    mRes = "ID:" & mTable.Col.Descuento_Id
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' The article key pArticulo_Id is a String, while departments, suppliers and cards use Integer
    ''' keys. It is set on Col together with company and discount id before Remove.
    ''' </summary>
    Public Function DescuentoVentaArticuloExcluido_Delete(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer, pArticulo_Id As String) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaArticuloExcluido(Me._Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Descuento_Id = pDescuento_Id
                mTable.Col.Articulo_Id = pArticulo_Id

                If Not mTable.Remove() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexión inválida"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

#End Region

#Region "Articulo"
    ''' <summary>
    ''' Lists article rows with the parameterless Lista. As for excluded articles, only Emp_Id and
    ''' Descuento_Id taken from pParam filter the result.
    ''' </summary>
    Public Function DescuentoArticulo_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegDescuentoVentaArticulo)
        Dim mRes As List(Of TRegDescuentoVentaArticulo) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaArticulo(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pParam.Empresa
                mTable.Col.Descuento_Id = pParam.Id
                mRes = mTable.Lista()
            End If
        Catch ex As Exception
            mRes = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Inserts one article row and returns "ID:" plus Col.Descuento_Id on success.
    ''' </summary>
    Public Function DescuentoVentaArticulo_Insert(pConexion As String, pDatos As TRegDescuentoVentaArticulo) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaArticulo(Me._Transaccion.Conexion)

                mTable.Col = pDatos

                If Not mTable.Insert() Then
                    mRes = mTable.MSG_Error
                Else
                    mRes = "ID:" & mTable.Col.Descuento_Id
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Modifies an article row from pDatos and returns an empty string on success, not an "ID:"
    ''' text.
    ''' </summary>
    Public Function DescuentoVentaArticulo_Modificar(pConexion As String, pDatos As TRegDescuentoVentaArticulo) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaArticulo(Me._Transaccion.Conexion)

                mTable.Col = pDatos

                If Not mTable.Modify() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Removes a single article from a discount, keyed by company, discount and the String article
    ''' id.
    ''' </summary>
    Public Function DescuentoVentaArticulo_Delete(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer, pArticulo_Id As String) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaArticulo(Me._Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Descuento_Id = pDescuento_Id
                mTable.Col.Articulo_Id = pArticulo_Id

                If Not mTable.Remove() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexión inválida"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Calls the table's Eliminar_Articulos_X_Descuento with only company and discount set on Col.
    ''' No article id is given, which is what separates this method from
    ''' DescuentoVentaArticulo_Delete. Success is an empty string.
    ''' </summary>
    Public Function Eliminar_Articulos_X_Descuento(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaArticulo(Me._Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Descuento_Id = pDescuento_Id

                If Not mTable.Eliminar_Articulos_X_Descuento() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexión inválida"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function


#End Region
#Region "Tarjeta"
    '===================================================================================================
    Public Function DescuentoTarjeta_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegDescuentoVentaTarjeta)
        ' Lists card rows for pParam.Empresa and pParam.Id, with pParam also passed to Lista.
        ' Returns Nothing on a rejected connection or an exception.
        Dim mRes As List(Of TRegDescuentoVentaTarjeta) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaTarjeta(Me._Transaccion.Conexion)
                mTable.Col.Emp_Id = pParam.Empresa
                mTable.Col.Descuento_Id = pParam.Id
                mRes = mTable.Lista(pParam)
            End If
        Catch ex As Exception
            mRes = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Inserts one card row and returns "ID:" plus Col.Descuento_Id on success.
    ''' </summary>
    Public Function DescuentoVentaTarjeta_Insert(pConexion As String, pDatos As TRegDescuentoVentaTarjeta) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaTarjeta(Me._Transaccion.Conexion)

                mTable.Col = pDatos

                If Not mTable.Insert() Then
                    mRes = mTable.MSG_Error
                Else
                    mRes = "ID:" & mTable.Col.Descuento_Id
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Unlike the category and article modifies, a successful card modify also returns "ID:" plus
    ''' Col.Descuento_Id. Its callers must therefore check for that prefix rather than for an empty
    ''' string.
    ''' </summary>
    Public Function DescuentoVentaTarjeta_Modificar(pConexion As String, pDatos As TRegDescuentoVentaTarjeta) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaTarjeta(Me._Transaccion.Conexion)

                mTable.Col = pDatos

                If Not mTable.Modify() Then
                    mRes = mTable.MSG_Error
                Else
                    mRes = "ID:" & mTable.Col.Descuento_Id
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
    ''' <summary>
    ''' Removes one card from a discount by company, discount and Tarjeta_Id. Success is an empty
    ''' string.
    ''' </summary>
    Public Function DescuentoVentaTarjeta_Delete(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer, pTarjeta_Id As Integer) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TDescuentoVentaTarjeta(Me._Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Descuento_Id = pDescuento_Id
                mTable.Col.Tarjeta_Id = pTarjeta_Id

                If Not mTable.Remove() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexión inválida"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function
#End Region

#End Region

#Region "Reglamentos"
    ''' <summary>
    ''' Inserts a promotion rule from pDatos. Success is an empty string, with no "ID:" text as the
    ''' discount inserts give.
    ''' </summary>
    Function Reglamento_Insert(pConexion As String, pDatos As TRegReglamentoPromocion) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TReglamentoPromocion(Me._Transaccion.Conexion)

                mTable.Col = pDatos

                If Not mTable.Insert() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Modifies the rule described by pDatos, keys included, and returns an empty string on
    ''' success.
    ''' </summary>
    Function Reglamento_Update(pConexion As String, pDatos As TRegReglamentoPromocion) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TReglamentoPromocion(Me._Transaccion.Conexion)

                mTable.Col = pDatos

                If Not mTable.Modify() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexion invalid!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Deletes a rule keyed by company and Regla_Id. The parameters come company first, the reverse
    ''' of the order in Reglamento_SubirNivel and Reglamento_BajarNivel.
    ''' </summary>
    Function Reglamento_Delete(pConexion As String, pEmp_Id As Integer, pRegla_Id As Integer) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TReglamentoPromocion(Me._Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Regla_Id = pRegla_Id

                If Not mTable.Remove() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexión inválida"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Loads one rule by key, storing pPromocion_Id into Regla_Id. The loaded Col is returned only
    ''' when ListKey reports True. A rule not found, a rejected connection and an exception all
    ''' return Nothing.
    ''' </summary>
    Function Reglamento_ListKey(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer) As TRegReglamentoPromocion
        Dim mRes As TRegReglamentoPromocion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTable As New WELVAVEX.Catalogos.TReglamentoPromocion(Me._Transaccion.Conexion)

                mTable.Col.Emp_Id = pEmp_Id
                mTable.Col.Regla_Id = pPromocion_Id

                ' Col is handed back only after ListKey has filled it. Reading it without this
                ' check would return just the two key values set above.
                If mTable.ListKey Then
                    mRes = mTable.Col
                End If
            End If
        Catch ex As Exception
            mRes = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return mRes
    End Function

    ''' <summary>
    ''' Calls Subir_Nivel for the rule pRegla_Id within company pEmpresa. The rule id comes first
    ''' here, whereas Reglamento_Delete takes the company first, so positional callers must watch
    ''' the order. Returns an empty string on success; otherwise MSG_Error, the exception message,
    ''' or "Conexión inválida!".
    ''' </summary>
    Function Reglamento_SubirNivel(pConexion As String, pRegla_Id As Integer, pEmpresa As Integer) As String
        Dim mRes As String = String.Empty

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim mTable As New WELVAVEX.Catalogos.TReglamentoPromocion(Me._Transaccion.Conexion)
                mTable.Col.Regla_Id = pRegla_Id
                mTable.Col.Emp_Id = pEmpresa

                If Not mTable.Subir_Nivel() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return mRes
    End Function

    ''' <summary>
    ''' Mirrors Reglamento_SubirNivel, calling Bajar_Nivel with the same key setup, the same
    ''' parameter order and the same result strings.
    ''' </summary>
    Function Reglamento_BajarNivel(pConexion As String, pRegla_Id As Integer, pEmpresa As Integer) As String
        Dim mRes As String = String.Empty

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim mTable As New WELVAVEX.Catalogos.TReglamentoPromocion(Me._Transaccion.Conexion)
                mTable.Col.Regla_Id = pRegla_Id
                mTable.Col.Emp_Id = pEmpresa

                If Not mTable.Bajar_Nivel() Then
                    mRes = mTable.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If

        Catch ex As Exception
            mRes = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return mRes
    End Function


#End Region

End Class
