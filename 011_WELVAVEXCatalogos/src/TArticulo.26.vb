' Writes article changes to the Articulo table and its companion Articulo_Info table through
' TUpdate commands bound to the connection of the shared _Transaccion. One routine copies the
' current article's classification and pricing flags onto its child article named by
' _Cols.Codigo_Hijo. The other applies a single mass-edit field group chosen by an option number.
' Both read every value from _Cols and build both updates before running either. They execute
' Articulo first and touch Articulo_Info only if that succeeded, and they never throw: a failure
' becomes a False result with its text left in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Propagates the parent's category, brand, type, visibility and price-related flags to the
    ''' child article so the child follows the parent. With an empty Codigo_Hijo there is nothing to
    ''' propagate, and the result is True without touching the database.
    ''' </summary>
    Private Function Modificar_Articulo_Menudeo_Precio_Depende_Padre() As Boolean
        Try
            If _Cols.Codigo_Hijo <> "" Then
                Dim moneda As New TMonedaCambio(_Transaccion.Conexion)

                ' Articulo gets the full set of copied columns, including last cost, minimum
                ' quantity, suggested-price percentage and the permission, express and foundation
                ' flags.
                Dim cmdUpdate As New TUpdate(_Transaccion.Conexion)
                With cmdUpdate
                    .Table = "Articulo"
                    .SetValue("Articulo_Hijo_Hereda_Precio", New TValue(_Cols.Hijo_Hereda_Precio))
                    .SetValue("Casa_Id", New TValue(_Cols.Casa_Id))
                    .SetValue("Categoria_Id", New TValue(_Cols.Categoria_Id))
                    .SetValue("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
                    .SetValue("SubCategoria2_Id", New TValue(_Cols.SubCategoria2_Id))
                    .SetValue("SubCategoria3_Id", New TValue(_Cols.SubCategoria3_Id))
                    .SetValue("SubCategoria4_Id", New TValue(_Cols.SubCategoria4_Id))
                    .SetValue("Depto_Id", New TValue(_Cols.Depto_Id))
                    .SetValue("Marca_Id", New TValue(_Cols.Marca_Id))
                    .SetValue("Tipo_Articulo_Id", New TValue(_Cols.TipoArticulo_Id))
                    .SetValue("Grupo_Esp_Id", New TValue(_Cols.GrupoEspId))
                    .SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
                    .SetValue("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))
                    .SetValue("Articulo_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
                    .SetValue("Articulo_Ultimo_costo", New TValue(_Cols.Ultimo_costo))
                    .SetValue("Articulo_Cantidad_Minima", New TValue(_Cols.Cantidad_Minima))
                    .SetValue("Articulo_Porc_Precio_Sugerido", New TValue(_Cols.Porc_Precio_Sugerido_Cliente))
                    .SetValue("Articulo_Permiso", New TValue(_Cols.Permiso))
                    .SetValue("Articulo_Express", New TValue(_Cols.Express))
                    .SetValue("Articulo_Produccion_Post_Venta ", New TValue(_Cols.Ajuste_Produccion_Post_Venta))
                    .SetValue("Articulo_Proveedor_Precio_Manual", New TValue(_Cols.Proveedor_Precio_Manual))
                    .SetValue("Articulo_Fundacion", New TValue(_Cols.Fundacion))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    ' The article id is matched only within the company given by Emp_Id, so only
                    ' the child's row for the same company is changed.
                    .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Codigo_Hijo))
                End With


                ' Articulo_Info receives only the classification and visibility subset, matched by
                ' the same company and child id.
                Dim cmdupdateInfo As New TUpdate(_Transaccion.Conexion)
                With cmdupdateInfo
                    .Table = "Articulo_Info"
                    .SetValue("Articulo_Hijo_Hereda_Precio", New TValue(_Cols.Hijo_Hereda_Precio))
                    .SetValue("Casa_Id", New TValue(_Cols.Casa_Id))
                    .SetValue("Categoria_Id", New TValue(_Cols.Categoria_Id))
                    .SetValue("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
                    .SetValue("SubCategoria2_Id", New TValue(_Cols.SubCategoria2_Id))
                    .SetValue("SubCategoria3_Id", New TValue(_Cols.SubCategoria3_Id))
                    .SetValue("SubCategoria4_Id", New TValue(_Cols.SubCategoria4_Id))
                    .SetValue("Depto_Id", New TValue(_Cols.Depto_Id))
                    .SetValue("Marca_Id", New TValue(_Cols.Marca_Id))
                    .SetValue("Tipo_Articulo_Id", New TValue(_Cols.TipoArticulo_Id))
                    .SetValue("Grupo_Esp_Id", New TValue(_Cols.GrupoEspId))
                    .SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Codigo_Hijo))
                End With

                ' Order decides the error text. If Articulo fails, Articulo_Info is never run and
                ' _MsgError holds the Articulo error. If Articulo succeeds but Articulo_Info
                ' fails, the Articulo change has already been sent on the transaction's connection
                ' and False is returned with the Info error.
                If cmdUpdate.Execute() Then
                    If cmdupdateInfo.Execute() Then
                        Return True
                    Else
                        _MsgError = cmdupdateInfo.MSG_Error
                        Return False
                    End If
                Else
                    _MsgError = cmdUpdate.MSG_Error
                    Return False
                End If

            Else
                Return True
            End If
        Catch ex As Exception
            ' Any exception while building or running the commands is turned into False with its
            ' message, so callers must check the result and then read _MsgError.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Applies one field group of a mass edit to the article _Cols.Articulo_Id, picked by opcion;
    ''' the caller fills the matching _Cols properties first. Example: opcion 4 writes
    ''' Articulo_Precio1 and Articulo_Margen1 to Articulo only, while opcion 14 writes
    ''' Articulo_Activo to both tables.
    ''' </summary>
    Public Function ModificarEdicionMasivaArticulo(ByVal opcion As Integer) As Boolean
        Try
            Dim DCmd As New TUpdate(_Transaccion.Conexion)
            Dim moneda As New TMonedaCambio(_Transaccion.Conexion)
            DCmd.Table = "Articulo"
            Dim cmdUpdateInfo As New TUpdate(_Transaccion.Conexion)
            cmdUpdateInfo.Table = "Articulo_Info"
            ' Set only by the cases that also add Articulo_Info values, so Articulo_Info is
            ' executed only for opcion 14, 15, 16, 19, 20, 22, 24 and 25.
            Dim FlagUpdateInfo As Boolean = False

            ' An opcion with no Case here, such as 17, 18 or 26, adds no values to either command.
            ' The Articulo update still runs with only its filters, and Articulo_Info is skipped.
            Select Case opcion
                'abc
                Case 1
                    ' The ABC class is written together with its automatic flag.
                    DCmd.SetValue("Articulo_ABC", New TValue(_Cols.ABC))
                    DCmd.SetValue("Articulo_ABC_Auto", New TValue(_Cols.ABC_Auto))
                    'costo 
                Case 2
                    DCmd.SetValue("Articulo_Costo_Actual", New TValue(_Cols.Costo_Actual))
                Case 3 'precio fijo
                    DCmd.SetValue("Articulo_Precio_Fijo", New TValue(_Cols.Precio_Fijo))

                    'precio 1
                Case 4
                    DCmd.SetValue("Articulo_Precio1", New TValue(_Cols.Precio1))
                    DCmd.SetValue("Articulo_Margen1", New TValue(_Cols.Margen1))
                Case 5

                    DCmd.SetValue("Articulo_Precio2", New TValue(_Cols.Precio2))
                    DCmd.SetValue("Articulo_Margen2", New TValue(_Cols.Margen2))
                Case 6

                    DCmd.SetValue("Articulo_Precio3", New TValue(_Cols.Precio3))
                    DCmd.SetValue("Articulo_Margen3", New TValue(_Cols.Margen3))
                Case 7

                    DCmd.SetValue("Articulo_Precio4", New TValue(_Cols.Precio4))
                    DCmd.SetValue("Articulo_Margen4", New TValue(_Cols.Margen4))
                Case 8

                    DCmd.SetValue("Articulo_Precio5", New TValue(_Cols.Precio5))
                    DCmd.SetValue("Articulo_Margen5", New TValue(_Cols.Margen5))
                Case 9

                    DCmd.SetValue("Articulo_Precio6", New TValue(_Cols.Precio6))
                    DCmd.SetValue("Articulo_Margen6", New TValue(_Cols.Margen6))
                    'Cant min
                Case 10
                    DCmd.SetValue("Articulo_Cantidad_Minima", New TValue(_Cols.Cantidad_Minima))

                    'rotacion max
                Case 11
                    DCmd.SetValue("Articulo_Rotacion_Maximo", New TValue(_Cols.Rotacion_Maximo))
                    'rotacion min
                Case 12
                    DCmd.SetValue("Articulo_Rotacion_Minimo", New TValue(_Cols.Rotacion_Minimo))
                    'rotacion dias
                Case 13
                    DCmd.SetValue("Articulo_Rotacion_Dias", New TValue(_Cols.Rotacion_Dias))
                Case 14
                    DCmd.SetValue("Articulo_Activo", New TValue(_Cols.Activo))
                    cmdUpdateInfo.SetValue("Articulo_Activo", New TValue(_Cols.Activo))
                    FlagUpdateInfo = True

                Case 15
                    DCmd.SetValue("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
                    cmdUpdateInfo.SetValue("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
                    FlagUpdateInfo = True

                ' Dimension edit: the product length, width and height go to Articulo, while
                ' Articulo_Info gets the package length plus the product width and height.
                Case 16
                    'largo_arti
                    'largo_emp
                    'ancho
                    'alto
                    DCmd.SetValue("Articulo_Largo_Producto", New TValue(_Cols.Largo_Producto))
                    cmdUpdateInfo.SetValue("Articulo_Largo_Empaque", New TValue(_Cols.Largo_Empaque))
                    DCmd.SetValue("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
                    cmdUpdateInfo.SetValue("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
                    DCmd.SetValue("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))
                    cmdUpdateInfo.SetValue("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))
                    FlagUpdateInfo = True

                Case 19
                    DCmd.SetValue("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
                    cmdUpdateInfo.SetValue("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
                    FlagUpdateInfo = True

                ' Package weight and its unit are written as a pair to both tables, so the weight
                ' and its unit change together.
                Case 20
                    'peso
                    'unidad idd
                    DCmd.SetValue("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
                    DCmd.SetValue("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))
                    cmdUpdateInfo.SetValue("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
                    cmdUpdateInfo.SetValue("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))
                    FlagUpdateInfo = True

                ' Maximum price and maximum public price change only in Articulo.
                Case 21
                    'precio maximo
                    DCmd.SetValue("Articulo_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
                    DCmd.SetValue("Articulo_Precio_Maximo_Publico", New TValue(_Cols.Precio_Maximo_Publico))

                Case 22
                    DCmd.SetValue("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))
                    cmdUpdateInfo.SetValue("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))
                    FlagUpdateInfo = True
                Case 23
                    ' Turning e-commerce sale on also writes the Express flag. Turning it off
                    ' writes only the e-commerce flag and leaves Express as stored; nothing goes
                    ' to Articulo_Info here.
                    If _Cols.Venta_Ecommerce Then
                        DCmd.SetValue("Articulo_Venta_Ecommerce ", New TValue(_Cols.Venta_Ecommerce))
                        DCmd.SetValue("Articulo_Express ", New TValue(_Cols.Express))
                    Else
                        DCmd.SetValue("Articulo_Venta_Ecommerce ", New TValue(_Cols.Venta_Ecommerce))
                    End If

                Case 24
                    DCmd.SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
                    cmdUpdateInfo.SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
                    FlagUpdateInfo = True
                Case 25
                    ' Clearing Express also writes Articulo_Venta_Ecommerce as False in Articulo,
                    ' so this edit turns e-commerce sale off too. Setting Express leaves the
                    ' e-commerce flag as stored.
                    If _Cols.Express = False Then
                        DCmd.SetValue("Articulo_Express", New TValue(_Cols.Express))
                        DCmd.SetValue("Articulo_Venta_Ecommerce ", New TValue(False))
                        cmdUpdateInfo.SetValue("Articulo_Express", New TValue(_Cols.Express))
                    Else
                        DCmd.SetValue("Articulo_Express", New TValue(_Cols.Express))
                        cmdUpdateInfo.SetValue("Articulo_Express", New TValue(_Cols.Express))
                    End If
                    FlagUpdateInfo = True

            End Select


            ' Articulo is matched by company and article id.
            DCmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            DCmd.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            cmdUpdateInfo.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Articulo_Info rows are matched by Articulo_Variable_Conjunto equal to the article
            ' id, not by an Articulo_Id column. Every Info row carrying that value within the
            ' company is therefore updated.
            cmdUpdateInfo.Where(New TField("Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            ' Articulo runs first. If it fails, the method returns False with its error and does
            ' not attempt Articulo_Info.
            If DCmd.Execute() Then
                If FlagUpdateInfo Then
                    If cmdUpdateInfo.Execute() Then
                        Return True
                    Else
                        _MsgError = cmdUpdateInfo.MSG_Error
                        Return False
                    End If

                Else

                    ' Options that touch only Articulo succeed as soon as that update succeeds.
                    Return True
                End If
            Else
                _MsgError = DCmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' As in the child-propagation routine, exceptions end as False with the message in
            ' _MsgError rather than propagating.
            _MsgError = ex.Message
            Return False
        End Try

    End Function
End Class
