' Article catalogue queries and helpers. Most methods build a TQuery on the shared transaction
' connection by adding selected columns, FROM tables and WHERE filters, then call Open and read
' Sql.Data. Lista_Cambio_Precio and Obtener_Valor_Defecto_Ficha_Articulo load result tables into
' the class's _Data dataset, while the other methods return a single value. Failures are logged
' through MENSAJES.Metodos.Save_Msg and usually copied into _MsgError, the same text CopiarDatos
' rethrows when one of its copy steps fails. EsHijoValido reads the current record from _Cols, so
' that record must be loaded before it is called.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TArticulo
    Inherits TManagerTable


    ''' <summary>
    ''' Lists price-change log entries for one company and branch within an inclusive date range,
    ''' with the article name and the current and previous values of all six prices. On success it
    ''' replaces the contents of _Data with the result and returns True. On failure it leaves _Data
    ''' as it was and returns False.
    ''' </summary>
    Public Function Lista_Cambio_Precio(ByVal Param As ParamFilter) As Boolean
        Try

            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Id", "Id"))
            Sql.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Bit_Precio1", "Bit_Precio1"))
            Sql.Selected(New TField("A", "Bit_Precio2", "Bit_Precio2"))
            Sql.Selected(New TField("A", "Bit_Precio3", "Bit_Precio3"))
            Sql.Selected(New TField("A", "Bit_Precio4", "Bit_Precio4"))
            Sql.Selected(New TField("A", "Bit_Precio5", "Bit_Precio5"))
            Sql.Selected(New TField("A", "Bit_Precio6", "Bit_Precio6"))
            'Precios anteriores, para calculo de porcentajes
            Sql.Selected(New TField("A", "Bit_Precio1_Ant", "Bit_Precio1_Ant"))
            Sql.Selected(New TField("A", "Bit_Precio2_Ant", "Bit_Precio2_Ant"))
            Sql.Selected(New TField("A", "Bit_Precio3_Ant", "Bit_Precio3_Ant"))
            Sql.Selected(New TField("A", "Bit_Precio4_Ant", "Bit_Precio4_Ant"))
            Sql.Selected(New TField("A", "Bit_Precio5_Ant", "Bit_Precio5_Ant"))
            Sql.Selected(New TField("A", "Bit_Precio6_Ant", "Bit_Precio6_Ant"))
            ' A constant column that repeats the requested price type on every row, so readers of
            ' the table know which price the margin filter used.
            Sql.Selected(New TValue(Param.Tipo_Precio, "Tipo_Precio"))

            ' The two FROM tables become an inner join through the B-to-A equalities on Emp_Id and
            ' Articulo_Id added further down.
            Sql.From(New TFrom("Inv_Bitacora_Ent_Cambio_Precio", "A", True))
            Sql.From(New TFrom("Articulo", "B", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            ' Only log rows with a positive Bitacora_id are listed.
            Sql.Where(New TField("A", "Bitacora_id"), OperadoresFiltros.Mayor, New TValue(0))

            Sql.Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            Sql.Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))

            ' At most one of these six blocks applies. A Tipo_Precio outside 1 to 6 adds no margin
            ' filter, so every change in the range is listed. Each expression is the relative
            ' change of the chosen price. For example, previous 100 and new 110 gives 110 / 100 -
            ' 1 = 0.1. A previous price of 0 is replaced by 1 to avoid division by zero, so new 50
            ' gives 49. Rows are kept where this ratio is Diferente from Param.Margen, which is
            ' passed as a string inside TConjunto.
            If Param.Tipo_Precio = 1 Then
                Sql.Where(New TField("", "((A.Bit_Precio1 / case A.Bit_Precio1_Ant when 0 then 1 else A.Bit_Precio1_Ant end) - 1)"), OperadoresFiltros.Diferente, New TConjunto(CType(Param.Margen, String)))
            End If

            If Param.Tipo_Precio = 2 Then
                Sql.Where(New TField("", "((A.Bit_Precio2 / case A.Bit_Precio2_Ant when 0 then 1 else A.Bit_Precio2_Ant end) - 1)"), OperadoresFiltros.Diferente, New TConjunto(CType(Param.Margen, String)))
            End If

            If Param.Tipo_Precio = 3 Then
                Sql.Where(New TField("", "((A.Bit_Precio3 / case A.Bit_Precio3_Ant when 0 then 1 else A.Bit_Precio3_Ant end) - 1)"), OperadoresFiltros.Diferente, New TConjunto(CType(Param.Margen, String)))
            End If

            If Param.Tipo_Precio = 4 Then
                Sql.Where(New TField("", "((A.Bit_Precio4 / case A.Bit_Precio4_Ant when 0 then 1 else A.Bit_Precio4_Ant end) - 1)"), OperadoresFiltros.Diferente, New TConjunto(CType(Param.Margen, String)))
            End If

            If Param.Tipo_Precio = 5 Then
                Sql.Where(New TField("", "((A.Bit_Precio5 / case A.Bit_Precio5_Ant when 0 then 1 else A.Bit_Precio5_Ant end) - 1)"), OperadoresFiltros.Diferente, New TConjunto(CType(Param.Margen, String)))
            End If

            If Param.Tipo_Precio = 6 Then
                Sql.Where(New TField("", "((A.Bit_Precio6 / case A.Bit_Precio6_Ant when 0 then 1 else A.Bit_Precio6_Ant end) - 1)"), OperadoresFiltros.Diferente, New TConjunto(CType(Param.Margen, String)))
            End If

            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' Results are ordered by log date, oldest first.
            Sql.OrdenBy("A", "Bitacora_Fecha", TipoOrden.Ascendente)

            ' _Eof is True when the query returned no rows. Clear runs before the new table is
            ' added, so _Data holds only this result, and _Cols.Initialize runs after the table is
            ' in place.
            If Sql.Open Then
                _Eof = (Sql.RowCount <= 0)

                Me.Clear()

                _Data.Tables.Add(Sql.Data)

                Me._MsgError = ""

                _Cols.Initialize()

                Return True
            Else
                ' The failure is recorded under the method name and kept in _MsgError, and nothing
                ' in _Data changes.
                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Lista_Cambio_Precio")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Articulo_Nombre for the article. It returns an empty string when no row matches or
    ''' when any error occurs, and errors are also logged and stored in _MsgError.
    ''' </summary>
    Public Function Deme_Nombre_Articulo(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim pNombre As String = ""

        Try

            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Nombre"))
            Sql.Selected(New TField("A", "Articulo_Nombre_Corto"))

            Sql.From(New TFrom("Articulo", "A", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            ' The id is replaced by the result of Determina_Equivalente before its filter is
            ' added, so the name is looked up under that returned id and not under the id the
            ' caller passed.
            pArticulo_Id = Determina_Equivalente(pEmp_Id, pArticulo_Id)

            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    pNombre = Sql.Data.Rows(0).Item("Articulo_Nombre")
                End If
            Else
                ' Throwing sends an open failure through the same catch as other errors, so every
                ' failure yields an empty name.
                Throw New Exception(Sql.MSG_Error)
            End If

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            pNombre = ""
        End Try
        Return pNombre
    End Function

    ''' <summary>
    ''' Returns the Temporada_Id of a season linked to the article whose start date, placed in the
    ''' current year, falls between now and 90 days from now. It returns -1 when the query fails to
    ''' open and 0 when an exception occurs.
    ''' </summary>
    Public Function Obtener_Lista_Articulo_X_Temporada(ByVal Param As ParamFilter) As Integer
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            ' Builds the season start date by concatenating the current year with Temporada_Inicia
            ' and converting with style 112, which reads yyyymmdd. For the conversion to succeed,
            ' Temporada_Inicia has to supply the remaining month-and-day digits.
            Dim ObjFechaActual As New TConvertToDatetime(New TConcat(New TConvertToString(New TDatePart(New TField("Getdate()"), PartOfDate.YYYY, ""), ""), New TField("Temporada_Inicia"), ""), "112") 'date vigencia inicial

            Dim ObjFechaFinal As New TDateADD(New TField("Getdate()"), New TValue(90), PartOfDate.DD, "")


            Sql.Selected(New TField("A", "Temporada_Id", "Temporada_Id"))

            Sql.From(New TFrom("Temporada", "A", True))

            Sql.From(New TFrom("Articulo_X_Temporada", "B", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("A", "Temporada_Id"), OperadoresFiltros.Igual, New TField("B", "Temporada_Id"))
            ' Both bounds are inclusive. A season whose start in the current year is already past
            ' does not match, even if it is still running.
            Sql.Where(ObjFechaActual, OperadoresFiltros.MayorOIgual, New TField("Getdate()"))
            Sql.Where(ObjFechaActual, OperadoresFiltros.MenorOIgual, ObjFechaFinal)

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            If Sql.Open Then
                ' Row 0 is read without checking RowCount. When no season matches, reading it
                ' raises an exception and the catch returns 0, so 0 covers both the no-match case
                ' and other exceptions.
                Return CType(Sql.Data.Rows(0).Item("Temporada_id"), Integer)
            Else
                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Obtener_Lista_Articulo_X_Temporada")
                Return -1
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the first Equivalente_Id recorded for the article in Articulo_Equivalente. It
    ''' returns an empty string when there is none or on any error, and errors are also logged and
    ''' stored in _MsgError.
    ''' </summary>
    Public Function Get_Equivalente(ByVal pEmp_id As Integer, ByVal pArt_id As String) As String
        Try
            Dim Csql As New TQuery(_Transaccion.Conexion)

            Csql.Selected(New TField("A", "Equivalente_Id"))

            Csql.From(New TFrom("Articulo_Equivalente", "A", True))

            ' Emp_Id is left unqualified because only one table is in the FROM list.
            Csql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Csql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            If Csql.Open Then
                If Csql.RowCount > 0 Then
                    Return CType(Csql.Data.Rows(0).Item("Equivalente_Id"), String)
                Else
                    Return ""
                End If
            Else
                Throw New Exception(Csql.MSG_Error)
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Get_Equivalente")
            Me._MsgError = ex.Message
            Return ""
        End Try
    End Function

    '-- para saber si artigulo es compuesto
    Public Function EsCompuesto(ByVal Param As ParamFilter) As Boolean
        Try

            ' True only when Articulo_Info has a row for this company and article with
            ' Articulo_Compuesto set. A missing row, an open failure and an exception all return
            ' False and differ only in what was logged. This method does not set _MsgError.
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Id", "Id"))

            Sql.From(New TFrom("Articulo_Info", "A", True))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Sql.Where(New TField("Articulo_Compuesto"), OperadoresFiltros.Igual, New TValue(True))


            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "EsCompuesto")
                Return False
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    '-- para saber si artigulo es un servicio externo
    Public Function EsServicioExterno(ByVal Param As ParamFilter) As Boolean
        Try

            ' Same pattern as EsCompuesto, but tests Articulo_Servicio_Externo. Any failure is
            ' logged and returns False without setting _MsgError.
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Id", "Id"))

            Sql.From(New TFrom("Articulo_Info", "A", True))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Sql.Where(New TField("Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(True))


            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "EsServicioExterno")
                Return False
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    Public Function EsHijoValido() As Boolean
        Try
            ' Adds up AxB_Existencia across the article's Articulo_X_Bodega rows for the company
            ' and article currently held in _Cols.
            Dim Cost As New TSum(New TField("A", "AxB_Existencia"), "Existencia")
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(Cost)
            Sql.Selected(New TField("B", "Articulo_Codigo_Padre", "Padre"))
            Sql.Selected(New TField("B", "Articulo_Codigo_Hijo", "Hijo"))

            Sql.From(New TFrom("Articulo_X_Bodega", "A", True))
            Sql.From(New TFrom("Articulo_Info", "B", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If Sql.Open Then

                If Sql.Data.Rows.Count > 0 Then
                    ' True only when the summed stock is not positive and both the parent and
                    ' child codes are empty. For example, stock 0 with empty codes gives True,
                    ' while stock 5 or a non-empty Padre gives False.
                    Return Not (Sql.Data.Rows(0).Item("Existencia") > 0) And Sql.Data.Rows(0).Item("Padre") = "" And Sql.Data.Rows(0).Item("Hijo") = ""
                Else
                    ' An article with no warehouse rows counts as valid.
                    Return True
                End If
            Else
                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "EsHijoValido")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' pCopiar is a pipe-separated list of Boolean flags read by position: 1 branches, 2 suppliers
    ''' (two copies), 3 components, 4 taxes, 5 suggested articles. For example, "True|False|True"
    ''' copies branches and components. Positions after the fifth are ignored, and missing positions
    ''' are skipped. Steps run in order and stop at the first failure. Steps that already ran are
    ''' not undone here, and the method returns False.
    ''' </summary>
    Public Function CopiarDatos(ByVal pCopiar As String, ByVal pNuevo_Art_Id As String) As Boolean
        Try
            Dim Datos As String = ""
            Dim index As Integer = 1

            For Each Datos In pCopiar.Split("|")
                Select Case index
                    Case 1 'Sucursales

                        ' CType of a string to Boolean accepts "True"/"False" and numeric text
                        ' such as "1". Any other token throws, which ends the loop through the
                        ' catch.
                        If CType(Datos, Boolean) Then
                            If Not CopiarSucursales(pNuevo_Art_Id) Then
                                ' Each copy helper is expected to leave its error text in
                                ' _MsgError, since that text becomes the message of the thrown
                                ' exception.
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Case 2 'Proveedores Inventario
                        If CType(Datos, Boolean) Then
                            If Not CopiarProveedores(pNuevo_Art_Id) Then
                                Throw New Exception(_MsgError)
                            End If
                            ' The supplier flag triggers two copies, and the agency copy runs only
                            ' if the first copy succeeded.
                            If Not CopiarProveedores_Agencia(pNuevo_Art_Id) Then
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Case 3 'Componentes de un articulo
                        If CType(Datos, Boolean) Then
                            If Not CopiarComposicion(pNuevo_Art_Id) Then
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Case 4 'Impuestos
                        If CType(Datos, Boolean) Then
                            If Not CopiarImpuestos(pNuevo_Art_Id) Then
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Case 5 'Sugeridos
                        If CType(Datos, Boolean) Then
                            If Not CopiarSugeridos(pNuevo_Art_Id) Then
                                Throw New Exception(_MsgError)
                            End If
                        End If
                End Select
                index += 1
            Next
            Return True
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends ten default-value tables to _Data in a fixed order, with only the supplier lookup
    ''' depending on pCadena_Id. Unlike Lista_Cambio_Precio, it does not clear _Data first. If a
    ''' table with the same name already exists, Tables.Add throws. The method then returns False,
    ''' and the tables added before the failure stay in _Data.
    ''' </summary>
    Public Function Obtener_Valor_Defecto_Ficha_Articulo(ByVal pCadena_Id As Integer) As Boolean
        Try
            _Data.Tables.Add(Obtener_Proveedor_Default(pCadena_Id))
            _Data.Tables.Add(Obtener_Casa_Default)
            _Data.Tables.Add(Obtener_Marca_Default)
            _Data.Tables.Add(Obtener_Categoria_Default)
            _Data.Tables.Add(Obtener_Subcategoria_Default)
            _Data.Tables.Add(Obtener_Subcategoria2_Default)
            _Data.Tables.Add(Obtener_Subcategoria3_Default)
            _Data.Tables.Add(Obtener_Subcategoria4_Default)
            _Data.Tables.Add(Obtener_Departamento_Default)
            _Data.Tables.Add(Obtener_Impuestos)
            Return True
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
