' Maintains commission plans in COMI_Comision, one row per company (Emp_Id) and plan (Comision_Id)
' pair, on top of the TManagerTable base. Most operations read or write the shared _Cols record.
' Callers fill Col before calling Insert, Modify, Remove, ListKey, CalcularComisiones or
' ExisteComisionPago, and ListKey fills it back through Record_Load. List and Lista run the same
' filtered id-and-name query: the first keeps the rows in the inherited data set, the second
' returns them as records. The public query and write methods report failure through a False or
' Nothing result, with the text kept in _MsgError. Remove and SalvarLocalizaciones wrap their
' writes in a transaction that is rolled back on any error.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TComision
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Working record shared by every method that takes its key from Col; Insert writes the new id
    ''' into it, and ListKey and List reset or refill it.
    ''' </summary>
    Private _Cols As New TRegComision


    ''' <summary>
    ''' Every query and command below is built on Me._Transaccion.Conexion, which the base class
    ''' provides from this connection.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    Public Property Col() As TRegComision
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegComision)
            _Cols = value
        End Set
    End Property


    Public Overrides Function Insert() As Boolean
        Try
            Dim Add As New TInsert(Me._Transaccion.Conexion)
            ' The id is computed before the insert and stored in _Cols, so after a successful call
            ' Col carries the new Comision_Id; the value stays there even if the insert then
            ' fails.
            _Cols.Comision_Id = Me.GetNext_Identity()
            Add.Table = "COMI_Comision" 
            Add.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Add.Into("Comision_Id", New TValue(_Cols.Comision_Id))

            Add.Into("Comision_Nombre", New TValue(_Cols.Nombre))
            Add.Into("Comision_Contado", New TValue(_Cols.Contado))
            Add.Into("Comision_Creditos", New TValue(_Cols.Creditos))
            Add.Into("Comision_Recibos", New TValue(_Cols.Recibos))
            Add.Into("Comision_Calculo", New TValue(_Cols.Calculo))

            ' The update timestamp is the local clock value at the moment the statement is built.
            Add.Into("Comision_Fec_Actualizacion", New TValue(Now()))
            If Add.Execute() Then
                Return True
            Else
                _MsgError = Add.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' This also catches the exception GetNext_Identity throws when its max query fails, so
            ' the caller only ever sees False.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Upd As New TUpdate(Me._Transaccion.Conexion)
            Upd.Table = "COMI_Comision" 

            ' Emp_Id and Comision_Id are used only in the filter below, so Modify cannot change a
            ' plan's key; setting them in Col chooses which row is updated.
            Upd.SetValue("Comision_Nombre", New TValue(_Cols.Nombre))
            Upd.SetValue("Comision_Contado", New TValue(_Cols.Contado))
            Upd.SetValue("Comision_Creditos", New TValue(_Cols.Creditos))
            Upd.SetValue("Comision_Recibos", New TValue(_Cols.Recibos))

            Upd.SetValue("Comision_Calculo", New TValue(_Cols.Calculo))

            Upd.SetValue("Comision_Fec_Actualizacion", New TValue(Now()))
            Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Upd.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
            ' Single-line If: a successful execute returns True; otherwise the error text is
            ' stored and control falls through to Return False.
            If Upd.Execute Then Return True Else _MsgError = Upd.MSG_Error
            Return False

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' The transaction opens before any delete so that the three deletes succeed or fail
            ' together.
            Me._Transaccion.BeginTransaction()
            Dim Del As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)

            '//Elimina Sucursales 
            Del.Table = "COMI_Comision_X_Sucursal"
            ' Both link tables are cleared for the same Emp_Id and Comision_Id pair before the
            ' plan row itself.
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Del.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
            If Del.Execute Then
                ' One TDelete is reused for all three tables, with Clear called before the next
                ' table and filters are set.
                Del.Clear()
                '//Elimina Vendedores 
                Del.Table = "COMI_Comision_X_Vendedor"
                Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Del.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
                If Del.Execute Then
                    Del.Clear()

                    '//Elimina Comisiones
                    Del.Table = "COMI_Comision"
                    Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    Del.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
                    ' Each failed delete becomes an exception so that every failure path reaches
                    ' the single rollback in the Catch block; the plan row is removed only after
                    ' both link tables were cleared.
                    If Not Del.Execute Then
                        Throw New Exception(Del.MSG_Error)
                    End If
                Else
                    Throw New Exception(Del.MSG_Error)
                End If
            Else
                Throw New Exception(Del.MSG_Error)
                ''Final de sucursales
            End If
            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Rolling back undoes any link rows already deleted when a later step failed.
            Me._Transaccion.RollBack()
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(Me._Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Comision_Id"))
            Query.Selected(New TField("A", "Comision_Nombre"))
            Query.Selected(New TField("A", "Comision_Contado"))
            Query.Selected(New TField("A", "Comision_Creditos"))
            Query.Selected(New TField("A", "Comision_Recibos"))

            Query.Selected(New TField("A", "Comision_Calculo"))

            Query.From(New TFrom("COMI_Comision", "A", True))
            ' Filters on the full key taken from Col, so the one matching plan is expected;
            ' Record_Load reads only the first row.
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
            If Query.Open Then
                ' Unlike List, an empty result counts as failure here: _Eof is set, _Cols is reset
                ' and False is returned with the message "No hay datos".
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' The inherited data set is cleared before the result table is added, so
                    ' Tables(0) in Record_Load is this result.
                    Me.Clear()
                    Me._Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(Me._Transaccion.Conexion)
            Query.Selected(New TField("A", "Comision_Id", "Id"))
            Query.Selected(New TField("A", "Comision_Nombre", "Nombre"))
            Query.From(New TFrom("COMI_Comision", "A", True))
            ' The company filter always applies; the extra filter depends on TipoFiltro, and any
            ' other value lists every plan of that company.
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ' A name search uses the Parecido operator instead of equality.
                Query.Where(New TField("A", "Comision_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Query.Open() Then
                ' An empty result still returns True: a search with 0 matches leaves _Eof True, an
                ' empty table in the data set and _MsgError blank.
                _Eof = If(Query.RowCount <= 0, True, False)
                Me.Clear()
                Me._Data.Tables.Add(Query.Data)
                _MsgError = ""
                ' Col is reset because list rows carry only Id and Nombre and do not stand for one
                ' loaded plan.
                _Cols.Initialize()
                Return True
            Else
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same query as List, but returns the rows as a new list; the inherited data set,
    ''' _Eof and Col are left untouched.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegComision)
        Try
            Dim Query As New TQuery(Me._Transaccion.Conexion)
            Dim ListaTemp As New List(Of TRegComision)

            Query.Selected(New TField("A", "Comision_Id", "Id"))
            Query.Selected(New TField("A", "Comision_Nombre", "Nombre"))
            Query.From(New TFrom("COMI_Comision", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "Comision_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Query.Open() Then
                ' Each row becomes a TRegComision with only Comision_Id and Nombre assigned, read
                ' through the aliases Id and Nombre. Two matching rows give a two-item list, and
                ' none give an empty list.
                ListaTemp = (From A In Query.Data.Rows _
                             Select New TRegComision With {.Comision_Id = A("Id"), _
                                                            .Nombre = A("Nombre")}).ToList
            Else
                Throw New Exception(Query.MSG_Error)
            End If
            Return ListaTemp
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Nothing, not an empty list, signals failure, after the error has been logged through
            ' Save_Msg.
            Return Nothing
        End Try
    End Function

    Public Function CalcularComisiones(ByVal pDesde As Date, ByVal pHasta As Date, ByVal pUsuario_id As Integer) As Boolean
        Try
            Dim Sp As New WELVAVEX.AccesoDatos.TStoreProcedure(Me._Transaccion.Conexion)
            ' The parameters are added without names, in the order company, plan, start date, end
            ' date, user.
            Sp.SpName = "Comi_Comisiones_Calcular"
            Sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            Sp.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Comision_Id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            Sp.Param(New WELVAVEX.AccesoDatos.TValue(pDesde), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            Sp.Param(New WELVAVEX.AccesoDatos.TValue(pHasta), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            Sp.Param(New WELVAVEX.AccesoDatos.TValue(pUsuario_id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            ' A failed execute is logged with "CalcularComisiones" as its source, while caught
            ' exceptions use ex.Source.
            If Not Sp.Execute Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sp.MSG_Error, "CalcularComisiones")
                _MsgError = Sp.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function SalvarLocalizaciones(ByVal pDatos As DataSet, ByVal pComision_Id As Integer) As Boolean
        Try
            ' Replaces a plan's branch list in one transaction: the existing rows are deleted
            ' first and the new set is inserted, so a failed insert restores the old list on
            ' rollback.
            Me._Transaccion.BeginTransaction()
            Dim Del As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            'Borra sucursales
            Del.Table = "COMI_Comision_x_Sucursal"
            ' The delete keys on Col's Emp_Id and the given pComision_Id, not on
            ' _Cols.Comision_Id.
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Del.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(pComision_Id))
            If Not Del.Execute() Then
                Throw New Exception(Del.MSG_Error)
            End If
            'Guardar Sucursales
            If Not IsNothing(pDatos) Then
                If Not IsNothing(pDatos.Tables("Sucursales")) Then
                    If pDatos.Tables("Sucursales").Rows.Count > 0 Then
                        Dim Add As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
                        For Each Row As DataRow In pDatos.Tables("Sucursales").Rows
                            Add.Table = "COMI_Comision_X_Sucursal"
                            ' Emp_Id and Suc_Id come from each incoming row and the plan id from
                            ' pComision_Id; each row gets its own Now() timestamp.
                            Add.Into("Emp_Id", New TValue(Row("Emp_Id")))
                            Add.Into("Suc_Id", New TValue(Row("Suc_Id")))
                            Add.Into("Comision_Id", New TValue(pComision_Id))
                            Add.Into("Comision_Fec_Actualizacion", New TValue(Now()))
                            If Not Add.Execute Then
                                Throw New Exception(Add.MSG_Error)
                            End If
                            ' One TInsert is reused for every row, with Clear called after each
                            ' execute.
                            Add.Clear()
                        Next
                    End If
                End If
            End If
            Me._Transaccion.Commit()
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' The message is saved before the rollback, so the logged text is the original error.
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether COMI_Comision_Pago has a row for the plan in Col and the given month and
    ''' year.
    ''' </summary>
    Public Function ExisteComisionPago(ByVal pMes As Integer, ByVal pAnno As Integer) As Boolean
        Try                     
            Dim Query As New TQuery(Me._Transaccion.Conexion)
            Query.Selected(New TField("A", "Comision_Id"))
            Query.From(New TFrom("COMI_Comision_Pago", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
            Query.Where(New TField("A", "ComPago_Ano"), OperadoresFiltros.Igual, New TValue(pAnno))
            Query.Where(New TField("A", "ComPago_Mes"), OperadoresFiltros.Igual, New TValue(pMes))
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' On a match the inherited data set is cleared and the query result is not
                    ' kept; only the True result is used.
                    Me.Clear()

                    Return True
                Else
                    ' No match returns False with "No hay datos", the same shape as a query error,
                    ' so callers can tell the two apart only through _MsgError.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Protected Overrides Sub Record_Load()
        ' Called by ListKey once the result is in Tables(0); it needs at least one row and maps
        ' the Comision_-prefixed columns onto the record's shorter property names.
        _Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Comision_Id = .Item("Comision_Id")

            _Cols.Nombre = .Item("Comision_Nombre")
            _Cols.Contado = .Item("Comision_Contado")
            _Cols.Creditos = .Item("Comision_Creditos")
            _Cols.Recibos = .Item("Comision_Recibos")

            _Cols.Calculo = .Item("Comision_Calculo")
        End With
    End Sub

    ''' <summary>
    ''' Ids are numbered per company: the next one is the highest Comision_Id for this Emp_Id plus
    ''' one, so with 7 as the highest the new plan gets 8. A company with no plans gives a DBNull
    ''' maximum and starts at 1. A failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(Me._Transaccion.Conexion)
        ' A MAX aggregate without grouping yields one row even when the company has no plans,
        ' which is why Rows(0) is read without checking the row count.
        Query.Selected(New TMax(New TField("A", "Comision_Id"), "Maximo"))
        Query.From(New TFrom("COMI_Comision", "A", True))
        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Query.Open Then
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Query.MSG_Error)
        End If
    End Function
End Class
