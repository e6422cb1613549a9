' Reads and writes rows of the Eco_Nivel3 table, keyed by Emp_id, Nivel1_id, Nivel2_id and
' Nivel3_id, by building TInsert, TUpdate, TDelete and TQuery objects on the connection of the
' inherited _Transaccion. For single-record work the caller fills Col and then calls Insert,
' Modify or Remove; ListKey runs the other way, loading the first match into _Data and then into
' Col through Record_Load. The list methods never touch Col: they build new TRegEcoNivel3 items
' from each result row. Every public method catches its own exceptions, logs them with Save_Msg,
' stores the text in _MsgError, and returns False or Nothing instead of throwing.
' Nivel3_InsertaLDCOM is a bulk upsert that tries an update for each incoming record and inserts
' the record when no row matched.
Imports WELVAVEX.AccesoDatos.TExpresion
Imports WELVAVEX.AccesoDatos.TExpSimples
Imports WELVAVEX.AccesoTablas

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas.TParam
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES.Metodos
Imports system.string

Public Class TEcoNivel3
    Inherits TManagerTable

#Region " Define los campos de las Tablas.."

    ''' <summary>
    ''' The one current record of this manager. Insert, Modify, Remove and ListKey take their key
    ''' values from it, Record_Load writes into it, and GetNext_Identity reads its Emp_Id.
    ''' </summary>
    Private _Cols As New TRegEcoNivel3


#End Region

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region " Propiedades.."
    ''' <summary>
    ''' Assigning a new instance here changes the record that every single-record method reads,
    ''' because they all go through _Cols and not through a copy.
    ''' </summary>
    Public Property Col() As TRegEcoNivel3
        Get
            Return (_Cols)
        End Get
        Set(ByVal value As TRegEcoNivel3)
            _Cols = value
        End Set
    End Property
#End Region

#Region "Metodos Heredados"
    ''' <summary>
    ''' Assigns a fresh Nivel3_Id before the insert is built, so any id the caller set is replaced.
    ''' After a successful call _Cols holds the id that was written.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try
            '   - Prepara el query para insertar...
            '   --------------------------------------------------
            Dim objInsert As New TInsert(Me._Transaccion.Conexion)

            '   - Define el metodo de la creacion
            _Cols.Nivel3_Id = GetNext_Identity()

            ' The id comes from GetNext_Identity, which looks only at Emp_Id. If company 5 already
            ' has Nivel3_id 12 under any Nivel1 or Nivel2, the new row gets 13 whatever its parent
            ' levels are.
            objInsert.Table = "Eco_Nivel3"
            objInsert.Into("Emp_id", New TValue(_Cols.Emp_Id))
            objInsert.Into("Nivel3_id", New TValue(_Cols.Nivel3_Id))
            objInsert.Into("Nivel2_id", New TValue(_Cols.Nivel2_Id))
            objInsert.Into("Nivel1_id", New TValue(_Cols.Nivel1_Id))
            objInsert.Into("Nivel3_Nombre", New TValue(_Cols.Nombre))
            ' The timestamp is the application's clock (Now), not the database server's.
            objInsert.Into("Nivel3_Fec_Actualizacion", New TValue(Now))

            '   - Ejecuta 
            If objInsert.Execute Then
                Return (True)
            Else
                Save_Msg(Me, objInsert.MSG_Error, "Insert")
                _MsgError = objInsert.MSG_Error
                Return (False)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Changes only the name and the update timestamp of the row with the full four-part key in
    ''' _Cols. The affected-row count is not examined, so the result reflects only whether
    ''' TUpdate.Execute reported success.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            '   - Prepara el query para Modificar...
            '   -------------------------------------
            Dim objModify As New TUpdate(Me._Transaccion.Conexion)

            objModify.Table = "Eco_Nivel3"
            objModify.SetValue("Nivel3_Nombre", New TValue(_Cols.Nombre))
            objModify.SetValue("Nivel3_Fec_Actualizacion", New TValue(Now))

            ' All four key columns are in the WHERE clause, so a Nivel3 cannot be moved to another
            ' Nivel1 or Nivel2 through this method.
            objModify.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            objModify.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))
            objModify.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_Id))
            objModify.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_Id))

            If objModify.Execute Then
                Return (True)
            Else
                Save_Msg(Me, objModify.MSG_Error, "Modify")
                _MsgError = objModify.MSG_Error
                Return (False)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try

    End Function
    ''' <summary>
    ''' Deletes the single row that matches the full four-part key held in _Cols. The result
    ''' reflects only whether Execute succeeded, not how many rows went.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            '   - Prepara el query para Eliminar...
            '   -------------------------------------
            Dim Delete As New TDelete(Me._Transaccion.Conexion)

            Delete.Table = "Eco_Nivel3"

            Delete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Delete.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))
            Delete.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_Id))
            Delete.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_Id))

            If Delete.Execute Then
                Return (True)
            Else
                Save_Msg(Me, Delete.MSG_Error, "Remove")
                _MsgError = Delete.MSG_Error
                Return (False)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try

    End Function
    ''' <summary>
    ''' Looks up one row by the full key in _Cols. When found, the result table is added to _Data
    ''' and copied into _Cols. When nothing matches, it sets _Eof, resets _Cols through Initialize
    ''' and returns False with "No hay datos". When Open fails, _Cols and _Eof keep their previous
    ''' values.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            '   - Prepara el query para Consultar...
            '   -------------------------------------
            Dim Query As New TQuery(Me._Transaccion.Conexion)

            ' Record_Load reads these columns by name (Emp_id, Nivel1_id, Nivel2_id, Nivel3_id,
            ' Nivel3_Nombre), so this select list and Record_Load have to change together.
            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Nivel3_id"))
            Query.Selected(New TField("A", "Nivel3_Nombre"))
            Query.Selected(New TField("A", "Nivel1_id"))
            Query.Selected(New TField("A", "Nivel2_id"))

            Query.From(New TFrom("Eco_Nivel3", "A", True))

            Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_Id))
            Query.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_Id))
            Query.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads only row 0 of _Data.Tables(0), so the query result has to
                    ' be the first table; Clear runs before the add for that reason.
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Call Record_Load()
                    Return (True)
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return (False)
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return (False)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Returns True without running a query and without changing _Cols or _Data. Filtered lookups
    ''' go through ListFiltro, which returns the records directly.
    ''' </summary>
    Public Overloads Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try

            Return (True)

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Always limits the rows to Param.Empresa, Param.Nivel1 and Param.Nivel2. TipoFiltro adds at
    ''' most one more condition: PorDescripcion gives a Parecido match on the name, PorCodigo gives
    ''' an exact id match, and any other value adds nothing. Rows come back sorted by name. No rows,
    ''' a failed Open or an exception all return Nothing, never an empty list.
    ''' </summary>
    Public Function ListFiltro(ByVal Param As ParamFilter) As List(Of TRegEcoNivel3)

        Try
            Dim objQuery1 As New TQuery(Me._Transaccion.Conexion)
            Dim Lista As New List(Of TRegEcoNivel3)

            '   - Campos del select.

            objQuery1.Selected(New TField("A", "Nivel3_id", "Id"))
            ' The aliases Id and Nombre are the keys used below to read each DataRow.
            objQuery1.Selected(New TField("A", "Nivel3_Nombre", "Nombre"))

            objQuery1.From(New TFrom("Eco_Nivel3", "A", True))

            objQuery1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            objQuery1.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
            objQuery1.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel2))

            If Param.TipoFiltro = TParam.PorDescripcion Then
                objQuery1.Where(New TField("A", "Nivel3_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.PorCodigo Then
                ' The code being searched for travels in Param.Nombre and is compared with the id
                ' column.
                objQuery1.Where(New TField("A", "Nivel3_id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If

            objQuery1.OrdenBy(New TField("A", "Nivel3_Nombre"), TipoOrden.Ascendente)

            If objQuery1.Open Then
                If (objQuery1.RowCount > 0) Then
                    For Each DR As DataRow In objQuery1.Data.Rows
                        Dim NR As New TRegEcoNivel3
                        ' Only Id and Nombre are copied. Emp_Id, Nivel1_Id and Nivel2_Id stay at
                        ' the TRegEcoNivel3 defaults even though they were filter values.
                        NR.Nivel3_Id = DR("Id")
                        NR.Nombre = DR("Nombre")
                        Lista.Add(NR)
                    Next
                Else
                    Lista = Nothing
                End If
            Else
                Lista = Nothing
            End If
            Return (Lista)

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Same query as ListFiltro with no text filter and no ORDER BY, so the order is whatever the
    ''' database returns. As there, zero rows give Nothing and not an empty list.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer, ByVal pNivel1_Id As Integer, ByVal pNivel2_Id As Integer) As List(Of TRegEcoNivel3)

        Try
            Dim objQuery1 As New TQuery(Me._Transaccion.Conexion)
            Dim ListaRes As New List(Of TRegEcoNivel3)

            '   - Campos del select.

            objQuery1.Selected(New TField("A", "Nivel3_id", "Id"))
            objQuery1.Selected(New TField("A", "Nivel3_Nombre", "Nombre"))

            objQuery1.From(New TFrom("Eco_Nivel3", "A", True))

            objQuery1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            objQuery1.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(pNivel1_Id))
            objQuery1.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(pNivel2_Id))

            If objQuery1.Open Then
                If (objQuery1.RowCount > 0) Then
                    For Each DR As DataRow In objQuery1.Data.Rows
                        Dim NR As New TRegEcoNivel3
                        NR.Nivel3_Id = DR("Id")
                        NR.Nombre = DR("Nombre")
                        ListaRes.Add(NR)
                    Next
                Else
                    ListaRes = Nothing
                End If
            Else
                ListaRes = Nothing
            End If
            Return (ListaRes)

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Upserts each record of pListaNivel3 under company pEmp_Id. It stops at the first failed
    ''' update or insert and returns False; records already written earlier in the loop are not
    ''' undone here. An empty list runs no statement and returns True. Example: with three records
    ''' where the second insert fails, the first is applied, the third is never tried, and the
    ''' result is False.
    ''' </summary>
    Public Function Nivel3_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaNivel3 As List(Of TRegNivel3)) As Boolean

        Try

            Dim objUpdate As New TUpdate(Me._Transaccion.Conexion)
            For Each RegNivel3 As TRegNivel3 In pListaNivel3

                ' One TUpdate is reused across iterations, so Clear has to run first or the SET
                ' and WHERE items from the previous record would pile up.
                objUpdate.Clear()
                objUpdate.Table = "Eco_Nivel3"

                objUpdate.SetValue("Nivel3_Nombre", New TValue(RegNivel3.Nombre))
                objUpdate.SetValue("Nivel3_Fec_Actualizacion", New TValue(Now))

                objUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                objUpdate.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(RegNivel3.Nivel3_id))
                objUpdate.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(RegNivel3.Nivel2_id))
                objUpdate.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(RegNivel3.Nivel1_id))

                'Si no se encuentra el registro, es necesario insertarlo
                If objUpdate.Execute Then
                    ' A successful update that touched zero rows means no row has this key yet, so
                    ' the record is inserted.
                    If (objUpdate.RowAfected = 0) Then
                        Dim objInsert As New TInsert(Me._Transaccion.Conexion)

                        objInsert.Table = "Eco_Nivel3"
                        objInsert.Into("Emp_Id", New TValue(pEmp_Id))
                        ' The incoming Nivel3_id is stored as is instead of going through
                        ' GetNext_Identity, so ids stay the same as in the source list.
                        objInsert.Into("Nivel3_id", New TValue(RegNivel3.Nivel3_id))
                        objInsert.Into("Nivel2_id", New TValue(RegNivel3.Nivel2_id))
                        objInsert.Into("Nivel1_id", New TValue(RegNivel3.Nivel1_id))
                        objInsert.Into("Nivel3_Nombre", New TValue(RegNivel3.Nombre))
                        objInsert.Into("Nivel3_Fec_Actualizacion", New TValue(Now))

                        If Not objInsert.Execute Then
                            Save_Msg(Me, objInsert.MSG_Error, "Insert")
                            _MsgError = objInsert.MSG_Error
                            Return (False)
                        End If

                    End If
                Else
                    Save_Msg(Me, objUpdate.MSG_Error, "Modify")
                    _MsgError = objUpdate.MSG_Error
                    Return (False)
                End If

            Next
            Return (True)

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try

    End Function


    ''' <summary>
    ''' Returns the Nivel3 rows whose parent Nivel1 (B) and Nivel2 (C) both have Estado "A". A zero
    ''' or negative pNivel1_Id drops both level filters, and pNivel2_Id is applied only when
    ''' pNivel1_Id is positive. Example: (5, 0, 7) returns every active-parent Nivel3 of company 5
    ''' and ignores the 7. Zero rows, a failed Open or an exception give Nothing.
    ''' </summary>
    Public Function ListaPorNivel(ByVal pEmp_Id As Integer, ByVal pNivel1_Id As Integer, ByVal pNivel2_Id As Integer) As List(Of TRegEcoNivel3)

        Try

            Dim Lista As New List(Of TRegEcoNivel3)

            '   - Objeto para tener la estruura adecuada.
            Dim objFrom_Join1 As New TJoin(TTipoJoin.Left, "Eco_Nivel1", "B", True)
            ' The Nivel1 join matches on company and Nivel1_id together, because ids are unique
            ' only within a company.
            objFrom_Join1.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            objFrom_Join1.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_id"))

            Dim objFrom_Join2 As New TJoin(TTipoJoin.Left, "Eco_Nivel2", "C", True)
            ' The Nivel2 join needs all three of company, Nivel1_id and Nivel2_id to find the
            ' parent row.
            objFrom_Join2.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            objFrom_Join2.Where(New TField("C", "Nivel1_id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_id"))
            objFrom_Join2.Where(New TField("C", "Nivel2_id"), OperadoresFiltros.Igual, New TField("A", "Nivel2_id"))

            '   - Creando el query con las tablas ya uniodas.
            Dim objQuery1 As New TQuery(Me._Transaccion.Conexion)

            '   - Campos del select.
            objQuery1.Selected(New TField("A", "Nivel3_id"))
            objQuery1.Selected(New TField("A", "Nivel3_Nombre"))
            objQuery1.Selected(New TField("A", "Nivel1_id"))
            objQuery1.Selected(New TField("A", "Nivel2_id"))

            objQuery1.From(New TFrom("Eco_Nivel3", "A", True))
            objQuery1.From(objFrom_Join1)
            objQuery1.From(objFrom_Join2)

            objQuery1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If pNivel1_Id > 0 Then
                objQuery1.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(pNivel1_Id))
                If pNivel2_Id > 0 Then
                    objQuery1.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(pNivel2_Id))
                End If
            End If


            ' These WHERE conditions test joined columns, which are NULL when no parent row
            ' exists. Such rows fail the comparison, so these left joins keep only Nivel3 rows
            ' that have both parents.
            objQuery1.Where(New TField("B", "Nivel1_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            objQuery1.Where(New TField("C", "Nivel2_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            If objQuery1.Open Then
                If (objQuery1.RowCount > 0) Then
                    For Each DR As DataRow In objQuery1.Data.Rows
                        Dim NR As New TRegEcoNivel3
                        ' No aliases were given in the select list, so rows are read by their
                        ' plain column names. Unlike the other list methods, Nivel1_Id and
                        ' Nivel2_Id are filled here too.
                        NR.Nivel3_Id = DR("Nivel3_id")
                        NR.Nombre = DR("Nivel3_Nombre")
                        NR.Nivel1_Id = DR("Nivel1_id")
                        NR.Nivel2_Id = DR("Nivel2_id")
                        Lista.Add(NR)
                    Next
                Else
                    Lista = Nothing
                End If
            Else
                Lista = Nothing
            End If
            Return (Lista)

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Returns the Nivel3 rows of the given company, Nivel1 and Nivel2 that have at least one
    ''' Eco_Sucursal with Suc_Activo = 1 and Suc_Eco_RecogerTienda = 1, sorted by name. Unlike the
    ''' other list methods, zero rows give an empty list; only a failed Open or an exception gives
    ''' Nothing.
    ''' </summary>
    Public Function Lista_Por_UbicacionRecogerTienda(ByVal pEmp_Id As Integer, ByVal pNivel1_Id As Integer, ByVal pNivel2_Id As Integer) As List(Of TRegEcoNivel3)

        Try
            Dim Lista As New List(Of TRegEcoNivel3)

            '   - Creando el query con las tablas ya uniodas.
            Dim objFrom_Join As New TJoin(TTipoJoin.Left, "Eco_Sucursal ", "B", True)
            With objFrom_Join
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                .Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_id"))
                .Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("A", "Nivel2_id"))
                .Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("A", "Nivel3_id"))
            End With
            Dim objQuery1 As New TQuery(Me._Transaccion.Conexion)
            ' A Nivel3 with several matching branches would appear once per branch through the
            ' join; Distinct keeps one row per id and name.
            objQuery1.Distinct = True
            objQuery1.Selected(New TField("A", "Nivel3_id", "Id"))
            objQuery1.Selected(New TField("A", "Nivel3_Nombre", "Nombre"))
            objQuery1.From(New TFrom("Eco_Nivel3", "A", True))
            objQuery1.From(objFrom_Join)
            objQuery1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            objQuery1.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(pNivel1_Id))
            objQuery1.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(pNivel2_Id))
            ' As in ListaPorNivel, testing B's columns in the WHERE clause drops Nivel3 rows that
            ' have no branch at all.
            objQuery1.Where(New TField("B", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))
            objQuery1.Where(New TField("B", "Suc_Eco_RecogerTienda"), OperadoresFiltros.Igual, New TValue(1))
            objQuery1.OrdenBy(New TField("A", "Nivel3_Nombre"), TipoOrden.Ascendente)
            If objQuery1.Open Then
                If (objQuery1.RowCount > 0) Then
                    For Each DR As DataRow In objQuery1.Data.Rows
                        Dim NR As New TRegEcoNivel3
                        NR.Nivel3_Id = DR("Id")
                        NR.Nombre = DR("Nombre")
                        Lista.Add(NR)
                    Next
                End If
            Else
                Lista = Nothing
            End If
            Return (Lista)

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (Nothing)
        End Try

    End Function

#Region "Funciones del manager"

    ''' <summary>
    ''' Copies row 0 of _Data.Tables(0) into _Cols, so the caller must have put at least one row
    ''' there (ListKey checks RowCount first). Initialize runs first so that no value from an
    ''' earlier record is left behind. A DBNull name becomes an empty string; the key columns are
    ''' assigned without a null check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim DR As DataRow = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = DR("Emp_id")
        _Cols.Nivel1_Id = DR("Nivel1_id")
        _Cols.Nivel2_Id = DR("Nivel2_id")
        _Cols.Nivel3_Id = DR("Nivel3_id")
        _Cols.Nombre = IIf(IsDBNull(DR("Nivel3_Nombre")) = False, DR("Nivel3_Nombre"), "")

        DR = Nothing
    End Sub
    ''' <summary>
    ''' Returns MAX(Nivel3_id) + 1 over all rows of _Cols.Emp_Id, so Emp_Id must be set before
    ''' calling. Example: existing ids 1, 4 and 9 give 10. A company with no rows makes MAX return
    ''' DBNull, which gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Obj As New TQuery(Me._Transaccion.Conexion)
        Obj.Selected(New TMax(New TField("A", "Nivel3_id"), "Maximo"))
        Obj.From(New TFrom("Eco_Nivel3", "A", True))
        Obj.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Obj.Open Then
            If IsDBNull(Obj.Data.Rows(0).Item("Maximo")) Then
                Return (1)

            Else
                Return (Obj.Data.Rows(0).Item("Maximo") + 1)

            End If
        Else
            ' A failed Open also returns 1 and records no error message.
            Return (1)
        End If
    End Function

#End Region


End Class
