' Stores, per company and supplier, how each discount is calculated (order, type and whether it
' applies tax) in the Proveedor_Descuento_Calculo table, keyed by Emp_Id, Prov_Id and DefDesc_Id.
' The single _Cols record is both the input to every write and key lookup and the output of
' ListKey, so callers set its keys before calling. Insert acts as an upsert by first asking
' ExisteDescuento, and Insertar_Lista_Descuentos feeds a whole list through Insert one item at a
' time. Lista builds the full editable list by combining every discount definition of the company
' with the supplier's saved settings. Every command runs on the base class transaction's
' connection, and errors are logged with Save_Msg and copied to _MsgError before returning False
' or Nothing.
Imports WELVAVEX.AccesoDatos

Public Class TProveedorDescuentoCalculo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record shared by all methods: writes and ListKey read its three keys, ListKey and
    ''' List reset it, Record_Load fills it, and Insertar_Lista_Descuentos replaces it with each
    ''' list item.
    ''' </summary>
    Private _Cols As WELVAVEX.AccesoTablas.TRegProvDescuentoCalculo = New WELVAVEX.AccesoTablas.TRegProvDescuentoCalculo

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Exposes the same instance held in _Cols, so assigning a new object changes the keys used by
    ''' the next Insert, Modify, Remove or ListKey.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegProvDescuentoCalculo
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegProvDescuentoCalculo)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Upsert by the full key: an existing row gets type, tax flag, order and a fresh timestamp,
    ''' while a missing row is inserted with all columns. A failed Execute is rethrown so the single
    ''' catch logs it and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            If ExisteDescuento() Then
                Dim cmd As New TUpdate(_Transaccion.Conexion)
                cmd.Table = "Proveedor_Descuento_Calculo"
                cmd.SetValue("Calculo_Tipo", New TValue(_Cols.Tipo))
                cmd.SetValue("Calculo_Aplica_Impuesto", New TValue(_Cols.Aplica_Impuesto))
                cmd.SetValue("Calculo_Orden", New TValue(_Cols.Orden))
                cmd.SetValue("Calculo_Fec_Actualizacion", New TValue(Now))
                cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                cmd.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                cmd.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.DefDesc_Id))
                If Not cmd.Execute Then Throw New Exception(cmd.MSG_Error)
            Else
                Dim cmd As New TInsert(_Transaccion.Conexion)
                cmd.Table = "Proveedor_Descuento_Calculo"
                cmd.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                cmd.Into("Prov_Id", New TValue(_Cols.Prov_Id))
                cmd.Into("DefDesc_Id", New TValue(_Cols.DefDesc_Id))
                cmd.Into("Calculo_Orden", New TValue(_Cols.Orden))
                cmd.Into("Calculo_Tipo", New TValue(_Cols.Tipo))
                cmd.Into("Calculo_Aplica_Impuesto", New TValue(_Cols.Aplica_Impuesto))
                cmd.Into("Calculo_Fec_Actualizacion", New TValue(Now))
                If Not cmd.Execute Then Throw New Exception(cmd.MSG_Error)
            End If
            Return True
        Catch Ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Ex.Message, "Insert")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets only order, type and the timestamp on the row matching all three keys from _Cols; the
    ''' stored tax flag is left as it is.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim cmd As New TUpdate(_Transaccion.Conexion)
            cmd.Table = "Proveedor_Descuento_Calculo"
            cmd.SetValue("Calculo_Orden", New TValue(_Cols.Orden))
            cmd.SetValue("Calculo_Tipo", New TValue(_Cols.Tipo))
            cmd.SetValue("Calculo_Fec_Actualizacion", New TValue(Now))
            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            cmd.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.DefDesc_Id))
            If Not cmd.Execute Then Throw New Exception(cmd.MSG_Error)
            Return True
        Catch Ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Ex.Message, "Modify")
            _MsgError = Ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes by the same three-column key, so exactly the settings of one discount for one
    ''' supplier and company are targeted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim cmd As New TDelete(_Transaccion.Conexion)
            cmd.Table = "Proveedor_Descuento_Calculo"
            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            cmd.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.DefDesc_Id))
            If Not cmd.Execute Then Throw New Exception(cmd.MSG_Error)
            Return True
        Catch Ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Ex.Message, "Remove")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one record by the full key already set in _Cols. On a hit, the result replaces _Data
    ''' and Record_Load fills _Cols; on no rows it sets _Eof, stores "No hay datos", wipes _Cols
    ''' through Initialize and returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)

            cmd.Selected(New TField("A", "Emp_Id"))
            cmd.Selected(New TField("A", "Prov_Id"))
            cmd.Selected(New TField("A", "DefDesc_Id"))
            cmd.Selected(New TField("A", "Calculo_Orden"))
            cmd.Selected(New TField("A", "Calculo_Tipo"))

            cmd.From(New TFrom("Proveedor_Descuento_Calculo", "A", True))

            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            cmd.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.DefDesc_Id))

            If cmd.Open Then
                If cmd.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes this result table index 0, which is the table
                    ' Record_Load reads.
                    Clear()
                    _Data.Tables.Add(cmd.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the company's rows, filtered by supplier according to TipoFiltro: Nombre compares
    ''' Prov_Id against the set in Param.Nombre, Id uses equality with Param.Id, and any other value
    ''' adds no supplier filter. Rows come sorted by Calculo_Orden.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)

            cmd.Selected(New TField("A", "Prov_Id", "Proveedor"))
            cmd.Selected(New TField("A", "DefDesc_Id", "Descuento"))

            cmd.From(New TFrom("Proveedor_Descuento_Calculo", "A", True))

            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                cmd.Where(New TField("A", "Prov_Id"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                cmd.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            cmd.OrdenBy(New TField("A", "Calculo_Orden"), TipoOrden.Ascendente)

            If cmd.Open Then
                ' An empty result still returns True; callers tell it apart only through _Eof, and
                ' _Cols is reset so it no longer holds an earlier record.
                _Eof = cmd.RowCount <= 0
                Clear()
                _Data.Tables.Add(cmd.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "List")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns every discount defined for the company in Prov_Def_Descuentos, each joined to the
    ''' supplier's saved setting when one exists. Unsaved discounts get defaults: Orden falls back
    ''' to the discount Id, Tipo to "S" and the tax flag to True. Example: definition 3 with no
    ''' saved row yields Orden 3, Tipo "S", tax True. No rows give an empty list; a failure gives
    ''' Nothing.
    ''' </summary>
    Public Function Lista(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegProvDescuentoCalculo)
        Try
            Dim lResultado As New List(Of WELVAVEX.AccesoTablas.TRegProvDescuentoCalculo)
            Dim From_Calculo_Proveedor_Descuento As New TJoin(TTipoJoin.Left, "Proveedor_Descuento_Calculo", "B", True)
            From_Calculo_Proveedor_Descuento.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            From_Calculo_Proveedor_Descuento.Where(New TField("B", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("A", "DefDesc_Id"))
            ' The supplier test sits in the join condition rather than the WHERE clause, so
            ' definitions without a saved row for this supplier stay in the result with null B
            ' columns instead of being dropped.
            From_Calculo_Proveedor_Descuento.Where(New TField("B", "Prov_ID"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))

            Dim consulta = New TQuery(Me._Transaccion.Conexion)
            consulta.Selected(New TField("A", "DefDesc_Id", "Id"))
            consulta.Selected(New TField("A", "DefDesc_Nombre", "Nombre"))
            ' Passed as raw expression text with an empty alias, so the column name Orden is part
            ' of the string itself.
            consulta.Selected(New TField("", "ISNULL(B.Calculo_Orden, A.DefDesc_Id) Orden"))
            consulta.Selected(New TIsNull(New TField("B", "Calculo_Tipo"), New TValue("S"), "Calculo_Tipo"))
            consulta.Selected(New TIsNull(New TField("B", "Calculo_Aplica_Impuesto"), New TValue(True), "Calculo_Aplica_Impuesto"))

            consulta.From(New TFrom("Prov_Def_Descuentos", "A", True))
            consulta.From(From_Calculo_Proveedor_Descuento)

            consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Sorts by the saved B.Calculo_Orden, not by the computed Orden; rows with no saved
            ' setting have NULL here and land wherever the database places NULLs.
            consulta.OrdenBy("B", "Calculo_Orden", TipoOrden.Ascendente)

            If consulta.Open() Then
                ' Emp_Id and Prov_Id are not filled from the query, so a caller saving this list
                ' through Insertar_Lista_Descuentos must set them on each item first.
                lResultado = (From A In consulta.Data.Rows
                            Select New WELVAVEX.AccesoTablas.TRegProvDescuentoCalculo() With {
                            .DefDesc_Id = A("Id"),
                            .Nombre = A("Nombre"),
                            .Orden = A("Orden"),
                            .Tipo = A("Calculo_Tipo"),
                            .Aplica_Impuesto = A("Calculo_Aplica_Impuesto")
                        }).ToList()
                Return lResultado
            Else
                Throw New Exception(consulta.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves each item in list order through Insert. It stops at the first failure, returning False
    ''' with that item's message, and items saved before it are not undone here. An empty list
    ''' writes nothing and returns True.
    ''' </summary>
    Public Function Insertar_Lista_Descuentos(ByVal pListaDescuentos As List(Of WELVAVEX.AccesoTablas.TRegProvDescuentoCalculo)) As Boolean
        Try
            For Each lProveedorDescuentoCalculo As WELVAVEX.AccesoTablas.TRegProvDescuentoCalculo In pListaDescuentos
                ' Replacing the reference makes Insert read this item's keys and values; after the
                ' loop _Cols is the last item.
                _Cols = lProveedorDescuentoCalculo
                If Me.Insert = False Then
                    Throw New Exception(_MsgError)
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the keys and order from the first row of the first table, which ListKey has just
    ''' filled; Tipo and Aplica_Impuesto are not read from the row and keep their Initialize values.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Row 0 exists because ListKey calls this only when RowCount is above zero.
        Dim row As Data.DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = row("Emp_Id")
        _Cols.Prov_Id = row("Prov_Id")
        _Cols.DefDesc_Id = row("DefDesc_Id")
        _Cols.Orden = row("Calculo_Orden")
        row = Nothing
    End Sub

    ''' <summary>
    ''' Next supplier Id comes from the Proveedor table, not this one: highest Prov_id for the
    ''' company plus one. A maximum of 41 gives 42. No suppliers gives 1; a failed query raises.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim cmd As New TQuery(_Transaccion.Conexion)

        cmd.Selected(New TMax(New TField("A", "Prov_id"), "Maximo"))

        cmd.From(New TFrom("Proveedor", "A", True))

        cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If cmd.Open Then
            If IsDBNull(cmd.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return cmd.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(cmd.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Returns True when any row matches the three keys in _Cols. It returns False both when no row
    ''' matches and when the query fails or throws, in those cases after logging and setting
    ''' _MsgError.
    ''' </summary>
    Private Function ExisteDescuento() As Boolean
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)

            cmd.Selected(New TField("A", "Emp_id"))

            cmd.From(New TFrom("Proveedor_Descuento_Calculo", "A", True))

            cmd.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            cmd.Where(New TField("A", "DefDesc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.DefDesc_Id))

            If cmd.Open Then
                If cmd.RowCount > 0 Then
                    Return True
                End If

                Return False
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "ExisteConteo")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' The log label here is the exception's Source rather than a fixed method name.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
End Class
