' Keeps the link table between video programs and stores (Video_Programa_x_Sucursal) for one
' company, and reads it back in several shapes. Most methods share the _Cols key, the _Data set,
' _Eof and _MsgError, and every statement runs on _Transaccion.Conexion. To edit links,
' ObtenerNiveles first fills _Data with every store of the company, each with a writable Activo
' flag set to False. The caller ticks the stores it wants. Save then replaces all links of
' _Cols.Emp_Id and _Cols.Programa_Id with one row per ticked store, inside a single transaction.
' ListKey loads one link together with its program's schedule into _Cols through Record_Load.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros
Imports WELVAVEX.BITACORASQL
Public Class TVideoProgramaXSucursal
    Inherits TManagerTable

#Region " Atributos "
    ' registro de modelo
    Private _Cols As New TRegVideoProgramaXSucursal
    ''' <summary>
    ''' Audit log. Each successful write adds an entry with the table name and the executed SQL, and
    ''' Guardar is called right after each Add.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL()
#End Region

#Region " Propiedades "
    ''' <summary>
    ''' Callers set this before Insert, Remove, ListKey or Save, because those methods build their
    ''' filters and values from it.
    ''' </summary>
    Public Property Col() As TRegVideoProgramaXSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegVideoProgramaXSucursal)
            _Cols = Value
        End Set
    End Property
#End Region

#Region " Metodos Generador "
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Adds one link row from _Cols. On failure it records the error in _MsgError and Save_Msg and
    ''' returns False instead of throwing.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' Objeto para ejecutar TSQL
            Dim mTable As New TInsert(_Transaccion.Conexion)
            mTable.Table = "Video_Programa_x_Sucursal"
            ' Detalle de mapeo de columnas
            mTable.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            mTable.Into("Programa_Id", New TValue(_Cols.Programa_Id))
            mTable.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ' The update timestamp comes from the local clock at insert time, not from the record.
            mTable.Into("Video_Fec_Actualizacion", New TValue(Now))
            'Ejecucion de TSQL
            If mTable.Execute Then
                ' Only the two key values Emp_Id and Programa_Id go into the log entry. Suc_Id is
                ' not passed.
                _Bitacora.Add("Video_Programa_x_Sucursal", mTable.SQL, _Cols.Emp_Id, _Cols.Programa_Id, 0, 0, "")
                _Bitacora.Guardar()
                Return True
            Else
                Save_Msg(Me, mTable.MSG_Error, "Insert")
                _MsgError = mTable.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds every link of one program from _Data.Tables(0). That table must have an Activo
    ''' column and a Suc_id column, as ObtenerNiveles produces. It has no transaction of its own, so
    ''' it is meant to be called only through Save.
    ''' </summary>
    Private Function Salvar_Sucursales_Video_Programa() As Boolean
        Try
            ' eliminar la asociacion entre el programa y las sucursales
            Dim mTable As New TDelete(_Transaccion.Conexion)
            mTable.Table = "Video_Programa_x_Sucursal"
            ' The delete has no Suc_Id filter, so it clears the links to every store of the
            ' program before the table is written again.
            mTable.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mTable.Where(New TField("Programa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Programa_Id))

            ' Failures are thrown so that the single Catch below turns them into a False result.
            ' Save relies on that result to roll back.
            If Not mTable.Execute Then
                _MsgError = mTable.MSG_Error
                Throw New Exception(_MsgError)
            End If
            ' Example: five store rows with two marked Activo. All old links of the program are
            ' deleted and exactly two new ones are inserted. With no rows marked, the program is
            ' left linked to no store.
            For Each row As DataRow In _Data.Tables(0).Rows
                Dim mInsert As New TInsert(_Transaccion.Conexion)
                ' Rows not ticked are skipped. Their TInsert object is created but never executed.
                If CBool(row("Activo")) Then
                    mInsert.Table = "Video_Programa_x_Sucursal"
                    mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    mInsert.Into("Programa_Id", New TValue(_Cols.Programa_Id))
                    ' Suc_Id is the only value taken from the grid row. The company and the
                    ' program always come from _Cols, so one call writes links for a single
                    ' program.
                    mInsert.Into("Suc_Id", New TValue(row("Suc_id")))
                    mInsert.Into("Video_Fec_Actualizacion", New TValue(Now))

                    If Not mInsert.Execute Then
                        _MsgError = mInsert.MSG_Error
                        Throw New Exception(_MsgError)
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Deletes the program's links to all stores, then the Video_Programa row itself, logging each
    ''' step. The links go first so that no link row is left pointing at a removed program. If the
    ''' first delete fails, the program row is not touched.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Marks the audit entries with this class's name as their concept.
            _Bitacora.Concepto = Me.GetType.Name

            ' Objeto para ejecutar TSQL
            Dim mTable As New TDelete(_Transaccion.Conexion)
            mTable.Table = "Video_Programa_x_Sucursal"
            mTable.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mTable.Where(New TField("Programa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Programa_Id))

            'Ejecucion de TSQL
            If mTable.Execute Then
                _Bitacora.Add("Video_Programa_x_Sucursal", mTable.SQL, _Cols.Emp_Id, _Cols.Programa_Id, 0, 0, "")
                _Bitacora.Guardar()

                ' Objeto para ejecutar TSQL
                mTable.Table = "Video_Programa"
                mTable.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                mTable.Where(New TField("Programa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Programa_Id))
                If mTable.Execute Then
                    _Bitacora.Add("Video_Programa", mTable.SQL, _Cols.Emp_Id, _Cols.Programa_Id, 0, 0, "")
                    _Bitacora.Guardar()
                    Return True
                Else
                    Save_Msg(Me, mTable.MSG_Error, "Remove")
                    _MsgError = mTable.MSG_Error
                    Return False
                End If
            Else
                Save_Msg(Me, mTable.MSG_Error, "Remove")
                _MsgError = mTable.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the single link that matches all three key values in _Cols, joined to its program. If
    ''' a row is found, it replaces _Data and fills _Cols through Record_Load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim mList As New TQuery(_Transaccion.Conexion)
            ' Detalle de Requlator columnas
            mList.Selected(New TField("A", "Emp_Id"))
            mList.Selected(New TField("A", "Suc_Id"))
            mList.Selected(New TField("A", "Programa_Id"))
            ' The video, dates, hours and days that Record_Load reads come from the program.
            mList.Selected(New TField("B", "Video_Id"))
            mList.Selected(New TField("B", "Video_Fecha_Inicio"))
            mList.Selected(New TField("B", "Video_Fecha_Final"))
            mList.Selected(New TField("B", "Video_Hora_Inicio"))
            mList.Selected(New TField("B", "Video_Hora_Final"))
            mList.Selected(New TField("B", "Video_Dia1"))
            mList.Selected(New TField("B", "Video_Dia2"))
            mList.Selected(New TField("B", "Video_Dia3"))
            mList.Selected(New TField("B", "Video_Dia4"))
            mList.Selected(New TField("B", "Video_Dia5"))
            mList.Selected(New TField("B", "Video_Dia6"))
            mList.Selected(New TField("B", "Video_Dia7"))
            ' Detalle de filtro
            mList.From(New TFrom("Video_Programa_x_Sucursal", "A", True))
            mList.From(New TFrom("Video_Programa", "B", True))
            ' All three parts of the key are filtered, so at most the one requested link is
            ' expected. Record_Load reads only the first row in any case.
            mList.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mList.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mList.Where(New TField("A", "Programa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Programa_Id))
            ' Join conditions: the program row must match the link's company and program.
            mList.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            mList.Where(New TField("B", "Programa_Id"), OperadoresFiltros.Igual, New TField("A", "Programa_Id"))

            If mList.Open Then
                ' Zero rows counts as a failure here, unlike List. _Eof becomes True, _MsgError
                ' says there is no data, and _Cols is reset, so the key the caller set is lost.
                If mList.RowCount > 0 Then
                    _Eof = False
                    ' Clears the previous _Data before the new result table is added, so Tables(0)
                    ' is always the latest query.
                    Me.Clear()
                    _Data.Tables.Add(mList.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, mList.MSG_Error, "ListKey")
                _MsgError = mList.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Este Metodo <b>CARGA</b> la tabla de datos usando como filtro
    ''' </summary>
    ''' <param name="Param">Objeto que contiene los parametros de filtro a aplicar en la
    ''' carga de la tabla.
    ''' </param>
    ''' <returns>Verdadero si la carga tuvo exito o Falso en caso de error.</returns>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim mList As New TQuery(_Transaccion.Conexion)
            ' Detalle de Requlator columnas
            mList.Selected(New TField("A", "Programa_Id", "Id"))
            mList.Selected(New TField("A", "Programa_Nombre", "[Nombre Programa]"))
            mList.Selected(New TField("A", "Video_Id", "[Video Id]"))
            mList.Selected(New TField("B", "Video_Nombre", "[Nombre Video]"))
            mList.Selected(New TField("C", "Suc_Id", "[Sucursal Id]"))
            mList.Selected(New TDateTOString(New TField("A", "Video_Fecha_Inicio"), FormatoFechas.yyyyMMdd, "[Fecha Inicial]"))
            mList.Selected(New TDateTOString(New TField("A", "Video_Hora_Inicio"), FormatoFechas.HHmmss, "[Hora Inicial]"))
            mList.Selected(New TDateTOString(New TField("A", "Video_Fecha_Final"), FormatoFechas.yyyyMMdd, "[Fecha Final]"))
            mList.Selected(New TDateTOString(New TField("A", "Video_Hora_Final"), FormatoFechas.HHmmss, "[Hora Final]"))
            ' Detalle de filtro
            mList.From(New TFrom("Video_Programa", "A", True))
            mList.From(New TFrom("Video", "B", True))
            mList.From(New TFrom("Video_Programa_x_Sucursal", "C", True))
            mList.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            mList.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            mList.Where(New TField("C", "Programa_Id"), OperadoresFiltros.Igual, New TField("A", "Programa_Id"))
            mList.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' Programs whose Video_Id is 0 are excluded even if they are linked to the store.
            mList.Where(New TField("A", "Video_Id"), OperadoresFiltros.Diferente, New TValue(0))
            mList.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            mList.Where(New TField("B", "Video_Id"), OperadoresFiltros.Igual, New TField("A", "Video_Id"))


            ' TipoFiltro Codigo filters by Param.Id and Nombre by Param.Nombre with Like. Any other value
            ' adds no filter and lists every program of the store.
            If Param.TipoFiltro = TParam.Codigo Then
                mList.Where(New TField("A", "Programa_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                mList.Where(New TField("A", "Programa_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If mList.Open Then
                ' An empty result still returns True. Callers must check _Eof to tell "no rows"
                ' from success with data.
                _Eof = mList.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(mList.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, mList.MSG_Error, "List")
                _MsgError = mList.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the store links of program Param.Id in company Param.Empresa as new records. It does
    ''' not touch _Data or _Cols. It returns an empty list when there are no links, and Nothing when
    ''' the query fails, so callers must check for both.
    ''' </summary>
    Public Function ObtenerLocalizacionVideoProgramaAsociado(ByVal Param As ParamFilter) As List(Of TRegVideoProgramaXSucursal)
        Try
            Dim result As New List(Of TRegVideoProgramaXSucursal)
            Dim mLista As New TQuery(_Transaccion.Conexion)
            ' Detalle de Requlator columnas
            mLista.Selected(New TField("A", "Programa_Id"))
            mLista.Selected(New TField("A", "Suc_Id"))
            mLista.Selected(New TField("A", "Emp_ID"))

            ' Detalle de filtro
            mLista.From(New TFrom("Video_Programa_x_Sucursal", "A", True))
            mLista.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            mLista.Where(New TField("A", "Programa_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            If mLista.Open Then
                ' Only Emp_Id, Programa_Id and Suc_Id are filled on each record. The schedule
                ' fields keep their defaults.
                result = (From A In mLista.Data.Rows
                          Select New TRegVideoProgramaXSucursal With {
                             .Emp_Id = A("Emp_ID"),
                             .Programa_Id = A("Programa_Id"),
                             .Suc_Id = A("Suc_Id")
                                          }).ToList
            Else
                Throw New Exception(mLista.MSG_Error)
            End If

            Return result
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the delete-and-reinsert of Salvar_Sucursales_Video_Programa inside one transaction. Any
    ''' insert that fails rolls back the earlier delete as well, so the program keeps its old links.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            Dim Fecha_fin As Date
            Fecha_fin = Now
            _Transaccion.BeginTransaction()
            ' The helper catches its own errors and only returns False. Throwing here is what
            ' routes control to the RollBack in the Catch.
            If Not Salvar_Sucursales_Video_Programa() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every store of company Param.Empresa with its three parent levels, sorted by name at
    ''' each level. Each row carries an Activo column set to False, and Save later reads that
    ''' column.
    ''' </summary>
    Protected Function ObtenerNiveles(ByVal Param As ParamFilter) As Boolean
        Try
            Dim mList As New TQuery(_Transaccion.Conexion)
            ' Detalle de Requlator columnas
            mList.Selected(New TField("A", "Emp_Id"))
            mList.Selected(New TField("A", "Emp_Nombre"))
            mList.Selected(New TField("B", "Nivel1_Id"))
            mList.Selected(New TField("B", "Nivel1_Nombre"))
            mList.Selected(New TField("C", "Nivel2_Id"))
            mList.Selected(New TField("C", "Nivel2_Nombre"))
            mList.Selected(New TField("D", "Nivel3_Id"))
            mList.Selected(New TField("D", "Nivel3_Nombre"))
            mList.Selected(New TField("E", "Suc_Id"))
            mList.Selected(New TField("E", "Suc_Nombre"))
            ' Activo is a constant selected by the query, not a table column, so every row starts
            ' unticked. It does not show which stores are already linked.
            mList.Selected(New TValue(False, "Activo"))
            ' Detalle de filtro
            mList.From(New TFrom("Empresa", "A", True))
            mList.From(New TFrom("Nivel1", "B", True))
            mList.From(New TFrom("Nivel2", "C", True))
            mList.From(New TFrom("Nivel3", "D", True))
            mList.From(New TFrom("Sucursal", "E", True))

            mList.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            mList.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' Id 0 is excluded at every level (Nivel1, Nivel2, Nivel3 and the store), so
            ' placeholder rows with id 0 never appear.
            mList.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))
            mList.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            mList.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
            mList.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))
            mList.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            mList.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            mList.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            mList.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ' A store is kept only if its Nivel1, Nivel2 and Nivel3 ids all match the chain above
            ' it.
            mList.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            mList.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            mList.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            mList.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
            mList.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))
            mList.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
            mList.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
            mList.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
            mList.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
            mList.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)
            If mList.Open Then
                _Eof = mList.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(mList.Data)
                ' The column is made writable so the grid can tick rows before Save reads them.
                _Data.Tables(0).Columns("Activo").ReadOnly = False
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, mList.MSG_Error, "ObtenerNiveles")
                _MsgError = mList.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols. It expects the column set selected by
    ''' ListKey, and the key and Video_Id columns must not be null or CInt fails.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Programa_Id = CInt(.Item("Programa_Id"))
            _Cols.Suc_Id = CInt(.Item("Suc_Id"))
            _Cols.Video_Id = CInt(.Item("Video_Id"))
            ' A null date becomes Nothing, and CDate turns that into the default Date value.
            ' Callers see Date.MinValue rather than an empty field.
            _Cols.Fecha_Inicio = CDate(IIf(Not IsDBNull(.Item("Video_Fecha_Inicio")), .Item("Video_Fecha_Inicio"), Nothing))
            _Cols.Fecha_Final = CDate(IIf(Not IsDBNull(.Item("Video_Fecha_Final")), .Item("Video_Fecha_Final"), Nothing))
            _Cols.Hora_Inicio = CDate(IIf(Not IsDBNull(.Item("Video_Hora_Inicio")), .Item("Video_Hora_Inicio"), Nothing))
            _Cols.Hora_Final = CDate(IIf(Not IsDBNull(.Item("Video_Hora_Final")), .Item("Video_Hora_Final"), Nothing))
            ' A null day flag becomes False through CBool(Nothing). For example, a DBNull
            ' Video_Dia3 gives Dia3 = False, the same as an explicit False.
            _Cols.Dia1 = CBool(IIf(Not IsDBNull(.Item("Video_Dia1")), .Item("Video_Dia1"), Nothing))
            _Cols.Dia2 = CBool(IIf(Not IsDBNull(.Item("Video_Dia2")), .Item("Video_Dia2"), Nothing))
            _Cols.Dia3 = CBool(IIf(Not IsDBNull(.Item("Video_Dia3")), .Item("Video_Dia3"), Nothing))
            _Cols.Dia4 = CBool(IIf(Not IsDBNull(.Item("Video_Dia4")), .Item("Video_Dia4"), Nothing))
            _Cols.Dia5 = CBool(IIf(Not IsDBNull(.Item("Video_Dia5")), .Item("Video_Dia5"), Nothing))
            _Cols.Dia6 = CBool(IIf(Not IsDBNull(.Item("Video_Dia6")), .Item("Video_Dia6"), Nothing))
            _Cols.Dia7 = CBool(IIf(Not IsDBNull(.Item("Video_Dia7")), .Item("Video_Dia7"), Nothing))
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#End Region


End Class
