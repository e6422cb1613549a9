' Stores and reads which service authorizers are assigned to each company branch, held in the
' Autorizador_Servicio_x_Sucursal table keyed by Emp_Id, Autorizador_Id and Suc_Id. Single-row
' methods (Insert, Remove, ListKey and the existence check) work on the shared _Cols record, so
' callers fill its keys first. Modify walks the rows in _Data and, for each one, updates, inserts
' or deletes by its Asociado flag. ModifyList does the same for one record passed in. The listing
' methods place their query result in _Data or return a list. Every failure is logged through
' Save_Msg, stored in _MsgError and reported as False or Nothing rather than thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

Public Class TAutorizadorServicioXSucursal

    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Fields and Propertys"

    ''' <summary>
    ''' Working record shared by all single-row methods. Modify overwrites it on each row it
    ''' processes, so afterwards it holds the keys of the last row handled.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegAutorizadorServicioXSucursal

    Public Property Col() As WELVAVEX.AccesoTablas.TRegAutorizadorServicioXSucursal
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegAutorizadorServicioXSucursal)
            _Cols = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Each method builds its commands on _Transaccion.Conexion, which comes from the base class.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Writes only the three keys and the update date. AxS_CodigoInterno is not set here, unlike in
    ''' Modify and ModifyList.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try

            Dim oInsert As New TInsert(_Transaccion.Conexion)

            oInsert.Table = "Autorizador_Servicio_x_Sucursal"
            oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oInsert.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
            oInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ' Now takes the local clock at the moment the row is built, so each write stamps its
            ' own time.
            oInsert.Into("AxS_Fec_Actualizacion", New TValue(Now))

            If oInsert.Execute() = False Then
                Save_Msg(Me, oInsert.MSG_Error, "Insert")
                _MsgError = oInsert.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Metodo Modify de la clase. Sustituye al Insert y Update
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        ' Every row of _Data.Tables(0) must carry Emp_Id, Autorizador_Id, Suc_Id, CodigoInterno
        ' and Asociado columns. A missing column or a DBNull key throws, and the catch turns that
        ' into False.
        Try

            ' Si hay datos
            If IsNothing(_Data) = False Then

                Dim x As DataRow = Nothing
                ' One command object of each kind is reused for every row and cleared after each
                ' successful run, so values from one row do not carry into the next.
                Dim oUpdate As New TUpdate(_Transaccion.Conexion)
                Dim oInsert As New TInsert(_Transaccion.Conexion)

                ' Recorremos los registros del dataset
                For Each x In _Data.Tables(0).Rows

                    ' These assignments must come first, because
                    ' Existe_AutorizadorServico_x_Sucursal and Remove both read their keys from
                    ' _Cols, not from the row.
                    _Cols.Emp_Id = x("Emp_Id")
                    _Cols.Autorizador_Id = x("Autorizador_Id")
                    _Cols.Suc_Id = x("Suc_Id")
                    _Cols.CodigoInterno = x("CodigoInterno")

                    ' Asociado chooses the action. For example, a row with Asociado True whose key
                    ' already exists gets a new code and date, a new key is inserted, and Asociado
                    ' False deletes the key.
                    If x("Asociado") Then
                        ' The existence check also returns False when its query fails, which sends
                        ' the row to the insert branch.
                        If Existe_AutorizadorServico_x_Sucursal() = True Then
                            oUpdate.Table = "Autorizador_Servicio_x_Sucursal"
                            oUpdate.SetValue("AxS_Fec_Actualizacion", New TValue(Now))
                            oUpdate.SetValue("AxS_CodigoInterno", New TValue(_Cols.CodigoInterno))
                            oUpdate.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                            oUpdate.Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
                            oUpdate.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))

                            If oUpdate.Execute() Then
                                oUpdate.Clear()
                            Else
                                Save_Msg(Me, oUpdate.MSG_Error, "Modify")
                                _MsgError = oUpdate.MSG_Error
                                ' Returning here stops the loop, and the rows handled before this
                                ' one stay written as far as this method is concerned.
                                Return False
                            End If
                        Else
                            oInsert.Table = "Autorizador_Servicio_x_Sucursal"
                            oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            oInsert.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                            oInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                            oInsert.Into("AxS_CodigoInterno", New TValue(_Cols.CodigoInterno))
                            oInsert.Into("AxS_Fec_Actualizacion", New TValue(Now))

                            If oInsert.Execute() Then
                                oInsert.Clear()
                            Else
                                Save_Msg(Me, oInsert.MSG_Error, "Modify")
                                _MsgError = oInsert.MSG_Error
                                Return False
                            End If

                        End If
                    Else
                        ' Remove deletes by the _Cols keys just copied from this row and records
                        ' its own error message, so nothing more is needed here.
                        If Remove() = False Then
                            Return False
                        End If
                    End If

                Next

                Return True
            Else
                _MsgError = "No hay datos"
                Return False
            End If

        Catch ex As Exception
            ' Unlike the other methods, this passes ex.Source to Save_Msg as the location instead
            ' of the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Borrar el Autorizador de Servicio por Sucursal.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try

            ' All three keys are in the WHERE clause, so at most the single assignment named by
            ' _Cols is deleted.
            Dim oDelete As New TDelete(_Transaccion.Conexion)

            oDelete.Table = "Autorizador_Servicio_x_Sucursal"
            oDelete.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            oDelete.Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
            oDelete.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))

            If oDelete.Execute() = False Then
                Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    '''  Borrar los AutorizadorES de Servicio por Sucursal.
    ''' </summary>
    Public Function Borrar_X_Sucursal() As Boolean

        Try

            ' Only Emp_Id and Suc_Id filter the delete, so every authorizer assigned to that
            ' branch is removed. Callers must set both in _Cols before calling.
            Dim oDelete As New TDelete(_Transaccion.Conexion)

            oDelete.Table = "Autorizador_Servicio_x_Sucursal"
            oDelete.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            oDelete.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))

            If oDelete.Execute() = False Then
                Save_Msg(Me, oDelete.MSG_Error, "Borrar_X_Sucursal")
                _MsgError = oDelete.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Borrar_X_Sucursal")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' LLenar la clase con un registro
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try

            ' CodigoInterno is not selected, so Record_Load cannot fill it from this query.
            Dim oData As New TQuery(_Transaccion.Conexion)

            oData.Selected(New TField("A", "Emp_Id"))
            oData.Selected(New TField("A", "Autorizador_Id"))
            oData.Selected(New TField("A", "Suc_Id"))
            oData.Selected(New TField("A", "AxS_Fec_Actualizacion"))

            oData.From(New TFrom("Autorizador_Servicio_x_Sucursal", "A", True))
            oData.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            oData.Where(New TField("A", "Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
            oData.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))

            ' A query that opens but finds no row still returns False. Callers can tell this case
            ' apart by _Eof being True and _MsgError reading "No hay datos".
            If oData.Open Then

                If oData.RowCount > 0 Then
                    _Eof = False
                    Call Clear()
                    ' Record_Load reads _Data.Tables(0), so this order expects the fresh result to
                    ' be the first table once Clear has run.
                    _Data.Tables.Add(oData.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, oData.MSG_Error, "ListKey")
                _MsgError = oData.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Listar los registro
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        ' Branch filter plus join conditions on matching Emp_Id give, for one company and branch,
        ' each assigned authorizer with its name and the branch name.
        Try

            Dim oData As New TQuery(_Transaccion.Conexion)

            oData.Selected(New TField("A", "Emp_Id"))
            oData.Selected(New TField("A", "Autorizador_Id"))
            oData.Selected(New TField("A", "Suc_Id"))
            oData.Selected(New TField("B", "Autorizador_Nombre"))
            oData.Selected(New TField("C", "Suc_Nombre"))

            oData.From(New TFrom("Autorizador_Servicio_x_Sucursal", "A", True))
            oData.From(New TFrom("Autorizador_Servicio", "B", True))
            oData.From(New TFrom("Sucursal", "C", True))

            oData.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            oData.Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))

            oData.Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
            oData.Where(New TField("A", "Autorizador_Id"), , New TField("B", "Autorizador_Id"))

            oData.Where(New TField("A", "Emp_Id"), , New TField("C", "Emp_Id"))
            oData.Where(New TField("A", "Suc_Id"), , New TField("C", "Suc_Id"))

            If oData.Open Then
                ' An empty result still returns True. Callers check _Eof, which is True when no
                ' row matched.
                _Eof = (oData.RowCount <= 0)

                Call Clear()

                _Data.Tables.Add(oData.Data)
                _MsgError = ""
                ' _Cols is reset instead of loaded, because the result can hold many rows and
                ' lives in _Data.
                _Cols.Initialize()

                Return True

            Else
                Save_Msg(Me, oData.MSG_Error, "List")
                _MsgError = oData.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Devuelve una lista de los autorizadores configurados para la sucursal que se pasa como parametro
    ''' </summary>
    Public Function Lista(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegAutorizadorServicioXSucursal)

        Try

            ' Runs the same joined query as List but returns typed records and leaves _Data and
            ' _Eof unchanged.
            Dim oData As New TQuery(_Transaccion.Conexion)
            Dim Result As New List(Of WELVAVEX.AccesoTablas.TRegAutorizadorServicioXSucursal)

            oData.Selected(New TField("A", "Emp_Id"))
            oData.Selected(New TField("A", "Autorizador_Id"))
            oData.Selected(New TField("A", "Suc_Id"))
            oData.Selected(New TField("B", "Autorizador_Nombre"))
            oData.Selected(New TField("C", "Suc_Nombre"))

            oData.From(New TFrom("Autorizador_Servicio_x_Sucursal", "A", True))
            oData.From(New TFrom("Autorizador_Servicio", "B", True))
            oData.From(New TFrom("Sucursal", "C", True))

            oData.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            oData.Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))

            oData.Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
            oData.Where(New TField("A", "Autorizador_Id"), , New TField("B", "Autorizador_Id"))

            oData.Where(New TField("A", "Emp_Id"), , New TField("C", "Emp_Id"))
            oData.Where(New TField("A", "Suc_Id"), , New TField("C", "Suc_Id"))

            If oData.Open Then
                ' Each row becomes a record holding keys and names. A DBNull in any of these
                ' columns throws, and the method then returns Nothing.
                Result = (From DataRow In oData.Data.Rows
                          Select New WELVAVEX.AccesoTablas.TRegAutorizadorServicioXSucursal With {.Emp_Id = DataRow("Emp_Id"),
                                                                                            .Autorizador_Id = DataRow("Autorizador_Id"),
                                                                                            .Suc_Id = DataRow("Suc_Id"),
                                                                                            .Auto_Nombre = DataRow("Autorizador_Nombre"),
                                                                                            .Suc_Nombre = DataRow("Suc_Nombre")}).ToList()
            Else
                ' Throwing sends the query error through the catch, so a failure returns Nothing
                ' while a query with no matches returns an empty list.
                Throw New Exception(oData.MSG_Error)
            End If

            Return Result

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Permite obtener una lista de autorizadores y los que estan configurados en la tabla Autorizador_Servicio_X_Sucursal
    '''  para la empresa y sucursal actual. Se hace asi, con la utilizacion de AxC, para poder configurar los mismos Autorizadores
    '''  por cadena.
    ''' </summary>
    Public Function ListAutorizador(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        Try

            ' The inner join keeps only authorizers assigned to Param.Sucursal, because the branch
            ' filter sits in the join condition.
            Dim oJoin_AxS As New TJoin(TTipoJoin.Inner, "Autorizador_Servicio_X_Sucursal", "B", True)
            oJoin_AxS.Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
            oJoin_AxS.Where(New TField("B", "Suc_Id"), , New TValue(Param.Sucursal))
            oJoin_AxS.Where(New TField("A", "Autorizador_Id"), , New TField("B", "Autorizador_Id"))

            Dim oJoin_SxC As New TJoin(TTipoJoin.Inner, "Sucursal", "C", True)
            oJoin_SxC.Where(New TField("A", "Emp_Id"), , New TField("C", "Emp_Id"))
            oJoin_SxC.Where(New TField("B", "Suc_Id"), , New TField("C", "Suc_Id"))

            ' The left join keeps authorizers that have no row for the branch's chain
            ' (C.Cadena_Id). For those, the D columns are null.
            Dim oJoin_AxC As New TJoin(TTipoJoin.Left, "Autorizador_Servicio_x_Cadena", "D", True)
            oJoin_AxC.Where(New TField("A", "Emp_Id"), , New TField("D", "Emp_Id"))
            oJoin_AxC.Where(New TField("A", "Autorizador_Id"), , New TField("D", "Autorizador_Id"))
            oJoin_AxC.Where(New TField("C", "Cadena_Id"), , New TField("D", "Cadena_Id"))

            ' Chooses the code by Autorizador_Parametrizacion_Cadena. A value of "0" takes the
            ' authorizer's own Autorizador_Terminal, and "1" takes the chain-level AxC_Terminal,
            ' or 0 when the left join found no chain row.
            Dim oCase_AxC As New TCase(New TField("A", "Autorizador_Parametrizacion_Cadena"), New TValue(""))
            oCase_AxC.AddWhen(New TValue("0"), New TField("A", "Autorizador_Terminal"))
            oCase_AxC.AddWhen(New TValue("1"), New TIsNull(New TField("D", "AxC_Terminal"), New TValue(0)))

            Dim oCase_chk As New TCase(Nothing, New TValue("0"), "Codigo")
            ' Only ids below 1000 go through the chain-based case. For example, id 5 set to "1"
            ' with no chain row gives 0, while id 1500 gives the outer case's "0".
            oCase_chk.AddWhen(New TField("A", "Autorizador_Id"), OperadoresFiltros.Menor, New TValue(1000), oCase_AxC)

            Dim oData_Configurados As New TQuery(_Transaccion.Conexion)

            ' Both halves of the union select Id, Nombre, Codigo and chk in the same order, as a
            ' SQL UNION needs matching columns.
            oData_Configurados.Selected(New TField("A", "Autorizador_Id", "Id"))
            oData_Configurados.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))
            oData_Configurados.Selected(New TValue("0", "Codigo"))
            oData_Configurados.Selected(New TValue(False, "chk"))

            oData_Configurados.From(New TFrom("Autorizador_Servicio", "A", True))

            oData_Configurados.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            ' The subquery text embeds the filter values directly. For example, Empresa 1 and
            ' Sucursal 3 give "... Where Emp_Id = 1 And Suc_Id = 3", and No_En keeps only the
            ' company's authorizers outside that set, with code "0" and chk False.
            oData_Configurados.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.No_En, New TField("Select Autorizador_Id From dbo.Autorizador_Servicio_x_Sucursal Where Emp_Id = " & Param.Empresa & " And Suc_Id = " & Param.Sucursal))

            Dim oData_Un_Configurado As New TQuery(_Transaccion.Conexion)

            oData_Un_Configurado.Selected(New TField("A", "Autorizador_Id", "Id"))
            oData_Un_Configurado.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))
            ' The assigned authorizers carry the computed code and chk True, so the combined
            ' result lists every authorizer of the company, flagged by whether the branch uses it.
            oData_Un_Configurado.Selected(oCase_chk)
            oData_Un_Configurado.Selected(New TValue(True, "chk"))

            oData_Un_Configurado.From(New TFrom("Autorizador_Servicio", "A", True))
            oData_Un_Configurado.From(oJoin_AxS)
            oData_Un_Configurado.From(oJoin_SxC)
            oData_Un_Configurado.From(oJoin_AxC)

            oData_Un_Configurado.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))

            oData_Un_Configurado.OrdenBy("A", "Autorizador_Id")

            ' The union of the two queries is what fills _Data. Rows from each half are marked
            ' apart by the chk column.
            Dim oUnion As New TUnion(_Transaccion.Conexion)

            oUnion.AddSql(oData_Configurados)
            oUnion.AddSql(oData_Un_Configurado)

            If oUnion.Open Then

                _Eof = (oUnion.RowCount <= 0)

                Me.Clear()

                _Data.Tables.Add(oUnion.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True

            Else
                Save_Msg(Me, oUnion.MSG_Error, "List")
                _MsgError = oUnion.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Works on the record passed in, not on _Cols, and neither reads nor changes the class's
    ''' shared state.
    ''' </summary>
    Public Function ModifyList(Autorizador As WELVAVEX.AccesoTablas.TRegAutorizadorServicioXSucursal) As Boolean

        Try

            ' Looks up the exact key first. If this lookup fails, the method returns False before
            ' any write is attempted.
            Dim oData_Validacion As New TQuery(_Transaccion.Conexion)

            oData_Validacion.Selected(New TField("A", "Autorizador_Id"))
            oData_Validacion.From(New TFrom("Autorizador_Servicio_X_Sucursal", "A", True))
            oData_Validacion.Where(New TField("A", "Emp_Id"), , New TValue(Autorizador.Emp_Id))
            oData_Validacion.Where(New TField("A", "Autorizador_Id"), , New TValue(Autorizador.Autorizador_Id))
            oData_Validacion.Where(New TField("A", "Suc_Id"), , New TValue(Autorizador.Suc_Id))

            ' The lookup decides the action. An existing row with Activacion True gets its code
            ' and date updated, and an existing row with Activacion False is deleted. A missing
            ' row is inserted with its code only when Activacion is True.
            If oData_Validacion.Open Then
                If oData_Validacion.RowCount > 0 Then
                    If Autorizador.Activacion Then
                        Dim oUpdate As New TUpdate(_Transaccion.Conexion)

                        oUpdate.Table = "Autorizador_Servicio_x_Sucursal"
                        oUpdate.SetValue("AxS_CodigoInterno", New TValue(Autorizador.CodigoInterno))
                        oUpdate.SetValue("AxS_Fec_Actualizacion", New TValue(Now))
                        oUpdate.Where(New TField("Emp_Id"), , New TValue(Autorizador.Emp_Id))
                        oUpdate.Where(New TField("Suc_Id"), , New TValue(Autorizador.Suc_Id))
                        oUpdate.Where(New TField("Autorizador_Id"), , New TValue(Autorizador.Autorizador_Id))

                        If oUpdate.Execute = False Then
                            Save_Msg(Me, oUpdate.MSG_Error, "Update")
                            _MsgError = oUpdate.MSG_Error
                            Return False
                        End If

                    Else
                        Dim oDelete As New TDelete(_Transaccion.Conexion)

                        oDelete.Table = "Autorizador_Servicio_x_Sucursal"
                        oDelete.Where(New TField("Emp_Id"), , New TValue(Autorizador.Emp_Id))
                        oDelete.Where(New TField("Autorizador_Id"), , New TValue(Autorizador.Autorizador_Id))
                        oDelete.Where(New TField("Suc_Id"), , New TValue(Autorizador.Suc_Id))

                        If oDelete.Execute = False Then
                            Save_Msg(Me, oDelete.MSG_Error, "Remove")
                            _MsgError = oDelete.MSG_Error
                            Return False
                        End If

                    End If
                ElseIf Autorizador.Activacion Then
                    Dim oInsert As New TInsert(_Transaccion.Conexion)

                    oInsert.Table = "Autorizador_Servicio_X_Sucursal"
                    oInsert.Into("Emp_Id", New TValue(Autorizador.Emp_Id))
                    oInsert.Into("Autorizador_Id", New TValue(Autorizador.Autorizador_Id))
                    oInsert.Into("Suc_Id", New TValue(Autorizador.Suc_Id))
                    oInsert.Into("AxS_Fec_Actualizacion", New TValue(Now))
                    oInsert.Into("AxS_CodigoInterno", New TValue(Autorizador.CodigoInterno))

                    If oInsert.Execute = False Then
                        Save_Msg(Me, oInsert.MSG_Error, "Insert")
                        _MsgError = oInsert.MSG_Error
                        Return False
                    End If
                End If
            Else
                Save_Msg(Me, oData_Validacion.MSG_Error, "Select")
                _MsgError = oData_Validacion.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Private Function Existe_AutorizadorServico_x_Sucursal() As Boolean

        Try

            Dim oData As New TQuery(_Transaccion.Conexion)

            oData.Selected(New TField("Autorizador_Id"))
            oData.From(New TFrom("Autorizador_Servicio_X_Sucursal", True))
            oData.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            oData.Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
            oData.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))

            If oData.Open Then
                If oData.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, oData.MSG_Error, "Existe_Observacion_x_Grupo")
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads only the first row of the first table, so callers must make sure it has at least one
    ''' row. ListKey checks RowCount before calling.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        ' Resetting first leaves the fields this method does not copy, such as CodigoInterno and
        ' the name fields, at their initial values.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Autorizador_Id = .Item("Autorizador_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Fec_Actualizacion = .Item("AxS_Fec_Actualizacion")
        End With

    End Sub

    ''' <summary>
    ''' Insert supplies Emp_Id, Autorizador_Id and Suc_Id itself, so this returns 0 rather than a
    ''' generated value.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

End Class
