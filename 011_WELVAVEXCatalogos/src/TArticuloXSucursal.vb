' Keeps the per-branch cost and price record of an article in the Articulo_x_Sucursal table, keyed
' by company (Emp_Id), branch (Suc_Id) and article (Articulo_Id). The Col record is the working
' row: Insert and Modify write its fields to the table, Remove deletes the row matching its three
' key fields, and ListKey reads the matching row back, joined to Articulo. Each data method builds
' its command on _Transaccion.Conexion, so the inherited transaction must hold a connection before
' any call. No method lets an exception escape: the message is passed to Save_Msg, kept in
' _MsgError, and the method returns False, or 0 for the discount lookup.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TArticuloXSucursal : Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' The single current record of this manager. Insert, Modify and Remove read their values from
    ''' it, Articulo_Obtener_Mejor_Descuento reads its Emp_Id and Suc_Id, and ListKey resets it when
    ''' nothing matches.
    ''' </summary>
    Dim _Cols As New WELVAVEX.AccesoTablas.TRegArticuloXSucursal

    Private _Empresa As Integer, _Sucursales As String, _Proveedores As String, _Categorias As String, _Subcategorias As String, _Casas As String, _Articulos As String, _Formula As Integer
    Private _Valor1 As Double, _Valor2 As Double, _Valor3 As Double, _Valor4 As Double, _Valor5 As Double, _Valor6 As Double
    Const Tipo_Regimen_Simplificado As Integer = 2
    Private Const Cien_Porciento As Double = 100.000000001
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Replacing Col swaps the whole record object. The key fields (Emp_Id, Suc_Id, Articulo_Id)
    ''' must be filled here before Modify, Remove or ListKey, because those methods filter only on
    ''' them.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegArticuloXSucursal
        Get
            Col = _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegArticuloXSucursal)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Adds one row with every column taken from _Cols, including the three key columns. It returns
    ''' True only when Cmd.Execute reports success.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Cmd As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Cmd.Table = "Articulo_x_Sucursal"
            Cmd.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Cmd.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Cmd.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            Cmd.Into("Documento_tipo", New TValue(_Cols.tipo))
            Cmd.Into("Documento_id", New TValue(_Cols.Documento_id))
            Cmd.Into("AxS_Costo_Bruto", New TValue(_Cols.Costo_Bruto))
            Cmd.Into("AxS_Descuento", New TValue(_Cols.Descuento))
            Cmd.Into("AxS_Desc_Precios", New TValue(_Cols.Descuento_Precios))
            Cmd.Into("AxS_Porc_Descuento", New TValue(_Cols.Porc_Descuento))
            Cmd.Into("AxS_Pronto_Pago", New TValue(_Cols.Pronto_Pago))
            Cmd.Into("AxS_Porc_Pronto_Pago", New TValue(_Cols.Porc_Pronto_Pago))
            Cmd.Into("AxS_Costo_Neto", New TValue(_Cols.Costo_Neto))
            Cmd.Into("AxS_Impuesto", New TValue(_Cols.Impuesto))
            Cmd.Into("AxS_Porc_Impuesto", New TValue(_Cols.Porc_Impuesto))
            Cmd.Into("AxS_Costo_Total", New TValue(_Cols.Costo_Total))
            Cmd.Into("Prov_id", New TValue(_Cols.Prov_id))
            Cmd.Into("AxS_Costo_Actual", New TValue(_Cols.Costo_Actual))
            Cmd.Into("AxS_Costo_Anterior", New TValue(_Cols.Costo_Anterior))
            Cmd.Into("AxS_Ultimo_Costo", New TValue(_Cols.Ultimo_Costo))
            Cmd.Into("AxS_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
            Cmd.Into("AxS_Margen1", New TValue(_Cols.Margen1))
            Cmd.Into("AxS_Margen2", New TValue(_Cols.Margen2))
            Cmd.Into("AxS_Margen3", New TValue(_Cols.Margen3))
            Cmd.Into("AxS_Margen4", New TValue(_Cols.Margen4))
            Cmd.Into("AxS_Margen5", New TValue(_Cols.Margen5))
            Cmd.Into("AxS_Margen6", New TValue(_Cols.Margen6))
            Cmd.Into("AxS_Precio1", New TValue(_Cols.Precio1))
            Cmd.Into("AxS_Precio2", New TValue(_Cols.Precio2))
            Cmd.Into("AxS_Precio3", New TValue(_Cols.Precio3))
            Cmd.Into("AxS_Precio4", New TValue(_Cols.Precio4))
            Cmd.Into("AxS_Precio5", New TValue(_Cols.Precio5))
            Cmd.Into("AxS_Precio6", New TValue(_Cols.Precio6))
            Cmd.Into("AxS_Activo", New TValue(_Cols.Activo))
            ' The update stamp is always the current local time, not a value from the record.
            ' Setting a date on _Cols has no effect on this column, here or in Modify.
            Cmd.Into("AxS_Fec_Actualizacion", New TValue(Now))
            Cmd.Into("AxS_Fecha_Act_UC", New TValue(_Cols.Fecha_Act_UC))
            Cmd.Into("AxS_ABC", New TValue(_Cols.ABC))
            Cmd.Into("AxS_ABC_Auto", New TValue(_Cols.ABC_Auto))
            Cmd.Into("AxS_Costo_Bruto_Dolar", New TValue(_Cols.Costo_Bruto_Dolar))
            Cmd.Into("AxS_Costo_Actual_Dolar", New TValue(_Cols.Costo_Actual_Dolar))
            Cmd.Into("AxS_Ultimo_Costo_Dolar", New TValue(_Cols.Ultimo_Costo_Dolar))
            Cmd.Into("AxS_Tipo_Cambio", New TValue(_Cols.Tipo_Cambio))
            Cmd.Into("AxS_Limite_Desc", New TValue(_Cols.LimiteDesc))
            Cmd.Into("AxS_Activo_Venta", New TValue(_Cols.Activo_Venta))

            If Cmd.Execute Then Return True

            ' A failed Execute is logged with the method name as its source and its message kept
            ' in _MsgError. The False return lets callers inside a transaction decide whether to
            ' roll back.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Cmd.MSG_Error, "Insert")
            _MsgError = Cmd.MSG_Error
            Return False

        Catch ex As Exception
            ' Exceptions raised while building or running the command, for example a null
            ' connection, take the same route as a failed Execute but log ex.Source instead of the
            ' method name.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every non-key column of the row identified by Emp_Id, Suc_Id and Articulo_Id with
    ''' the values in _Cols. The key columns appear only in the Where clauses, so Modify cannot move
    ''' a row to another company, branch or article; that takes Remove followed by Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Cmd As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Cmd.Table = "Articulo_x_Sucursal"

            Cmd.SetValue("Documento_tipo", New TValue(_Cols.tipo))
            Cmd.SetValue("Documento_id", New TValue(_Cols.Documento_id))
            Cmd.SetValue("AxS_Costo_Bruto", New TValue(_Cols.Costo_Bruto))
            Cmd.SetValue("AxS_Descuento", New TValue(_Cols.Descuento))
            Cmd.SetValue("AxS_Desc_Precios", New TValue(_Cols.Descuento_Precios))
            Cmd.SetValue("AxS_Porc_Descuento", New TValue(_Cols.Porc_Descuento))
            Cmd.SetValue("AxS_Pronto_Pago", New TValue(_Cols.Pronto_Pago))
            Cmd.SetValue("AxS_Porc_Pronto_Pago", New TValue(_Cols.Porc_Pronto_Pago))
            Cmd.SetValue("AxS_Costo_Neto", New TValue(_Cols.Costo_Neto))
            Cmd.SetValue("AxS_Impuesto", New TValue(_Cols.Impuesto))
            Cmd.SetValue("AxS_Porc_Impuesto", New TValue(_Cols.Porc_Impuesto))
            Cmd.SetValue("AxS_Costo_Total", New TValue(_Cols.Costo_Total))
            Cmd.SetValue("Prov_id", New TValue(_Cols.Prov_id))
            Cmd.SetValue("AxS_Costo_Actual", New TValue(_Cols.Costo_Actual))
            Cmd.SetValue("AxS_Costo_Anterior", New TValue(_Cols.Costo_Anterior))
            Cmd.SetValue("AxS_Ultimo_Costo", New TValue(_Cols.Ultimo_Costo))
            Cmd.SetValue("AxS_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
            Cmd.SetValue("AxS_Margen1", New TValue(_Cols.Margen1))
            Cmd.SetValue("AxS_Margen2", New TValue(_Cols.Margen2))
            Cmd.SetValue("AxS_Margen3", New TValue(_Cols.Margen3))
            Cmd.SetValue("AxS_Margen4", New TValue(_Cols.Margen4))
            Cmd.SetValue("AxS_Margen5", New TValue(_Cols.Margen5))
            Cmd.SetValue("AxS_Margen6", New TValue(_Cols.Margen6))
            Cmd.SetValue("AxS_Precio1", New TValue(_Cols.Precio1))
            Cmd.SetValue("AxS_Precio2", New TValue(_Cols.Precio2))
            Cmd.SetValue("AxS_Precio3", New TValue(_Cols.Precio3))
            Cmd.SetValue("AxS_Precio4", New TValue(_Cols.Precio4))
            Cmd.SetValue("AxS_Precio5", New TValue(_Cols.Precio5))
            Cmd.SetValue("AxS_Precio6", New TValue(_Cols.Precio6))
            Cmd.SetValue("AxS_Activo", New TValue(_Cols.Activo))
            Cmd.SetValue("AxS_Fec_Actualizacion", New TValue(Now))
            Cmd.SetValue("AxS_Fecha_Act_UC", New TValue(_Cols.Fecha_Act_UC))
            Cmd.SetValue("AxS_ABC", New TValue(_Cols.ABC))
            Cmd.SetValue("AxS_ABC_Auto", New TValue(_Cols.ABC_Auto))
            Cmd.SetValue("AxS_Costo_Bruto_Dolar", New TValue(_Cols.Costo_Bruto_Dolar))
            Cmd.SetValue("AxS_Costo_Actual_Dolar", New TValue(_Cols.Costo_Actual_Dolar))
            Cmd.SetValue("AxS_Ultimo_Costo_Dolar", New TValue(_Cols.Ultimo_Costo_Dolar))
            Cmd.SetValue("AxS_Tipo_Cambio", New TValue(_Cols.Tipo_Cambio))
            Cmd.SetValue("AxS_Limite_Desc", New TValue(_Cols.LimiteDesc))
            Cmd.SetValue("AxS_Activo_Venta", New TValue(_Cols.Activo_Venta))

            ' These three filters use the raw Articulo_Id from _Cols. ListKey instead filters on
            ' the value returned by Determina_Equivalente, so a row read by ListKey may carry a
            ' different id than the one the caller first set.
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Cmd.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If Cmd.Execute = True Then Return True

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Cmd.MSG_Error, "Modify")
            _MsgError = Cmd.MSG_Error
            Return False

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the three key fields only. Every other field in _Cols is ignored, so a record
    ''' loaded earlier needs no refresh before removal.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Cmd As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Cmd.Table = "Articulo_x_Sucursal"
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Cmd.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If Cmd.Execute = True Then Return True

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Cmd.MSG_Error, "Remove")
            _MsgError = Cmd.MSG_Error
            Return False

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the row for the key in _Cols into the manager, along with the article's name and main
    ''' code from Articulo. True means at least one row was loaded; False means either no match or a
    ''' failed query, and the two cases are told apart by _Eof and _MsgError.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim oSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            oSql.Selected(New TField("A", "Emp_Id"))
            ' Articulo_Nombre and Articulo_Codigo_Principal come from Articulo (alias B). The
            ' remaining columns mirror the ones Insert and Modify write.
            oSql.Selected(New TField("B", "Articulo_Nombre"))
            oSql.Selected(New TField("A", "Suc_Id"))
            oSql.Selected(New TField("A", "Articulo_Id"))
            oSql.Selected(New TField("B", "Articulo_Codigo_Principal"))
            oSql.Selected(New TField("A", "Documento_tipo"))
            oSql.Selected(New TField("A", "Documento_id"))
            oSql.Selected(New TField("A", "AxS_Costo_Bruto"))
            oSql.Selected(New TField("A", "AxS_Descuento"))
            oSql.Selected(New TField("A", "AxS_Desc_Precios"))
            oSql.Selected(New TField("A", "AxS_Porc_Descuento"))
            oSql.Selected(New TField("A", "AxS_Pronto_Pago"))
            oSql.Selected(New TField("A", "AxS_Porc_Pronto_Pago"))
            oSql.Selected(New TField("A", "AxS_Costo_Neto"))
            oSql.Selected(New TField("A", "AxS_Impuesto"))
            oSql.Selected(New TField("A", "AxS_Porc_Impuesto"))
            oSql.Selected(New TField("A", "AxS_Costo_Total"))
            oSql.Selected(New TField("A", "Prov_id"))
            oSql.Selected(New TField("A", "AxS_Costo_Actual"))
            oSql.Selected(New TField("A", "AxS_Costo_Anterior"))
            oSql.Selected(New TField("A", "AxS_Ultimo_Costo"))
            oSql.Selected(New TField("A", "AxS_Precio_Fijo"))
            oSql.Selected(New TField("A", "AxS_Margen1"))
            oSql.Selected(New TField("A", "AxS_Margen2"))
            oSql.Selected(New TField("A", "AxS_Margen3"))
            oSql.Selected(New TField("A", "AxS_Margen4"))
            oSql.Selected(New TField("A", "AxS_Margen5"))
            oSql.Selected(New TField("A", "AxS_Margen6"))
            oSql.Selected(New TField("A", "AxS_Precio1"))
            oSql.Selected(New TField("A", "AxS_Precio2"))
            oSql.Selected(New TField("A", "AxS_Precio3"))
            oSql.Selected(New TField("A", "AxS_Precio4"))
            oSql.Selected(New TField("A", "AxS_Precio5"))
            oSql.Selected(New TField("A", "AxS_Precio6"))
            oSql.Selected(New TField("A", "AxS_Activo"))
            oSql.Selected(New TField("A", "AxS_Fec_Actualizacion"))
            oSql.Selected(New TField("A", "AxS_Fecha_Act_UC"))
            oSql.Selected(New TField("A", "AxS_ABC"))
            oSql.Selected(New TField("A", "AxS_ABC_Auto"))
            oSql.Selected(New TField("A", "AxS_Costo_Bruto_Dolar"))
            oSql.Selected(New TField("A", "AxS_Costo_Actual_Dolar"))
            oSql.Selected(New TField("A", "AxS_Ultimo_Costo_Dolar"))
            oSql.Selected(New TField("A", "AxS_Tipo_Cambio"))
            oSql.Selected(New TField("A", "AxS_Limite_Desc"))
            oSql.Selected(New TField("A", "AxS_Activo_Venta"))


            oSql.From(New TFrom("Articulo_x_Sucursal", "A", True))
            oSql.From(New TFrom("Articulo", "B", True))
            oSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' The article filter does not use _Cols.Articulo_Id directly. It uses the value
            ' Determina_Equivalente returns for that company and article.
            oSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)))
            ' These two field-to-field conditions join each Articulo_x_Sucursal row to its own
            ' Articulo row by company and article id. An article missing from Articulo therefore
            ' returns no rows, even if its branch row exists.
            oSql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oSql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            If oSql.Open Then
                ' An empty result is not treated as an error. _Eof is set, _MsgError gets a fixed
                ' message and _Cols is reinitialised, so no stale values from a previous key
                ' remain.
                If oSql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new result table is added to _Data, and Record_Load
                    ' runs only once that table is in place.
                    Clear()
                    _Data.Tables.Add(oSql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True : _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' When the query itself fails, neither _Eof nor _Cols is changed, so they still
                ' reflect the previous successful read.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oSql.MSG_Error, "ListKey")
                _MsgError = oSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The discount percentage the branch in Col (Emp_Id, Suc_Id) gives pArticulo: the greater of
    ''' AxS_Porc_Descuento and AxS_Descuento on its ArticuloXSucursal row. 0 when the article has no
    ''' row there or the read fails (the failure is logged and left in MSG_Error).
    ''' </summary>
    Public Function Articulo_Obtener_Mejor_Descuento(ByVal pArticulo As String) As Double
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "AxS_Porc_Descuento"))
            Q.Selected(New TField("A", "AxS_Descuento"))
            Q.From(New TFrom("Articulo_x_Sucursal", "A", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' Unlike ListKey, this lookup uses pArticulo as given, without going through
            ' Determina_Equivalente.
            Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))
            ' An open failure returns 0, the same value as "no discount", so callers that need to
            ' tell them apart must check _MsgError.
            If Not Q.Open Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "Articulo_Obtener_Mejor_Descuento")
                _MsgError = Q.MSG_Error
                Return 0
            End If
            If Q.RowCount <= 0 Then Return 0
            ' Only the first row is read. Each value is taken as 0 when NULL. For example,
            ' AxS_Porc_Descuento 5 and AxS_Descuento 12.5 return 12.5, while NULL and 8 return 8.
            Dim rRow As DataRow = Q.Data.Rows(0)
            Dim dPorcentaje As Double = If(IsDBNull(rRow("AxS_Porc_Descuento")), 0, CDbl(rRow("AxS_Porc_Descuento")))
            Dim dDescuento As Double = If(IsDBNull(rRow("AxS_Descuento")), 0, CDbl(rRow("AxS_Descuento")))
            Return Math.Max(dPorcentaje, dDescuento)
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return 0
        End Try
    End Function

End Class
