' TEcoCasa maps the Eco_Casa table, keyed by Emp_Id and Casa_Id, onto one record buffer exposed as
' Col. Insert, Modify, Remove and ListKey take their key and values from Col; ListKey puts the
' matching row into the inherited data set, and Record_Load copies it back into Col. ListFiltro
' and Lista build separate lists of records and leave Col alone. Casa_InsertaLDCOM syncs a
' company's rows with an incoming list. Failures come back as False or Nothing, with the message
' kept in _MsgError and passed to Save_Msg; GetNext_Identity throws instead, and Insert catches
' it.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TEcoCasa
    Inherits TManagerTable
    ''' <summary>
    ''' Current record; its Emp_Id and Casa_Id are the key that Modify, Remove, ListKey and
    ''' GetNext_Identity use, and ListKey overwrites it with the loaded row.
    ''' </summary>
    Private _Cols As TRegEcoCasa
    ''' <summary>
    ''' Constructor de la clase
    ''' </summary>
    ''' <param name="pConexion">Conexion tipo Acceso_Generico</param>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Created here so Col has a record to fill as soon as the object exists.
        _Cols = New TRegEcoCasa
    End Sub
    ''' <summary>
    ''' Columnas de la tabla
    ''' </summary>
    Public Property Col As TRegEcoCasa
        Get
            Return _Cols
        End Get
        Set(value As TRegEcoCasa)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Insert simple
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim oInsert = New TInsert(_Transaccion.Conexion)
            ' The id is taken before the insert is built, as the largest Casa_Id for _Cols.Emp_Id
            ' plus one, so Emp_Id must already be set; with ids 1, 2 and 5 for that company the
            ' new id is 6. It stays in Col, so the caller can read it after a successful insert.
            Me._Cols.Casa_Id = Me.GetNext_Identity()
            oInsert.Table = "Eco_Casa"
            oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oInsert.Into("Casa_Id", New TValue(_Cols.Casa_Id))
            oInsert.Into("Casa_Nombre", New TValue(_Cols.Nombre))
            oInsert.Into("Casa_Estado", New TValue(_Cols.Estado))
            oInsert.Into("Casa_Fec_Actualizacion", New TValue(Now))
            ' A failed statement is logged and also kept in _MsgError, so the caller can read why
            ' Insert returned False.
            If oInsert.Execute Then
                Return True
            Else
                Call Save_Msg(Me, oInsert.MSG_Error, "Insert")
                _MsgError = oInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Also catches the exception GetNext_Identity throws when its query fails, so Insert
            ' still returns False instead of throwing.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Modificacion simple
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim oUpdate = New TUpdate(_Transaccion.Conexion)
            oUpdate.Table = "Eco_Casa"
            ' Only name, state and timestamp are written; Emp_Id and Casa_Id serve as the filter,
            ' so Modify cannot change a record's key.
            oUpdate.SetValue("Casa_Nombre", New TValue(_Cols.Nombre))
            oUpdate.SetValue("Casa_Estado", New TValue(_Cols.Estado))
            oUpdate.SetValue("Casa_Fec_Actualizacion", New TValue(Now))
            oUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            oUpdate.Where(New TField("Casa_Id"), OperadoresFiltros.igual, New TValue(_Cols.Casa_Id))
            ' Success depends only on Execute; the affected row count is not checked here, so a
            ' key that matches nothing still returns True.
            If oUpdate.Execute Then
                Return True
            Else
                Call Save_Msg(Me, oUpdate.MSG_Error, "Modify")
                _MsgError = oUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Borrar simple
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Deletes by the same Emp_Id and Casa_Id pair that Modify uses.
            Dim oDelete = New TDelete(_Transaccion.Conexion)
            oDelete.Table = "Eco_Casa"
            oDelete.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            oDelete.Where(New TField("Casa_Id"), OperadoresFiltros.igual, New TValue(_Cols.Casa_Id))
            If oDelete.Execute Then
                Return True
            Else
                Call Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Select simple
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim oQuery As TQuery = New TQuery(_Transaccion.Conexion)
            ' Selects exactly the four columns Record_Load reads; the update timestamp is not
            ' loaded.
            oQuery.Selected(New TField("A", "Emp_Id"))
            oQuery.Selected(New TField("A", "Casa_Id"))
            oQuery.Selected(New TField("A", "Casa_Nombre"))
            oQuery.Selected(New TField("A", "Casa_Estado"))
            oQuery.From(New TFrom("Eco_Casa", "A"))
            oQuery.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("Casa_Id"), OperadoresFiltros.igual, New TValue(_Cols.Casa_Id))
            If oQuery.Open() Then
                ' A query that runs but finds no row returns False with _Eof set to True and Col
                ' reset. A query error returns False without touching _Eof, so callers can tell
                ' the two cases apart.
                If oQuery.RowCount > 0 Then
                    _Eof = False
                    ' Clearing before adding the result keeps Record_Load reading this query's
                    ' table as Tables(0).
                    Me.Clear()
                    Me._Data.Tables.Add(oQuery.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, oQuery.MSG_Error, "ListKey")
                _MsgError = oQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function ListFiltro(Param As ParamFilter) As List(Of TRegEcoCasa)
        Try
            Dim oQuery As TQuery = New TQuery(_Transaccion.Conexion)
            Dim ListaRegistro As New List(Of TRegEcoCasa)
            ' The aliases Id and Nombre are the column names the loop below reads from each row.
            oQuery.Selected(New TField("A", "Casa_Id", "Id"))
            oQuery.Selected(New TField("A", "Casa_Nombre", "Nombre"))
            oQuery.From(New TFrom("Eco_Casa", "A"))
            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
            ' TipoFiltro chooses the extra condition. Nombre does a Parecido match on the name. Id
            ' compares Casa_Id with Param.Nombre. Any other value filters by company alone.
            If Param.TipoFiltro = TParam.Nombre Then
                oQuery.Where(New TField("A", "Casa_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                oQuery.Where(New TField("A", "Casa_Id"), OperadoresFiltros.igual, New TValue(Param.Nombre))
            End If
            oQuery.OrdenBy(New TField("A", "Casa_Nombre"))
            If oQuery.Open Then
                ' Both zero rows and a failed query return Nothing rather than an empty list, so
                ' callers must check for Nothing.
                If oQuery.RowCount > 0 Then
                    For Each oRow As Data.DataRow In oQuery.Data.Rows
                        Dim oReg As New TRegEcoCasa
                        ' Only id and name are filled; Emp_Id and Estado keep whatever a new
                        ' TRegEcoCasa starts with.
                        oReg.Casa_Id = oRow("Id")
                        oReg.Nombre = oRow("Nombre")
                        ListaRegistro.Add(oReg)
                    Next
                Else
                    ListaRegistro = Nothing
                End If
            Else
                ListaRegistro = Nothing
            End If
            Return ListaRegistro
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function Lista(pEmp_Id As Integer) As List(Of TRegEcoCasa)
        Try
            Dim oQuery As TQuery = New TQuery(_Transaccion.Conexion)
            Dim ListaRegistro As New List(Of TRegEcoCasa)
            oQuery.Selected(New TField("A", "Casa_Id", "Id"))
            oQuery.Selected(New TField("A", "Casa_Nombre", "Nombre"))
            oQuery.From(New TFrom("Eco_Casa", "A"))
            ' Filters only by company, with no state condition or ordering, so inactive rows are
            ' included too.
            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
            ' Unlike ListFiltro, zero rows gives an empty list; only a failed Open gives Nothing,
            ' and that case is not logged.
            If oQuery.Open Then
                For Each oRow As Data.DataRow In oQuery.Data.Rows
                    Dim oReg As New TRegEcoCasa
                    oReg.Casa_Id = oRow("Id")
                    oReg.Nombre = oRow("Nombre")
                    ListaRegistro.Add(oReg)
                Next
            Else
                ListaRegistro = Nothing
            End If
            Return ListaRegistro
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Syncs a company's Eco_Casa rows with pListaCasa: every row ends up inactive unless it
    ''' appears in the list, and listed ids are updated or inserted as active.
    ''' </summary>
    Public Function Casa_InsertaLDCOM(pEmp_Id As Integer, pListaCasa As List(Of TRegCasa)) As Boolean
        Try
            ' One TUpdate is reused for every statement; each use starts with Clear so earlier SET
            ' and WHERE clauses do not carry over.
            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
            oUpdate.Clear()
            ' First pass: every "A" row of the company becomes "I". For example, with active ids
            ' 1, 2 and 3 and a list holding 2 and 4, ids 1 and 3 stay "I", 2 is set back to "A"
            ' and 4 is inserted.
            oUpdate.SetValue("Casa_Estado", New TValue("I"))
            oUpdate.Table = "Eco_Casa"
            oUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
            oUpdate.Where(New TField("Casa_Estado"), OperadoresFiltros.igual, New TValue("A"))
            If Not oUpdate.Execute Then
                Call Save_Msg(Me, oUpdate.MSG_Error, "Casa_InsertaLDCOM")
                _MsgError = oUpdate.MSG_Error
                Return False
            End If
            For Each oReg As TRegCasa In pListaCasa
                oUpdate.Clear()
                oUpdate.Table = "Eco_Casa"
                oUpdate.SetValue("Casa_Nombre", New TValue(oReg.Nombre))
                oUpdate.SetValue("Casa_Estado", New TValue("A"))

                oUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
                oUpdate.Where(New TField("Casa_Id"), OperadoresFiltros.igual, New TValue(oReg.Casa_Id))

                If oUpdate.Execute Then
                    ' Zero affected rows means no row exists for this key, so it is inserted.
                    ' Neither this insert nor the update sets Casa_Fec_Actualizacion.
                    If oUpdate.RowAfected = 0 Then
                        Dim oInsert As New TInsert(_Transaccion.Conexion)
                        oInsert.Table = "Eco_Casa"
                        oInsert.Into("Emp_Id", New TValue(pEmp_Id))
                        oInsert.Into("Casa_Id", New TValue(oReg.Casa_Id))
                        oInsert.Into("Casa_Nombre", New TValue(oReg.Nombre))
                        oInsert.Into("Casa_Estado", New TValue("A"))
                        ' The first failing row returns False, and later entries in the list are
                        ' not processed.
                        If Not oInsert.Execute Then
                            Call Save_Msg(Me, oInsert.MSG_Error, "Insert")
                            _MsgError = oInsert.MSG_Error
                            Return False
                        End If
                    End If
                Else
                    Call Save_Msg(Me, oUpdate.MSG_Error, "Modify")
                    _MsgError = oUpdate.MSG_Error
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
    ''' Carga los datos de la tabla
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first so that fields not read from the row are reset. Rows(0) must
        ' exist; ListKey checks RowCount before calling this.
        Me._Cols.Initialize()
        Dim rowTable As DataRow
        rowTable = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CInt(rowTable("Emp_Id"))
        _Cols.Casa_Id = CInt(rowTable("Casa_Id"))
        _Cols.Estado = CStr(rowTable("Casa_Estado"))
        ' A null name becomes an empty string; the other three columns are converted directly.
        _Cols.Nombre = CStr(IIf(Not IsDBNull(rowTable("Casa_Nombre")), rowTable("Casa_Nombre"), ""))
        rowTable = Nothing
    End Sub
    ''' <summary>
    ''' Devuelve el siguiente ID para insertar de una tabla
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim oQuery As TQuery = New TQuery(_Transaccion.Conexion)
        ' MAX is taken per company, so each Emp_Id has its own run of Casa_Id values.
        oQuery.Selected(New TMax(New TField("A", "Casa_Id"), "Maximo"))
        oQuery.From(New TFrom("Eco_Casa", "A"))
        oQuery.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
        If oQuery.Open Then
            ' With no rows for the company, MAX is null and numbering starts at 1.
            If IsDBNull(oQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return oQuery.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Throws instead of returning a flag; Insert's Catch turns this into False and
            ' _MsgError.
            Throw New Exception(oQuery.MSG_Error)
        End If
    End Function
End Class
