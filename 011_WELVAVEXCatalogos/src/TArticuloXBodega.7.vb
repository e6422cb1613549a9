' Builds database queries and updates through the TQuery and TUpdate builders on the shared
' _Transaccion connection, keeping results and errors in inherited state (_Data, _Cols, _Eof,
' _MsgError). ObtenerNiveles loads one company's hierarchy of levels, branches and warehouses into
' _Data, with two editable flag columns. Determina_Equivalente resolves an article code through
' two lookup tables. DeterminaValores_XML unpacks a filter document into ByRef variables. The two
' Actualiza methods write position columns to the row whose keys are held in _Cols. None of the
' methods throws: failures come back as False or as the unchanged input code, with the message
' left in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Xml

Partial Public Class TArticuloXBodega
    Inherits TManagerTable

#Region " Campos "

#End Region

#Region "Metodos Protegidos"

    ''' <summary>
    ''' Joins seven tables into a single result: company, Nivel1, Nivel2, Nivel3, branch, warehouse
    ''' and branch type. Each table is linked to the one before it by the shared key columns listed
    ''' in the WHERE region, so every row is one warehouse together with its full chain of parents.
    ''' </summary>
    Protected Function ObtenerNiveles(ByVal Param As ParamFilter) As Boolean
        Try
            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Emp_Id"))
            q.Selected(New TField("A", "Emp_Nombre"))
            q.Selected(New TField("B", "Nivel1_Id"))
            q.Selected(New TField("B", "Nivel1_Nombre"))
            q.Selected(New TField("C", "Nivel2_Id"))
            q.Selected(New TField("C", "Nivel2_Nombre"))
            q.Selected(New TField("D", "Nivel3_Id"))
            q.Selected(New TField("D", "Nivel3_Nombre"))
            q.Selected(New TField("E", "Suc_Id"))
            q.Selected(New TField("E", "Suc_Nombre"))
            q.Selected(New TField("F", "Bodega_Id"))
            q.Selected(New TField("F", "Bodega_Nombre"))
            ' Two constant False columns are added so that each row carries Activo and Asociado
            ' flags for the caller to set later.
            q.Selected(New TValue(False, "Activo"))
            q.Selected(New TValue(False, "Asociado"))
#Region "FROM"
            q.From(New TFrom("Empresa", "A", True))
            q.From(New TFrom("Nivel1", "B", True))
            q.From(New TFrom("Nivel2", "C", True))
            q.From(New TFrom("Nivel3", "D", True))
            q.From(New TFrom("Sucursal", "E", True))
            q.From(New TFrom("Bodega", "F", True))
            q.From(New TFrom("Tipo_Sucursal", "G", True))
#End Region
#Region "WHERE"
            ' Only the company in Param.Empresa is loaded, and every later table inherits this
            ' restriction through its Emp_Id join.
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The Mayor 0 condition, repeated at every level, leaves out rows whose id is 0 or
            ' negative.
            q.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))

            q.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            ' Matching on both Emp_Id and Nivel1_Id ties a Nivel2 row only to its own parent
            ' Nivel1 row, because Nivel2 ids are scoped by their parent.
            q.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
            q.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))

            q.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            q.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            q.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            q.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))
            ' -------------------------
            ' Filtro de Sucursales  
            ' -------------------------
            q.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            q.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            ' Keeps only branches whose Suc_CEDI equals Param.EsCedi.
            q.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
            q.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            q.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
            q.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))


            q.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            q.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            q.Where(New TField("F", "Bodega_Id"), OperadoresFiltros.Mayor, New TValue(0))
            ' ------------------------
            ' Filtro de Tipo de Elemento 
            ' ------------------------
            q.Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            q.Where(New TField("G", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("E", "TipoSucursal_Id"))
            ' A TipoElemento of 0 or less adds no type filter, so branches of every type are
            ' returned.
            If Param.TipoElemento > 0 Then
                q.Where(New TField("G", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoElemento))
            End If
#End Region

#Region "ORDER BY"
            ' Sorting by each name from company down to warehouse keeps the rows grouped
            ' hierarchically.
            q.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
            q.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
            q.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
            q.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
            q.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)
            q.OrdenBy(New TField("F", "Bodega_Nombre"), TipoOrden.Ascendente)
#End Region
            If q.Open Then
                ' _Eof is True when the query returned no rows. Even then the empty table is still
                ' stored and the method returns True.
                _Eof = q.RowCount <= 0
                Clear()
                _Data.Tables.Add(q.Data)

                ' The flag columns are made writable so that callers can tick Activo or Asociado
                ' on individual rows of the loaded result.
                _Data.Tables(0).Columns("Asociado").ReadOnly = False
                _Data.Tables(0).Columns("Activo").ReadOnly = False


                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' The builder's error text is copied so the caller can read it after getting
                ' False.
                _MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the code first in Articulo_Equivalente (Equivalente_Id) and then in Dum14 (Dum_Id),
    ''' and returns the Articulo_Id of the first matching row. If neither table matches, the code is
    ''' returned unchanged. For example, "X" found in neither table comes back as "X". On a query
    ''' error or exception the input is also returned, and _MsgError is set.
    ''' </summary>
    Public Function Determina_Equivalente(ByVal pEmp_id As Integer, ByVal pArt_id As String) As String
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Articulo_Id"))
            Q.From(New TFrom("Articulo_Equivalente", "A", True))
            Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Q.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            If Q.Open Then
                If Q.RowCount > 0 Then
                    Return CStr(Q.Data.Rows(0).Item("Articulo_Id"))
                Else
                    ' The same builder is reset and reused for the second lookup.
                    Q.Clear()

                    Q.Selected(New TField("A", "Articulo_Id"))
                    Q.From(New TFrom("Dum14", "A", True))
                    Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    Q.Where(New TField("A", "Dum_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

                    If Q.Open Then
                        If Q.RowCount > 0 Then
                            Return CStr(Q.Data.Rows(0).Item("Articulo_Id"))
                        Else
                            Return pArt_id
                        End If
                    Else
                        _MsgError = Q.MSG_Error
                        Return pArt_id
                    End If
                End If
            Else
                _MsgError = Q.MSG_Error
                Return pArt_id
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return pArt_id
        End Try
    End Function

    ''' <summary>
    ''' Reads the child elements of the document's second top-level node. Each element's name
    ''' selects which ByRef output receives its first attribute's value. Outputs with no matching
    ''' element keep the caller's values. For a repeated element, the last value wins, except for
    ''' Artículo.
    ''' </summary>
    Private Function DeterminaValores_XML(ByVal pXml As String, ByRef pEmp_id As Integer, ByRef pSucursal As String, ByRef pBod_id As Integer, ByRef pProv_id As Integer, ByRef pDepto_Id As Integer, ByRef pCategoria_id As Integer, ByRef pSubcategoria_id As Integer, ByRef pMarca_Id As Integer, ByRef pCasa_id As Integer, ByRef pArticulo_id As String, ByRef pExistencia_desde As Long, ByRef pExistencia_hasta As Long, ByRef pOverFlow As Integer, ByRef pX_id As Integer, ByRef pY_id As Integer, ByRef pZ_id As Integer, ByRef pX_Nombre As String, ByRef pY_Nombre As String, ByRef pZ_Nombre As String) As Boolean

        Try
            Dim myxdoc As New XmlDocument
            ' With the resolver cleared, no external DTDs or entities are fetched while the string
            ' is parsed.
            myxdoc.XmlResolver = Nothing
            myxdoc.LoadXml(pXml)
            ' Index 1 expects one node, such as an XML declaration, to come before the root
            ' element that holds the filter elements.
            For Each myNode As XmlNode In myxdoc.ChildNodes(1)
                Dim datos As XmlNamedNodeMap = myNode.Attributes
                Select Case myNode.Name
                    ' CInt and CLng throw on non-numeric text, as does Item(0) on an element with
                    ' no attributes. The Catch then returns False, but outputs assigned before the
                    ' failure keep their new values.
                    Case "Empresa" : pEmp_id = CInt(datos.Item(0).Value)
                    Case "Bodega" : pBod_id = CInt(datos.Item(0).Value)
                    Case "Proveedor" : pProv_id = CInt(datos.Item(0).Value)
                    Case "Departamento" : pDepto_Id = CInt(datos.Item(0).Value)
                    Case "Categoria" : pCategoria_id = CInt(datos.Item(0).Value)
                    Case "Subcategoria" : pSubcategoria_id = CInt(datos.Item(0).Value)
                    Case "Marca" : pMarca_Id = CInt(datos.Item(0).Value)
                    Case "Casa" : pCasa_id = CInt(datos.Item(0).Value)
                    ' The element name must include the accent. Repeated Artículo elements build a
                    ' comma-separated list; for example, values 10 and 25, starting from an empty
                    ' string, give "10,25".
                    Case "Artículo" : If pArticulo_id = "" Then pArticulo_id = datos.Item(0).Value Else pArticulo_id &= "," & datos.Item(0).Value
                    Case "Existencia_desde" : pExistencia_desde = CLng(datos.Item(0).Value)
                    Case "Existencia_hasta" : pExistencia_hasta = CLng(datos.Item(0).Value)
                    Case "Sucursales" : pSucursal = datos.Item(0).Value
                    Case "OverFlow" : pOverFlow = CInt(datos.Item(0).Value)
                    Case "X_id" : pX_id = CInt(datos.Item(0).Value)
                    Case "Y_id" : pY_id = CInt(datos.Item(0).Value)
                    Case "Z_id" : pZ_id = CInt(datos.Item(0).Value)
                    Case "X_nombre" : pX_Nombre = datos.Item(0).Value
                    Case "Y_nombre" : pY_Nombre = datos.Item(0).Value
                    Case "Z_nombre" : pZ_Nombre = datos.Item(0).Value
                End Select
            Next
            Return True
        Catch ex As Exception
            ' The error is both logged through Save_Msg and kept in _MsgError for the caller.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes the three B position ids and values from _Cols into Articulo_X_Bodega. The target row
    ''' is matched on the company, branch, warehouse and article keys that are also read from _Cols,
    ''' so _Cols must be filled before the call.
    ''' </summary>
    Private Function Actualiza_Posicion_Articulo_OverFlow() As Boolean
        Try
            Dim Q As New TUpdate(_Transaccion.Conexion)
            Q.Table = "Articulo_X_Bodega"
            Q.SetValue("AxB_Posicion_B1_id", New TValue(_Cols.AxB_Posicion_B1_id))
            Q.SetValue("AxB_Posicion_B2_id", New TValue(_Cols.AxB_Posicion_B2_id))
            Q.SetValue("AxB_Posicion_B3_id", New TValue(_Cols.AxB_Posicion_B3_id))
            Q.SetValue("AxB_Posicion_B1", New TValue(_Cols.AxB_Posicion_B1))
            Q.SetValue("AxB_Posicion_B2", New TValue(_Cols.AxB_Posicion_B2))
            Q.SetValue("AxB_Posicion_B3", New TValue(_Cols.AxB_Posicion_B3))
            Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Q.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            ' When Execute fails, the builder's error message is passed on through _MsgError.
            If Q.Execute Then
                Return True
            Else
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as the OverFlow variant, but it sets the A position columns. This lets the A and B
    ''' positions of a row be updated independently of each other.
    ''' </summary>
    Private Function Actualiza_Posicion_Articulo() As Boolean
        Try
            Dim Q As New TUpdate(_Transaccion.Conexion)
            Q.Table = "Articulo_X_Bodega"
            Q.SetValue("AxB_Posicion_A1_id", New TValue(_Cols.AxB_Posicion_A1_id))
            Q.SetValue("AxB_Posicion_A2_id", New TValue(_Cols.AxB_Posicion_A2_id))
            Q.SetValue("AxB_Posicion_A3_id", New TValue(_Cols.AxB_Posicion_A3_id))
            Q.SetValue("AxB_Posicion_A1", New TValue(_Cols.AxB_Posicion_A1))
            Q.SetValue("AxB_Posicion_A2", New TValue(_Cols.AxB_Posicion_A2))
            Q.SetValue("AxB_Posicion_A3", New TValue(_Cols.AxB_Posicion_A3))
            Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Q.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            ' Any other row with the same four keys would be updated too.
            If Q.Execute Then
                Return True
            Else
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region


End Class
