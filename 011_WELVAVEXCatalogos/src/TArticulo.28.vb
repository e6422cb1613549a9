' Provides data operations for an article, all run on the connection of the shared `_Transaccion`.
' They insert a daily sales statistics row, push changes to the active and sales-active flags into
' the branch, warehouse, purchase and supplier tables, keep the variation fields of `Articulo` and
' `Articulo_Info` in step, fetch the next variation counter, and compute a UPC check digit. Each
' method reads its keys from `_Cols`. Failures return False, or -1 for the counter, and leave the
' message in `_MsgError`. Updates that have already executed are not undone inside these methods,
' except for the rollback in the counter fetch.
Option Strict Off
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient
Imports WELVAVEX.Torverix
Imports WELVAVEX.MENSAJES

Partial Public Class TArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "Atributos"

#End Region
#Region "Metodos Privados"

    ''' <summary>
    ''' Copies one prepared statistics row into `Estadistica_Vta_Dia_Articulo`, mapping each source
    ''' column to its `Estadistica_` column. `pDr` must contain every column named below; a missing
    ''' name makes `DataRow.Item` throw, which the Catch turns into a logged message and a False
    ''' result.
    ''' </summary>
    Private Function Insertar_Registro_Estadisticas_Venta_Diaria(ByVal pDr As DataRow) As Boolean

        Try

            Dim mInsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            mInsert.Table = "Estadistica_Vta_Dia_Articulo"

            mInsert.Into("Emp_Id", New TValue(pDr.Item("Empresa")))
            mInsert.Into("Fecha_Id", New TValue(pDr.Item("Fecha")))
            mInsert.Into("Suc_Id", New TValue(pDr.Item("Sucursal")))
            mInsert.Into("Bodega_Id", New TValue(pDr.Item("Bodega")))
            mInsert.Into("Articulo_Id", New TValue(pDr.Item("Articulo")))

            mInsert.Into("Estadistica_Cantidad_Lineas", New TValue(pDr.Item("Cantidad")))
            mInsert.Into("Estadistica_Costo", New TValue(pDr.Item("Costo")))
            mInsert.Into("Estadistica_Precio", New TValue(pDr.Item("Precio")))
            mInsert.Into("Estadistica_Precio_Exento", New TValue(pDr.Item("Precio_Exento")))
            mInsert.Into("Estadistica_Precio_Gravado", New TValue(pDr.Item("Precio_Gravado")))
            mInsert.Into("Estadistica_Descuento", New TValue(pDr.Item("Descuento")))
            mInsert.Into("Estadistica_Impuesto", New TValue(pDr.Item("Impuesto")))
            mInsert.Into("Estadistica_Vta_Perdida", New TValue(pDr.Item("Vta_Perdida")))
            mInsert.Into("Estadistica_Utilidad_Promedio", New TValue(pDr.Item("Util_Promedio")))
            mInsert.Into("Estadistica_Contado", New TValue(pDr.Item("Contado")))
            mInsert.Into("Estadistica_Creditos", New TValue(pDr.Item("Credito")))

            mInsert.Into("Estadistica_Reintegros", New TValue(pDr.Item("Reintegros")))
            mInsert.Into("Estadistica_Devoluciones", New TValue(pDr.Item("Devoluciones")))
            mInsert.Into("Estadistica_Notas_Credito", New TValue(pDr.Item("Notas_Credito")))
            mInsert.Into("Estadistica_Apartados", New TValue(pDr.Item("Apartados")))
            mInsert.Into("Estadistica_Cant_Devueltos", New TValue(pDr.Item("Cant_Devueltos")))
            mInsert.Into("Estadistica_Costo_Dolar", New TValue(pDr.Item("Costo_Dolar")))

            ' The update stamp comes from the local clock at insert time, not from the row.
            mInsert.Into("Estadistica_Fec_Ult_Actualizacion", New TValue(Now))

            ' Expense is not read from the row; every inserted statistics row starts with 0.
            mInsert.Into("Estadistica_Gasto", New TValue(0))

            If mInsert.Execute Then
                Return True
            Else
                ' The builder's error is both logged through `Save_Msg` and kept in `_MsgError` so
                ' the caller can show it.
                Save_Msg(Me, mInsert.MSG_Error, "Insert")
                _MsgError = mInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Cambio de valor del estado
    ''' </summary>
    Private Function ModificarEstado() As Boolean
        Try

            ' Reads the flags currently stored in `Articulo`, so only flags that differ from
            ' `_Cols` are propagated. Each block below runs on its own, and both run when both
            ' flags changed.
            Dim mQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            mQuery.Selected("Articulo_Activo")
            mQuery.Selected("Articulo_Activo_Venta")
            mQuery.From("Articulo")
            mQuery.Where("Emp_Id", , _Cols.Emp_Id)
            mQuery.Where("Articulo_Id", , _Cols.Articulo_Id)

            If mQuery.Open Then

                ' An article with no row in `Articulo` is treated as success with nothing changed.
                If mQuery.RowCount > 0 Then

                    Dim mUpdate As New TUpdate(_Transaccion.Conexion)

                    ' The sales-active flag changed. It is written to every branch row of the
                    ' article, then copied as availability to supplier links, but only for
                    ' suppliers listed for the company in `Proveedor_Cedi_x_Cadena`.
                    If mQuery.Data.Rows(0).Item("Articulo_Activo_Venta") <> _Cols.Activo_Venta Then

                        ' The same `TUpdate` object is reused for every statement, so `Clear`
                        ' comes first to drop the table, values and conditions of the previous
                        ' one.
                        mUpdate.Clear()
                        mUpdate.Table = "Articulo_x_Sucursal"

                        mUpdate.SetValue("AxS_Activo_Venta", New TValue(_Cols.Activo_Venta))
                        mUpdate.SetValue("AxS_Fec_Actualizacion", New TValue(Now))

                        mUpdate.Where("Emp_Id", , _Cols.Emp_Id)
                        mUpdate.Where("Articulo_Id", , _Cols.Articulo_Id)
                        If Not mUpdate.Execute Then
                            _MsgError = mUpdate.MSG_Error
                            Return False
                        End If

                        ' This query is never opened here. It is handed to the updates as the
                        ' joined source aliased `B`, and `Distinct` keeps one row per company and
                        ' supplier pair.
                        Dim mQUeryProveedores As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

                        mQUeryProveedores.Distinct = True

                        mQUeryProveedores.Selected("Emp_Id")
                        mQUeryProveedores.Selected("Prov_Id")

                        mQUeryProveedores.From("Proveedor_Cedi_x_Cadena")
                        mQUeryProveedores.Where("Emp_Id", , _Cols.Emp_Id)

                        mUpdate.Clear()
                        mUpdate.Table = "Articulo_x_Proveedor"

                        mUpdate.SetValue("Prov_Disponible", New TValue(_Cols.Activo_Venta))

                        mUpdate.From("Articulo_x_Proveedor", "A")
                        mUpdate.From(mQUeryProveedores, "B")

                        ' These conditions join the link table `A` to the supplier list `B` on
                        ' company and supplier. Only links of listed suppliers for this article
                        ' get the new availability.
                        mUpdate.Where(New TField("A", "Emp_Id"), New TField("B", "Emp_Id"))
                        mUpdate.Where(New TField("A", "Prov_Id"), New TField("B", "Prov_Id"))
                        mUpdate.Where("A", "Articulo_Id", , _Cols.Articulo_Id)

                        If Not mUpdate.Execute Then
                            _MsgError = mUpdate.MSG_Error
                            Return False
                        End If

                        mUpdate.Clear()
                        ' The same supplier filter is applied to the agency-level supplier links.
                        mUpdate.Table = "Articulo_x_Proveedor_Agencia"

                        mUpdate.SetValue("AxPA_Disponible", New TValue(_Cols.Activo_Venta))

                        mUpdate.From("Articulo_x_Proveedor_Agencia", "A")
                        mUpdate.From(mQUeryProveedores, "B")

                        mUpdate.Where(New TField("A", "Emp_Id"), New TField("B", "Emp_Id"))
                        mUpdate.Where(New TField("A", "Prov_Id"), New TField("B", "Prov_Id"))
                        mUpdate.Where("A", "Articulo_Id", , _Cols.Articulo_Id)

                        If Not mUpdate.Execute Then
                            _MsgError = mUpdate.MSG_Error
                            Return False
                        End If

                    End If

                    ' The active flag changed. It is written to the branch, warehouse and purchase
                    ' rows of the article, each with its own update date. If both flags changed,
                    ' `Articulo_x_Sucursal` is updated twice, once per flag.
                    If mQuery.Data.Rows(0).Item("Articulo_Activo") <> _Cols.Activo Then

                        mUpdate.Clear()
                        mUpdate.Table = "Articulo_x_Sucursal"

                        mUpdate.SetValue("AxS_Activo", New TValue(_Cols.Activo))
                        mUpdate.SetValue("AxS_Fec_Actualizacion", New TValue(Now))

                        mUpdate.Where("Emp_Id", , _Cols.Emp_Id)
                        mUpdate.Where("Articulo_Id", , _Cols.Articulo_Id)

                        ' Any failing statement returns False at once, and the statements before
                        ' it have already executed on the transaction connection.
                        If Not mUpdate.Execute Then
                            _MsgError = mUpdate.MSG_Error
                            Return False
                        End If

                        mUpdate.Clear()
                        mUpdate.Table = "Articulo_x_Bodega"

                        mUpdate.SetValue("AxB_Activo", New TValue(_Cols.Activo))
                        mUpdate.SetValue("AxB_Fec_Actualizacion", New TValue(Now))

                        mUpdate.Where("Emp_Id", , _Cols.Emp_Id)
                        mUpdate.Where("Articulo_Id", , _Cols.Articulo_Id)

                        If Not mUpdate.Execute Then
                            _MsgError = mUpdate.MSG_Error
                            Return False
                        End If

                        mUpdate.Clear()
                        mUpdate.Table = "Articulo_x_Compra"

                        mUpdate.SetValue("AxC_Activo", New TValue(_Cols.Activo))
                        mUpdate.SetValue("AxC_Fec_Actualizacion", New TValue(Now))

                        mUpdate.Where("Emp_Id", , _Cols.Emp_Id)
                        mUpdate.Where("Articulo_Id", , _Cols.Articulo_Id)

                        If Not mUpdate.Execute Then
                            _MsgError = mUpdate.MSG_Error
                            Return False
                        End If

                    End If

                    Return True

                Else
                    Return True
                End If

            Else
                _MsgError = mQuery.MSG_Error
                Return False
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function


#End Region

#Region "Metodos Públicos"

    Private Function ModificarArticuloVariacion() As Boolean
        ' Writes `_Cols.Variable_Conjunto` to one article in both `Articulo` and `Articulo_Info`.
        ' Both statements are built first. `Articulo_Info` is executed only after `Articulo`
        ' succeeds, and `_MsgError` names whichever one failed.
        Try
            Dim mUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim _MonedaCambio As New TMonedaCambio(_Transaccion.Conexion)

            mUpdate.Table = "Articulo"

            mUpdate.SetValue("Articulo_Variable_Conjunto", New TValue(_Cols.Variable_Conjunto))

            mUpdate.Where("Emp_Id", , New TValue(_Cols.Emp_Id))
            mUpdate.Where("Articulo_Id", , New TValue(_Cols.Articulo_Id))

            Dim mUpdate1 As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            mUpdate1.Table = "Articulo_Info"

            mUpdate1.SetValue("Articulo_Variable_Conjunto", New TValue(_Cols.Variable_Conjunto))

            mUpdate1.Where("Emp_Id", , New TValue(_Cols.Emp_Id))
            mUpdate1.Where("Articulo_Id", , New TValue(_Cols.Articulo_Id))

            If mUpdate.Execute Then
                If (mUpdate1.Execute) Then

                    Return True
                Else
                    _MsgError = mUpdate1.MSG_Error

                    Return False

                End If


            Else
                _MsgError = mUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Private Function ModificarConsecutivoVariacion() As Boolean
        ' Sets the consecutive for a whole variation group. The filter is company plus
        ' `Articulo_Variable_Conjunto`, not the article id, so every article sharing
        ' `_Cols.Variable_Conjunto` receives the same value.
        Try
            Dim mUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim _MonedaCambio As New TMonedaCambio(_Transaccion.Conexion)

            mUpdate.Table = "Articulo"

            mUpdate.SetValue("Articulo_Variable_Consecutivo", New TValue(_Cols.Consecutivo))

            mUpdate.Where("Emp_Id", , New TValue(_Cols.Emp_Id))
            mUpdate.Where("Articulo_Variable_Conjunto", , New TValue(_Cols.Variable_Conjunto))

            Dim mUpdate1 As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            mUpdate1.Table = "Articulo_Info"

            ' `Articulo_Info` receives the consecutive as text through `ToString`, while
            ' `Articulo` receives the value as held in `_Cols`.
            mUpdate1.SetValue("Articulo_Variable_Consecutivo", New TValue(_Cols.Consecutivo.ToString))

            mUpdate1.Where("Emp_Id", , New TValue(_Cols.Emp_Id))
            mUpdate1.Where("Articulo_Variable_Conjunto", , New TValue(_Cols.Variable_Conjunto))

            If mUpdate.Execute Then
                If (mUpdate1.Execute) Then

                    Return True
                Else
                    _MsgError = mUpdate1.MSG_Error

                    Return False

                End If


            Else
                _MsgError = mUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function ModificarArticuloVariable(ByVal pArticuloVariable As String) As Boolean
        ' Marks one article with the variable flag from `_Cols.Variable` and attaches it to the
        ' group passed in `pArticuloVariable`. Both tables are written in the same order and with
        ' the same failure handling as the other variation updates.
        Try
            Dim mUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim _MonedaCambio As New TMonedaCambio(_Transaccion.Conexion)

            mUpdate.Table = "Articulo"

            mUpdate.SetValue("Articulo_Variable", New TValue(_Cols.Variable))
            mUpdate.SetValue("Articulo_Variable_Conjunto", New TValue(pArticuloVariable))

            mUpdate.Where("Emp_Id", , New TValue(_Cols.Emp_Id))
            mUpdate.Where("Articulo_Id", , New TValue(_Cols.Articulo_Id))

            Dim mUpdate1 As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            mUpdate1.Table = "Articulo_Info"

            mUpdate1.SetValue("Articulo_Variable", New TValue(_Cols.Variable))
            mUpdate1.SetValue("Articulo_Variable_Conjunto", New TValue(pArticuloVariable))

            mUpdate1.Where("Emp_Id", , New TValue(_Cols.Emp_Id))
            mUpdate1.Where("Articulo_Id", , New TValue(_Cols.Articulo_Id))

            If mUpdate.Execute Then
                If (mUpdate1.Execute) Then

                    Return True
                Else
                    _MsgError = mUpdate1.MSG_Error

                    Return False

                End If


            Else
                _MsgError = mUpdate.MSG_Error

                Return False

            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#Region "Verificando que sea UPC"
    Private Function ContadorVariaciones_Sig(ByVal pEmpresa As Integer) As Integer
        ' Gets the next variation counter for a company from `CU_Contador_Control`, using the key
        ' "VARIACION", and returns the `Valor` column of the first result row.
        Try
            Dim pError As Boolean = False
            Dim mStProcedure As New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)

            mStProcedure.ResultData = True
            mStProcedure.SpName = "CU_Contador_Control"

            mStProcedure.Param(New TValue(pEmpresa))
            mStProcedure.Param(New TValue("VARIACION"))

            ' A failed call is turned into an exception so that it reaches the single error path
            ' below.
            If Not mStProcedure.Execute() Then
                Throw New Exception(mStProcedure.MSG_Error)
            End If
            mStProcedure.Data.TableName = "Cosecutivo"

            ' The result table is renamed and kept in `_Data`. If `_Data` already holds a table
            ' with that name, `Tables.Add` throws and the method takes the failure path.
            _Data.Tables.Add(mStProcedure.Data)
            ' An empty result makes `Rows(0)` throw, which also ends in -1.
            Return CInt(mStProcedure.Data.Rows(0).Item("Valor"))
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Any failure rolls back the shared transaction before returning -1. A caller must
            ' check for -1 and not keep writing through `_Transaccion`.
            _Transaccion.RollBack()
            Return (-1)
        End Try
    End Function

    ''' <summary>
    ''' Computes a UPC-A check digit for the first eleven characters and leaves the eleven
    ''' characters plus that digit in `_Codigo_Validador`. It returns True whenever the length is
    ''' accepted and those characters are digits. A twelfth character, if present, is never read. A
    ''' null code throws on `Length`, and a non-digit throws in `CInt`; both are caught and return
    ''' False.
    ''' </summary>
    Public Function Validar_Codigo_UPC(ByVal pCodigo As String) As Boolean

        Try

            Dim mTotal1 As Integer = 0

            'validacion
            '1.- validar longitud 11 - validador
            '2.- invertir impares positivo 1ro, 3ro, etc. x3
            '3.- invertir pares positivos 2do, 4to, etc. x1
            '4.- sumar resultados de (2) y (3)
            '5.- divide entre 10
            '6.- el residuo se resta a 10 validador = 10 - 6
            '7.- validador = 0 cuando 6 = 10

            If pCodigo.Length < 11 Or pCodigo.Length > 12 Then
                _MsgError = "El código de barra no es válido, no cumple con las dimensiones de un UPC."
                Return False
            Else
                _Codigo_Validador = pCodigo.Substring(0, 11)
            End If

            ' `contador` counts UPC positions from 1, so `pCodigo(contador - 1)` is the zero-based
            ' character. Odd positions are summed first so that only their total is tripled.
            For contador As Integer = 1 To 11

                If contador Mod 2 = 1 Then
                    mTotal1 = mTotal1 + CInt(pCodigo(contador - 1).ToString)
                End If

            Next

            ' Example with 03600029145: the odd positions hold 0,6,0,2,1,5, which sum to 14, and
            ' 14 × 3 = 42.
            mTotal1 = mTotal1 * 3

            ' Continuing the example, the even positions hold 3,0,0,9,4, which sum to 16, giving a
            ' total of 58.
            For contador As Integer = 1 To 11

                If contador Mod 2 = 0 Then
                    mTotal1 = mTotal1 + CInt(pCodigo(contador - 1).ToString)
                End If

            Next

            ' The remainder 8 gives 10 - 8 = 2, so `_Codigo_Validador` becomes 036000291452.
            mTotal1 = mTotal1 Mod 10
            mTotal1 = 10 - mTotal1
            ' A total that is already a multiple of ten gives 10 - 0 = 10, which must be written
            ' as the single digit 0.
            _Codigo_Validador = _Codigo_Validador & IIf(mTotal1 = 10, 0, mTotal1)

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

#End Region
#End Region

End Class
