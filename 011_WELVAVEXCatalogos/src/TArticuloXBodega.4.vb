' Maintains the location columns of Articulo_X_Bodega rows, which are keyed by company, branch,
' warehouse and article and hold an A set of three position ids and names and a B set used for
' overflow. The clearing methods blank one set for the article given in a ParamFilter. The update
' methods write one set from the shared _Cols record, so _Cols must be filled first. Bulk
' assignment parses an XML request with DeterminaValores_XML, splits its comma lists of articles
' and branches, and for each pair queries the matching rows, loads each row into _Cols and runs
' the position update chosen by the overflow flag. All statements use the connection of
' _Transaccion, and most methods catch exceptions, keep the message in _MsgError and return False
' or 0.
Imports System.Data
Imports WELVAVEX.AccesoDatos

Partial Public Class TArticuloXBodega
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Sets the three A position ids to 0 and their names to empty strings on the row matching the
    ''' company, branch, warehouse and article in Param. Success depends only on the statement
    ''' running, because the affected row count is not checked, so a filter that matches no row
    ''' still returns True.
    ''' </summary>
    Public Function Quitar_Articulo_Asignado(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            ' Tabla is the same TUpdate object seen through its TModify type; the table name,
            ' Execute and RowAfected go through it, while SetValue and Where go through Update.
            Dim Tabla As TModify = Update
            Tabla.Table = "Articulo_X_Bodega"


            Update.SetValue("AxB_Posicion_A1_Id", New WELVAVEX.AccesoDatos.TValue(0))
            Update.SetValue("AxB_Posicion_A2_Id", New WELVAVEX.AccesoDatos.TValue(0))
            Update.SetValue("AxB_Posicion_A3_Id", New WELVAVEX.AccesoDatos.TValue(0))

            Update.SetValue("AxB_Posicion_A1", New WELVAVEX.AccesoDatos.TValue(""))
            Update.SetValue("AxB_Posicion_A2", New WELVAVEX.AccesoDatos.TValue(""))
            Update.SetValue("AxB_Posicion_A3", New WELVAVEX.AccesoDatos.TValue(""))

            ' All four key columns are matched by equality, so only rows of that article in that
            ' warehouse and branch are touched.
            Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Bodega_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Bodega))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Articulo))

            If Tabla.Execute() Then
                Return True
            Else
                ' On a failed statement the update object's error text is saved through Save_Msg,
                ' tagged with this method's name, and also kept in _MsgError for the caller to
                ' read after the False return.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Quitar_Articulo_Asignado")
                Me._MsgError = Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions, including any raised while building the statement, end in the same False
            ' return; here the exception's Source is used as the tag instead of the method name.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears the B position columns the same way Quitar_Articulo_Asignado clears the A set,
    ''' leaving the A set untouched; it likewise returns True when no row matches.
    ''' </summary>
    Public Function Quitar_Articulo_OverFlow(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim Tabla As TModify = Update
            Tabla.Table = "Articulo_X_Bodega"

            Update.SetValue("AxB_Posicion_B1_Id", New WELVAVEX.AccesoDatos.TValue(0))
            Update.SetValue("AxB_Posicion_B2_Id", New WELVAVEX.AccesoDatos.TValue(0))
            Update.SetValue("AxB_Posicion_B3_Id", New WELVAVEX.AccesoDatos.TValue(0))

            Update.SetValue("AxB_Posicion_B1", New WELVAVEX.AccesoDatos.TValue(""))
            Update.SetValue("AxB_Posicion_B2", New WELVAVEX.AccesoDatos.TValue(""))
            Update.SetValue("AxB_Posicion_B3", New WELVAVEX.AccesoDatos.TValue(""))


            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Update.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            Update.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

            If Tabla.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Quitar_Articulo_OverFlow")
                Me._MsgError = Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the B position ids and names from _Cols into the row keyed by _Cols.Emp_Id, Suc_Id,
    ''' Bodega_Id and Articulo_Id, so _Cols must be loaded before the call, as Asignacion_Ejecuta
    ''' does. Unlike the clearing methods, it treats zero affected rows as failure.
    ''' </summary>
    Public Function Actualiza_Posicion_OverFlow() As Boolean
        Try
            Dim Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim Tabla As TModify = Update
            Tabla.Table = "Articulo_X_Bodega"

            Update.SetValue("AxB_Posicion_B1_id", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_B1_id))
            Update.SetValue("AxB_Posicion_B2_id", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_B2_id))
            Update.SetValue("AxB_Posicion_B3_id", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_B3_id))

            Update.SetValue("AxB_Posicion_B1", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_B1))
            Update.SetValue("AxB_Posicion_B2", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_B2))
            Update.SetValue("AxB_Posicion_B3", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_B3))

            Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Bodega_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))

            If Tabla.Execute() Then
                ' Zero affected rows means the article has no row in that branch and warehouse;
                ' this case is reported only in _MsgError, without Save_Msg.
                If Tabla.RowAfected > 0 Then
                    Return True
                Else
                    Me._MsgError = "El artículo no pertenece a la bodega"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Actualiza_Posicion_OverFlow")
                Me._MsgError = Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Works like Actualiza_Posicion_OverFlow but for the A position columns, with the same _Cols
    ''' precondition and the same zero-row rule.
    ''' </summary>
    Public Function Actualiza_Posicion_Normal() As Boolean
        Try
            Dim Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim Tabla As TModify = Update
            Tabla.Table = "Articulo_X_Bodega"

            Update.SetValue("AxB_Posicion_A1_id", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_A1_id))
            Update.SetValue("AxB_Posicion_A2_id", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_A2_id))
            Update.SetValue("AxB_Posicion_A3_id", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_A3_id))

            Update.SetValue("AxB_Posicion_A1", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_A1))
            Update.SetValue("AxB_Posicion_A2", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_A2))
            Update.SetValue("AxB_Posicion_A3", New WELVAVEX.AccesoDatos.TValue(_Cols.AxB_Posicion_A3))

            Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Bodega_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))

            If Tabla.Execute() Then
                If Tabla.RowAfected > 0 Then
                    Return True
                Else
                    Me._MsgError = "El artículo no pertenece a la bodega"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Actualiza_Posicion_Normal")
                Me._MsgError = Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Entry point for bulk assignment from an XML request. After DeterminaValores_XML fills the
    ''' filters, the position values and the overflow flag, it requires a non-empty branch list and
    ''' a positive company. It then calls Asignacion_Ejecuta once per branch, or once per article
    ''' and branch when articles are listed. The first failing call stops everything through an
    ''' exception, and updates made by earlier calls are not undone here.
    ''' </summary>
    Public Function Asigna_Posicion_Articulo(ByVal pXml As String) As Boolean
        Try
            Dim pEmp_Id As Integer
            Dim pSReserva As String = ""
            Dim SR As String
            Dim pDepto_Id As Integer
            Dim pBod_id As Integer
            Dim pProv_id As Integer = 0
            Dim pCategoria_id As Integer
            Dim pSubcategoria_id As Integer
            Dim pMarca_Id As Integer = 0
            Dim pCasa_id As Integer
            Dim pArticulo_id As String = ""
            Dim pExistencia_desde As Long
            Dim pExistencia_hasta As Long
            Dim pX As Integer, pY As Integer, pZ As Integer
            Dim pX_Text As String = "", pY_Text As String = "", pZ_Text As String = ""
            Dim pOverFlow As Integer
            Dim oP As New TArticulo(_Transaccion.Conexion)

            If Not DeterminaValores_XML(pXml, pEmp_Id, pSReserva, pDepto_Id, pBod_id, pProv_id, pCategoria_id, pSubcategoria_id _
                                      , pMarca_Id, pCasa_id, pArticulo_id, pExistencia_desde, pExistencia_hasta, pOverFlow _
                                      , pX, pY, pZ, pX_Text, pY_Text, pZ_Text) Then Throw New Exception(_MsgError)


            ' Both checks throw into the catch below, so the message reaches _MsgError and the
            ' method returns False.
            If pSReserva = "" Then Throw New Exception("Sucursales no seleccionadas")
            If pEmp_Id <= 0 Then Throw New Exception("Empresa no seleccionadas")


            If pArticulo_id <> "" Then
                ' Articles arrive as a comma list; for example, articles "10,20" with branches
                ' "1,2" give four Asignacion_Ejecuta calls in the order (10,1), (10,2), (20,1),
                ' (20,2).
                Dim vArticulo() As String = pArticulo_id.Split(","c)

                For Each pArticulo_id In vArticulo

                    ' Each listed code is replaced by the value Determina_Equivalente returns for
                    ' the company before it is used as the article filter; the loop variable
                    ' itself is reused to hold that value.
                    pArticulo_id = oP.Determina_Equivalente(pEmp_Id, pArticulo_id)

                    ' Each branch token is a string passed into the Integer branch parameter, so
                    ' it is converted at the call; a token that cannot be converted, such as the
                    ' empty piece in "1,,2", raises an exception that ends in the catch below.
                    Dim vReserva() As String = pSReserva.Split(","c)

                    For Each SR In vReserva
                        If Not Asignacion_Ejecuta(pEmp_Id, SR, pDepto_Id, pBod_id, pProv_id, pCategoria_id, pSubcategoria_id _
                                 , pMarca_Id, pCasa_id, pArticulo_id, pExistencia_desde, pExistencia_hasta, _
                                 pX, pY, pZ, pX_Text, pY_Text, pZ_Text, pOverFlow) Then Throw New Exception(_MsgError)
                    Next


                Next
            Else

                ' With no article list the article filter stays empty, so each branch call updates
                ' every row the remaining filters select.
                Dim vReserva() As String = pSReserva.Split(","c)

                For Each SR In vReserva
                    If Not Asignacion_Ejecuta(pEmp_Id, SR, pDepto_Id, pBod_id, pProv_id, pCategoria_id, pSubcategoria_id _
                              , pMarca_Id, pCasa_id, pArticulo_id, pExistencia_desde, pExistencia_hasta, _
                              pX, pY, pZ, pX_Text, pY_Text, pZ_Text, pOverFlow) Then Throw New Exception(_MsgError)
                Next


            End If

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds one query over Articulo_X_Bodega (alias AB) for a company, branch and warehouse,
    ''' narrowed by optional filters. It then loads each returned article into _Cols and runs one
    ''' position update per row. A numeric filter counts as unset at 0 or less, and a text filter
    ''' counts as unset when empty. There is no Try block, so exceptions from the query or a failed
    ''' update reach the caller. A query that returns no rows gives True with nothing changed.
    ''' </summary>
    Public Function Asignacion_Ejecuta(ByVal pEmp_id As Integer, ByVal pSuc_Id As Integer, ByVal pBod_id As Integer, _
    ByVal pProv_id As Integer, ByVal pDepto_Id As Integer, ByVal pCategoria_id As Integer, _
    ByVal pSubcategoria_id As Integer, ByVal pMarca_Id As Integer, ByVal pCasa_id As Integer, _
    ByVal pArticulo_id As String, ByVal pExistencia_desde As Long, ByVal pExistencia_hasta As Long, _
    ByVal pX As Integer, ByVal pY As Integer, ByVal pZ As Integer, _
    ByVal pX_Nombre As String, ByVal pY_Nombre As String, ByVal pZ_Nombre As String, ByVal pOverFlow As Integer) As Boolean


        Dim Result As Boolean = True
        Dim oData As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        Dim oRow As DataRow = Nothing
        oData.Clear()
        ' Each row's article id is read back below through the alias Art.
        oData.Selected(New TField("AB", "Articulo_id", "Art"))
        oData.Selected(New TField("AB", "AxB_Existencia", "Existencia"))

        ' Articulo_Info (alias A) joins only when a category or casa filter is set. The
        ' department, subcategory and brand filters live on A, so without a category or casa those
        ' values have no effect on the query.
        If pCategoria_id > 0 Or pCasa_id > 0 Then
            oData.From(New TFrom("Articulo_Info", "A", True))
            oData.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))

            If pArticulo_id <> "" Then oData.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
            If pDepto_Id > 0 Then oData.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TValue(pDepto_Id))
            If pCategoria_id > 0 Then

                oData.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(pCategoria_id))
                ' The subcategory is applied only together with a category.
                If pSubcategoria_id > 0 Then oData.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(pSubcategoria_id))
            End If

            If pMarca_Id > 0 Then oData.Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TValue(pMarca_Id))
            If pCasa_id > 0 Then oData.Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TValue(pCasa_id))
        End If


        oData.From(New TFrom("Articulo_X_Bodega", "AB", True))
        ' When A is in the query, AB is tied to it by company and article instead of being
        ' filtered by value, so the filters placed on A also limit AB.
        If pCategoria_id > 0 Or pCasa_id > 0 Then
            oData.Where(New TField("AB", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        Else
            oData.Where(New TField("AB", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        End If

        oData.Where(New TField("AB", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

        oData.Where(New TField("AB", "Bodega_id"), OperadoresFiltros.Igual, New TValue(pBod_id))

        If pCategoria_id > 0 Or pCasa_id > 0 Then
            oData.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
        ElseIf pArticulo_id <> "" Then
            oData.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
        End If

        ' Setting either bound applies both as given: desde 5 with hasta 100 keeps existences from
        ' 5 to 100, while desde 5 with hasta 0 keeps none.
        If pExistencia_desde > 0 Or pExistencia_hasta > 0 Then
            oData.Where(New TField("AB", "AxB_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(pExistencia_desde))
            oData.Where(New TField("AB", "AxB_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(pExistencia_hasta))
        End If

        ' A supplier filter adds Articulo_X_Proveedor (alias AP), tied to AB by company and
        ' article, so only articles linked to that supplier remain.
        If pProv_id > 0 Then
            oData.From(New TFrom("Articulo_X_Proveedor", "AP", True))
            oData.Where(New TField("AP", "Emp_Id"), OperadoresFiltros.Igual, New TField("AB", "Emp_Id"))
            oData.Where(New TField("AP", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
            oData.Where(New TField("AP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AB", "Articulo_Id"))
        End If

        If oData.Open() Then

            If oData.RowCount > 0 Then

                ' Both the A and B sets in _Cols receive the same ids and names, so whichever
                ' update pOverFlow selects finds its values loaded. The key fields come from the
                ' parameters and the article comes from the row.
                For Each oRow In oData.Data.Rows

                    _Cols.Emp_Id = pEmp_id
                    _Cols.Suc_Id = pSuc_Id
                    _Cols.Bodega_Id = pBod_id
                    _Cols.Articulo_Id = oRow("Art")

                    _Cols.AxB_Posicion_A1_id = pX
                    _Cols.AxB_Posicion_A2_id = pY
                    _Cols.AxB_Posicion_A3_id = pZ


                    _Cols.AxB_Posicion_A1 = pX_Nombre
                    _Cols.AxB_Posicion_A2 = pY_Nombre
                    _Cols.AxB_Posicion_A3 = pZ_Nombre


                    _Cols.AxB_Posicion_B1_id = pX
                    _Cols.AxB_Posicion_B2_id = pY
                    _Cols.AxB_Posicion_B3_id = pZ

                    _Cols.AxB_Posicion_B1 = pX_Nombre
                    _Cols.AxB_Posicion_B2 = pY_Nombre
                    _Cols.AxB_Posicion_B3 = pZ_Nombre


                    ' 0 and 1 are the only handled values; any other value updates nothing, yet
                    ' the method still returns True. A failed update throws with _MsgError, and
                    ' rows already updated in this loop stay as they are.
                    Select Case pOverFlow
                        Case 0  'Normal
                            If Not Me.Actualiza_Posicion_Articulo() Then Throw New Exception(_MsgError)
                        Case 1  'OverFlow 
                            If Not Me.Actualiza_Posicion_Articulo_OverFlow() Then Throw New Exception(_MsgError)
                    End Select
                Next

            End If

        Else
            ' A failed query is logged under the calling entry point's tag and returns False
            ' without throwing.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "Asigna_Posicion_Articulo")
            Me._MsgError = oData.MSG_Error
            Result = False
        End If

        Return Result



    End Function

    ''' <summary>
    ''' Follows the same flow as Asigna_Posicion_Articulo, but each article and branch pair goes to
    ''' Asignacion_Ejecuta_Cantidad, which returns a number. Any result of 0 or less stops
    ''' processing through an exception, and the method returns 0 on any failure. Cantidad is
    ''' overwritten per call, so only the last pair's value is returned: with articles "10,20" and
    ''' branches "1,2", that is the value for the equivalent of article 20 in branch 2.
    ''' </summary>
    Public Function Asigna_Posicion_Articulo_Cantidad(ByVal pXml As String) As System.Double
        Try
            Dim Cantidad As Double = 0
            Dim pEmp_Id As Integer
            Dim pSReserva As String = ""
            Dim SR As String
            Dim pDepto_Id As Integer
            Dim pBod_id As Integer
            Dim pProv_id As Integer = 0
            Dim pCategoria_id As Integer
            Dim pSubcategoria_id As Integer
            Dim pMarca_Id As Integer = 0
            Dim pCasa_id As Integer
            Dim pArticulo_id As String = ""
            Dim pExistencia_desde As Long
            Dim pExistencia_hasta As Long
            Dim pX As Integer, pY As Integer, pZ As Integer
            Dim pX_Text As String = "", pY_Text As String = "", pZ_Text As String = ""
            Dim pOverFlow As Integer
            Dim oP As New TArticulo(_Transaccion.Conexion)

            If Not DeterminaValores_XML(pXml, pEmp_Id, pSReserva, pDepto_Id, pBod_id, pProv_id, pCategoria_id, pSubcategoria_id _
                                      , pMarca_Id, pCasa_id, pArticulo_id, pExistencia_desde, pExistencia_hasta, pOverFlow _
                                      , pX, pY, pZ, pX_Text, pY_Text, pZ_Text) Then Throw New Exception(_MsgError)


            If pSReserva = "" Then Throw New Exception("Sucursales no seleccionadas")
            If pEmp_Id <= 0 Then Throw New Exception("Empresa no seleccionadas")


            If pArticulo_id <> "" Then
                Dim vArticulo() As String = pArticulo_id.Split(","c)

                For Each pArticulo_id In vArticulo
                    pArticulo_id = oP.Determina_Equivalente(pEmp_Id, pArticulo_id)


                    Dim vReserva() As String = pSReserva.Split(","c)

                    For Each SR In vReserva
                        Cantidad = Asignacion_Ejecuta_Cantidad(pEmp_Id, SR, pDepto_Id, pBod_id, pProv_id, pCategoria_id, pSubcategoria_id _
                                 , pMarca_Id, pCasa_id, pArticulo_id, pExistencia_desde, pExistencia_hasta, _
                                 pX, pY, pZ, pX_Text, pY_Text, pZ_Text, pOverFlow)

                        ' A result of 0 or less counts as failure; the exception carries whatever
                        ' _MsgError holds after that call.
                        If Cantidad <= 0 Then Throw New Exception(_MsgError)

                    Next


                Next
            Else

                Dim vReserva() As String = pSReserva.Split(","c)

                For Each SR In vReserva
                    Cantidad = Asignacion_Ejecuta_Cantidad(pEmp_Id, SR, pDepto_Id, pBod_id, pProv_id, pCategoria_id, pSubcategoria_id _
                              , pMarca_Id, pCasa_id, pArticulo_id, pExistencia_desde, pExistencia_hasta, _
                              pX, pY, pZ, pX_Text, pY_Text, pZ_Text, pOverFlow)

                    If Cantidad <= 0 Then Throw New Exception(_MsgError)

                Next


            End If

            ' Only a positive value reaches this line: both lists yield at least one call, and
            ' every result of 0 or less throws first.
            Return Cantidad

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' A 0 result means failure, and the caller reads _MsgError for the reason.
            Return 0
        End Try
    End Function

End Class
