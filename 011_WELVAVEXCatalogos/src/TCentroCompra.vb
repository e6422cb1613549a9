' Maps rows of CentroCompras_Encabezado onto the single record held in Col and runs insert,
' update, delete and key lookup for it. It also manages the CentroCompras_Detalle rows that link
' that record to Sucursal rows. Every query is built on _Transaccion.Conexion from the base
' TManagerTable. Read results replace whatever is in _Data as table 0, with _Eof and _MsgError
' describing the outcome. Insert, Modify, Remove, ListKey and ListKey_Detalles take their keys
' from Emp_ID and CC_ID in Col, so callers set those first; List, ObtenerLocalizacion and
' ObtenerCEDIsAsociados take theirs from a ParamFilter.
Option Strict Off
Imports System
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

'Tabla: CentroCompras_Encabezado
Public Class TCentroCompra : Inherits TManagerTable

#Region "Atributos"

    ''' <summary>
    ''' Holds the current header record. ListKey fills it from the first returned row, while List,
    ''' ObtenerNiveles and ObtenerCEDIsAsociados reset it with Initialize after loading their
    ''' results.
    ''' </summary>
    Private _Cols As New TRegCentroCompra

#End Region
#Region "Propiedades"
    ''' <summary>
    ''' Callers write the key and values here before Insert, Modify or Remove. The setter replaces
    ''' the whole instance, so any reference a caller kept to the old record is no longer the one
    ''' these methods read.
    ''' </summary>
    Public Property Col() As TRegCentroCompra
        Get
            Return _Cols
        End Get
        Set(value As TRegCentroCompra)
            _Cols = value
        End Set
    End Property
#End Region
#Region "Metodos"

    ''' <summary>
    ''' The connection only goes to the base class. Every method here then builds its queries on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            Dim Guardar_Q As New TInsert(_Transaccion.Conexion)
            ' The id is written into _Cols before the insert runs, so _Cols carries the new id
            ' even if Execute later fails. Example: if the highest CC_ID for the company is 7, the
            ' new row gets 8. If the max query fails, its exception lands in the Catch below and
            ' Insert returns False.
            _Cols.CC_ID = CInt(GetNext_Identity())
            Guardar_Q.Table = "CentroCompras_Encabezado"

            Guardar_Q.Into("Emp_ID", New TValue(_Cols.Emp_ID))
            Guardar_Q.Into("CC_ID", New TValue(_Cols.CC_ID))
            Guardar_Q.Into("CC_Nombre", New TValue(_Cols.Nombre))
            Guardar_Q.Into("CC_Activo", New TValue(_Cols.Activo))
            Guardar_Q.Into("CC_Suc_Destino_Excesos", New TValue(_Cols.Suc_Destino_Excesos))
            ' The update stamp comes from the local clock when the statement is built, not from
            ' _Cols.
            Guardar_Q.Into("CC_Fec_Actualizacion", New TValue(Now()))

            ' On failure the query's error text goes both to Save_Msg and to _MsgError, so callers
            ' can read it after a False result.
            If Guardar_Q.Execute Then
                Insert = True
            Else
                Save_Msg(Me, Guardar_Q.MSG_Error, "Insert")
                _MsgError = Guardar_Q.MSG_Error
                Insert = False
            End If
        Catch e As Exception
            Save_Msg(Me, e.Message, e.Source)
            _MsgError = e.Message
            Insert = False
        End Try

    End Function

    ''' <summary>
    ''' Only the name, active flag, Suc_Destino_Excesos and stamp are in the SET list. Emp_ID and
    ''' CC_ID serve solely as the WHERE key, so this method cannot change a record's key.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Actualizar_Q As New TUpdate(_Transaccion.Conexion)
            Actualizar_Q.Table = "CentroCompras_Encabezado"

            Actualizar_Q.SetValue("CC_Nombre", New TValue(_Cols.Nombre))
            Actualizar_Q.SetValue("CC_Activo", New TValue(_Cols.Activo))
            Actualizar_Q.SetValue("CC_Suc_Destino_Excesos", New TValue(_Cols.Suc_Destino_Excesos))
            Actualizar_Q.SetValue("CC_Fec_Actualizacion", New TValue(Now()))

            Actualizar_Q.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Actualizar_Q.Where(New TField("CC_ID"), OperadoresFiltros.Igual, New TValue(_Cols.CC_ID))

            If Actualizar_Q.Execute Then
                Modify = True
            Else
                Save_Msg(Me, Actualizar_Q.MSG_Error, "Modify")
                _MsgError = Actualizar_Q.MSG_Error
                Modify = False
            End If
        Catch e As Exception
            Save_Msg(Me, e.Message, e.Source)
            _MsgError = e.Message
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the header row matched by Emp_ID and CC_ID. CentroCompras_Detalle rows for the
    ''' same key are not touched here.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Borrar_Q As New TDelete(_Transaccion.Conexion)
            Borrar_Q.Table = "CentroCompras_Encabezado"

            Borrar_Q.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Borrar_Q.Where(New TField("CC_ID"), OperadoresFiltros.Igual, New TValue(_Cols.CC_ID))

            If Borrar_Q.Execute Then
                Remove = True
            Else
                Save_Msg(Me, Borrar_Q.MSG_Error, "Remove")
                _MsgError = Borrar_Q.MSG_Error
                Remove = False
            End If
        Catch e As Exception
            Save_Msg(Me, e.Message, e.Source)
            _MsgError = e.Message
            Remove = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the five header columns for the exact key held in _Cols. On success the first row is
    ''' copied into _Cols through Record_Load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim select_Q As New TQuery(_Transaccion.Conexion)

            'Campos a seleccionar
            select_Q.Selected(New TField("A", "Emp_ID"))
            select_Q.Selected(New TField("A", "CC_ID"))
            select_Q.Selected(New TField("A", "CC_Nombre"))
            select_Q.Selected(New TField("A", "CC_Activo"))
            select_Q.Selected(New TField("A", "CC_Suc_Destino_Excesos"))

            'Tablas
            select_Q.From(New TFrom("CentroCompras_Encabezado", "A", True))

            'Filtros del query
            select_Q.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            select_Q.Where(New TField("CC_ID"), OperadoresFiltros.Igual, New TValue(_Cols.CC_ID))

            'Ejecutar el Query con los filtros
            If select_Q.Open Then
                ' Clear and the table swap happen only when rows exist. With zero rows _Data keeps
                ' whatever an earlier call left, while _Cols is reset and _Eof is set.
                If select_Q.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(select_Q.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Save_Msg(Me, select_Q.MSG_Error, "ListKey")
                _MsgError = select_Q.MSG_Error
                ListKey = False
            End If
        Catch e As Exception
            Save_Msg(Me, e.Message, e.Source)
            _MsgError = e.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Lists the company's headers as two aliased columns, ID and Nombre, sorted by name. Results
    ''' are left in _Data for the caller to read, and _Cols is not filled.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim select_Q As New TQuery(_Transaccion.Conexion)

            'Campos a seleccionar
            select_Q.Selected(New TField("A", "CC_ID", "ID"))
            select_Q.Selected(New TField("A", "CC_Nombre", "Nombre"))

            'Tablas
            select_Q.From(New TFrom("CentroCompras_Encabezado", "A", True))

            'Filtros del query
            select_Q.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' A TipoFiltro of Nombre adds a name filter and Id adds an exact id filter. Any other
            ' value leaves only the company filter, so every header of Param.Empresa is returned.
            If Param.TipoFiltro = TParam.Nombre Then
                select_Q.Where(New TField("A", "CC_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            Else
                If Param.TipoFiltro = TParam.Id Then
                    select_Q.Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If
            End If

            select_Q.OrdenBy(New TField("A", "CC_Nombre"), TipoOrden.Ascendente)

            'Ejecutar el Query con los filtros
            If select_Q.Open Then
                ' An empty result still counts as success: List returns True with _Eof set and an
                ' empty table in _Data.
                _Eof = (select_Q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(select_Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                List = True
            Else
                Save_Msg(Me, select_Q.MSG_Error, "List")
                _MsgError = select_Q.MSG_Error
                List = False
            End If
        Catch e As Exception
            Save_Msg(Me, e.Message, e.Source)
            _MsgError = e.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' First loads the full location tree for the company through ObtenerNiveles, with Asociado
    ''' False on every row. Then, for each row, it checks CentroCompras_Detalle for header Param.Id
    ''' and that row's Suc_id. Example: with three sucursales where only Suc_Id 5 has a detail row,
    ''' only that row ends with Asociado True.
    ''' </summary>
    Public Function ObtenerLocalizacion(Param As ParamFilter) As Boolean

        Try
            If ObtenerNiveles(Param) Then

                If Not _Eof Then

                    ' One query object serves every row, so it must be cleared at the top of each
                    ' pass. Without that, the previous row's Suc_Id filter would stay and
                    ' accumulate.
                    Dim Asociado_Q As New TQuery(_Transaccion.Conexion)

                    For Each Fila As DataRow In _Data.Tables(0).Rows
                        ' The per-row Try keeps one failing row from stopping the loop. Its
                        ' message is recorded and the next row is still checked.
                        Try
                            Asociado_Q.Clear()
                            Asociado_Q.Selected(New TField("A", "CC_Id"))
                            Asociado_Q.From(New TFrom("CentroCompras_Detalle", "A", True))
                            Asociado_Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            Asociado_Q.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                            Asociado_Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_id")))

                            If Asociado_Q.Open Then
                                If Asociado_Q.RowCount > 0 Then
                                    ' Writing into this column relies on ObtenerNiveles having
                                    ' made Asociado writable. Rows with no match keep the False
                                    ' they were loaded with.
                                    Fila("Asociado") = True
                                End If
                            Else
                                Save_Msg(Me, Asociado_Q.MSG_Error, "ObtenerLocalizacion")
                            End If

                        Catch ex As Exception
                            Save_Msg(Me, ex.Message, ex.Source)
                            _MsgError = ex.Message
                        End Try
                    Next

                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

        ' True is returned even when a row's query failed.
        ' Only a failed ObtenerNiveles or an exception outside the loop gives False.
        Return True

    End Function

    ''' <summary>
    ''' Replaces the detail links of the current header, but only for sucursales whose Suc_CEDI
    ''' equals pSucCEDI. Links to sucursales of the other kind stay as they are. The delete is keyed
    ''' by _Cols, whereas each inserted row takes Emp_Id, Suc_Id and CC_Id from its own columns in
    ''' pDt.
    ''' </summary>
    Public Function SalvarSucursalesXCC(pDt As DataTable, pSucCEDI As Boolean) As Boolean
        Try
            Dim Guardar_Q As New TInsert(_Transaccion.Conexion)
            Dim Borrar_Q As New TDelete(_Transaccion.Conexion)

            Borrar_Q.Table = "CentroCompras_Detalle"
            ' The two From entries join Sucursal to CentroCompras_Detalle through the Emp_Id and
            ' Suc_Id conditions below. That join is how the Suc_CEDI filter reaches the detail
            ' rows being deleted.
            Borrar_Q.From(New TFrom("Sucursal", "A", True))
            Borrar_Q.From(New TFrom("CentroCompras_Detalle", "B", True))
            Borrar_Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Borrar_Q.Where(New TField("A", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(pSucCEDI))
            Borrar_Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Borrar_Q.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Borrar_Q.Where(New TField("B", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_ID))

            ' A failed delete is turned into an exception, so the Catch reports it and no inserts
            ' are attempted.
            If Not Borrar_Q.Execute Then
                Throw New Exception(Borrar_Q.MSG_Error)
            End If

            ' An empty pDt returns False even though the delete has already run. The header is
            ' then left with no links of that kind.
            If pDt.Rows.Count > 0 Then

                For Each Fila As DataRow In pDt.Rows

                    Guardar_Q.Clear()
                    Guardar_Q.Table = "CentroCompras_Detalle"
                    Guardar_Q.Into("Emp_Id", New TValue(Fila("Emp_Id")))
                    Guardar_Q.Into("Suc_Id", New TValue(Fila("Suc_Id")))
                    Guardar_Q.Into("CC_Id", New TValue(Fila("CC_Id")))
                    Guardar_Q.Into("CC_Fec_Actualizacion", New TValue(Now()))

                    ' A failed row is turned into an exception. The method then returns
                    ' False.
                    If Not Guardar_Q.Execute Then
                        Throw New Exception(Guardar_Q.MSG_Error)
                    End If
                Next

                Return True

            Else
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "SalvarSucursalesXCC")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Id and Nombre of sucursales linked to header Param.Id whose Suc_CEDI equals
    ''' Param.EsCedi, joined through Emp_Id and Suc_Id. As with List, an empty result returns True
    ''' with _Eof set.
    ''' </summary>
    Public Function ObtenerCEDIsAsociados(Param As ParamFilter) As Boolean
        Try
            Dim select_Q As New TQuery(_Transaccion.Conexion)

            select_Q.Selected(New TField("A", "Suc_Id", "Id"))
            select_Q.Selected(New TField("B", "Suc_Nombre", "Nombre"))
            select_Q.From(New TFrom("centrocompras_detalle", "A", True))
            select_Q.From(New TFrom("sucursal", "B", True))
            select_Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            select_Q.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            select_Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            select_Q.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            select_Q.Where(New TField("B", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))

            'Ejecutar el Query con los filtros
            If select_Q.Open Then
                _Eof = (select_Q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(select_Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, select_Q.MSG_Error, "ObtenerCEDIsAsociados")
                _MsgError = select_Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only tests whether any detail row exists for the key in _Cols. _Data and _Eof are left
    ''' unchanged. A failed Open also gives False without setting _MsgError, so False alone does not
    ''' tell "no rows" apart from a query failure.
    ''' </summary>
    Public Function ListKey_Detalles() As Boolean
        Dim Result As Boolean = False
        Try

            Dim select_Q As New TQuery(_Transaccion.Conexion)

            select_Q.Selected(New TField("A", "Suc_Id", "Id"))
            select_Q.From(New TFrom("centrocompras_detalle", "A", True))
            select_Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            select_Q.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_ID))

            'Ejecutar el Query con los filtros
            If select_Q.Open Then
                If select_Q.RowCount > 0 Then
                    Result = True
                End If
            End If

            Return Result

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' Builds the chain Empresa → Nivel1 → Nivel2 → Nivel3 → Sucursal by matching key columns at
    ''' each step. Each level drops ids of 0 or less, and only sucursales with Suc_CEDI equal to
    ''' Param.EsCedi are kept. This method has no Try, so exceptions reach the caller;
    ''' ObtenerLocalizacion catches them in its outer block.
    ''' </summary>
    Protected Function ObtenerNiveles(Param As ParamFilter) As Boolean

        Dim Niveles_Q As New TQuery(_Transaccion.Conexion)

        Niveles_Q.Selected(New TField("A", "Emp_Id"))
        Niveles_Q.Selected(New TField("A", "Emp_Nombre"))
        Niveles_Q.Selected(New TField("B", "Nivel1_Id"))
        Niveles_Q.Selected(New TField("B", "Nivel1_Nombre"))
        Niveles_Q.Selected(New TField("C", "Nivel2_Id"))
        Niveles_Q.Selected(New TField("C", "Nivel2_Nombre"))
        Niveles_Q.Selected(New TField("D", "Nivel3_Id"))
        Niveles_Q.Selected(New TField("D", "Nivel3_Nombre"))
        Niveles_Q.Selected(New TField("E", "Suc_Id"))
        Niveles_Q.Selected(New TField("E", "Suc_Nombre"))
        ' A constant False column named Asociado is selected so every row starts unmarked.
        ' ObtenerLocalizacion later sets it per row.
        Niveles_Q.Selected(New TValue(False, "Asociado"))
        Niveles_Q.From(New TFrom("Empresa", "A", True))
        Niveles_Q.From(New TFrom("Nivel1", "B", True))
        Niveles_Q.From(New TFrom("Nivel2", "C", True))
        Niveles_Q.From(New TFrom("Nivel3", "D", True))
        Niveles_Q.From(New TFrom("Sucursal", "E", True))
        Niveles_Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        Niveles_Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        Niveles_Q.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))
        Niveles_Q.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Niveles_Q.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
        Niveles_Q.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))
        Niveles_Q.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Niveles_Q.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
        Niveles_Q.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
        Niveles_Q.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))
        Niveles_Q.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        Niveles_Q.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
        Niveles_Q.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
        Niveles_Q.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
        Niveles_Q.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
        Niveles_Q.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))
        ' Sorting goes from the company name down to the sucursal name, so the sucursales under
        ' each level come out grouped together.
        Niveles_Q.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
        Niveles_Q.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
        Niveles_Q.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
        Niveles_Q.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
        Niveles_Q.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

        If Niveles_Q.Open Then
            _Eof = (Niveles_Q.RowCount <= 0)
            Clear()
            _Data.Tables.Add(Niveles_Q.Data)
            ' The returned column is made writable here. The assignment into Asociado in
            ' ObtenerLocalizacion depends on this step.
            _Data.Tables(0).Columns("Asociado").ReadOnly = False
            _MsgError = ""
            _Cols.Initialize()
            Return True
        Else
            Save_Msg(Me, Niveles_Q.MSG_Error, "ObtenerNiveles")
            _MsgError = Niveles_Q.MSG_Error
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads only the first row of table 0, so callers must ensure at least one row exists; ListKey
    ''' checks this. Nulls in the name, active flag and Suc_Destino_Excesos become "", False and 0.
    ''' Emp_ID and CC_ID go straight through CInt, so a null there throws into the caller's Catch.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        Dim Row As DataRow
        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)

        _Cols.Emp_ID = CInt(Row("Emp_ID"))
        _Cols.CC_ID = CInt(Row("CC_ID"))
        _Cols.Nombre = CStr(IIf(Not IsDBNull(Row("CC_Nombre")), Row("CC_Nombre"), ""))
        _Cols.Activo = CBool(IIf(Not IsDBNull(Row("CC_Activo")), Row("CC_Activo"), False))
        _Cols.Suc_Destino_Excesos = CInt(IIf(Not IsDBNull(Row("CC_Suc_Destino_Excesos")), Row("CC_Suc_Destino_Excesos"), 0))
        Row = Nothing

    End Sub

    ''' <summary>
    ''' Returns MAX(Cc_Id) + 1 within the current company, so ids restart per Emp_ID. When the
    ''' company has no headers, MAX yields DBNull and the result is 1. Example: with a highest id of
    ''' 12, the result is 13.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim Max_Q As New TQuery(_Transaccion.Conexion)
        Max_Q.Selected(New TMax(New TField("A", "Cc_Id"), "Maximo"))
        Max_Q.From(New TFrom("CentroCompras_Encabezado", "A", True))
        Max_Q.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))

        If Max_Q.Open Then
            If IsDBNull(Max_Q.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' The + 1 on an Object value compiles only because Option Strict is Off, which
                ' makes the addition late-bound.
                Return CLng(Max_Q.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            ' A failed query raises an error, so no id is produced.
            Throw New Exception(Max_Q.MSG_Error)
        End If

    End Function

#End Region

End Class
