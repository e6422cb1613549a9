' Adds article queries and a barcode check to the partial TArticulo table manager. Every query is
' built as a TQuery on the current transaction's connection and is filtered by company. Exceptions
' are caught inside each method, logged through Save_Msg and copied to _MsgError, so callers get
' Nothing or False instead of an exception. Info_Etiqueta loads its result into the instance's
' _Data and needs _Cols.Emp_Id and _Cols.Articulo_Id set beforehand. The list methods return
' TRegArticulo records instead; all of them except Articulo_ListaEcommerce take the company from
' _Cols.Emp_Id.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Torverix
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.BITACORASQL


Imports WELVAVEX.MENSAJES



Partial Public Class TArticulo
    Inherits TManagerTable


    ''' <summary>
    ''' Returns the company's articles flagged with Articulo_Servicio_Externo = 1, copying only the
    ''' id into each record. It returns Nothing both when no rows match and when the query fails to
    ''' open, whereas Validar_Articulos_Tipo_Servicio returns an empty list in those cases.
    ''' </summary>
    Public Function Lista_Articulos_Tipo_Servicio() As List(Of TRegArticulo)
        Try
            Dim qry As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            qry.Selected(New TField("A", "Articulo_Id", "Id"))
            qry.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            qry.Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(1))
            qry.From(New TFrom("Articulo", "A", True))
            If qry.Open Then
                If qry.RowCount > 0 Then
                    Return (From A In qry.Data.Rows
                            Select New TRegArticulo With {
                                .Articulo_Id = A("Id")
                            }).ToList()
                Else
                    Return Nothing
                End If
            End If
            Return Nothing
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one article's label data into _Data and returns True, or returns False with _MsgError
    ''' set. Subcategory, brand, article type and company are joined through WHERE equalities, which
    ''' act as inner joins. An article lacking any of those related rows therefore yields no row and
    ''' ends as "No hay datos".
    ''' </summary>
    Public Function Info_Etiqueta() As Boolean
        Try

            Dim parempres as new Welvavex.Parametros.TParametrosEmpresa(Me._Transaccion.Conexion)


            Dim qryDatos As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            qryDatos.Selected(New TField("B", "Articulo_Id"))
            qryDatos.Selected(New TField("B", "Articulo_Nombre"))
            ' Articulo_Precio is a constant 0 cast to Int, so the column exists in the result but
            ' always holds zero.
            qryDatos.Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Articulo_Precio"))


            qryDatos.Selected(New TField("B", "Marca_Id"))
            qryDatos.Selected(New TField("B", "Depto_Id"))
            qryDatos.Selected(New TField("H", "Emp_Nombre"))

            qryDatos.Selected(New WELVAVEX.AccesoDatos.TField("E", "SubCategoria_Nombre", "SubCategoria_Articulo"))
            qryDatos.Selected(New WELVAVEX.AccesoDatos.TField("F", "Marca_Nombre", "Marca_Articulo"))
            qryDatos.Selected(New WELVAVEX.AccesoDatos.TField("G", "Tipo_Articulo_Nombre", "Tipo_Articulo"))

            qryDatos.From(New TFrom("Articulo", "B", True))
            qryDatos.From(New TFrom("Subcategoria_Articulo", "E", True))
            qryDatos.From(New TFrom("Marca", "F", True))
            qryDatos.From(New TFrom("Tipo_Articulo", "G", True))
            qryDatos.From(New TFrom("Empresa", "H", True))


            qryDatos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            qryDatos.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Articulo_Id))


            'SubCategoria_Articulo Relacion
            qryDatos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            ' Subcategories are matched on company, category and subcategory together, so a
            ' SubCategoria_Id reused under another category or company does not join.
            qryDatos.Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E", "Categoria_Id"))
            qryDatos.Where(New TField("B", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E", "SubCategoria_Id"))

            'Marca Inner
            qryDatos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            ' Brands are matched per company, so the same Marca_Id in another company is ignored.
            qryDatos.Where(New TField("B", "Marca_Id"), OperadoresFiltros.Igual, New TField("F", "Marca_Id"))

            'Tipo_Articulo
            qryDatos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            qryDatos.Where(New TField("B", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TField("G", "Tipo_Articulo_Id"))

            'Empresa Relacion
            qryDatos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))

            If qryDatos.Open Then
                If qryDatos.RowCount > 0 Then
                    Me._Eof = False
                    ' _Data is cleared before the new table is added, so it holds only this
                    ' result. _Cols is re-initialized only after that table is in place.
                    Me.Clear()
                    Me._Data.Tables.Add(qryDatos.Data)

                    Me._MsgError = ""
                    Me._Cols.Initialize()
                    Return True
                Else
                    ' _Eof marks that the last load found nothing, so callers can test it
                    ' alongside the False result.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Return False
                End If
            Else
                ' A failed open is raised as an exception carrying the query's own message. The
                ' catch below then logs it and returns False, like any other error.
                Throw New Exception(qryDatos.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Info_Etiqueta")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Filters the given ids with an IN set built by TConjunto and keeps those that are external
    ''' services in the current company. For example, if ids 2 and 3 are passed and only 2 is
    ''' flagged, the list holds one record with Articulo_Id 2. The result is an empty list when
    ''' nothing matches or the query fails to open, and Nothing only when an exception is caught.
    ''' </summary>
    Public Function Validar_Articulos_Tipo_Servicio(ByVal pArticulos_Ids As String) As List(Of TRegArticulo)
        Try
            Dim qry As New TQuery(Me._Transaccion.Conexion)

            qry.Selected(New TField("A", "Articulo_Id"))
            qry.From(New TFrom("Articulo", "A", True))
            qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulos_Ids))
            qry.Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(1))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))


            If qry.Open Then
                If qry.RowCount > 0 Then
                    Dim list As List(Of TRegArticulo) = (From A In qry.Data.Rows
                                                         Select New TRegArticulo With {
                                                             .Articulo_Id = A("Articulo_Id")
                                                        }).ToList()


                    Return list
                End If
            End If
            Return New List(Of TRegArticulo)
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Dispatches on pTipo against the literals "UPC", "GTIN" and "GTIN14", and any other value
    ''' returns False. Only the GTIN check receives pIncluyeDigitoValidador.
    ''' </summary>
    Public Function Validar_Codigo_Barra(ByVal pCodigo As String, ByVal pTipo As String, ByVal pIncluyeDigitoValidador As Boolean) As Boolean
        Try
            ' Cleared first so a check digit from an earlier call is not left behind when
            ' validation fails or the type is unknown.
            Me._Codigo_Validador = ""

            Select Case (pTipo)
                Case "UPC"
                    Return Validar_Codigo_UPC(pCodigo)
                Case "GTIN"

                    Return Validar_Codigo_GTIN(pCodigo, pIncluyeDigitoValidador)
                Case "GTIN14"
                    Return Validar_Codigo_GTIN14(pCodigo)

            End Select

            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the company as a parameter rather than from _Cols and selects only articles flagged
    ''' for ecommerce sale. The result is an empty list when no rows match, Nothing when the query
    ''' fails to open, and Nothing when an exception is caught.
    ''' </summary>
    Public Function Articulo_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegArticulo)
        Try
            Dim qryData As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Dim image As New List(Of TRegArticulo)

            qryData.Selected(New TField("A", "Articulo_Id", "Id"))
            qryData.Selected(New TField("A", "Categoria_Id", "Categoria"))
            qryData.Selected(New TField("A", "Casa_Id", "Casa"))
            qryData.Selected(New TField("A", "Depto_Id", "Depto"))
            qryData.Selected(New TField("A", "Marca_Id", "Marca"))
            qryData.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            qryData.Selected(New TField("A", "Articulo_Nombre_Corto", "Nombre_Corto"))
            qryData.Selected(New TField("A", "Articulo_Codigo_Principal", "Codigo_Principal"))
            qryData.Selected(New TField("A", "Articulo_Sugerencia", "Sugerencia"))
            qryData.Selected(New TField("A", "Articulo_Peso_Empaque", "Peso"))

            qryData.From(New TFrom("Articulo", "A", True))

            qryData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            qryData.Where(New TField("A", "Articulo_Venta_Ecommerce"), OperadoresFiltros.Igual, New TValue(1))

            If qryData.Open Then
                If qryData.RowCount > 0 Then
                    ' The CInt, CStr and CDbl conversions throw on DBNull. One null column in any
                    ' row therefore sends control to the catch, and the whole call returns Nothing
                    ' instead of a partial list.
                    image = (From datos In qryData.Data.Rows
                             Select New TRegArticulo With {
                                   .Articulo_Id = CStr(datos("Id")),
                                   .Categoria_Id = CInt(datos("Categoria")),
                                   .Casa_Id = CInt(datos("Casa")),
                                   .Depto_Id = CInt(datos("Depto")),
                                   .Nombre = CStr(datos("Nombre")),
                                   .Nombre_Corto = CStr(datos("Nombre_Corto")),
                                   .Codigo_Principal = CStr(datos("Codigo_Principal")),
                                   .Sugerencia = CStr(datos("Sugerencia")),
                                   .Peso_Empaque = CDbl(datos("Peso")),
                                   .Marca_Id = CInt(datos("Marca"))
                        }).ToList
                End If
            Else
                image = Nothing
            End If

            Return image


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

End Class
