' Manages an article's per-warehouse stock record and the rows that go with it. Private helpers
' insert a branch price row into Articulo_X_Sucursal, insert zeroed Articulo_X_Bodega and
' Articulo_X_Compra rows, switch the active flag on both of those tables, and test whether an
' article is already linked to a branch. Each helper runs on the connection of _Transaccion and
' reports failure through a False result instead of throwing. The write helpers take their keys
' from the shared _Cols record, so _Cols must hold the target company, branch, warehouse and
' article before they run. Record_Load fills _Cols from the loaded _Data.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Partial Public Class TArticuloXBodega
    Inherits TManagerTable


    
    
#Region " Varios "

    ''
    ''Function InsertarArticuloXSucursal
    ''Descripción:Inserta Articulo X Sucursal
    ''Fecha:29/Oct/2009
    Private Function InsertarArticuloXSucursal(ByVal pReg As TRegArticulo) As Boolean
        ' Builds one Articulo_X_Sucursal row. The key columns and the active flag come from _Cols,
        ' while the costs, six margins, six prices, ABC class and dollar figures come from pReg.
        ' Any insert failure or exception puts its message in _MsgError and returns False.
        Try
            Dim mInsert As New TInsert(_Transaccion.Conexion)


            mInsert.Table = "Articulo_X_Sucursal"

            mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            mInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))

            
            '' Agregados para pasar los precios de la bodega 0
            mInsert.Into("AxS_Costo_Actual", New TValue(pReg.Costo_Actual))
            mInsert.Into("AxS_Margen1", New TValue(pReg.Margen1))
            mInsert.Into("AxS_Margen2", New TValue(pReg.Margen2))
            mInsert.Into("AxS_Margen3", New TValue(pReg.Margen3))
            mInsert.Into("AxS_Margen4", New TValue(pReg.Margen4))
            mInsert.Into("AxS_Margen5", New TValue(pReg.Margen5))
            mInsert.Into("AxS_Margen6", New TValue(pReg.Margen6))
            mInsert.Into("AxS_Precio1", New TValue(pReg.Precio1))
            mInsert.Into("AxS_Precio2", New TValue(pReg.Precio2))
            mInsert.Into("AxS_Precio3", New TValue(pReg.Precio3))
            mInsert.Into("AxS_Precio4", New TValue(pReg.Precio4))
            mInsert.Into("AxS_Precio5", New TValue(pReg.Precio5))
            mInsert.Into("AxS_Precio6", New TValue(pReg.Precio6))
            mInsert.Into("AxS_Activo", New TValue(_Cols.Activo))
            mInsert.Into("AxS_Precio_Fijo", New TValue(pReg.Precio_Fijo))
            ' The update timestamp is the local clock at the moment the insert is built, not a
            ' value taken from pReg.
            mInsert.Into("AxS_Fec_Actualizacion", New TValue(Now))
            mInsert.Into("AxS_Ultimo_Costo", New TValue(pReg.Ultimo_costo))
            mInsert.Into("AxS_Fecha_Act_UC", New TValue(pReg.Fecha_Act_UC))
            mInsert.Into("AxS_ABC", New TValue(pReg.ABC))
            mInsert.Into("AxS_ABC_Auto", New TValue(pReg.ABC_Auto))
            '''''''''''''''''''''''''''
            ' Para agregar la actualizacion de precios y costos en dolar
            mInsert.Into("AxS_Costo_Bruto_Dolar", New TValue(pReg.Costo_Actual_Dolar))
            mInsert.Into("AxS_Costo_Actual_Dolar", New TValue(pReg.Costo_Actual_Dolar))
            mInsert.Into("AxS_Ultimo_Costo_Dolar", New TValue(pReg.Ultimo_Costo_Dolar))
            mInsert.Into("AxS_Tipo_Cambio", New TValue(pReg.Tipo_Cambio))


            ' On a False result the builder's own MSG_Error is copied into _MsgError, so callers
            ' read a single error field for both failure paths.
            If mInsert.Execute Then
                Return True
            Else
                _MsgError = mInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Creates the warehouse stock row and then the purchasing row for the same company, branch,
    ''' warehouse and article. Quantities, averages and the six location texts start at zero or
    ''' empty. Emp_Id of the first row comes from pReg, and every other key comes from _Cols. The
    ''' second insert runs only if the first succeeds. If the second insert fails, this method
    ''' returns False and does not remove the warehouse row it already inserted.
    ''' </summary>
    Private Function InsertarArticuloXBodega(ByVal pReg As TRegArticulo) As Boolean
        Try
            Dim mInsert As New TInsert(_Transaccion.Conexion)


            mInsert.Table = "Articulo_X_Bodega"

            mInsert.Into("Emp_Id", New TValue(pReg.Emp_Id))
            mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            mInsert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
            mInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))

            mInsert.Into("AxB_Comprometido", New TValue(0))
            mInsert.Into("AxB_Existencia", New TValue(0))
            mInsert.Into("AxB_Existencia_Consignacion", New TValue(0))
            mInsert.Into("AxB_Existencia_Firme", New TValue(0))

            mInsert.Into("AxB_Posicion_A1", New TValue(""))
            mInsert.Into("AxB_Posicion_A2", New TValue(""))
            mInsert.Into("AxB_Posicion_A3", New TValue(""))

            mInsert.Into("AxB_Posicion_B1", New TValue(""))
            mInsert.Into("AxB_Posicion_B2", New TValue(""))
            mInsert.Into("AxB_Posicion_B3", New TValue(""))


            mInsert.Into("AxB_Promedio_Diario", New TValue(0))
            mInsert.Into("AxB_Promedio_Estacion", New TValue(0))
            mInsert.Into("AxB_Activo", New TValue(_Cols.Activo))
            mInsert.Into("AxB_Fec_Actualizacion", New TValue(Now))

            If mInsert.Execute Then
                ' The same TInsert object is cleared and reused, so the second statement runs on
                ' the same transaction connection as the first.
                mInsert.Clear()

                mInsert.Table = "Articulo_X_Compra"

                mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                mInsert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                mInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))

                mInsert.Into("AxC_Existencia_Total", New TValue(0))
                mInsert.Into("AxC_Transito", New TValue(0))

                mInsert.Into("AxC_Promedio_Diario", New TValue(0))
                mInsert.Into("AxC_Promedio_Diario_60", New TValue(0))
                mInsert.Into("AxC_Promedio_Diario_90", New TValue(0))
                mInsert.Into("AxC_Promedio_Estacion", New TValue(0))
                mInsert.Into("AxC_Promedio_Utilidad_Diario", New TValue(0))


                ' The ABC class and the rotation limits are copied from pReg, the same source that
                ' supplies the ABC values written to the branch row.
                mInsert.Into("AxC_ABC", New TValue(pReg.ABC))
                mInsert.Into("AxC_ABC_Auto", New TValue(pReg.ABC_Auto))
                mInsert.Into("AxC_Activo", New TValue(_Cols.Activo))
                mInsert.Into("AxC_Rotacion_Dias", New TValue(pReg.Rotacion_Dias))
                mInsert.Into("AxC_Rotacion_Maximo", New TValue(pReg.Rotacion_Maximo))
                mInsert.Into("AxC_Rotacion_Minimo", New TValue(pReg.Rotacion_Minimo))
                mInsert.Into("AxC_Fec_Actualizacion", New TValue(Now))
                mInsert.Into("AxC_Cantidad_Minima", New TValue(pReg.Cantidad_Minima))

                If mInsert.Execute Then
                    Return True
                Else
                    _MsgError = mInsert.MSG_Error
                    Return False
                End If
            Else
                _MsgError = mInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''
    '' ActualizarArticuloXBodega
    '' Descripción: Actualiza el estatus de activo
    '' Fecha: 26/Oct/2009
    Private Function ActualizarArticuloXBodega(ByVal pActivo As Boolean) As Boolean
        ' Writes the active flag held in _Cols.Activo, together with the current time, to the
        ' Articulo_X_Bodega row. It then makes the same change on Articulo_X_Compra. The second
        ' update runs only after the first succeeds. If the second update fails, the first change
        ' is not reverted here.
        Try
            Dim mUpdate As New TUpdate(_Transaccion.Conexion)


            mUpdate.Table = "Articulo_X_Bodega"

            mUpdate.SetValue("AxB_Activo", New TValue(_Cols.Activo))
            mUpdate.SetValue("AxB_Fec_Actualizacion", New TValue(Now))

            ' All four key columns are filtered with equality, so only the row for this company,
            ' branch, warehouse and article is changed.
            mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mUpdate.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            mUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If mUpdate.Execute Then
                mUpdate.Clear()

                mUpdate.Table = "Articulo_X_Compra"

                mUpdate.SetValue("AxC_Activo", New TValue(_Cols.Activo))
                mUpdate.SetValue("AxC_Fec_Actualizacion", New TValue(Now))

                mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                mUpdate.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                mUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If mUpdate.Execute Then
                    Return True
                Else
                    _MsgError = mUpdate.MSG_Error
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

    ''' <summary>
    ''' Returns True when Articulo_X_Sucursal already has a row for the given company, branch and
    ''' article. Unlike the write helpers, it takes its keys as parameters rather than from _Cols,
    ''' and it leaves _MsgError unchanged.
    ''' </summary>
    Private Function EstaArticuloAsociadoSucursal(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo As String) As Boolean

        Try
            Dim mQuery As New TQuery(_Transaccion.Conexion)

            mQuery.Selected(New TField("A", "Articulo_Id"))
            mQuery.From(New TFrom("Articulo_X_Sucursal", "A", True))
            mQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            mQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            mQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))

            ' If Open fails, control falls past this block and the function returns the Boolean
            ' default, False. An exception also gives False, so a failed query looks the same as a
            ' missing link.
            If mQuery.Open Then
                If mQuery.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If

            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

#Region " SobreEscritura de Funciones"

    ''' <summary>
    ''' Resets _Cols and then copies the first row of the first table in _Data into it, so _Data
    ''' must hold at least one row. That row must also carry Articulo_Decimales and Articulo_Nombre,
    ''' which are not among the Articulo_X_Bodega columns written by the inserts above.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim mDb As DataRow = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = mDb("Emp_Id")
        _Cols.Suc_Id = mDb("Suc_Id")
        _Cols.Bodega_Id = mDb("Bodega_Id")
        _Cols.Articulo_Id = mDb("Articulo_Id")

        _Cols.Comprometido = mDb("AxB_Comprometido")
        _Cols.Existencia = mDb("AxB_Existencia")
        _Cols.Existencia_Consignacion = mDb("AxB_Existencia_Consignacion")
        _Cols.Existencia_Firme = mDb("AxB_Existencia_Firme")

        ' Only the position texts and their ids are checked for DBNull. A null text becomes an
        ' empty string and a null id becomes the string "0", for example a missing
        ' AxB_Posicion_A1_id loads as "0". IIf evaluates both branches, which does no harm here
        ' because each branch only reads the row.
        _Cols.Posicion_A1 = IIf(Not IsDBNull(mDb("AxB_Posicion_A1")), mDb("AxB_Posicion_A1"), "")
        _Cols.Posicion_A2 = IIf(Not IsDBNull(mDb("AxB_Posicion_A2")), mDb("AxB_Posicion_A2"), "")
        _Cols.Posicion_A3 = IIf(Not IsDBNull(mDb("AxB_Posicion_A3")), mDb("AxB_Posicion_A3"), "")

        _Cols.Posicion_B1 = IIf(Not IsDBNull(mDb("AxB_Posicion_B1")), mDb("AxB_Posicion_B1"), "")
        _Cols.Posicion_B2 = IIf(Not IsDBNull(mDb("AxB_Posicion_B2")), mDb("AxB_Posicion_B2"), "")
        _Cols.Posicion_B3 = IIf(Not IsDBNull(mDb("AxB_Posicion_B3")), mDb("AxB_Posicion_B3"), "")

        _Cols.AxB_Posicion_A1_id = IIf(Not IsDBNull(mDb("AxB_Posicion_A1_id")), mDb("AxB_Posicion_A1_id"), "0")
        _Cols.AxB_Posicion_A2_id = IIf(Not IsDBNull(mDb("AxB_Posicion_A2_id")), mDb("AxB_Posicion_A2_id"), "0")
        _Cols.AxB_Posicion_A3_id = IIf(Not IsDBNull(mDb("AxB_Posicion_A3_id")), mDb("AxB_Posicion_A3_id"), "0")
        _Cols.AxB_Posicion_B1_id = IIf(Not IsDBNull(mDb("AxB_Posicion_B1_id")), mDb("AxB_Posicion_B1_id"), "0")
        _Cols.AxB_Posicion_B2_id = IIf(Not IsDBNull(mDb("AxB_Posicion_B2_id")), mDb("AxB_Posicion_B2_id"), "0")
        _Cols.AxB_Posicion_B3_id = IIf(Not IsDBNull(mDb("AxB_Posicion_B3_id")), mDb("AxB_Posicion_B3_id"), "0")

        _Cols.Promedio_Diario = mDb("AxB_Promedio_Diario")
        _Cols.Promedio_Estacion = mDb("AxB_Promedio_Estacion")
        _Cols.Activo = mDb("AxB_Activo")
        _Cols.Fec_Actualizacion = mDb("AxB_Fec_Actualizacion")
        _Cols.Articulo_Decimales = mDb("Articulo_Decimales")
        _Cols.Articulo_Nombre = mDb("Articulo_Nombre")


        mDb = Nothing
    End Sub

    ''' <summary>
    ''' Returns 1 on every call. The rows handled here are identified by the company, branch,
    ''' warehouse and article keys in _Cols.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#End Region


End Class
