''' <summary>
''' Stores point-of-sale alerts in table PV_Alerta and their links to articles (PV_Alerta_Articulo)
''' and branches (PV_Alerta_Sucursal), building every statement with the WELVAVEX.AccesoDatos query
''' classes over _Transaccion.Conexion. The _Cols record is the state all methods share: callers put
''' Emp_Id and Alerta_Id there before ListKey or any write, Insert writes the new Alerta_Id back
''' into it, and Record_Load fills it from the first row of _Data. The List-style reads put their
''' result table into _Data, while Lista and Lista_Por_Estado return typed lists instead. Modify,
''' Remove, AsociarArticulo, Remove_Articulo and Actualizar_Datos_Articulos_Asociados each open a
''' transaction, commit on success and roll back on any failure. Before rows are deleted, their ids
''' are written through TBitTablaBorrar; in Remove, AsociarArticulo and Remove_Articulo the executed
''' SQL text also goes into _Bitacora, whose Guardar runs before the commit.
''' </summary>
Public Class TPVAlerta
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' The one record buffer of this object. Writes take their key (Emp_Id, Alerta_Id) and column
    ''' values from it, so it must be filled before Insert, Modify, Remove or any article or branch
    ''' method is called.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegPVAlerta
    ''' <summary>
    ''' Collects the SQL text of executed deletes through Add and saves it with Guardar. Only
    ''' Remove_Articulo replaces it with a new instance before use; Remove and AsociarArticulo work
    ''' on the instance created with this object.
    ''' </summary>
    Private _Bitacora As New WELVAVEX.BITACORASQL.TBitacoraSQL

    ''' <summary>
    ''' The connection goes to the base class. This class never assigns _Transaccion itself, and
    ''' every query below is built on _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The getter hands out the live buffer, so a caller who edits Col changes exactly what Insert
    ''' and Modify will write. The setter swaps the whole buffer, and any later ListKey or
    ''' Record_Load writes into that new object.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegPVAlerta
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegPVAlerta)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one alert row from _Cols and reads the generated id back. Insert opens no transaction
    ''' of its own and does not list PV_Alerta_Id among the columns, so the id comes from the
    ''' database and not from GetNext_Identity. It returns True only when both the insert and the
    ''' identity read succeed; every other path records the message in _MsgError and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim sql As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            sql.Table = "PV_Alerta"
            sql.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            sql.Into("PV_Alerta_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            sql.Into("PV_Alerta_Descripcion", New WELVAVEX.AccesoDatos.TValue(_Cols.Descripcion))
            sql.Into("PV_Alerta_Fecha_Inicio", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Inicio))
            sql.Into("PV_Alerta_Fecha_Final", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Final))
            sql.Into("PV_Alerta_Activa", New WELVAVEX.AccesoDatos.TValue(_Cols.Activa))
            sql.Into("PV_Alerta_Color", New WELVAVEX.AccesoDatos.TValue(_Cols.Color))
            ' Each of the two timestamps calls Now on its own, so creation and update dates can
            ' differ by the few ticks between the two evaluations.
            sql.Into("PV_Alerta_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            sql.Into("PV_Alerta_Fec_Creacion", New WELVAVEX.AccesoDatos.TValue(Now))
            sql.Into("PV_Alerta_Busqueda_Articulo", New WELVAVEX.AccesoDatos.TValue(_Cols.Busqueda_Articulo))
            sql.Into("PV_Alerta_Escaneo_Articulo", New WELVAVEX.AccesoDatos.TValue(_Cols.Escaneo_Articulo))
            sql.Into("PV_Alerta_Mensaje", New WELVAVEX.AccesoDatos.TValue(_Cols.Mensaje))
            sql.Into("PV_Alerta_Incluir_Bitacora_Venta", New WELVAVEX.AccesoDatos.TValue(_Cols.Incluir_Bitacora_Venta))
            sql.Into("PV_Tipo_Alerta_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo_Alerta_Id))
            If sql.Execute() Then
                Dim object_query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                ' @@IDENTITY returns the last identity value this connection generated. It is
                ' read back into Col.Alerta_Id so that articles and branches can then be linked
                ' to the new alert.
                object_query.Selected(New WELVAVEX.AccesoDatos.TField("@@IDENTITY"))
                ' If this read fails, Insert returns False.
                If object_query.Open() Then
                    ' CInt converts the first cell of the identity result; a value above the Int32
                    ' range raises an OverflowException, which the outer Catch turns into a False
                    ' result.
                    _Cols.Alerta_Id = CInt(CType(object_query, WELVAVEX.AccesoDatos.TSql).Data.Rows(0).Item(0))
                Else
                    ' This exception lands in the outer Catch. Because Insert began no
                    ' transaction, nothing here undoes the row that was already inserted.
                    Throw New Exception(CType(object_query, WELVAVEX.AccesoDatos.TSql).MSG_Error)
                End If
                Return True
            Else
                ' The failure is kept in two places: Save_Msg stores it with the literal source
                ' "Insert", and _MsgError holds it for the caller.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error, "Insert")
                _MsgError = CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of one alert inside its own transaction. Only the PV_Alerta
    ''' row matched by Emp_Id and Alerta_Id changes; the article and branch links are not touched.
    ''' Any failure rolls back and returns False with the reason in _MsgError.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim fecha_act As Date = Now
            _Transaccion.BeginTransaction()
            If Not Modificar_PV_Alerta(fecha_act) Then
                ' Modificar_PV_Alerta reports failure by its return value and leaves the reason in
                ' _MsgError. Throwing it here sends control to the Catch, which rolls the
                ' transaction back.
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes an alert and all of its links in one transaction. The order is fixed: first
    ''' GuardarBitacoraBorrar records the ids of the rows still present, then the article links, the
    ''' branch links and the alert row are deleted, then _Bitacora.Guardar runs, and only then does
    ''' the commit happen. If any step fails, everything is rolled back.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' GetType.Name gives the runtime type name, so a subclass would be logged under its
            ' own name.
            _Bitacora.Concepto = Me.GetType.Name
            ' This has to run before the deletes, because it reads the link and alert rows whose
            ' ids it records; once the deletes have run, those rows can no longer be found.
            If Not GuardarBitacoraBorrar() Then
                Throw New Exception(_MsgError)
            End If

            ' One TDelete is reused for all three tables, and Clear resets it between uses.
            Dim sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            sql.Table = "PV_Alerta_Articulo"
            sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            If Not sql.Execute Then
                Throw New Exception(CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            ' The text from the SQL property of the statement just executed is added along with
            ' _Cols.Emp_Id; the other arguments are the same fixed values in every Add call of
            ' this class.
            _Bitacora.Add("PV_Alerta_Articulo", CType(sql, WELVAVEX.AccesoDatos.TSql).SQL, _Cols.Emp_Id, 0, 0, 0, "")
            sql.Clear()

            sql.Table = "PV_Alerta_Sucursal"
            sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            If Not sql.Execute Then
                Throw New Exception(CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            _Bitacora.Add("PV_Alerta_Sucursal", CType(sql, WELVAVEX.AccesoDatos.TSql).SQL, _Cols.Emp_Id, 0, 0, 0, "")
            sql.Clear()

            ' The alert row goes last, after both link tables, so within the transaction no link
            ' row ever points to an alert that has already been removed.
            sql.Table = "PV_Alerta"
            ' The alert row is matched on Emp_Id as well as its id, while the two link deletes
            ' above filter only on PV_Alerta_Id.
            sql.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            If Not sql.Execute Then
                Throw New Exception(CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            _Bitacora.Add("PV_Alerta", CType(sql, WELVAVEX.AccesoDatos.TSql).SQL, _Cols.Emp_Id, 0, 0, 0, "")

            ' The deletes and the entries collected by _Bitacora.Add are committed together. If
            ' Guardar fails, the rollback also undoes the deletes.
            If Not _Bitacora.Guardar Then
                Throw New Exception(_Bitacora.MSG_Error)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one alert by the key already placed in _Cols (Emp_Id and Alerta_Id). On a hit, the
    ''' result becomes a table of _Data and Record_Load copies its first row into _Cols. A miss sets
    ''' _Eof, stores "No hay datos" and calls Initialize on _Cols, so the key the caller set is
    ''' reset too. A query failure returns False and leaves _Cols as it was.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim object_query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Nombre"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Descripcion"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Fecha_Inicio"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Fecha_Final"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Fec_Actualizacion"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Fec_Creacion"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Activa"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Color"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Busqueda_Articulo"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Escaneo_Articulo"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Mensaje"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Incluir_Bitacora_Venta"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Tipo_Alerta_Id"))
            object_query.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta", "A", True))
            object_query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            object_query.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            If object_query.Open Then
                ' Record_Load reads _Data.Tables(0).Rows(0), so this branch relies on the result
                ' being the first table of _Data once Clear has run.
                If object_query.RowCount > 0 Then
                    _Eof = False

                    Clear()
                    _Data.Tables.Add(CType(object_query, WELVAVEX.AccesoDatos.TSql).Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, CType(object_query, WELVAVEX.AccesoDatos.TSql).MSG_Error, "ListKey")
                _MsgError = CType(object_query, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the Id and Nombre of the company's alerts, with no ordering, into _Data. The method
    ''' returns True even when nothing matches; callers tell an empty result apart by checking _Eof.
    ''' Because it ends with _Cols.Initialize, no alert stays loaded in Col after a list.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Object_Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Object_Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id", "Id"))
            Object_Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Nombre", "Nombre"))
            Object_Query.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta", "A", True))
            Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            ' TipoFiltro Nombre matches names containing Param.Nombre and Codigo matches one alert id. Any
            ' other value lists every alert of the company.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Codigo Then
                Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            End If

            If Object_Query.Open Then

                ' Example: a result with 0 rows sets _Eof to True, and one with 3 rows sets it to
                ' False; in both cases the method returns True.
                _Eof = Object_Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(CType(Object_Query, WELVAVEX.AccesoDatos.TSql).Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, CType(Object_Query, WELVAVEX.AccesoDatos.TSql).MSG_Error, "List")
                _MsgError = CType(Object_Query, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the company's alerts as records, ordered by name, with the same TipoFiltro choices
    ''' as List. An empty result gives an empty list; a failed query or any exception gives Nothing,
    ''' with the message in _MsgError. This method does not touch _Data, _Eof or _Cols.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegPVAlerta)
        Try
            Dim object_query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim Resultado As New List(Of WELVAVEX.AccesoTablas.TRegPVAlerta)
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id", "Id"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Nombre", "Nombre"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Descripcion", "Descripcion"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Fecha_Inicio", "FechaInicio"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Fecha_Final", "FechaFinal"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Activa", "Activa"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Color", "Color"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Busqueda_Articulo", "Busqueda_Articulo"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Escaneo_Articulo", "Escaneo_Articulo"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Mensaje", "Mensaje"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Incluir_Bitacora_Venta", "Incluir_Bitacora_Venta"))
            object_query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Tipo_Alerta_Id", "Tipo_Alerta_Id"))
            object_query.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta", "A", True))
            ' This company filter uses an unqualified Emp_Id, while every other filter in this
            ' method uses alias A.
            object_query.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                object_query.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Codigo Then
                object_query.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            End If
            object_query.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            If object_query.Open Then
                ' Rows are read late-bound by their aliases, so each name used here has to match
                ' an alias given in the Selected calls above. Emp_Id, the creation date and the
                ' update date are not selected, and this code does not set them on the records.
                Resultado = (From A In CType(object_query, WELVAVEX.AccesoDatos.TSql).Data.Rows.Cast(Of Object)() Select New WELVAVEX.AccesoTablas.TRegPVAlerta With {.Alerta_Id = A("Id"), .Nombre = A("Nombre"), .Descripcion = A("Descripcion"), .Fecha_Inicio = A("FechaInicio"), .Fecha_Final = A("FechaFinal"), .Activa = A("Activa"), .Color = A("Color"), .Busqueda_Articulo = A("Busqueda_Articulo"), .Escaneo_Articulo = A("Escaneo_Articulo"), .Mensaje = A("Mensaje"), .Incluir_Bitacora_Venta = A("Incluir_Bitacora_Venta"), .Tipo_Alerta_Id = A("Tipo_Alerta_Id")}).ToList
            Else
                Throw New Exception(CType(object_query, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            Return Resultado
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    '#################################################################################
    'Consulta los articulos que estan disponibles para asociar a una alerta.
    '#################################################################################
    Public Function Consultar_Articulos_Por_Asociar(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Object_Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            'Select que permite consultar los articulos segun los filtros.
            If Param.Proveedores = "Todos" Then
                Object_Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id", "Id"))
                Object_Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Nombre", "Nombre"))
                Object_Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Servicio_Externo", "Servicio_Externo"))
                Object_Query.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Info", "A", True))
                Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))

                ' The literal "Todas" turns the house filter off; any other value is passed as a
                ' TConjunto on Casa_Id.
                If Param.Casas <> "Todas" Then
                    Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Casa_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Casas))
                End If
                ' The subcategory filter is added only together with the category filter. When
                ' Categorias is "Todas", Subcategorias is ignored whatever it holds.
                If Param.Categorias <> "Todas" Then
                    Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Categorias))
                    Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Subcategoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Subcategorias))
                End If
            Else
                ' The join with Articulo_X_Proveedor yields one row per matching provider, so an
                ' article sold by two of the chosen providers would appear twice without Distinct.
                Object_Query.Distinct = True
                Object_Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id", "Id"))
                Object_Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Nombre", "Nombre"))
                Object_Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Servicio_Externo", "Servicio_Externo"))
                Object_Query.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Info", "A", True))
                Object_Query.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_X_Proveedor", "B", True))
                Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))

                If Param.Casas <> "Todas" Then
                    Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Casa_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Casas))
                End If
                If Param.Categorias <> "Todas" Then
                    Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Categorias))
                    Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Subcategoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Subcategorias))
                End If
                Object_Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Prov_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Proveedores))
                ' These two conditions tie each provider row to its article within the same
                ' company. Without them, B would pair with every article of A.
                Object_Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                Object_Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            End If

            ' Only the name filter applies here; TipoFiltro Codigo adds no id filter in this method.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            End If

            Object_Query.OrdenBy("A", "Articulo_Nombre", AccesoDatos.TipoOrden.Ascendente)


            If Object_Query.Open Then
                ' A failed query stores its message under the source
                ' "Consultar_Articulos_Por_Asociar" and returns False without adding anything to
                ' _Data.
                _Data.Tables.Add(CType(Object_Query, WELVAVEX.AccesoDatos.TSql).Data)
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, CType(Object_Query, WELVAVEX.AccesoDatos.TSql).MSG_Error, "Consultar_Articulos_Por_Asociar")
                _MsgError = CType(Object_Query, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    '#################################################################################
    'Lista los artículos que ya estan asociados a una alerta.
    '#################################################################################
    Public Function ListArticulosXAlerta(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim ListSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ListSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id", "Id"))
            ListSql.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Nombre", "Nombre"))
            ListSql.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta_Articulo", "A", True))
            ListSql.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Info", "B", True))
            ListSql.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))

            ' Param.Alerta above 0 limits the list to that one alert. With 0 or a negative value,
            ' PV_Alerta joins in and the list covers the articles of every alert whose
            ' PV_Alerta_Activa equals 1.
            If Param.Alerta > 0 Then
                ListSql.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Alerta))
            Else
                ListSql.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta", "C", True))
                ListSql.Where(New WELVAVEX.AccesoDatos.TField("C", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"))
                ListSql.Where(New WELVAVEX.AccesoDatos.TField("C", "PV_Alerta_Activa"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(1))
            End If

            ' Joins each link to Articulo_Info by Articulo_Id to get the article name. A link
            ' without a matching article row does not appear in the list.
            ListSql.Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))

            ' TipoFiltro Codigo matches one article id and Nombre matches names containing Param.Nombre. Any
            ' other value adds no article filter.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Codigo Then
                ListSql.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Articulo))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                ListSql.Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            End If

            If ListSql.Open Then
                _Eof = ListSql.RowCount <= 0
                Clear()
                _Data.Tables.Add(CType(ListSql, WELVAVEX.AccesoDatos.TSql).Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, CType(ListSql, WELVAVEX.AccesoDatos.TSql).MSG_Error, "ListArticulosXAlerta")
                _MsgError = CType(ListSql, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    '#################################################################################
    'Controla el proceso para asociar los articulos a la alerta
    '#################################################################################
    Public Function AsociarArticulo(ByVal pData As DataSet) As Boolean
        Try
            Dim FechaAct As Date = Now

            _Cols.Alerta_Id = _Cols.Alerta_Id
            ' Tables(1) holds the rows to unlink and Tables(0) the rows to link, both keyed by
            ' column "Id". Eliminar_Articulos runs in the same transaction as the inserts below,
            ' so a failure in either step undoes both. Additions happen only when the removal
            ' step succeeded.
            _Transaccion.BeginTransaction()
            If Eliminar_Articulos(pData.Tables(1)) Then
                Dim Dr As DataRow
                Dim articulo_id As String
                For Each Dr In pData.Tables(0).Rows
                    ' The "Id" value is converted to String when assigned. A DBNull value cannot
                    ' be converted, so it raises an InvalidCastException, which rolls back the
                    ' whole call.
                    articulo_id = Dr.Item("Id")
                    ' Articles that are already linked are skipped, so sending one again raises no
                    ' error. A failed lookup stops the loop and rolls back.
                    If Not EstaArticuloAsociadoAlerta(articulo_id) Then
                        If Not AsociarArticuloAlerta(articulo_id, FechaAct) Then
                            Throw New Exception(_MsgError)
                        End If
                    End If
                Next
            Else
                Throw New Exception(_MsgError)
            End If
            ' The audit entries are saved before the commit, so a failed save undoes the changes.
            If Not _Bitacora.Guardar Then Throw New Exception(_Bitacora.MSG_Error)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Unlinks each article in pData from Col.Alerta_Id inside the caller's transaction, then
    ''' refreshes the update dates.
    ''' </summary>
    Private Function Eliminar_Articulos(ByVal pData As DataTable) As Boolean
        Try
            ' A pData with no rows deletes nothing, yet the three date updates below still run. On
            ' a failed delete the method returns False without throwing, and AsociarArticulo turns
            ' that into the exception that rolls back.
            Dim sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Dim Fila As DataRow = Nothing
            For Each Fila In pData.Rows
                ' Each pass starts with Clear, so every delete carries only the two filters for
                ' its own row.
                sql.Clear()
                sql.Table = "PV_Alerta_Articulo"
                sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
                sql.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Fila.Item("Id")))
                If Not sql.Execute Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error, "Eliminar_Articulos")
                    _MsgError = CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error
                    Return False
                End If
                ' Each executed delete adds its own SQL text to _Bitacora; three removed articles
                ' give three entries.
                _Bitacora.Add("PV_Alerta_Articulo", CType(sql, WELVAVEX.AccesoDatos.TSql).SQL, _Cols.Emp_Id, 0, 0, 0, "")
            Next
            ' This date comes from a separate Now call, so it can differ slightly from the
            ' FechaAct that AsociarArticulo puts on the links it inserts afterwards.
            Dim fecha_act As Date = Now
            If Not Modificar_Fecha_PV_Alerta(fecha_act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Sucursal_PV_Alerta(fecha_act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Detalle_PV_Alerta(fecha_act) Then
                Throw New Exception(_MsgError)
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    'Elimina un articulo asociado a una alerta
    Public Function Remove_Articulo(ByVal pArticulo_Id As String) As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            ' The shared field is replaced, so Guardar below works on an instance that only this
            ' call has added to.
            _Bitacora = New WELVAVEX.BITACORASQL.TBitacoraSQL
            _Bitacora.Concepto = Me.GetType.Name

            ' The link id has to be recorded before the delete, because
            ' GuardarBitacoraArticuloBorrar finds it by querying the row.
            If Not GuardarBitacoraArticuloBorrar(pArticulo_Id) Then
                Throw New Exception(_MsgError)
            End If

            sql.Table = "PV_Alerta_Articulo"
            sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            sql.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
            If Not sql.Execute Then
                Throw New Exception(CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If

            _Bitacora.Add("PV_Alerta_Articulo", CType(sql, WELVAVEX.AccesoDatos.TSql).SQL, _Cols.Emp_Id, 0, 0, 0, "")

            Dim fecha_act As Date = Now
            If Not Modificar_Fecha_PV_Alerta(fecha_act) Then
                Throw New Exception(CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            If Not Modificar_Sucursal_PV_Alerta(fecha_act) Then
                Throw New Exception(CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            If Not Modificar_Detalle_PV_Alerta(fecha_act) Then
                Throw New Exception(CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            If Not _Bitacora.Guardar Then Throw New Exception(_Bitacora.MSG_Error)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Sets a new update date on selected article links of one alert and refreshes the alert and
    ''' branch dates, all inside one transaction. The input is _Data.Tables(0), which must have the
    ''' columns EmpId, Alerta and ArticuloId. When that table has no rows, Rows(0) raises an
    ''' IndexOutOfRangeException, which rolls back and returns False.
    ''' </summary>
    Public Function Actualizar_Datos_Articulos_Asociados() As Boolean
        Try
            Dim fecha_act As Date = Now
            _Transaccion.BeginTransaction()
            ' The company and alert are taken from the first row alone and apply to every row of
            ' the loop, so each row is expected to carry the same EmpId and Alerta.
            _Cols.Emp_Id = _Data.Tables(0).Rows(0).Item("EmpId")
            _Cols.Alerta_Id = _Data.Tables(0).Rows(0).Item("Alerta")

            Dim dr As DataRow
            For Each dr In _Data.Tables(0).Rows
                ' A new TUpdate is created for each row, so no filter carries over from one
                ' article to the next. Every row gets the same fecha_act.
                Dim sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                sql.Table = "PV_Alerta_Articulo"
                sql.SetValue("PV_Alerta_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(fecha_act))
                sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
                sql.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(dr.Item("ArticuloId")))
                If Not sql.Execute Then
                    Throw New Exception(CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error)
                End If
            Next

            If Not Modificar_Fecha_PV_Alerta(fecha_act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Sucursal_PV_Alerta(fecha_act) Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function


    'agregar un articulo especifico a la tabla articulos por alerta
    Public Function Agregar_Articulo_Especifico_Alerta(ByVal pArticulo_Id As String) As Boolean
        Try
            Dim sql As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Dim PVquery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim articulo As String = ""
            PVquery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_id"))
            PVquery.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta_Articulo", "A", True))
            PVquery.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            PVquery.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))

            If PVquery.Open Then
                ' The existence check and the insert are two separate statements, and nothing here
                ' locks the rows between them.
                If PVquery.RowCount = 0 Then
                    sql.Clear()
                    sql.Table = "PV_Alerta_Articulo"
                    sql.Into("PV_Alerta_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
                    sql.Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
                    sql.Into("PV_Alerta_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
                    If Not sql.Execute Then
                        _MsgError = CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error
                        Return False
                    End If
                    Return True
                Else
                    _MsgError = "El artículo ya se encuentra en la lista " & articulo
                    Return False
                End If
            Else
                _MsgError = CType(PVquery, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    'Quitar un articulo especifico a la tabla articulos por alerta
    Public Function Quitar_Articulo_Especifico_Alerta(ByVal pArticulo_Id As String) As Boolean
        Try
            Dim sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            If Not GuardarBitacoraArticuloBorrar(pArticulo_Id) Then
                Throw New Exception(_MsgError)
            End If
            sql.Table = "PV_Alerta_Articulo"
            sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            sql.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
            If sql.Execute Then
                Return True
            Else
                _MsgError = CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    'Consulta la lista de alertas segun el estado
    Public Function Lista_Por_Estado(ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegPVAlerta)
        Try
            Dim Object_Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Dim Resultado As List(Of WELVAVEX.AccesoTablas.TRegPVAlerta) = Nothing
            Object_Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id", "Id"))
            Object_Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Nombre", "Nombre"))
            Object_Query.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta", "A", True))
            Object_Query.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pParam.Empresa))
            Object_Query.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Activa"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pParam.Estado))
            ' Today's date is passed as text built from four-digit year, two-digit month and
            ' two-digit day, with no separators. An alert ending today is still included, because
            ' the comparison is MayorOIgual.
            Object_Query.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Fecha_Final"), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(DateTime.Now.ToString("yyyyMMdd")))
            Object_Query.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            If Object_Query.Open Then
                If Object_Query.RowCount > 0 Then
                    Resultado = (From A In CType(Object_Query, WELVAVEX.AccesoDatos.TSql).Data.Rows.Cast(Of Object)() Select New WELVAVEX.AccesoTablas.TRegPVAlerta With {.Alerta_Id = A("Id"), .Nombre = A("Nombre")}).ToList
                End If
            Else
                Throw New Exception(CType(Object_Query, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If

            Return Resultado
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


#Region "METODOS PRIVADOS"

    ''' <summary>
    ''' Applies branch checkboxes to one alert. Each row of pDt needs PV_Alerta_Id, Sucursal_Id and
    ''' a Boolean Activo, and the alert id comes from the first row alone. An empty table raises an
    ''' exception at Rows(0), and the method returns False. Nothing here opens a transaction.
    ''' </summary>
    Private Function Guardar_Sucursal_Alerta(ByVal pDt As DataTable, ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim dr As DataRow, cont As Integer = 0, Id_Sucursal As Integer, estado As Boolean

            _Cols.Alerta_Id = pDt.Rows(0).Item("PV_Alerta_Id")
            For Each dr In pDt.Rows
                ' cont follows the same row that dr points to; on the third pass cont is 2 and
                ' then becomes 3.
                Id_Sucursal = pDt.Rows(cont).Item("Sucursal_Id")
                estado = pDt.Rows(cont).Item("Activo")
                cont += 1
                If estado Then
                    ' EstaAlertaAsociadoSucursal also returns False when its query fails, and in
                    ' that case the insert is attempted anyway.
                    If Not EstaAlertaAsociadoSucursal(Id_Sucursal, _Cols.Alerta_Id) Then
                        'Asocia la alerta a la sucursal
                        InsertarAlertaXSucursal(Id_Sucursal, _Cols.Alerta_Id)
                    End If
                Else
                    'Quita la alerta de la sucursal
                    BorrarAlertaXSucursal(Id_Sucursal, _Cols.Alerta_Id)
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every editable column from _Cols onto the alert matched by Emp_Id and Alerta_Id.
    ''' Emp_Id, the id and PV_Alerta_Fec_Creacion are never changed. It does not start a
    ''' transaction; Modify supplies one.
    ''' </summary>
    Private Function Modificar_PV_Alerta(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Sql.Table = "PV_Alerta"
            Sql.SetValue("PV_Alerta_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            Sql.SetValue("PV_Alerta_Descripcion", New WELVAVEX.AccesoDatos.TValue(_Cols.Descripcion))
            Sql.SetValue("PV_Alerta_Fecha_Inicio", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Inicio))
            Sql.SetValue("PV_Alerta_Fecha_Final", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Final))
            Sql.SetValue("PV_Alerta_Activa", New WELVAVEX.AccesoDatos.TValue(_Cols.Activa))
            Sql.SetValue("PV_Alerta_Color", New WELVAVEX.AccesoDatos.TValue(_Cols.Color))
            Sql.SetValue("PV_Alerta_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            Sql.SetValue("PV_Alerta_Busqueda_Articulo", New WELVAVEX.AccesoDatos.TValue(_Cols.Busqueda_Articulo))
            Sql.SetValue("PV_Alerta_Escaneo_Articulo", New WELVAVEX.AccesoDatos.TValue(_Cols.Escaneo_Articulo))
            Sql.SetValue("PV_Alerta_Mensaje", New WELVAVEX.AccesoDatos.TValue(_Cols.Mensaje))
            Sql.SetValue("PV_Alerta_Incluir_Bitacora_Venta", New WELVAVEX.AccesoDatos.TValue(_Cols.Incluir_Bitacora_Venta))
            Sql.SetValue("PV_Tipo_Alerta_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo_Alerta_Id))
            Sql.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            If Sql.Execute Then
                Return True
            Else
                _MsgError = CType(Sql, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the alert's update date, to the value the caller passes in, so one operation
    ''' can stamp the alert and its link tables with the same date.
    ''' </summary>
    Private Function Modificar_Fecha_PV_Alerta(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Sql.Table = "PV_Alerta"
            Sql.SetValue("PV_Alerta_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(pFecha_Act))
            Sql.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            If Sql.Execute Then
                Return True
            Else
                _MsgError = CType(Sql, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps every branch link of the alert. The filter is PV_Alerta_Id only, with no company
    ''' condition.
    ''' </summary>
    Private Function Modificar_Sucursal_PV_Alerta(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Sql.Table = "PV_Alerta_Sucursal"
            Sql.SetValue("PV_Alerta_Sucursal_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(pFecha_Act))
            Sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            If Sql.Execute Then
                Return True
            Else
                _MsgError = CType(Sql, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps every article link of the alert with pFecha_Act, whatever articles the calling
    ''' operation touched.
    ''' </summary>
    Private Function Modificar_Detalle_PV_Alerta(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Sql.Table = "PV_Alerta_Articulo"
            Sql.SetValue("PV_Alerta_Articulo_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(pFecha_Act))
            Sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            If Sql.Execute Then
                Return True
            Else
                _MsgError = CType(Sql, WELVAVEX.AccesoDatos.TSql).MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one TBitTablaBorrar record, holding a table name and a row id, for each row that
    ''' Remove is about to delete. Example: an alert with 3 article links and 2 branch links gives 3
    ''' + 2 + 1 = 6 Insert calls. The same bitacora object is reused, and its Col is overwritten
    ''' before each Insert. The first failure stops the method, which returns False.
    ''' </summary>
    Private Function GuardarBitacoraBorrar() As Boolean
        Try
            Dim bitacora As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim Obj_SQL As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Obj_SQL.Selected(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Articulo_Id"))
            Obj_SQL.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta_Articulo", "A", True))
            Obj_SQL.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))

            If Obj_SQL.Open Then
                Dim dr As DataRow
                For Each dr In CType(Obj_SQL, WELVAVEX.AccesoDatos.TSql).Data.Rows
                    bitacora.Col.Tabla_Nombre = "PV_Alerta_Articulo"
                    ' CLng turns the id column into the Long that Consecutivo receives; a DBNull
                    ' value here raises an exception and ends the method with False.
                    bitacora.Col.Consecutivo = CLng(dr.Item("PV_Alerta_Articulo_Id"))
                    If Not bitacora.Insert() Then
                        Throw New Exception(bitacora.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(CType(Obj_SQL, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            ' Obj_SQL is reused for the next table, so Clear drops the fields, source and filters
            ' of the previous query first.
            Obj_SQL.Clear()

            Obj_SQL.Selected(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Sucursal_Id"))
            Obj_SQL.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta_Sucursal", "A", True))
            Obj_SQL.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            If Obj_SQL.Open Then
                Dim dr As DataRow
                For Each dr In CType(Obj_SQL, WELVAVEX.AccesoDatos.TSql).Data.Rows
                    bitacora.Col.Tabla_Nombre = "PV_Alerta_Sucursal"
                    bitacora.Col.Consecutivo = CLng(dr.Item("PV_Alerta_Sucursal_Id"))
                    If Not bitacora.Insert() Then
                        Throw New Exception(bitacora.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(CType(Obj_SQL, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            Obj_SQL.Clear()

            Obj_SQL.Selected(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"))
            Obj_SQL.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta", "A", True))
            Obj_SQL.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Obj_SQL.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
            If Obj_SQL.Open Then
                Dim dr As DataRow
                For Each dr In CType(Obj_SQL, WELVAVEX.AccesoDatos.TSql).Data.Rows
                    bitacora.Col.Tabla_Nombre = "PV_Alerta"
                    bitacora.Col.Consecutivo = CLng(dr.Item("PV_Alerta_Id"))
                    If Not bitacora.Insert() Then
                        Throw New Exception(bitacora.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(CType(Obj_SQL, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tells AsociarArticulo whether the article is already linked to the alert in _Cols. There is
    ''' no Try here: a failed Open raises its error directly, and that exception makes the caller
    ''' roll back.
    ''' </summary>
    Private Function EstaArticuloAsociadoAlerta(ByVal pArticuloId As String) As Boolean
        Dim oselect As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        oselect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
        oselect.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta_Articulo", "A", True))
        oselect.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticuloId))
        oselect.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))

        ' When the query fails, the error is saved and raised, so callers do not treat the
        ' article as not linked.
        If oselect.Open Then
            If oselect.RowCount > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, CType(oselect, WELVAVEX.AccesoDatos.TSql).MSG_Error, "EstaArticuloAsociadoAlerta")
            Throw New Exception(CType(oselect, WELVAVEX.AccesoDatos.TSql).MSG_Error)
        End If
    End Function


    ''' <summary>
    ''' Inserts one article link for the alert in _Cols with the date the caller gives. An Execute
    ''' failure comes back as False with the reason in _MsgError; an exception is not caught here
    ''' and reaches the caller's Catch.
    ''' </summary>
    Private Function AsociarArticuloAlerta(ByVal pArticuloId As String, ByVal pFecha_Act As Date) As Boolean
        Dim otinsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
        otinsert.Table = "PV_Alerta_Articulo"
        otinsert.Into("PV_Alerta_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))
        otinsert.Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(pArticuloId))
        otinsert.Into("PV_Alerta_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(pFecha_Act))

        If otinsert.Execute Then
            Return True
        Else
            _MsgError = CType(otinsert, WELVAVEX.AccesoDatos.TSql).MSG_Error
            Return False
        End If
    End Function


#Region "DETALLE TIENDAS"
    ''' <summary>
    ''' Returns True only when the query succeeds and finds a link. A failed Open leaves Resultado
    ''' at its default of False, and an exception also gives False, so a caller sees these cases as
    ''' "not linked".
    ''' </summary>
    Private Function EstaAlertaAsociadoSucursal(ByVal pSucId As Integer, ByVal pAlertaId As Integer) As Boolean
        Dim Resultado As Boolean
        Try
            Dim oselect As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            oselect.Selected(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"))
            oselect.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta_Sucursal", "A", True))
            oselect.Where(New WELVAVEX.AccesoDatos.TField("A", "Sucursal_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pSucId))
            oselect.Where(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pAlertaId))
            If oselect.Open Then
                If oselect.RowCount > 0 Then
                    Resultado = True
                Else
                    Resultado = False
                End If
            End If
        Catch ex As Exception
            Resultado = False
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Errors are kept in _MsgError and passed on to the caller as an exception.
    ''' </summary>
    Private Sub InsertarAlertaXSucursal(ByVal pSucId As Integer, ByVal pAlertaId As Integer)
        Try
            Dim sql As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            sql.Table = "PV_Alerta_Sucursal"
            sql.Into("PV_Alerta_Id", New WELVAVEX.AccesoDatos.TValue(pAlertaId))
            sql.Into("Sucursal_Id", New WELVAVEX.AccesoDatos.TValue(pSucId))
            ' The link's date comes from Now at insert time, not from the date the caller of
            ' Guardar_Sucursal_Alerta passed in.
            sql.Into("PV_Alerta_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If Not sql.Execute() Then
                Throw New Exception(CType(sql, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Removes one branch link. It first records the id of each matching link row through
    ''' TBitTablaBorrar, then deletes by alert and branch. Any exception is kept in _MsgError and is
    ''' not raised, so the caller gets no signal that it failed.
    ''' </summary>
    Private Sub BorrarAlertaXSucursal(ByVal pSucId As Integer, ByVal pAlertaId As Integer)
        Try
            Dim bitacora As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim Obj_SQL As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Obj_SQL.Selected(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Sucursal_Id"))
            Obj_SQL.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta_Sucursal", "A", True))
            Obj_SQL.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pAlertaId))
            Obj_SQL.Where(New WELVAVEX.AccesoDatos.TField("Sucursal_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pSucId))

            If Obj_SQL.Open Then
                Dim dr As DataRow
                ' There is normally one row for a given alert and branch; any extra matching rows
                ' are each recorded, and the delete below removes all of them.
                For Each dr In CType(Obj_SQL, WELVAVEX.AccesoDatos.TSql).Data.Rows
                    bitacora.Col.Tabla_Nombre = "PV_Alerta_Sucursal"
                    bitacora.Col.Consecutivo = CLng(dr.Item("PV_Alerta_Sucursal_Id"))
                    If Not bitacora.Insert() Then
                        Throw New Exception(bitacora.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(CType(Obj_SQL, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If

            Dim sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            sql.Table = "PV_Alerta_Sucursal"
            sql.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pAlertaId))
            sql.Where(New WELVAVEX.AccesoDatos.TField("Sucursal_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pSucId))
            sql.Execute()
        Catch ex As Exception
            _MsgError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Records, through TBitTablaBorrar, the ids of the article links of the alert in _Cols before
    ''' they are deleted. A blank pArticulo_Id (after Trim) adds no article filter, so every link of
    ''' the alert is recorded. A pArticulo_Id of Nothing makes Trim raise a NullReferenceException,
    ''' and the method returns False.
    ''' </summary>
    Private Function GuardarBitacoraArticuloBorrar(ByVal pArticulo_Id As String) As Boolean
        Try
            Dim bitacora As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim Obj_SQL As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Obj_SQL.Selected(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Articulo_Id"))
            Obj_SQL.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta_Articulo", "A", True))
            Obj_SQL.Where(New WELVAVEX.AccesoDatos.TField("PV_Alerta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Alerta_Id))

            If pArticulo_Id.Trim <> "" Then
                Obj_SQL.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
            End If

            ' Zero matching rows is not an error: the loop records nothing and the method returns
            ' True.
            If Obj_SQL.Open Then
                Dim dr As DataRow
                For Each dr In CType(Obj_SQL, WELVAVEX.AccesoDatos.TSql).Data.Rows
                    bitacora.Col.Tabla_Nombre = "PV_Alerta_Articulo"
                    bitacora.Col.Consecutivo = CLng(dr.Item("PV_Alerta_Articulo_Id"))
                    If Not bitacora.Insert() Then
                        Throw New Exception(bitacora.MSG_Error)
                    End If
                Next

            Else
                Throw New Exception(CType(Obj_SQL, WELVAVEX.AccesoDatos.TSql).MSG_Error)
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Builds, in _Data, one row per branch of the company through the chain Empresa, Nivel1,
    ''' Nivel2, Nivel3, Sucursal, ordered by each level's name. Each row also carries a constant
    ''' Activo column set to False. The result handling matches List.
    ''' </summary>
    Protected Function ObtenerNiveles(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim ObjectSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre"))
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_Id"))
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_Nombre"))
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TField("C", "Nivel2_Id"))
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TField("C", "Nivel2_Nombre"))
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TField("D", "Nivel3_Id"))
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TField("D", "Nivel3_Nombre"))
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TField("E", "Suc_Id"))
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TField("E", "Suc_Nombre"))
        ' Activo is a constant False column and not a stored value; callers then mark the rows
        ' they want in _Data.
        ObjectSql.Selected(New WELVAVEX.AccesoDatos.TValue(False, "Activo"))

        ObjectSql.From(New WELVAVEX.AccesoDatos.TFrom("Empresa", "A", True))
        ObjectSql.From(New WELVAVEX.AccesoDatos.TFrom("Nivel1", "B", True))
        ObjectSql.From(New WELVAVEX.AccesoDatos.TFrom("Nivel2", "C", True))
        ObjectSql.From(New WELVAVEX.AccesoDatos.TFrom("Nivel3", "D", True))
        ObjectSql.From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "E", True))

        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))

        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
        ' Rows whose id is 0 are left out at every level of the chain.
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(0))

        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("C", "Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Nivel1_Id"))
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("C", "Nivel2_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(0))

        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("D", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"))
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("D", "Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Nivel1_Id"))
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("D", "Nivel2_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Nivel2_Id"))
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("D", "Nivel3_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(0))

        ' The branch is joined to the Nivel3 row by Emp_Id and all three level ids, so it only
        ' appears when it belongs to that exact level path.
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("E", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("D", "Emp_Id"))
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("E", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(0))
        ' Param.EsCedi picks which branches are listed according to their Suc_CEDI value; branches
        ' with the other value are not returned.
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("E", "Suc_CEDI"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.EsCedi))
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("E", "Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("D", "Nivel1_Id"))
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("E", "Nivel2_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("D", "Nivel2_Id"))
        ObjectSql.Where(New WELVAVEX.AccesoDatos.TField("E", "Nivel3_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("D", "Nivel3_Id"))

        ObjectSql.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
        ObjectSql.OrdenBy(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
        ObjectSql.OrdenBy(New WELVAVEX.AccesoDatos.TField("C", "Nivel2_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
        ObjectSql.OrdenBy(New WELVAVEX.AccesoDatos.TField("D", "Nivel3_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
        ObjectSql.OrdenBy(New WELVAVEX.AccesoDatos.TField("E", "Suc_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)

        If ObjectSql.Open Then
            _Eof = ObjectSql.RowCount <= 0
            Clear()
            _Data.Tables.Add(CType(ObjectSql, WELVAVEX.AccesoDatos.TSql).Data)
            ' Clearing ReadOnly on Activo lets callers set each row's value directly in
            ' _Data.Tables(0).
            _Data.Tables(0).Columns.Item("Activo").ReadOnly = False
            _MsgError = ""
            _Cols.Initialize()
            Return True
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, CType(ObjectSql, WELVAVEX.AccesoDatos.TSql).MSG_Error, "ObtenerNiveles")
            _MsgError = CType(ObjectSql, WELVAVEX.AccesoDatos.TSql).MSG_Error
            Return False
        End If
    End Function

#End Region

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols column by column, after resetting _Cols
    ''' with Initialize. It needs the column names that ListKey selects. PV_Alerta_Fec_Creacion is
    ''' selected there but is not copied here.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Alerta_Id = .Item("PV_Alerta_Id")
            _Cols.Nombre = .Item("PV_Alerta_Nombre")
            _Cols.Descripcion = .Item("PV_Alerta_Descripcion")
            _Cols.Fecha_Inicio = .Item("PV_Alerta_Fecha_Inicio")
            _Cols.Fecha_Final = .Item("PV_Alerta_Fecha_Final")
            _Cols.Fecha_Actualizacion = .Item("PV_Alerta_Fec_Actualizacion")
            _Cols.Activa = .Item("PV_Alerta_Activa")
            _Cols.Color = .Item("PV_Alerta_Color")
            _Cols.Busqueda_Articulo = .Item("PV_Alerta_Busqueda_Articulo")
            _Cols.Escaneo_Articulo = .Item("PV_Alerta_Escaneo_Articulo")
            _Cols.Mensaje = .Item("PV_Alerta_Mensaje")
            _Cols.Incluir_Bitacora_Venta = .Item("PV_Alerta_Incluir_Bitacora_Venta")
            _Cols.Tipo_Alerta_Id = .Item("PV_Tipo_Alerta_Id")
        End With
    End Sub

    ''' <summary>
    ''' The next id is the company's highest PV_Alerta_Id plus one; for example, 41 gives 42. It is
    ''' 1 when the company has no alerts (MAX returns NULL); a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Insert in this class lets the database generate the id and never calls this method.
        Dim Object_Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        Object_Query.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "PV_Alerta_Id"), "Maximo"))
        Object_Query.From(New WELVAVEX.AccesoDatos.TFrom("PV_Alerta", "A", True))
        Object_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        If Object_Query.Open Then
            If IsDBNull(CType(Object_Query, WELVAVEX.AccesoDatos.TSql).Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return CType(Object_Query, WELVAVEX.AccesoDatos.TSql).Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(Object_Query.MSG_Error)
        End If
    End Function
End Class
