' Reads and updates rows of the Exp_Entrega_Repartidor_detalle table, each identified by the pair
' Entrega_Consecutivo and Entrega_Consecutivo_Detalle, through the query builders of the base data
' layer. The _Cols record is the shared state: callers put key values into it through Col before
' calling ListKey, Modify or ObtenerOrdenesPendiente, and ListKey fills it back from the loaded
' row through Record_Load. ListKey keeps its result in the inherited _Data and _Eof state, while
' ObtenerOrdenesPendiente returns a separate list and leaves _Cols as it was. On failure the three
' query methods log through Save_Msg, store the text in _MsgError and report False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TExp_Entrega_Repartidor_Detalle
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Working record for every method here: its key fields drive the WHERE filters, its other
    ''' fields are what Modify writes, and ListKey overwrites it with the loaded row. Setting Col
    ''' replaces the record all of these use.
    ''' </summary>
    Private _Cols As WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Detalle = New WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Detalle()
    Public Property Col() As WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Detalle
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Detalle)
            Me._Cols = value
        End Set
    End Property

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Updates the detail row matched by both key fields. Entrega_Estatus is always written. Each
    ''' date column is written only when its field is not Nothing (its type's default), so an unset
    ''' date leaves the stored value as it is instead of clearing it.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(Me._Transaccion.Conexion)

            Sql.Table = "Exp_Entrega_Repartidor_detalle"
            Sql.SetValue("Entrega_Estatus", New TValue(_Cols.Entrega_Estatus))

            If _Cols.Entrega_Fecha_Inicio <> Nothing Then
                Sql.SetValue("Entrega_Fecha_Inicio", New TValue(_Cols.Entrega_Fecha_Inicio))
            End If

            ' The confirmation coordinates are written only in the same update that sets
            ' Entrega_Fecha_Fin. Coordinates set without an end date do not reach the row. ListKey
            ' does not select these two fields, so after a ListKey they hold whatever Initialize
            ' gives them, and that is what gets written here.
            If _Cols.Entrega_Fecha_Fin <> Nothing Then
                Sql.SetValue("Entrega_Fecha_Fin", New TValue(_Cols.Entrega_Fecha_Fin))
                Sql.SetValue("Entrega_Latitud_Confirmacion", New TValue(_Cols.Entrega_Latitud_Confirmacion))
                Sql.SetValue("Entrega_Longitud_Confirmacion", New TValue(_Cols.Entrega_Longitud_Confirmacion))
            End If

            If _Cols.Entrega_Fecha_Pausa <> Nothing Then
                Sql.SetValue("Entrega_Fecha_Pausa", New TValue(_Cols.Entrega_Fecha_Pausa))
            End If
            ' Both keys go into the filter. With only Entrega_Consecutivo, the update would change
            ' every detail line that shares that consecutive.
            Sql.Where(New TField("Entrega_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Entrega_Consecutivo))
            Sql.Where(New TField("Entrega_Consecutivo_Detalle"), OperadoresFiltros.Igual, New TValue(_Cols.Entrega_Consecutivo_Detalle))

            If Sql.Execute Then
                Return True
            Else
                ' A failed Execute is logged under the name "Modify". An exception is logged under
                ' ex.Source instead.
                Save_Msg(Me, Sql.MSG_Error, "Modify")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the single row that matches both keys into _Data and copies it into _Cols. When
    ''' nothing matches it returns False and sets _Eof. _Cols is then reinitialized, so the key
    ''' values the caller placed in it are cleared too and must be set again before a retry.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim sql As New TQuery(Me._Transaccion.Conexion)

            sql.Selected(New TField("A", "Entrega_Consecutivo"))
            sql.Selected(New TField("A", "Entrega_Consecutivo_Detalle"))
            sql.Selected(New TField("A", "Entrega_Nombre"))
            sql.Selected(New TField("A", "Entrega_Direccion"))
            sql.Selected(New TField("A", "Entrega_Localidad"))
            sql.Selected(New TField("A", "Entrega_Telefono"))
            sql.Selected(New TField("A", "Entrega_Observaciones"))
            sql.Selected(New TField("A", "Entrega_Latitud"))
            sql.Selected(New TField("A", "Entrega_Longitud"))
            sql.Selected(New TField("A", "Entrega_Posicion_Cola"))
            sql.Selected(New TField("A", "Entrega_Estatus"))
            sql.Selected(New TField("A", "Entrega_Total_Distancia"))
            sql.Selected(New TField("A", "Entrega_Total_Duracion"))
            sql.Selected(New TField("A", "Entrega_Peso_Total"))
            sql.Selected(New TField("A", "Entrega_Cubicaje_Total"))
            sql.Selected(New TField("A", "Entrega_Tipo_Vehiculo"))
            sql.Selected(New TField("A", "Entrega_Fecha_Ingreso"))
            sql.Selected(New TField("A", "Entrega_Fecha_Inicio"))
            sql.Selected(New TField("A", "Entrega_Fecha_Fin"))
            sql.Selected(New TField("A", "Entrega_Fecha_Pausa"))
            sql.Selected(New TField("A", "Suc_Id_eCommerce"))
            sql.Selected(New TField("A", "Eco_Venta_Id"))
            sql.Selected(New TField("A", "Orden_Id"))

            sql.From(New TFrom("Exp_Entrega_Repartidor_detalle", "A", True))

            sql.Where(New TField("A", "Entrega_Consecutivo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Entrega_Consecutivo))
            sql.Where(New TField("A", "Entrega_Consecutivo_Detalle"), OperadoresFiltros.Igual, New TValue(Me._Cols.Entrega_Consecutivo_Detalle))

            If sql.Open Then
                If sql.RowCount > 0 Then
                    Me._Eof = False
                    ' Record_Load reads Tables(0).Rows(0), so the query result has to be the first
                    ' table in _Data when it runs. Clear is called before the table is added.
                    Me.Clear()
                    Me._Data.Tables.Add(sql.Data)
                    Call Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, sql.MSG_Error, "ListKey")
                Me._MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns every detail row for the Entrega_Consecutivo held in _Cols as new record objects. It
    ''' filters on that key alone and puts no condition on Entrega_Estatus. _Data and _Cols are not
    ''' changed. An empty list means no rows matched. Nothing means the query failed or threw, with
    ''' the reason in _MsgError, so callers must check for Nothing before iterating.
    ''' </summary>
    Public Function ObtenerOrdenesPendiente() As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Detalle)
        Dim lista As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Detalle) = Nothing
        Try
            Dim sql As New TQuery(Me._Transaccion.Conexion)

            sql.Selected(New TField("A", "Entrega_Consecutivo"))
            sql.Selected(New TField("A", "Entrega_Consecutivo_Detalle"))
            sql.Selected(New TField("A", "Entrega_Nombre"))
            sql.Selected(New TField("A", "Entrega_Direccion"))
            sql.Selected(New TField("A", "Entrega_Localidad"))
            sql.Selected(New TField("A", "Entrega_Telefono"))
            sql.Selected(New TField("A", "Entrega_Observaciones"))
            sql.Selected(New TField("A", "Entrega_Latitud"))
            sql.Selected(New TField("A", "Entrega_Longitud"))
            sql.Selected(New TField("A", "Entrega_Posicion_Cola"))
            sql.Selected(New TField("A", "Entrega_Estatus"))
            sql.Selected(New TField("A", "Entrega_Total_Distancia"))
            sql.Selected(New TField("A", "Entrega_Total_Duracion"))
            sql.Selected(New TField("A", "Entrega_Peso_Total"))
            sql.Selected(New TField("A", "Entrega_Cubicaje_Total"))
            sql.Selected(New TField("A", "Entrega_Tipo_Vehiculo"))
            sql.Selected(New TField("A", "Entrega_Fecha_Ingreso"))
            sql.Selected(New TField("A", "Entrega_Fecha_Inicio"))
            sql.Selected(New TField("A", "Entrega_Fecha_Fin"))
            sql.Selected(New TField("A", "Entrega_Fecha_Pausa"))
            sql.Selected(New TField("A", "Suc_Id_eCommerce"))
            sql.Selected(New TField("A", "Eco_Venta_Id"))
            sql.Selected(New TField("A", "Orden_Id"))

            sql.From(New TFrom("Exp_Entrega_Repartidor_detalle", "A", True))

            sql.Where(New TField("A", "Entrega_Consecutivo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Entrega_Consecutivo))

            If sql.Open Then
                If sql.RowCount > 0 Then
                    ' Each DataRow is read through a late-bound indexer after Cast(Of Object), and
                    ' every selected column is assigned straight to the matching record field. No
                    ' ORDER BY is added, so the list follows whatever order the database returns.
                    lista = sql.Data.Rows.Cast(Of Object)().[Select](Function(A) New TRegExp_Entrega_Repartidor_Detalle() With {
                        .Entrega_Consecutivo = A("Entrega_Consecutivo"),
                        .Entrega_Consecutivo_Detalle = A("Entrega_Consecutivo_Detalle"),
                        .Entrega_Nombre = A("Entrega_Nombre"),
                        .Entrega_Direccion = A("Entrega_Direccion"),
                        .Entrega_Localidad = A("Entrega_Localidad"),
                        .Entrega_Telefono = A("Entrega_Telefono"),
                        .Entrega_Observaciones = A("Entrega_Observaciones"),
                        .Entrega_Latitud = A("Entrega_Latitud"),
                        .Entrega_Longitud = A("Entrega_Longitud"),
                        .Entrega_Posicion_Cola = A("Entrega_Posicion_Cola"),
                        .Entrega_Estatus = A("Entrega_Estatus"),
                        .Entrega_Total_Distancia = A("Entrega_Total_Distancia"),
                        .Entrega_Total_Duracion = A("Entrega_Total_Duracion"),
                        .Entrega_Peso_Total = A("Entrega_Peso_Total"),
                        .Entrega_Cubicaje_Total = A("Entrega_Cubicaje_Total"),
                        .Entrega_Tipo_Vehiculo = A("Entrega_Tipo_Vehiculo"),
                        .Entrega_Fecha_Ingreso = A("Entrega_Fecha_Ingreso"),
                        .Entrega_Fecha_Inicio = A("Entrega_Fecha_Inicio"),
                        .Entrega_Fecha_Fin = A("Entrega_Fecha_Fin"),
                        .Entrega_Fecha_Pausa = A("Entrega_Fecha_Pausa"),
                        .Eco_Venta_Id = A("Eco_Venta_Id"),
                        .Orden_Id = A("Orden_Id"),
                        .Suc_Id_eCommerce = A("Suc_Id_eCommerce")
                    }).ToList()
                Else
                    ' No matching rows gives an empty list rather than Nothing, so callers can
                    ' tell "none found" from "query failed".
                    lista = New System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Detalle)
                End If
            Else
                ' Failures in this method are logged under the label "ListKey", the same as
                ' ListKey's own failures.
                Save_Msg(Me, sql.MSG_Error, "ListKey")
                Me._MsgError = sql.MSG_Error
                lista = Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            lista = Nothing
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols field by field, mapping all 23
    ''' columns that ListKey selects. _Cols is reset first, so any fields that are not loaded here,
    ''' such as the confirmation coordinates, do not keep values from an earlier record. It needs at
    ''' least one row; ListKey calls it only after RowCount &gt; 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()

        With Me._Data.Tables(0).Rows(0)
            _Cols.Entrega_Consecutivo = .Item("Entrega_Consecutivo")
            _Cols.Entrega_Consecutivo_Detalle = .Item("Entrega_Consecutivo_Detalle")

            _Cols.Entrega_Nombre = .Item("Entrega_Nombre")
            _Cols.Entrega_Direccion = .Item("Entrega_Direccion")
            _Cols.Entrega_Localidad = .Item("Entrega_Localidad")
            _Cols.Entrega_Telefono = .Item("Entrega_Telefono")
            _Cols.Entrega_Observaciones = .Item("Entrega_Observaciones")

            _Cols.Entrega_Latitud = .Item("Entrega_Latitud")
            _Cols.Entrega_Longitud = .Item("Entrega_Longitud")

            _Cols.Entrega_Posicion_Cola = .Item("Entrega_Posicion_Cola")
            _Cols.Entrega_Estatus = .Item("Entrega_Estatus")
            _Cols.Entrega_Total_Distancia = .Item("Entrega_Total_Distancia")
            _Cols.Entrega_Total_Duracion = .Item("Entrega_Total_Duracion")

            _Cols.Entrega_Peso_Total = .Item("Entrega_Peso_Total")
            _Cols.Entrega_Cubicaje_Total = .Item("Entrega_Cubicaje_Total")
            _Cols.Entrega_Tipo_Vehiculo = .Item("Entrega_Tipo_Vehiculo")

            _Cols.Entrega_Fecha_Ingreso = .Item("Entrega_Fecha_Ingreso")
            _Cols.Entrega_Fecha_Inicio = .Item("Entrega_Fecha_Inicio")
            _Cols.Entrega_Fecha_Fin = .Item("Entrega_Fecha_Fin")
            _Cols.Entrega_Fecha_Pausa = .Item("Entrega_Fecha_Pausa")
            _Cols.Orden_Id = .Item("Orden_Id")
            _Cols.Suc_Id_eCommerce = .Item("Suc_Id_eCommerce")
            _Cols.Eco_Venta_Id = .Item("Eco_Venta_Id")
        End With
    End Sub

End Class
