' Lists the items of one order for an order monitor: one entry per article and branch, with the
' article name, the requested quantity, the main image path and the branch name. A single DISTINCT
' query does the work. It starts from Exp_Analisis_Tiempos_PAR rows with Estatus "Totales" and
' left-joins order header, suborder header, branch, suborder detail, article and article image in
' that order, each join keyed on columns of an earlier alias. The rows come back as a list of
' TRegExp_Orden_Monitor_Articulo records built on the spot.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Configuracion
Imports WELVAVEX.Parametros


Public Class TExp_Orden_Monitor_Articulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Record buffer exposed through Col; Obtener_Articulos_Detalle_Orden builds fresh records and
    ''' neither reads nor writes it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegExp_Orden_Monitor_Articulo

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    Public Property Col() As WELVAVEX.AccesoTablas.TRegExp_Orden_Monitor_Articulo
        Get
            Return (_Cols)
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegExp_Orden_Monitor_Articulo)
            _Cols = value
        End Set
    End Property
    Protected Overrides Sub Record_Load()
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function Insert() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Modify() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ListKey() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Throw New NotImplementedException()
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Returns an empty list when the query runs but finds no rows, and Nothing when it fails to
    ''' open or throws, so callers must tell those two apart. pOrdenGrupo is matched against
    ''' OE.Eco_Venta_Id when pEsEcommerce is True and against OE.Orden_Id otherwise, the same two
    ''' keys that Obtener_Conteo_Ordenes folds into Orden_Grupo.
    ''' </summary>
    Public Function Obtener_Articulos_Detalle_Orden(ByVal pEmpresaId As Integer, ByVal pCallCenterId As Integer, ByVal pEsEcommerce As Boolean, ByVal pOrdenGrupo As Long) As List(Of TRegExp_Orden_Monitor_Articulo)
        Dim Q_Ord_Detalle As TQuery
        Dim _ListaArticulos As New List(Of TRegExp_Orden_Monitor_Articulo)
        Try
            Dim _Join_OE As New TJoin(TTipoJoin.Left, "Exp_Orden_Encabezado_Par", "OE", True)
            _Join_OE.Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join_OE.Where(New TField("OE", "CC_Id"), OperadoresFiltros.Igual, New TField("A", "CC_id"))
            _Join_OE.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

            ' SE is keyed on A's columns, so an order with several suborders yields one row per
            ' suborder here, and the branch and detail joins below fan out from SE rather than
            ' from A.
            Dim _Join_SE As New TJoin(TTipoJoin.Left, "Exp_Suborden_Encabezado_Par", "SE", True)
            _Join_SE.Where(New TField("SE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join_SE.Where(New TField("SE", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            _Join_SE.Where(New TField("SE", "CC_ID"), OperadoresFiltros.Igual, New TField("A", "CC_id"))

            Dim _Join_Suc As New TJoin(TTipoJoin.Left, "Sucursal", "SU", True)
            _Join_Suc.Where(New TField("SU", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
            _Join_Suc.Where(New TField("SU", "Suc_Id"), OperadoresFiltros.Igual, New TField("SE", "Suc_Id"))

            ' Detail lines are also matched on SE's Suc_Id, so each line stays tied to the
            ' suborder branch whose name SU supplies.
            Dim _Join_SD As New TJoin(TTipoJoin.Left, "Exp_Suborden_Detalle_Par", "SD", True)
            _Join_SD.Where(New TField("SD", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
            _Join_SD.Where(New TField("SD", "Suc_Id"), OperadoresFiltros.Igual, New TField("SE", "Suc_Id"))
            _Join_SD.Where(New TField("SD", "Orden_Id"), OperadoresFiltros.Igual, New TField("SE", "Orden_Id"))
            _Join_SD.Where(New TField("SD", "CC_Id"), OperadoresFiltros.Igual, New TField("SE", "CC_ID"))

            Dim _Join_Sup As New TJoin(TTipoJoin.Left, "Articulo", "AR", True)
            _Join_Sup.Where(New TField("AR", "Emp_Id"), OperadoresFiltros.Igual, New TField("SD", "Emp_Id"))
            _Join_Sup.Where(New TField("AR", "Articulo_Id"), OperadoresFiltros.Igual, New TField("SD", "Articulo_Id"))

            ' This is a left join, like the joins before it, so items whose article has no
            ' image row with Imagen_Principal = 1 are kept with an empty image path.
            Dim _Join_Sup_Img As New TJoin(TTipoJoin.Left, "Articulo_Imagenes", "AI", True)
            _Join_Sup_Img.Where(New TField("AI", "Emp_Id"), OperadoresFiltros.Igual, New TField("AR", "Emp_Id"))
            _Join_Sup_Img.Where(New TField("AI", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AR", "Articulo_Id"))
            _Join_Sup_Img.Where(New TField("AI", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))

            Q_Ord_Detalle = New TQuery(_Transaccion.Conexion)
            ' DISTINCT collapses identical rows, which arise when several A rows for the same
            ' order pass the filters below, since none of A's own columns is selected.
            Q_Ord_Detalle.Distinct = True
            Q_Ord_Detalle.Selected(New TField("SD", "Articulo_Id"))
            Q_Ord_Detalle.Selected(New TField("AR", "Articulo_Nombre"))
            Q_Ord_Detalle.Selected(New TField("SD", "Detalle_Pedido_Sucursal"))
            Q_Ord_Detalle.Selected(New TField("AI", "Imagen_Path"))
            Q_Ord_Detalle.Selected(New TField("SE", "Suc_Id"))
            Q_Ord_Detalle.Selected(New TField("SU", "Suc_Nombre"))
            Q_Ord_Detalle.From(New TFrom("Exp_Analisis_Tiempos_PAR", "A", True))
            Q_Ord_Detalle.From(_Join_OE)
            Q_Ord_Detalle.From(_Join_SE)
            Q_Ord_Detalle.From(_Join_Suc)
            Q_Ord_Detalle.From(_Join_SD)
            Q_Ord_Detalle.From(_Join_Sup)
            Q_Ord_Detalle.From(_Join_Sup_Img)

            Q_Ord_Detalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            Q_Ord_Detalle.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(pCallCenterId))
            Q_Ord_Detalle.Where(New TField("A", "Estatus"), OperadoresFiltros.Igual, New TValue("Totales"))
            ' For example, pEsEcommerce True with pOrdenGrupo 5001 selects every order whose
            ' Eco_Venta_Id is 5001, possibly several Orden_Id values, while False selects only
            ' Orden_Id 5001.
            If pEsEcommerce Then
                Q_Ord_Detalle.Where(New TField("OE", "Eco_Venta_Id"), OperadoresFiltros.Igual, New TValue(pOrdenGrupo))
            Else
                Q_Ord_Detalle.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrdenGrupo))
            End If


            ' Open returning False means the query itself failed; its MSG_Error is logged and kept
            ' in _MsgError, and Nothing replaces the list.
            If Q_Ord_Detalle.Open Then
                If Q_Ord_Detalle.RowCount > 0 Then
                    For Each _rows As DataRow In Q_Ord_Detalle.Data.Rows
                        ' Values other than Imagen_Path are assigned without a DBNull check and
                        ' converted implicitly to the record's property types; a failed conversion
                        ' lands in the Catch and the method returns Nothing.
                        _ListaArticulos.Add(New TRegExp_Orden_Monitor_Articulo With {
                            .Articulo_Id = _rows("Articulo_Id"),
                            .Articulo_Nombre = _rows("Articulo_Nombre"),
                            .Cantidad = _rows("Detalle_Pedido_Sucursal"),
                            .Imagen_Path = If(IsDBNull(_rows("Imagen_Path")), "", _rows("Imagen_Path")),
                            .Sucursal_Id = _rows("Suc_Id"),
                            .Sucursal_Nombre = _rows("Suc_Nombre")
                        })
                    Next
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q_Ord_Detalle.MSG_Error, "Obtener_Articulos_Detalle_Orden")
                _MsgError = Q_Ord_Detalle.MSG_Error
                _ListaArticulos = Nothing
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Obtener_Articulos_Detalle_Orden")
            _ListaArticulos = Nothing
        Finally
            ' Runs on every path, including after errors, so no call leaves the _Transaccion
            ' connection open.
            _Transaccion.Conexion.Close()
        End Try
        Return _ListaArticulos
    End Function

End Class
