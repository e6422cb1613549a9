' Reads and writes rows of the Eco_Sucursal table, where each row is keyed by the pair Emp_Id and
' Suc_Id, on top of the TManagerTable base and the TInsert, TUpdate, TDelete and TQuery builders.
' The Col record is the shared state: callers fill its keys and fields before Insert, Modify,
' Remove or ListKey, and ListKey refills it through Record_Load. ListaEcommerce,
' Sucursal_Lista_Por_Niveles and Validar_Sucursal_X_Niveles also take their filters from Col,
' while the list methods return new records and leave Col alone. Sucursal_InsertaLDCOM syncs a
' whole list of TRegSucursal rows by update-or-insert. Failures are logged through Save_Msg and
' kept in _MsgError, and the methods report them as False or Nothing rather than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TEcoSucursal
    Inherits TManagerTable

    ''' <summary>
    ''' Current record for this manager. It is input to Insert, Modify, Remove, ListKey and the
    ''' filtered queries, and output of ListKey, so its contents after a call depend on which method
    ''' ran last.
    ''' </summary>
    Dim _Cols As New TRegEcoSucursal
    Property Col() As TRegEcoSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoSucursal)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Only hands the connection to the base. Every command here is built on _Transaccion.Conexion,
    ''' which the base class provides.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Adds one row built from Col and returns True on success. On failure it logs the error under
    ''' "Insert", stores it in _MsgError and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim _Tabla As New TInsert(_Transaccion.Conexion)
            ' The key is assigned before the columns are listed so that the same new value is
            ' written and left in Col.Suc_Id for the caller. For example, if the company already
            ' has Suc_Id 1, 2 and 7, the new row gets 8. Col.Suc_Id keeps that value even when the
            ' insert later fails.
            _Cols.Suc_Id = GetNext_Identity()
            _Tabla.Table = "Eco_Sucursal"
            _Tabla.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Tabla.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            _Tabla.Into("Suc_Nombre", New TValue(_Cols.Nombre))
            _Tabla.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
            _Tabla.Into("Nivel2_id", New TValue(_Cols.Nivel2_id))
            _Tabla.Into("Nivel3_id", New TValue(_Cols.Nivel3_id))
            _Tabla.Into("Suc_Direccion", New TValue(_Cols.Direccion))
            _Tabla.Into("Suc_Email", New TValue(_Cols.Email))
            _Tabla.Into("Suc_Fax", New TValue(_Cols.Fax))
            _Tabla.Into("Suc_Telefono", New TValue(_Cols.Telefono))
            _Tabla.Into("Suc_Activo", New TValue(_Cols.Activo))
            ' The update stamp comes from the application's clock through Now, not from the
            ' database, and it overrides any value the caller put in Col.
            _Tabla.Into("Suc_Fec_Actualizacion", New TValue(Now))
            _Tabla.Into("Suc_Facebook", New TValue(_Cols.Facebook))
            _Tabla.Into("Suc_Instagram", New TValue(_Cols.Instagram))
            _Tabla.Into("Suc_Twitter", New TValue(_Cols.Twitter))
            _Tabla.Into("Suc_Pinterest", New TValue(_Cols.Pinterest))
            _Tabla.Into("Suc_Youtube", New TValue(_Cols.Youtube))
            _Tabla.Into("Suc_Ecommerce", New TValue(_Cols.Ecommerce))
            _Tabla.Into("Suc_Eco_Venta_Multiple_Suc", New TValue(_Cols.VentaMultiple_Suc))
            _Tabla.Into("Suc_Eco_EntregaDomicilio", New TValue(_Cols.EntregaDomicilio))
            _Tabla.Into("Suc_Eco_RecogerTienda", New TValue(_Cols.RecogerTienda))
            _Tabla.Into("Suc_Eco_TipoMenu", New TValue(_Cols.TipoMenu))
            _Tabla.Into("Suc_Eco_Etiqueta", New TValue(_Cols.EtiquetaSucursal))
            _Tabla.Into("Suc_Horario", New TValue(_Cols.Horario))

            ' Execute failing and an exception are handled alike: the error is logged, copied to
            ' _MsgError, and False is returned. Only the Catch path logs ex.Source instead of the
            ' method name.
            If _Tabla.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Tabla.MSG_Error, "Insert")
                _MsgError = _Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the row matched by Col.Emp_Id and Col.Suc_Id. It writes only the columns up to
    ''' Suc_Youtube, so the e-commerce columns and Suc_Horario keep whatever the table already
    ''' holds.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim _Table As New TUpdate(_Transaccion.Conexion)


            _Table.Table = "Eco_Sucursal"
            ' The key columns are set to the same values the Where clause filters on, so a Modify
            ' can never move a row to a different key.
            _Table.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            _Table.SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
            _Table.SetValue("Suc_Nombre", New TValue(_Cols.Nombre))
            _Table.SetValue("Nivel1_id", New TValue(_Cols.Nivel1_id))
            _Table.SetValue("Nivel2_id", New TValue(_Cols.Nivel2_id))
            _Table.SetValue("Nivel3_id", New TValue(_Cols.Nivel3_id))
            _Table.SetValue("Suc_Direccion", New TValue(_Cols.Direccion))
            _Table.SetValue("Suc_Email", New TValue(_Cols.Email))
            _Table.SetValue("Suc_Fax", New TValue(_Cols.Fax))
            _Table.SetValue("Suc_Telefono", New TValue(_Cols.Telefono))
            _Table.SetValue("Suc_Activo", New TValue(_Cols.Activo))
            _Table.SetValue("Suc_Fec_Actualizacion", New TValue(Now))
            _Table.SetValue("Suc_Facebook", New TValue(_Cols.Facebook))
            _Table.SetValue("Suc_Instagram", New TValue(_Cols.Instagram))
            _Table.SetValue("Suc_Twitter", New TValue(_Cols.Twitter))
            _Table.SetValue("Suc_Pinterest", New TValue(_Cols.Pinterest))
            _Table.SetValue("Suc_Youtube", New TValue(_Cols.Youtube))


            ' Both key parts are filtered on. With only Emp_Id the update would rewrite every row
            ' of the company.
            _Table.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Table.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))


            If _Table.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Table.MSG_Error, "Modify")
                _MsgError = _Table.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row in three steps: first the TEcoParametro rows, then the TEcoArticuloXSucursal
    ''' rows for the same Emp_Id and Suc_Id, and last the Eco_Sucursal row itself.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim _Table As New TDelete(_Transaccion.Conexion)

            Dim objParametro As New TEcoParametro(_Transaccion.Conexion)
            Dim objArticuloxSucursal As New TEcoArticuloXSucursal(_Transaccion.Conexion)


            ' Each step runs only if the one before it reported success. A failure is turned into
            ' an exception carrying that object's MSG_Error, so one Catch logs every case under
            ' "Remove". Rows removed by an earlier step are not restored here when a later step
            ' fails.
            If objParametro.RemoveBySucursal(_Cols.Emp_Id, _Cols.Suc_Id) Then
                If objArticuloxSucursal.RemoveBySucursal(Me.Col.Emp_Id, Me.Col.Suc_Id) = True Then
                    _Table.Table = "Eco_Sucursal"
                    _Table.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    _Table.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                    If Not _Table.Execute Then
                        Throw New Exception(_Table.MSG_Error)
                    End If
                Else
                    Throw New Exception(objArticuloxSucursal.MSG_Error)
                End If
            Else
                Throw New Exception(objParametro.MSG_Error)
            End If


            ' Reached only when all three removals succeeded.
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single row for Col.Emp_Id and Col.Suc_Id into Col. It returns True when the row is
    ''' found and False when it is missing or the query fails.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim _Tabla As New TQuery(_Transaccion.Conexion)

            _Tabla.Selected(New TField("A", "Emp_Id"))
            _Tabla.Selected(New TField("A", "Suc_Id"))
            _Tabla.Selected(New TField("A", "Suc_Nombre"))
            _Tabla.Selected(New TField("A", "Nivel1_id"))
            _Tabla.Selected(New TField("A", "Nivel2_id"))
            _Tabla.Selected(New TField("A", "Nivel3_id"))
            _Tabla.Selected(New TField("A", "Suc_Direccion"))
            _Tabla.Selected(New TField("A", "Suc_Email"))
            _Tabla.Selected(New TField("A", "Suc_Fax"))
            _Tabla.Selected(New TField("A", "Suc_Telefono"))
            _Tabla.Selected(New TField("A", "Suc_Activo"))
            _Tabla.Selected(New TField("A", "Suc_Facebook"))
            _Tabla.Selected(New TField("A", "Suc_Twitter"))
            _Tabla.Selected(New TField("A", "Suc_Instagram"))
            _Tabla.Selected(New TField("A", "Suc_Pinterest"))
            _Tabla.Selected(New TField("A", "Suc_Youtube"))
            _Tabla.Selected(New TField("A", "Suc_Ecommerce"))
            _Tabla.Selected(New TField("A", "Suc_Eco_Venta_Multiple_Suc"))
            _Tabla.Selected(New TField("A", "Suc_Eco_EntregaDomicilio"))
            _Tabla.Selected(New TField("A", "Suc_Eco_RecogerTienda"))
            _Tabla.Selected(New TField("A", "Suc_Eco_TipoMenu"))
            _Tabla.Selected(New TField("A", "Suc_Eco_Etiqueta"))
            _Tabla.Selected(New TField("A", "Suc_Horario"))


            _Tabla.From(New TFrom("Eco_Sucursal", "A", True))

            _Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Tabla.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            ' Record_Load reads _Data.Tables(0).Rows(0), so the new result must become the first
            ' table in _Data. For that reason Me.Clear runs before the result is added.
            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    _Eof = False : Me.Clear()
                    _Data.Tables.Add(_Tabla.Data)
                    Record_Load()
                    Return True
                Else
                    ' When no row matches, _Eof is set, the message "No hay datos" is stored, and
                    ' Col is reset by Initialize, so no values from an earlier load remain.
                    _Eof = True : _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Tabla.MSG_Error, "ListKey")
                _MsgError = _Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' This Catch also receives exceptions thrown inside Record_Load, such as a NULL column
            ' that cannot be converted.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try


            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Id, name and phone of a company's rows, ordered by name. It returns Nothing, not
    ''' an empty list, when nothing matches or Open fails. In the Open failure case nothing is
    ''' logged and _MsgError is left unchanged.
    ''' </summary>
    Public Function ListFiltro(ByVal Param As ParamFilter) As List(Of TRegEcoSucursal)
        Try

            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            Dim Lista As New List(Of TRegEcoSucursal)
            _Tabla.Selected(New TField("A", "Suc_Id", "Id"))
            _Tabla.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            _Tabla.Selected(New TField("A", "Suc_Telefono", "Tel"))

            _Tabla.From(New TFrom("Eco_Sucursal", "A", True))

            _Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Param.TipoFiltro picks at most one extra condition. For TParam.Nombre, Suc_Nombre is
            ' compared with the Parecido operator. For TParam.ID, the text in Param.Nombre is
            ' compared as the Suc_Id value. Any other value lists the whole company.
            If Param.TipoFiltro = TParam.Nombre Then
                _Tabla.Where(New TField("A", "Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.ID Then
                _Tabla.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If

            _Tabla.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)


            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    For Each DataRow As DataRow In _Tabla.Data.Rows
                        Dim _Temp As New TRegEcoSucursal

                        ' The aliases Id, Nombre and Tel set in the Selected calls are the names
                        ' read back here. Renaming one side without the other breaks the read.
                        _Temp.Suc_Id = DataRow("Id")
                        _Temp.Nombre = DataRow("Nombre")
                        _Temp.Telefono = DataRow("Tel")

                        Lista.Add(_Temp)
                    Next

                Else
                    Lista = Nothing
                End If
            Else
                Lista = Nothing
            End If

            Return Lista

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Looks up one row by company and key and returns a new record holding only two values. It
    ''' returns Nothing when the row is missing, when Open fails, or when an exception occurs.
    ''' </summary>
    Public Function ListaSucursalApp(ByVal pSucursal As Integer, ByVal pEmpresa As Integer) As TRegEcoSucursal
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            Dim Lista As New TRegEcoSucursal
            _Tabla.Selected(New TField("A", "Suc_Mobile_id", "Mobile_Id"))
            _Tabla.Selected(New TField("A", "Suc_Nombre", "Nombre"))

            _Tabla.From(New TFrom("Eco_Sucursal", "A", True))

            _Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            _Tabla.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal))



            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then

                    Dim _Temp As New TRegEcoSucursal
                    ' The Suc_Id of the returned record carries the Suc_Mobile_id column, not the
                    ' row's Suc_Id. Callers read that field as the mobile id.
                    Lista.Suc_Id = _Tabla.Data.Rows(0)("Mobile_Id")
                    Lista.Nombre = _Tabla.Data.Rows(0)("Nombre")

                Else
                    Lista = Nothing
                End If
            Else
                Lista = Nothing
            End If

            Return Lista

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same shape as ListFiltro but with only the company filter and no ordering. A company with no
    ''' rows yields Nothing, not an empty list.
    ''' </summary>
    Public Function Lista(pEmp_Id As Integer) As List(Of TRegEcoSucursal)


        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            Dim ListaSucursales As New List(Of TRegEcoSucursal)
            _Tabla.Selected(New TField("A", "Suc_Id", "Id"))
            _Tabla.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            _Tabla.Selected(New TField("A", "Suc_Telefono", "Tel"))

            _Tabla.From(New TFrom("Eco_Sucursal", "A", True))

            _Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))


            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    For Each DataRow As DataRow In _Tabla.Data.Rows
                        Dim _Temp As New TRegEcoSucursal
                        _Temp.Suc_Id = DataRow("Id")
                        _Temp.Nombre = DataRow("Nombre")
                        _Temp.Telefono = DataRow("Tel")
                        ListaSucursales.Add(_Temp)
                    Next
                Else
                    ListaSucursales = Nothing
                End If
            Else
                ListaSucursales = Nothing
            End If

            Return ListaSucursales

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists rows whose Suc_Ecommerce is 1 for the company in Col.Emp_Id. Unlike Lista, it sets
    ''' _Eof and "No hay datos" when nothing matches, and it logs a failed Open before returning
    ''' Nothing.
    ''' </summary>
    Public Function ListaEcommerce() As List(Of TRegEcoSucursal)
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            Dim Lista As New List(Of TRegEcoSucursal)
            _Tabla.Selected(New TField("A", "Suc_Id", "Id"))
            _Tabla.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            _Tabla.Selected(New TField("A", "Suc_Telefono", "Tel"))

            _Tabla.From(New TFrom("Eco_Sucursal", "A", True))

            _Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Tabla.Where(New TField("A", "Suc_Ecommerce"), OperadoresFiltros.Igual, New TValue(1))


            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    For Each DataRow As DataRow In _Tabla.Data.Rows
                        Dim _Temp As New TRegEcoSucursal
                        _Temp.Suc_Id = DataRow("Id")
                        _Temp.Nombre = DataRow("Nombre")
                        _Temp.Telefono = DataRow("Tel")
                        Lista.Add(_Temp)
                    Next

                Else
                    _Eof = True : _MsgError = "No hay datos"
                    Lista = Nothing
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Tabla.MSG_Error, "ListaEcommerce")
                _MsgError = _Tabla.MSG_Error
                Lista = Nothing
            End If

            Return Lista

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Syncs the table with pEmpListaSucursal in two phases. First every row of pEmp_Id with
    ''' Suc_Estado "A" is marked "I". Then each listed row is updated back to "A" with its new
    ''' values, or inserted if no row exists yet. For example, if the table has keys 1 and 2 active
    ''' and the list holds 1 and 5, then 1 is updated, 5 is inserted, and 2 stays "I".
    ''' </summary>
    Public Function Sucursal_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaSucursal As List(Of TRegSucursal)) As Boolean
        Try
            ' A single TUpdate is reused: first for the bulk deactivation, then once per listed
            ' row. Before each reuse it is cleared and its table name set again.
            Dim _Table As New TUpdate(_Transaccion.Conexion)
            _Table.Clear()
            _Table.SetValue("Suc_Estado", New TValue("I"))
            _Table.Table = "Eco_Sucursal"

            _Table.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Table.Where(New TField("Suc_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            If Not _Table.Execute Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Table.MSG_Error, "Sucursal_InsertaLDCOM")
                _MsgError = _Table.MSG_Error
                Return False
            Else
                ' An empty list leaves all of the company's rows marked "I" and still returns
                ' True. The first failing row returns False, and the rows handled before it keep
                ' their changes.
                For Each Reg As TRegSucursal In pListaSucursal
                    _Table.Clear()
                    _Table.Table = "Eco_Sucursal"
                    _Table.SetValue("Nivel1_id", New TValue(Reg.Nivel1_Id))
                    _Table.SetValue("Nivel2_id", New TValue(Reg.Nivel2_Id))
                    _Table.SetValue("Nivel3_id", New TValue(Reg.Nivel3_Id))
                    _Table.SetValue("Suc_Nombre", New TValue(Reg.Nombre))
                    _Table.SetValue("Suc_Direccion", New TValue(Reg.Direccion))
                    _Table.SetValue("Suc_Email", New TValue(Reg.Email))
                    _Table.SetValue("Suc_Fax", New TValue(Reg.Fax))
                    _Table.SetValue("Suc_Telefono", New TValue(Reg.Telefono))
                    _Table.SetValue("Suc_Estado", New TValue("A"))
                    _Table.SetValue("Suc_Ecommerce", New TValue(Reg.Suc_Ecommerce))
                    _Table.SetValue("Suc_Eco_Venta_Multiple_Suc", New TValue(Reg.Eco_VentaMultiple_Suc))
                    _Table.SetValue("Suc_Eco_EntregaDomicilio", New TValue(Reg.Eco_EntregaDomicilio))
                    _Table.SetValue("Suc_Eco_RecogerTienda", New TValue(Reg.Eco_RecogerTienda))
                    _Table.SetValue("Suc_Eco_TipoMenu", New TValue(Reg.Eco_TipoMenu))
                    _Table.SetValue("Suc_Eco_Etiqueta", New TValue(Reg.Eco_Etiqueta))
                    _Table.SetValue("Suc_Horario", New TValue(Reg.Horario))

                    ' The per-row match uses Reg.Emp_Id rather than pEmp_Id. A row in the list
                    ' whose Emp_Id differs from pEmp_Id is matched against that other company, and
                    ' its deactivation never ran.
                    _Table.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Reg.Emp_Id))
                    _Table.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Reg.Suc_Id))

                    If _Table.Execute Then
                        ' An update that matches no row means the key does not exist yet, and that
                        ' is the only case that falls through to the insert. An update that fails
                        ' outright goes to the Else branch and stops the whole sync.
                        If _Table.RowAfected = 0 Then
                            Dim _Tabla As New TInsert(_Transaccion.Conexion)
                            _Tabla.Table = "Eco_Sucursal"
                            _Tabla.Into("Emp_Id", New TValue(Reg.Emp_Id))
                            _Tabla.Into("Suc_Id", New TValue(Reg.Suc_Id))
                            _Tabla.Into("Nivel1_id", New TValue(Reg.Nivel1_Id))
                            _Tabla.Into("Nivel2_id", New TValue(Reg.Nivel2_Id))
                            _Tabla.Into("Nivel3_id", New TValue(Reg.Nivel3_Id))
                            _Tabla.Into("Suc_Nombre", New TValue(Reg.Nombre))
                            _Tabla.Into("Suc_Direccion", New TValue(Reg.Direccion))
                            _Tabla.Into("Suc_Email", New TValue(Reg.Email))
                            _Tabla.Into("Suc_Fax", New TValue(Reg.Fax))
                            _Tabla.Into("Suc_Telefono", New TValue(Reg.Telefono))
                            _Tabla.Into("Suc_Estado", New TValue("A"))
                            _Tabla.Into("Suc_Ecommerce", New TValue(Reg.Suc_Ecommerce))
                            _Tabla.Into("Suc_Eco_Venta_Multiple_Suc", New TValue(Reg.Eco_VentaMultiple_Suc))
                            _Tabla.Into("Suc_Eco_EntregaDomicilio", New TValue(Reg.Eco_EntregaDomicilio))
                            _Tabla.Into("Suc_Eco_RecogerTienda", New TValue(Reg.Eco_RecogerTienda))
                            _Tabla.Into("Suc_Eco_TipoMenu", New TValue(Reg.Eco_TipoMenu))
                            _Tabla.Into("Suc_Eco_Etiqueta", New TValue(Reg.Eco_Etiqueta))
                            _Tabla.Into("Suc_Horario", New TValue(Reg.Horario))

                            If Not _Tabla.Execute Then
                                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Tabla.MSG_Error, "Insert")
                                _MsgError = _Tabla.MSG_Error
                                Return False
                            End If

                        End If
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Table.MSG_Error, "Modify")
                        _MsgError = _Table.MSG_Error
                        Return False
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns active rows of Col.Emp_Id that have Suc_Eco_RecogerTienda equal to 1. Each row
    ''' carries its Latitud and Longitud values taken from Eco_Parametro_Sucursal.
    ''' </summary>
    Public Function Sucursal_Lista_Por_Niveles() As List(Of TRegSucursal)
        Try
            Dim Lista As New List(Of TRegEcoSucursal)
            ' Each left join picks the parameter row with one name for the same company and key,
            ' so a row with no such parameter is still listed.
            Dim Join1 As New TJoin(TTipoJoin.Left, "Eco_Parametro_Sucursal", "B", True)
            Join1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Join1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Join1.Where(New TField("B", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Latitud"))

            Dim Join2 As New TJoin(TTipoJoin.Left, "Eco_Parametro_Sucursal", "C", True)
            Join2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Join2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            Join2.Where(New TField("C", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Longitud"))


            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            _Tabla.Distinct = True
            _Tabla.Selected(New TField("A", "Suc_Id"))
            _Tabla.Selected(New TField("A", "Suc_Nombre"))
            _Tabla.Selected(New TField("A", "Suc_Direccion"))
            _Tabla.Selected(New TField("A", "Suc_Email"))
            _Tabla.Selected(New TField("A", "Suc_Fax"))
            _Tabla.Selected(New TField("A", "Suc_Telefono"))
            _Tabla.Selected(New TField("A", "Suc_Horario"))
            ' IsNull turns a missing parameter row into an empty string, so Latitud and Longitud
            ' are "" rather than DBNull when they are absent.
            _Tabla.Selected(New TIsNull(New TField("B", "Parametro_Valor"), New TValue(""), "Latitud"))
            _Tabla.Selected(New TIsNull(New TField("C", "Parametro_Valor"), New TValue(""), "Longitud"))
            _Tabla.From(New TFrom("Eco_Sucursal", "A", True))
            _Tabla.From(Join1)
            _Tabla.From(Join2)
            _Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' A level value of 0 or less means no filter on that level. For example, Nivel1_id 4
            ' with Nivel2_id and Nivel3_id at 0 returns every matching row under level-1 value 4,
            ' whatever its other levels are.
            If _Cols.Nivel1_id > 0 Then
                _Tabla.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            End If
            If _Cols.Nivel2_id > 0 Then
                _Tabla.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            End If
            If _Cols.Nivel3_id > 0 Then
                _Tabla.Where(New TField("A", "Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            End If
            _Tabla.Where(New TField("A", "Suc_Eco_RecogerTienda"), OperadoresFiltros.Igual, New TValue(1))
            _Tabla.Where(New TField("A", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))
            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    ' Each result row becomes a TRegSucursal. A NULL in a column read directly
                    ' here, such as Suc_Email, throws during the projection, and the Catch then
                    ' returns Nothing.
                    Dim Lista2 As List(Of TRegSucursal) = _
                        (From o In _Tabla.Data.Rows Select New TRegSucursal With { _
                                                         .Suc_Id = o("Suc_Id"), _
                                                         .Nombre = o("Suc_Nombre"), _
                                                         .Direccion = o("Suc_Direccion"), _
                                                         .Email = o("Suc_Email"), _
                                                         .Fax = o("Suc_Fax"),
                                                         .Telefono = o("Suc_Telefono"),
                                                         .Horario = o("Suc_Horario"),
                                                         .Latitud = o("Latitud"),
                                                         .Longitud = o("Longitud")}).ToList
                    Return Lista2
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one active row of Col.Emp_Id matches all three level ids exactly
    ''' and has Suc_Ecommerce equal to 0. Unlike Sucursal_Lista_Por_Niveles, level values of 0 are
    ''' compared as they are and are not skipped.
    ''' </summary>
    Public Function Validar_Sucursal_X_Niveles() As Boolean
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            _Tabla.Selected(New TField("A", "Suc_Id"))
            _Tabla.From(New TFrom("Eco_Sucursal", "A", True))
            _Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Tabla.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            _Tabla.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            _Tabla.Where(New TField("A", "Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            _Tabla.Where(New TField("A", "Suc_Ecommerce"), OperadoresFiltros.Igual, New TValue(0))
            _Tabla.Where(New TField("A", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))
            If _Tabla.Open Then
                ' An empty result stores a user-facing message in _MsgError and is not logged. A
                ' failed Open copies the query error to _MsgError, also without logging.
                If _Tabla.RowCount = 0 Then
                    _MsgError = "El servicio no está activo para la zona indicada en la dirección previamente almacenada."
                    Return False
                Else
                    Return _Tabla.RowCount > 0
                End If
            Else
                _MsgError = _Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into Col, after Initialize has reset it. Only
    ''' Suc_Nombre is guarded against DBNull, falling back to "". A NULL in any other column makes
    ''' its assignment throw, and this method has no Try, so the exception goes to the caller's
    ''' Catch.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize() : Dim DataRow As DataRow = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = DataRow("Emp_Id")
        _Cols.Suc_Id = DataRow("Suc_Id")

        _Cols.Nivel1_id = DataRow("Nivel1_id")
        _Cols.Nivel2_id = DataRow("Nivel2_id")
        _Cols.Nivel3_id = DataRow("Nivel3_id")
        _Cols.Direccion = DataRow("Suc_Direccion")

        _Cols.Email = DataRow("Suc_Email")
        _Cols.Fax = DataRow("Suc_Fax")
        _Cols.Telefono = DataRow("Suc_Telefono")
        _Cols.Activo = DataRow("Suc_Activo")

        _Cols.Facebook = DataRow("Suc_Facebook")
        _Cols.Twitter = DataRow("Suc_Twitter")
        _Cols.Instagram = DataRow("Suc_Instagram")
        _Cols.Pinterest = DataRow("Suc_Pinterest")
        _Cols.Youtube = DataRow("Suc_Youtube")
        ' IIf evaluates both branches before choosing one. Reading the column in each branch is
        ' harmless, and only the DBNull check decides which value is kept.
        _Cols.Nombre = IIf(Not IsDBNull(DataRow("Suc_Nombre")), DataRow("Suc_Nombre"), "")
        _Cols.Ecommerce = DataRow("Suc_Ecommerce")

        _Cols.VentaMultiple_Suc = DataRow("Suc_Eco_Venta_Multiple_Suc")
        _Cols.EntregaDomicilio = DataRow("Suc_Eco_EntregaDomicilio")
        _Cols.RecogerTienda = DataRow("Suc_Eco_RecogerTienda")
        _Cols.TipoMenu = DataRow("Suc_Eco_TipoMenu")
        _Cols.EtiquetaSucursal = DataRow("Suc_Eco_Etiqueta")
        _Cols.Horario = DataRow("Suc_Horario")

        DataRow = Nothing
    End Sub

    ''' <summary>
    ''' Returns MAX(Suc_Id) + 1 within Col.Emp_Id. It returns 1 when the company has no branches,
    ''' because MAX gives NULL. A failed query throws with the query's error. This method has no
    ''' Try, so an exception reaches the caller's Catch.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Tabla As New TQuery(_Transaccion.Conexion)

        _Tabla.Selected(New TMax(New TField("A", "Suc_Id"), "Maximo"))

        _Tabla.From(New TFrom("Eco_Sucursal", "A", True))

        _Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If _Tabla.Open Then
            ' MAX over a company with no rows gives one row holding DBNull. That row is why
            ' Rows(0) is safe to read here, and why DBNull is checked before adding 1.
            If Not IsDBNull(_Tabla.Data.Rows(0)("Maximo")) Then
                Return _Tabla.Data.Rows(0)("Maximo") + 1
            Else
                Return 1
            End If
        Else
            Throw New Exception(_Tabla.MSG_Error)
        End If
    End Function

End Class
