' Reads and writes rows of the Eco_Nivel1 table, keyed by company (Emp_id) and Nivel1_id, by
' building TInsert, TUpdate, TDelete and TQuery objects on the base class's transaction
' connection. Insert, Modify, Remove and ListKey work on the single record held in _Cols, and
' ListKey refills it through Record_Load after putting the result table in _Data. The list methods
' leave _Cols alone and return new TRegEcoNivel1 objects with only the id and name filled in.
' Failures mostly come back as False or Nothing with the text in _MsgError instead of an
' exception; GetNext_Identity throws, and Insert catches it. Nivel1_InsertaLDCOM brings a
' company's whole set of levels in line with an incoming list by marking rows inactive and then
' updating or inserting each incoming row as active.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TEcoNivel1
    Inherits TManagerTable
    ''' <summary>
    ''' The current record that Insert, Modify, Remove and ListKey read their key and values from,
    ''' and that ListKey and Record_Load overwrite.
    ''' </summary>
    Private _Cols As TRegEcoNivel1

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegEcoNivel1
    End Sub

#Region " PROPIEDADES DE LAS COLUMNAS"
    ''' <summary>
    ''' Callers fill the key and name through this before calling the single-record methods; setting
    ''' it replaces the record those methods read.
    ''' </summary>
    Property Col() As TRegEcoNivel1
        Set(ByVal Value As TRegEcoNivel1)
            _Cols = Value
        End Set
        Get
            Return _Cols
        End Get
    End Property

#End Region

#Region " TRANSACCIONES DB "

    Public Overrides Function Insert() As Boolean
        Try
            Dim Inserta As New TInsert(Me._Transaccion.Conexion)

            ' The new id is written back into _Cols before the insert, so after success the caller
            ' can read the new key from Col. Emp_Id must already be set because numbering is per
            ' company, and if GetNext_Identity throws, the Catch below returns False.
            _Cols.Nivel1_Id = Me.GetNext_Identity
            Inserta.Table = "Eco_Nivel1"
            Inserta.Into("Emp_id", New TValue(_Cols.Emp_Id))
            Inserta.Into("Nivel1_id", New TValue(_Cols.Nivel1_Id))

            Inserta.Into("Nivel1_Nombre", New TValue(_Cols.Nombre))
            Inserta.Into("Nivel1_Fec_Actualizacion", New TValue(Now))
            If Inserta.Execute Then
                Insert = True
            Else
                ' Execute failures log under a fixed method name, while the Catch branch logs
                ' ex.Source instead.
                Save_Msg(Me, Inserta.MSG_Error, "Insert")
                _MsgError = Inserta.MSG_Error
                Insert = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Dim Actualiza As New TUpdate(Me._Transaccion.Conexion)

            Actualiza.Table = "Eco_Nivel1"
            ' Only the name and timestamp change; Emp_id and Nivel1_id are the match key in the
            ' Where and cannot be altered here. Success depends only on Execute; the number of
            ' rows matched is not checked.
            Actualiza.SetValue("Nivel1_Nombre", New TValue(_Cols.Nombre))
            Actualiza.SetValue("Nivel1_Fec_Actualizacion", New TValue(Now))
            Actualiza.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Actualiza.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))

            If Actualiza.Execute Then
                Modify = True
            Else
                Save_Msg(Me, Actualiza.MSG_Error, "Modify")
                _MsgError = Actualiza.MSG_Error
                Modify = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Dim Elimina As New TDelete(Me._Transaccion.Conexion)

            Elimina.Table = "Eco_Nivel1"

            ' Both key columns are needed, since Nivel1_id alone repeats across companies and
            ' would delete every company's row with that id.
            Elimina.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Elimina.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))

            If Elimina.Execute Then
                Remove = True
            Else
                Save_Msg(Me, Elimina.MSG_Error, "Remove")
                _MsgError = Elimina.MSG_Error
                Remove = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

#End Region

#Region " METODOS "
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Consulta As New TQuery(Me._Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Emp_id"))
            Consulta.Selected(New TField("A", "Nivel1_id"))
            Consulta.Selected(New TField("A", "Nivel1_Nombre"))
            Consulta.From(New TFrom("Eco_Nivel1", "A", True))
            Consulta.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))

            If Consulta.Open Then
                ' Clear runs before the new table is added because Record_Load reads Tables(0) and
                ' only its first row.
                If Consulta.RowCount > 0 Then
                    Me._Eof = False
                    Clear()
                    Me._Data.Tables.Add(Consulta.Data)
                    Record_Load()
                    Return True
                Else
                    ' An empty result also resets _Cols through Initialize, so the key values the
                    ' caller set are cleared as well.
                    Me._Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                _MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Always limited to Param.Empresa; TipoFiltro adds one extra condition, and any other filter
    ''' type returns every level of the company, ordered by name. Returns Nothing when no rows match
    ''' or the query fails, so callers never receive an empty list.
    ''' </summary>
    Function ListFiltro(Param As ParamFilter) As List(Of TRegEcoNivel1)
        Try
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)
            Dim Record As DataRow
            Dim Registro As TRegEcoNivel1
            Dim Lista As New List(Of TRegEcoNivel1)

            Consulta.Selected(New TField("A", "Nivel1_id", "Id"))
            Consulta.Selected(New TField("A", "Nivel1_Nombre", "Nombre"))
            Consulta.From(New TFrom("Eco_Nivel1", "A", True))
            Consulta.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Select Case Param.TipoFiltro
                Case TParam.Nombre
                    Consulta.Where(New TField("A", "Nivel1_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                Case TParam.Codigo
                    ' For a code search the value still comes from Param.Nombre and is compared
                    ' for equality with Nivel1_id.
                    Consulta.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End Select
            Consulta.OrdenBy(New TField("A", "Nivel1_Nombre"), TipoOrden.Ascendente)

            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    For Each Record In Consulta.Data.Rows
                        Registro = New TRegEcoNivel1
                        Registro.Nivel1_Id = Record("Id")
                        ' A null name becomes an empty string, so Nombre is always text.
                        Registro.Nombre = IIf(Not IsDBNull(Record("Nombre")), Record("Nombre"), "")
                        Lista.Add(Registro)
                    Next
                Else
                    Lista = Nothing
                End If

            Else
                Lista = Nothing
            End If

            Return Lista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same shape as ListFiltro with only the company filter and no ordering; no rows or a failed
    ''' query gives Nothing.
    ''' </summary>
    Public Function Lista(pEmp_Id As Integer) As List(Of TRegEcoNivel1)
        Try
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)
            Dim Record As DataRow
            Dim Registro As TRegEcoNivel1
            Dim ListaRegistros As New List(Of TRegEcoNivel1)

            Consulta.Selected(New TField("A", "Nivel1_id", "Id"))
            Consulta.Selected(New TField("A", "Nivel1_Nombre", "Nombre"))
            Consulta.From(New TFrom("Eco_Nivel1", "A", True))
            Consulta.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    For Each Record In Consulta.Data.Rows
                        Registro = New TRegEcoNivel1
                        Registro.Nivel1_Id = Record("Id")
                        Registro.Nombre = Record("Nombre")
                        ListaRegistros.Add(Registro)
                    Next
                Else
                    ListaRegistros = Nothing
                End If

            Else
                ListaRegistros = Nothing
            End If

            Return ListaRegistros

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Two phases: every active (A) row of the company becomes inactive (I), then each incoming
    ''' level is updated back to A with its name, or inserted if its key is missing. Example: active
    ''' ids 1, 2 and 3 with incoming 2 and 4 leave 1 and 3 as I, rename 2 and set it to A, and
    ''' insert 4 as A. Rows not in the list are kept, not deleted.
    ''' </summary>
    Public Function Nivel1_InsertaLDCOM(pEmp_Id As Integer, pListaNivel1 As List(Of TRegNivel1)) As Boolean
        Try
            Dim Actualiza As New TUpdate(Me._Transaccion.Conexion)
            Actualiza.Clear()
            Actualiza.SetValue("Nivel1_Estado", New TValue("I"))
            Actualiza.Table = "Eco_Nivel1"
            Actualiza.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Actualiza.Where(New TField("Nivel1_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            ' The deactivation has to run before the loop; done afterwards it would also turn off
            ' the rows the loop just reactivated.
            If Not Actualiza.Execute Then
                Save_Msg(Me, Actualiza.MSG_Error, "Nivel1_InsertaLDCOM")
                _MsgError = Actualiza.MSG_Error
                Return False
            End If

            For Each vNivel1 As TRegNivel1 In pListaNivel1
                ' The same TUpdate object is reused, so Clear drops the previous level's values
                ' and conditions before new ones are added.
                Actualiza.Clear()
                Actualiza.Table = "Eco_Nivel1"
                Actualiza.SetValue("Nivel1_Nombre", New TValue(vNivel1.Nombre))
                Actualiza.SetValue("Nivel1_Estado", New TValue("A"))
                Actualiza.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                Actualiza.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(vNivel1.Nivel1_id))
                If Actualiza.Execute Then
                    ' Zero affected rows means this company has no row with that Nivel1_id. The
                    ' insert then uses the incoming id as it is, not GetNext_Identity.
                    If Actualiza.RowAfected = 0 Then
                        Dim Inserta As New TInsert(Me._Transaccion.Conexion)
                        Inserta.Table = "Eco_Nivel1"
                        Inserta.Into("Emp_Id", New TValue(pEmp_Id))
                        Inserta.Into("Nivel1_id", New TValue(vNivel1.Nivel1_id))
                        Inserta.Into("Nivel1_Nombre", New TValue(vNivel1.Nombre))
                        Inserta.Into("Nivel1_Estado", New TValue("A"))
                        If Not Inserta.Execute Then
                            Save_Msg(Me, Inserta.MSG_Error, "Insert")
                            _MsgError = Inserta.MSG_Error
                            ' Returning here leaves the statements already executed for earlier
                            ' levels in place; nothing in this method undoes them.
                            Return False
                        End If
                    End If
                Else
                    Save_Msg(Me, Actualiza.MSG_Error, "Modify")
                    _MsgError = Actualiza.MSG_Error
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the levels linked to a branch in Eco_Sucursal whose Suc_Activo and
    ''' Suc_Eco_RecogerTienda both equal 1, ordered by name.
    ''' </summary>
    Public Function Lista_Por_UbicacionRecogerTienda(pEmp_Id As Integer) As List(Of TRegEcoNivel1)
        Try

            Dim Lista As New List(Of TRegEcoNivel1)
            Dim JoinSuc As New TJoin(TTipoJoin.Left, "Eco_Sucursal ", "B", True)
            With JoinSuc
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                .Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_id"))
            End With

            Dim Consulta As New TQuery(Me._Transaccion.Conexion)
            Dim Record As DataRow
            Dim Registro As TRegEcoNivel1

            ' Distinct collapses the repeated level rows produced when several branches share one
            ' level.
            Consulta.Distinct = True
            Consulta.Selected(New TField("A", "Nivel1_id", "Id"))
            Consulta.Selected(New TField("A", "Nivel1_Nombre", "Nombre"))
            Consulta.From(New TFrom("Eco_Nivel1", "A", True))
            Consulta.From(JoinSuc)
            Consulta.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Consulta.Where(New TField("B", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))
            Consulta.Where(New TField("B", "Suc_Eco_RecogerTienda"), OperadoresFiltros.Igual, New TValue(1))
            Consulta.OrdenBy(New TField("A", "Nivel1_Nombre"), TipoOrden.Ascendente)

            If Consulta.Open() Then
                ' Unlike Lista and ListFiltro, no rows gives an empty list rather than Nothing;
                ' only a failed query returns Nothing.
                If Consulta.RowCount > 0 Then
                    For Each Record In Consulta.Data.Rows
                        Registro = New TRegEcoNivel1
                        Registro.Nivel1_Id = Record("Id")
                        Registro.Nombre = Record("Nombre")
                        Lista.Add(Registro)
                    Next
                End If
            Else
                Lista = Nothing
            End If
            Return Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
#End Region

#Region " METODOS PRIVADOS "

    Protected Overrides Sub Record_Load()
        ' Initialize runs first so no value from the previous record survives; only Emp_id,
        ' Nivel1_id and the name are loaded.
        _Cols.Initialize()

        ' Assumes the caller has already put at least one row in Tables(0), as ListKey does before
        ' calling.
        With Me._Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_id")
            _Cols.Nivel1_Id = .Item("Nivel1_id")
            ' A null name is stored as an empty string, as in ListFiltro.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Nivel1_Nombre")), .Item("Nivel1_Nombre"), "")
        End With
    End Sub

    ''' <summary>
    ''' Ids are numbered per company: the highest Nivel1_id for _Cols.Emp_Id plus one, e.g. 7 gives
    ''' 8. A company with no rows gives 1; a failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim DT As TQuery
        With Me
            DT = New TQuery(Me._Transaccion.Conexion)
            DT.Selected(New TMax(New TField("A", "Nivel1_id"), "Maximo"))
            DT.From(New TFrom("Eco_Nivel1", "A", True))
            DT.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If DT.Open() Then
                If IsDBNull(DT.Data.Rows(0).Item("Maximo")) Then
                    GetNext_Identity = 1
                Else
                    GetNext_Identity = DT.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(DT.MSG_Error)
            End If
        End With
    End Function
#End Region


End Class
