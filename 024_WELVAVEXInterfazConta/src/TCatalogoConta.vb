' Reads and writes an accounting chart of accounts and a list of entry types, kept in two
' databases: the Catalogo and Tipo_Asientos tables through the inherited _Transaccion, and every
' SAP_ table through a second connection. Callers fill the record in Col, then call an insert,
' modify, remove or lookup method. Each method returns True or False and leaves its reason in
' _MsgError and Save_Msg. List methods put their result in _Data and reset Col. Key lookups load
' the first row back into Col through Record_Load or Record_Load_Tipos. The two bulk methods stage
' a DataSet in a uniquely named work table, validate it, then copy it across.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports System.Text


Public Class TCatalogoConta
    Inherits TManagerTable

#Region " Core de la clase "

    ''' <summary>
    ''' The current record. Callers set its members before Insert, Modify, Remove and the key
    ''' lookups, and those methods read their filter and column values from it. List methods reset
    ''' it with Initialize, and key lookups overwrite it from the first row returned.
    ''' </summary>
    Private _Cols As TRegCatalogoConta
    ''' <summary>
    ''' Second transaction, built from the constructor's second connection. Every query on
    ''' SAP_Catalogo and SAP_TipoAsiento goes through it, as do the bulk loads, which also take its
    ''' connection string to open their own SqlConnection objects.
    ''' </summary>
    Private _TransaccionLDCOM As TTransaction
    ''' <summary>
    '''  Constructor que crea tambien la transaccion para ser usada en toda la tabla
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pConexion As Acceso_Generico, pConexionLDCOM As Acceso_Generico)
        MyBase.New(pConexion)
        ' The base class receives only pConexion, so this field is the only link to the second
        ' database. It must exist before any SAP_ method runs.
        _TransaccionLDCOM = New TTransaction(pConexionLDCOM)
        _Cols = New TRegCatalogoConta
    End Sub

    ''' <summary>
    ''' The setter replaces the whole record object. A caller that keeps a reference to the old one
    ''' will no longer see what later lookups load.
    ''' </summary>
    Public Property Col() As TRegCatalogoConta
        Get
            Return _Cols
        End Get
        Set(value As TRegCatalogoConta)
            _Cols = value
        End Set
    End Property

#End Region

#Region "CRUD"


    ''' <summary>
    ''' Writes every member of Col except ID into Catalogo. Col.Actualizacion goes into the
    ''' Fecha_Actualizacion column. A False return comes either from the builder's own error or from
    ''' a caught exception, and both leave the text in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim lInsert As New TInsert(_Transaccion.Conexion)
            lInsert.Table = "Catalogo"
            lInsert.Into("Empresa", New TValue(_Cols.Empresa))
            lInsert.Into("Cuenta", New TValue(_Cols.Cuenta))
            lInsert.Into("Nombre", New TValue(_Cols.Nombre))
            lInsert.Into("Padres", New TValue(_Cols.Padres))
            lInsert.Into("Tipo", New TValue(_Cols.Tipo))
            lInsert.Into("Nivel", New TValue(_Cols.Nivel))
            lInsert.Into("Estado", New TValue(_Cols.Estado))
            lInsert.Into("Fecha_Actualizacion", New TValue(_Cols.Actualizacion))
            If lInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, lInsert.MSG_Error, "Insert")
                _MsgError = lInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rewrites all eight data columns, Empresa included, of the row whose ID equals Col.ID. Col
    ''' must therefore hold the full record, usually loaded by ListKey, or the missing members
    ''' overwrite stored values.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim lModify As New TUpdate(_Transaccion.Conexion)
            lModify.Table = "Catalogo"
            lModify.SetValue("Empresa", New TValue(_Cols.Empresa))
            lModify.SetValue("Cuenta", New TValue(_Cols.Cuenta))
            lModify.SetValue("Nombre", New TValue(_Cols.Nombre))
            lModify.SetValue("Padres", New TValue(_Cols.Padres))
            lModify.SetValue("Tipo", New TValue(_Cols.Tipo))
            lModify.SetValue("Nivel", New TValue(_Cols.Nivel))
            lModify.SetValue("Estado", New TValue(_Cols.Estado))
            lModify.SetValue("Fecha_Actualizacion", New TValue(_Cols.Actualizacion))
            ' ID is the only key, so changing Empresa or Cuenta here moves the row instead of
            ' creating a new one.
            lModify.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(_Cols.ID))
            If lModify.Execute Then
                Return True
            Else
                Save_Msg(Me, lModify.MSG_Error, "Modify")
                _MsgError = lModify.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Col.ID alone. No other member of Col is read.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim lEliminar As New TDelete(_Transaccion.Conexion)
            lEliminar.Table = "Catalogo"
            lEliminar.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(_Cols.ID))
            If lEliminar.Execute Then
                Return True
            Else
                Save_Msg(Me, lEliminar.MSG_Error, "Delete")
                _MsgError = lEliminar.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one Catalogo row by Col.ID and, when found, makes it the current record. The call
    ''' needs the Clear, then Tables.Add, then Record_Load order below, because Record_Load reads
    ''' Tables(0).Rows(0).
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim lQueyr As New TQuery(_Transaccion.Conexion)
            lQueyr.Selected(New TField("A", "Empresa"))
            lQueyr.Selected(New TField("A", "ID"))
            lQueyr.Selected(New TField("A", "Cuenta"))
            lQueyr.Selected(New TField("A", "Nombre"))
            lQueyr.Selected(New TField("A", "Padres"))
            lQueyr.Selected(New TField("A", "Tipo"))
            lQueyr.Selected(New TField("A", "Nivel"))
            lQueyr.Selected(New TField("A", "Estado"))
            lQueyr.Selected(New TField("A", "Fecha_Actualizacion"))
            lQueyr.From(New TFrom("Catalogo", "A", True))
            lQueyr.Where(New TField("A", "ID"), OperadoresFiltros.Igual, New TValue(_Cols.ID))
            If lQueyr.Open Then
                ' With zero rows, _Data is left as it was and Col is reset, so callers should test
                ' the return value or _Eof rather than read _Data.
                If lQueyr.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(lQueyr.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Save_Msg(Me, lQueyr.MSG_Error, "ListKey")
                _MsgError = lQueyr.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function


#End Region

#Region "Recuperacion"

    ''' <summary>
    ''' Loads the whole Catalogo table, with no WHERE clause, into _Data. An empty result still
    ''' returns True, with _Eof set to True. Col is reset afterwards, so no row is current after a
    ''' list.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim lQuery As New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "Empresa"))
            lQuery.Selected(New TField("A", "ID"))
            lQuery.Selected(New TField("A", "Cuenta"))
            lQuery.Selected(New TField("A", "Nombre"))
            lQuery.Selected(New TField("A", "Padres"))
            lQuery.Selected(New TField("A", "Tipo"))
            lQuery.Selected(New TField("A", "Nivel"))
            lQuery.Selected(New TField("A", "Estado"))
            lQuery.Selected(New TField("A", "Fecha_Actualizacion"))
            lQuery.From(New TFrom("Catalogo", "A", True))
            If lQuery.Open Then
                ' _Eof is worked out before Clear so that it reflects this result, for example 0
                ' rows gives True and 5 rows gives False.
                _Eof = (lQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(lQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, lQuery.MSG_Error, "List")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists one company's accounts with a numeric parent key, ordered by Cuenta and then Nivel.
    ''' The filter compares the Empresa column with Param.Cadena, so callers must put the company
    ''' value in Cadena.
    ''' </summary>
    Public Function List_Niveles(ByVal Param As ParamFilter) As Boolean
        Try
            Dim lQuery As New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "ID"))
            lQuery.Selected(New TField("A", "Cuenta"))
            lQuery.Selected(New TField("A", "Nombre"))
            lQuery.Selected(New TField("A", "Nivel"))
            ' SUBSTRING from LEN-5 for 6 characters keeps the last six characters of Padres and
            ' casts them to int. For example, "000001000023" has length 12, so it starts at 7 and
            ' gives "000023", which is 23. If those six characters are not numeric, the cast fails
            ' and Open returns False.
            lQuery.Selected(New TField("", "CAST(SUBSTRING(Padres,LEN(padres) - 5,6) as int)", "Padre"))
            lQuery.From(New TFrom("Catalogo", "A", True))
            lQuery.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            lQuery.OrdenBy(New TField("A", "Cuenta"), TipoOrden.Ascendente)
            lQuery.OrdenBy(New TField("A", "Nivel"), TipoOrden.Ascendente)
            If lQuery.Open Then
                _Eof = (lQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(lQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, lQuery.MSG_Error, "List_Niveles")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists active (Estado 1) SAP accounts for one company and chain. Sorting by Nivel first puts
    ''' each parent before its children, because both Insert_SAP and the bulk load set a child's
    ''' Nivel to its parent's plus one.
    ''' </summary>
    Public Function List_NivelesSAP(ByVal Param As ParamFilter) As Boolean
        Try
            Dim lQuery As New TQuery(_TransaccionLDCOM.Conexion)
            lQuery.Selected(New TField("A", "Cuenta"))
            lQuery.Selected(New TField("A", "Nombre"))
            lQuery.Selected(New TField("A", "Nivel"))
            ' The third TField argument renames Padres to Padre, matching the column name
            ' List_Niveles produces. Consumers can then read either list the same way.
            lQuery.Selected(New TField("A", "Padres", "Padre"))
            lQuery.Selected(New TField("A", "ID"))
            lQuery.From(New TFrom("SAP_Catalogo", "A", True))
            lQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            lQuery.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            lQuery.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(1))
            lQuery.OrdenBy(New TField("A", "Nivel"), TipoOrden.Ascendente)
            lQuery.OrdenBy(New TField("A", "Cuenta"), TipoOrden.Ascendente)
            If lQuery.Open Then
                _Eof = (lQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(lQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, lQuery.MSG_Error, "List_Niveles")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the Catalogo account in Col.Cuenta for Col.Empresa. It loads it into Col only when
    ''' EsHoja reports a single row matching the account prefix, that is, an account with no
    ''' sub-accounts.
    ''' </summary>
    Public Function ListKey_Cuenta() As Boolean
        Try
            Dim lQueyr As New TQuery(_Transaccion.Conexion)
            lQueyr.Selected(New TField("A", "Empresa"))
            lQueyr.Selected(New TField("A", "ID"))
            lQueyr.Selected(New TField("A", "Cuenta"))
            lQueyr.Selected(New TField("A", "Nombre"))
            lQueyr.Selected(New TField("A", "Padres"))
            lQueyr.Selected(New TField("A", "Tipo"))
            lQueyr.Selected(New TField("A", "Nivel"))
            lQueyr.Selected(New TField("A", "Estado"))
            lQueyr.Selected(New TField("A", "Fecha_Actualizacion"))
            lQueyr.From(New TFrom("Catalogo", "A", True))
            ' Parecido with a TConjunto gives a pattern match, not equality. The result can
            ' therefore include other accounts beginning with the same code, and EsHoja counts
            ' those.
            lQueyr.Where(New TField("A", "Cuenta"), OperadoresFiltros.Parecido, New TConjunto(_Cols.Cuenta))
            lQueyr.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            If lQueyr.Open Then
                If lQueyr.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' EsHoja runs on the raw query result before it is added to _Data, so a
                    ' rejected account never becomes the current record.
                    If EsHoja(lQueyr.Data) Then
                        _Data.Tables.Add(lQueyr.Data)
                        Record_Load()
                        Return True
                    Else
                        ' A non-leaf account returns False after Clear, with _Eof False and
                        ' _MsgError untouched. Callers can tell this case apart from "No hay
                        ' datos" only by _MsgError.
                        Return False
                    End If
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, lQueyr.MSG_Error, "ListKey_Cuenta")
                _MsgError = lQueyr.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same leaf check as ListKey_CuentaSAP's Catalogo counterpart, but against active SAP_Catalogo
    ''' rows filtered by Col.Empresa, Col.Cadena and the Cuenta pattern. Its select list gives
    ''' exactly the column names Record_Load reads, so Record_Load can fill Col from it.
    ''' </summary>
    Public Function ListKey_CuentaSAP() As Boolean
        Try
            Dim lQueyr As New TQuery(_TransaccionLDCOM.Conexion)
            ' Empresa, Tipo and Estado are fixed values, and Fecha_Actualizacion comes from
            ' TGetDate, not from table columns. After Record_Load, those members of Col hold the
            ' selected values instead of the ones set before the call.
            lQueyr.Selected(New TValue("1", "Empresa"))
            lQueyr.Selected(New TField("A", "ID"))
            lQueyr.Selected(New TField("A", "Cuenta"))
            lQueyr.Selected(New TField("A", "Nombre"))
            lQueyr.Selected(New TField("", "Padres"))
            lQueyr.Selected(New TValue("1", "Tipo"))
            lQueyr.Selected(New TField("A", "Nivel"))
            lQueyr.Selected(New TValue("1", "Estado"))
            lQueyr.Selected(New TGetDate("Fecha_Actualizacion"))
            lQueyr.From(New TFrom("SAP_Catalogo", "A", True))
            lQueyr.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            lQueyr.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena))
            lQueyr.Where(New TField("A", "Cuenta"), OperadoresFiltros.Parecido, New TConjunto(_Cols.Cuenta))
            lQueyr.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(1))
            If lQueyr.Open Then
                If lQueyr.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    If EsHoja(lQueyr.Data) Then
                        _Data.Tables.Add(lQueyr.Data)
                        Record_Load()
                        Return True
                    Else
                        Return False
                    End If
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, lQueyr.MSG_Error, "ListKey_Cuenta")
                _MsgError = lQueyr.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Nivel of the SAP_Catalogo row whose Cuenta equals Col.Padres, within Col.Empresa
    ''' and Col.Cadena. If there is no such row it returns 1, and on a failed query or exception it
    ''' returns 0 and sets _MsgError.
    ''' </summary>
    Public Function ListKey_CuentaSAP_Nivel() As Long
        Try
            Dim lQueyr As New TQuery(_TransaccionLDCOM.Conexion)
            lQueyr.Selected(New TField("A", "Nivel"))
            lQueyr.From(New TFrom("SAP_Catalogo", "A", True))
            lQueyr.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            lQueyr.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena))
            ' Col.Padres holds an account code here, not an ID. This lookup must run before
            ' Insert_SAP replaces Padres with the parent's ID.
            lQueyr.Where(New TField("A", "Cuenta"), OperadoresFiltros.Igual, New TValue(_Cols.Padres))
            If lQueyr.Open Then
                If lQueyr.RowCount > 0 Then
                    ' The Item is an Object and is converted to Long on return. If the stored
                    ' Nivel is NULL, the conversion throws and the Catch returns 0.
                    Return lQueyr.Data.Rows(0).Item("Nivel")
                Else
                    Return 1
                End If
            Else
                Save_Msg(Me, lQueyr.MSG_Error, "ListKey_CuentaSAP_Nivel")
                _MsgError = lQueyr.MSG_Error
                Return 0
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the SAP_Catalogo row whose Cuenta equals Col.Padres. It returns an empty
    ''' string both when no row matches and on failure, so callers must clear _MsgError first and
    ''' check it afterwards to tell the two apart.
    ''' </summary>
    Public Function ListKey_CuentaSAP_Padres() As String
        Try
            Dim lQueyr As New TQuery(_TransaccionLDCOM.Conexion)
            lQueyr.Selected(New TField("A", "ID"))
            lQueyr.From(New TFrom("SAP_Catalogo", "A", True))
            lQueyr.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            lQueyr.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena))
            lQueyr.Where(New TField("A", "Cuenta"), OperadoresFiltros.Igual, New TValue(_Cols.Padres))
            If lQueyr.Open Then
                If lQueyr.RowCount > 0 Then
                    Return lQueyr.Data.Rows(0).Item("ID")
                Else
                    Return ""
                End If
            Else
                Save_Msg(Me, lQueyr.MSG_Error, "ListKey_CuentaSAP_Padres")
                _MsgError = lQueyr.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Adds one SAP_Catalogo account. When Col.Padres names a parent account, Nivel and Padres are
    ''' worked out from that parent. The ID is then the next numeric ID for the company and chain.
    ''' </summary>
    Public Function Insert_SAP() As Boolean
        Try
            Dim lInsert As New TInsert(_TransaccionLDCOM.Conexion)
            ' With Padres empty, no parent lookup runs and Nivel is inserted with whatever value
            ' Col already holds.
            If _Cols.Padres <> "" Then
                ' This line must run before the next one. Both look up the parent by _Cols.Padres,
                ' and the next line replaces that account code with the parent's ID. A parent
                ' found at level 2 gives 3, a parent not found gives 1 + 1 = 2, and a failed query
                ' ends the insert with False.
                _MsgError = ""
                _Cols.Nivel = ListKey_CuentaSAP_Nivel() + 1
                If _MsgError <> "" Then Return False
                ' This is an empty string when the parent is missing.
                _Cols.Padres = ListKey_CuentaSAP_Padres()
                If _MsgError <> "" Then Return False
            End If
            lInsert.Table = "SAP_Catalogo"
            ' GetNext_IdentitySAP throws when its query fails. The Catch below then returns False
            ' with that message, and nothing is inserted. Col.ID keeps the new value, so the
            ' caller can read it after a True return.
            _Cols.ID = GetNext_IdentitySAP()
            lInsert.Into("Emp_Id", New TValue(_Cols.Empresa))
            lInsert.Into("ID", New TValue(_Cols.ID))
            lInsert.Into("Cadena_id", New TValue(_Cols.Cadena))
            lInsert.Into("Cuenta", New TValue(_Cols.Cuenta))
            lInsert.Into("Nombre", New TValue(_Cols.Nombre))
            lInsert.Into("Padres", New TValue(_Cols.Padres))
            lInsert.Into("Nivel", New TValue(_Cols.Nivel))
            If lInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, lInsert.MSG_Error, "Insert")
                _MsgError = lInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Bulk-loads accounts from the first table of pDsCuentas. The data is staged in a new table,
    ''' and the method checks three things: no duplicate Cuenta in the file, no Cuenta already in
    ''' SAP_Catalogo, and every Padre other than "0" present in the file or the catalogue. It then
    ''' inserts level by level so that parents get IDs before their children. Any failure drops the
    ''' work table and returns False with _MsgError set.
    ''' </summary>
    Public Function Insert_SAP_Masivo(pDsCuentas As DataSet) As Boolean
        Dim lresult As Boolean
        Dim strGuid As String
        strGuid = System.Guid.NewGuid.ToString
        Dim TempTable As String   ' Aqui almacenamos el nombre de la tabla
        Dim TempIndex As String
        ' Each call gets its own table name, for example "Temp_Cuentas" followed by the first
        ' eight GUID characters. Each step below opens a new SqlConnection, so this is a regular
        ' table rather than a session #table, which would vanish when its connection closed.
        TempTable = "Temp_Cuentas" + Mid(strGuid, 1, 8)
        TempIndex = "Temp_Cuentas" + Mid(strGuid, 1, 8)
        Try
            'Primero creamos la tabla temporal 
            Using connection As New SqlClient.SqlConnection(_TransaccionLDCOM.Conexion.StringDeConexion)
                Try
                    Dim SBTemp As New StringBuilder("")
                    ' CREATE TABLE and CREATE INDEX go in one batch. Padre holds the parent's
                    ' account code from the file, and Padre_Id is filled later with the parent's
                    ' catalogue ID.
                    SBTemp.Append("Create Table " & TempTable & " (")
                    SBTemp.Append("Emp_Id varchar(3),")
                    SBTemp.Append("Cadena_Id varchar(3),")
                    SBTemp.Append("ID nvarchar(60),")
                    SBTemp.Append("Cuenta nvarchar(840),")
                    SBTemp.Append("Nombre nvarchar(400),")
                    SBTemp.Append("Padre nvarchar(60),")
                    SBTemp.Append("Padre_Id nvarchar(30))")
                    SBTemp.Append("Create NonClustered Index " & TempIndex & " On " & TempTable & " (Emp_Id, Cadena_Id,Cuenta) ")
                    Dim sqlCommand As New SqlClient.SqlCommand(SBTemp.ToString, connection)
                    sqlCommand.Connection.Open()
                    sqlCommand.ExecuteNonQuery()
                Catch ex As Exception

                    Throw New Exception(ex.Message)
                End Try
            End Using
            ' Ahora procedemos a cargar la tabla temporal, para ello vamos a usar bulk copy
            Using bulkCopy As New SqlClient.SqlBulkCopy(_TransaccionLDCOM.Conexion.StringDeConexion)
                bulkCopy.DestinationTableName = TempTable
                bulkCopy.BulkCopyTimeout = 30
                Try
                    bulkCopy.WriteToServer(pDsCuentas.Tables(0))
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
            'Necesitamos adicionar columna secuencia llamda consecutivo
            Dim SbC As New StringBuilder("")
            ' Adding an identity column to a filled table numbers the existing rows. Consecutivo
            ' later drives ROW_NUMBER when the final IDs are handed out.
            SbC.Append("Alter Table " & TempTable & " add Consecutivo bigint identity(1,1) ")
            Using connection As New SqlClient.SqlConnection(_TransaccionLDCOM.Conexion.StringDeConexion)
                Dim sqlCommand2 As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & TempTable & "') Begin " & SbC.ToString & "  End", connection)
                sqlCommand2.Connection.Open()
                sqlCommand2.ExecuteNonQuery()
            End Using
            ' Necesitamos adicionar columna nivel 
            Dim SbN As New StringBuilder("")
            ' NOT NULL with a default fills every loaded row with 1, the level of a root account.
            ' Rows with a parent are raised later.
            SbN.Append("Alter Table " & TempTable & " add Nivel smallint not null default(1) ")
            Using connection As New SqlClient.SqlConnection(_TransaccionLDCOM.Conexion.StringDeConexion)
                Dim sqlCommand2 As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & TempTable & "') Begin " & SbN.ToString & "  End", connection)
                sqlCommand2.Connection.Open()
                sqlCommand2.ExecuteNonQuery()
            End Using
            ' Comenzamos validando que no vengan duplicados dentro del archivo 
            Dim lQueyr As New TQuery(_TransaccionLDCOM.Conexion)
            lQueyr.Selected(New TField("A", "Emp_Id"))
            lQueyr.Selected(New TField("A", "Cadena_Id"))
            lQueyr.Selected(New TField("A", "Cuenta"))
            lQueyr.From(New TFrom(TempTable, "A", True))
            lQueyr.GroupBy("A", "Emp_Id")
            lQueyr.GroupBy("A", "Cadena_Id")
            ' HAVING is appended to the last GROUP BY column because the builder has no separate
            ' clause for it. Any Emp_Id, Cadena_Id and Cuenta group with more than one row fails
            ' the load.
            lQueyr.GroupBy("A", "Cuenta Having count(1) > 1")
            If Not lQueyr.Open Then
                Throw New Exception(lQueyr.MSG_Error)
            Else
                If lQueyr.RowCount > 0 Then
                    Throw New Exception("No se permiten duplicados en el archivo.")
                Else
                    lQueyr = Nothing
                    ' Ahora validaremos que no vengan cuentas ya existentes en el Catalogo 
                    lQueyr = New TQuery(_TransaccionLDCOM.Conexion)
                    lQueyr.Selected(New TField("A", "Emp_Id"))
                    lQueyr.Selected(New TField("A", "Cadena_Id"))
                    lQueyr.Selected(New TField("A", "Cuenta"))
                    lQueyr.From(New TFrom(TempTable, "A", True))
                    lQueyr.From(New TFrom("SAP_Catalogo", "B", True))
                    lQueyr.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                    lQueyr.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))
                    lQueyr.Where(New TField("A", "Cuenta"), OperadoresFiltros.Igual, New TField("B", "Cuenta"))
                    If Not lQueyr.Open Then
                        Throw New Exception(lQueyr.MSG_Error)
                    Else
                        If lQueyr.RowCount > 0 Then
                            Throw New Exception("Ya existen en el Catálogo Contable, cuentas indicadas en el archivo.")
                        Else
                            lQueyr = Nothing
                            ' Ahora validaremos que hayan padres en el catalogo o en el archivo 
                            lQueyr = New TQuery(_TransaccionLDCOM.Conexion)
                            lQueyr.Selected(New TField("A", "Emp_Id"))
                            lQueyr.Selected(New TField("A", "Cadena_Id"))
                            lQueyr.Selected(New TField("A", "Cuenta"))
                            lQueyr.From(New TFrom(TempTable, "A", True))
                            ' Company and chain come from the first row only, so these checks
                            ' assume every row shares them. An empty table makes Rows(0) throw,
                            ' and the Catch then drops the work table and returns False.
                            lQueyr.Where(New TField("", "CASE WHEN A.Padre IN (Select Cuenta From " & TempTable & " with(Nolock) Where Emp_Id = " & CLng(pDsCuentas.Tables(0).Rows(0).Item("Emp_Id")) & " And Cadena_Id = " & CLng(pDsCuentas.Tables(0).Rows(0).Item("Cadena_Id")) & ") THEN 1 ELSE 0 END"), OperadoresFiltros.Igual, New TValue(0))
                            lQueyr.Where(New TField("", "CASE WHEN A.Padre IN (Select Cuenta From SAP_Catalogo with(Nolock) Where Emp_Id = " & CLng(pDsCuentas.Tables(0).Rows(0).Item("Emp_Id")) & " And Cadena_Id = " & CLng(pDsCuentas.Tables(0).Rows(0).Item("Cadena_Id")) & ") THEN 1 ELSE 0 END"), OperadoresFiltros.Igual, New TValue(0))
                            ' A row is reported only when all three conditions hold. For example,
                            ' Padre "1105" fails when "1105" is in neither the file's Cuenta list
                            ' nor SAP_Catalogo, while Padre "0" always passes.
                            lQueyr.Where(New TField("A", "Padre"), OperadoresFiltros.Diferente, New TValue("0"))
                            If Not lQueyr.Open Then
                                Throw New Exception(lQueyr.MSG_Error)
                            Else
                                If lQueyr.RowCount > 0 Then
                                    Throw New Exception("Se indicaron padres en el archivo que no existen en el Catálogo Contable ni en el propio archivo.")
                                Else
                                    ' Ahora procedemos a marcar todas las cuentas que tengan padres como del nivel 2 
                                    lQueyr = Nothing
                                    Dim lUpdate As New TUpdate(_TransaccionLDCOM.Conexion)
                                    lUpdate.Table = TempTable
                                    ' Every row with a parent becomes level 2 here; the insert
                                    ' loop then sets it to its parent's level plus one.
                                    lUpdate.SetValue("Nivel", New TValue(2))
                                    lUpdate.Where(New TField("Padre"), OperadoresFiltros.Diferente, New TValue("0"))
                                    If Not lUpdate.Execute Then
                                        Throw New Exception("No fue posible actualizar los datos de los niveles.")
                                    Else
                                        ' Ahora si vamos a meter las cuentas en el catalgo
                                        Using connection As New SqlClient.SqlConnection(_TransaccionLDCOM.Conexion.StringDeConexion)
                                            ' The batch below loops until the work table is empty.
                                            ' Each pass takes the rows whose Padre_Id is no longer
                                            ' NULL, gives them new IDs, inserts them and deletes
                                            ' them. The next pass then links the remaining
                                            ' children to the parents just inserted.
                                            Try
                                                Dim lInsert As New StringBuilder("")
                                                lInsert.Append("Declare @primera bit")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append("declare @id bigint")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append("set @id=0")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append("set @primera=1")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append("while exists (select top 1 1 from " & TempTable & ")")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append(" BEGIN")
                                                lInsert.Append(vbCrLf)
                                                ' On the first pass only root rows (Padre "0") get a
                                                ' non-NULL Padre_id, the empty string, which casts
                                                ' to bigint 0. All other rows keep NULL and are
                                                ' skipped by the "<> -1" tests, because NULL
                                                ' comparisons are not true.
                                                lInsert.Append("  if @primera= 1")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append("Begin")
                                                lInsert.Append("  set @primera=0 ")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append("  update " & TempTable & " set Padre_id = '' where Padre='0'")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append("End")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append("Else")
                                                lInsert.Append(" begin")
                                                lInsert.Append(vbCrLf)
                                                ' On later passes, every remaining row whose parent
                                                ' is now in SAP_Catalogo gets the parent's ID and
                                                ' the parent's Nivel plus one. For file rows A
                                                ' (root), B (child of A) and C (child of B): pass 1
                                                ' inserts A at level 1, pass 2 inserts B at level 2,
                                                ' and pass 3 inserts C at level 3.
                                                lInsert.Append("  update " & TempTable & " set Padre_id = b.ID, Nivel = b.Nivel + 1 " &
                                                                " from " & TempTable & " a inner join SAP_Catalogo b on a.Emp_id = b.Emp_id	and a.Cadena_id = b.Cadena_id and a.Padre = b.Cuenta")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append(" End ")
                                                lInsert.Append(vbCrLf)
                                                ' @id is read again on every pass, so IDs continue
                                                ' from the previous pass. Non-numeric IDs are
                                                ' ignored, as in GetNext_IdentitySAP.
                                                lInsert.Append(" select @id=isnull(max(CAST(Id AS BIGINT)),0) from SAP_Catalogo where emp_id = " & CLng(pDsCuentas.Tables(0).Rows(0).Item("Emp_Id")) & " and cadena_id = " & CLng(pDsCuentas.Tables(0).Rows(0).Item("cadena_id")) & " and isnumeric(ID) = 1 ")
                                                lInsert.Append(vbCrLf)
                                                ' Rows ready this pass get @id plus their rank by
                                                ' Consecutivo. With @id 40 and ready rows whose
                                                ' Consecutivo values are 2, 5 and 9, they get IDs
                                                ' "41", "42" and "43".
                                                lInsert.Append(" update " & TempTable & vbCrLf &
                                                               "                                        Set ID = cast(tmp.new_id as nvarchar) " & vbCrLf &
                                                               "		                                from " & TempTable & "  a" & vbCrLf &
                                                               "		                                inner join (select consecutivo,@id+ROW_NUMBER() over(order by consecutivo) new_id" & vbCrLf &
                                                               "					                               from " & TempTable & vbCrLf &
                                                               "					                               where cast(Padre_id as bigint) <> -1) tmp" & vbCrLf &
                                                               "			                           on a.consecutivo = tmp.consecutivo ")
                                                lInsert.Append(vbCrLf)
                                                ' Padres in SAP_Catalogo receives Padre_id, the
                                                ' parent's catalogue ID (empty for roots). Estado is
                                                ' set to 1 and Fecha_Actualizacion to the current
                                                ' server time.
                                                lInsert.Append(" Insert into SAP_Catalogo" & vbCrLf &
                                                               "			                          (Emp_id,ID,Cuenta,Nombre,Padres,Nivel,Estado,Fecha_Actualizacion,Cadena_id)" & vbCrLf &
                                                               "		                               Select Emp_id,id,cuenta,nombre,padre_id,Nivel,1,getdate(),Cadena_id" & vbCrLf &
                                                               "		                               from " & TempTable & vbCrLf &
                                                               "		                               Where cast(Padre_id as bigint)<>-1 ")
                                                lInsert.Append(vbCrLf)
                                                ' Deleting the inserted rows is what lets the WHILE
                                                ' EXISTS test end. Rows still waiting keep a NULL
                                                ' Padre_id and stay for the next pass.
                                                lInsert.Append(" delete from " & TempTable & " where cast(Padre_id as bigint)<>-1 ")
                                                lInsert.Append(vbCrLf)
                                                lInsert.Append(" END ")
                                                Dim sqlCommand As New SqlClient.SqlCommand(lInsert.ToString, connection)
                                                sqlCommand.Connection.Open()
                                                sqlCommand.ExecuteNonQuery()
                                            Catch ex As Exception
                                                Throw New Exception(ex.Message)
                                            End Try
                                        End Using
                                        'Ahora procedemos a eliminar la tabla temporal
                                        Using connection As New SqlClient.SqlConnection(_TransaccionLDCOM.Conexion.StringDeConexion)
                                            Try
                                                ' The sys.objects check makes the drop harmless if
                                                ' the table is already gone.
                                                Dim sqlCommand2 As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & TempTable & "') Begin Drop Table " & TempTable & " End", connection)
                                                sqlCommand2.Connection.Open()
                                                sqlCommand2.ExecuteNonQuery()
                                            Catch ex As Exception
                                                Throw New Exception(ex.Message)
                                            End Try
                                        End Using
                                        ' lresult starts as False and is set only here, after the
                                        ' insert and the drop both succeed. Every exception path
                                        ' returns False.
                                        lresult = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Cleanup runs for any failure after the table name is set, including failures before
            ' the table exists, which is why the existence check is needed.
            Using connection As New SqlClient.SqlConnection(_TransaccionLDCOM.Conexion.StringDeConexion)
                Dim sqlCommand2 As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & TempTable & "') Begin Drop Table " & TempTable & " End", connection)
                sqlCommand2.Connection.Open()
                sqlCommand2.ExecuteNonQuery()
            End Using
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return lresult
    End Function


    ''' <summary>
    ''' Reads the Id and Nombre of entry types for Col.Empresa from Tipo_Asientos.
    ''' </summary>
    Public Function Lista_Tipos_Ajuste() As Boolean
        Try
            Dim lQueyr As New TQuery(_Transaccion.Conexion)
            lQueyr.Selected(New TField("Id"))
            lQueyr.Selected(New TField("Nombre"))
            lQueyr.From(New TFrom("Tipo_Asientos", True))
            lQueyr.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            If lQueyr.Open Then
                ' The result is appended without Clear. Its position in _Data.Tables depends on
                ' what was loaded before, and _Eof and Col are not touched.
                _Data.Tables.Add(lQueyr.Data)
                Return True
            Else
                Save_Msg(Me, lQueyr.MSG_Error, "List_Tipos_Ajuste")
                _MsgError = lQueyr.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists active SAP entry types for Col.Empresa and the given chain, ordered by ID, and appends
    ''' them to _Data without clearing it.
    ''' </summary>
    Public Function Lista_Tipos_Ajuste_SAP(pCadena_id As Integer) As Boolean
        Try
            Dim lQueyr As New TQuery(_TransaccionLDCOM.Conexion)
            lQueyr.Selected(New TField("A", "ID"))
            lQueyr.Selected(New TField("A", "Nombre"))
            ' Because the filter keeps only Estado 1, Activo is always 'SI' here.
            ' Lista_Tipos_Ajuste_Manual has no such filter and shows both values.
            lQueyr.Selected(New TField("CASE A.Estado When 1 then 'SI' else 'NO' End as Activo"))
            lQueyr.From(New TFrom("SAP_TipoAsiento", "A", True))
            lQueyr.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            lQueyr.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_id))
            lQueyr.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(1))
            lQueyr.OrdenBy(New TField("A", "ID"), TipoOrden.Ascendente)
            If lQueyr.Open Then
                _Data.Tables.Add(lQueyr.Data)
                Return True
            Else
                Save_Msg(Me, lQueyr.MSG_Error, "List_Tipos_Ajuste")
                _MsgError = lQueyr.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same as Lista_Tipos_Ajuste_SAP but without the Estado filter, so inactive types appear with
    ''' Activo 'NO'.
    ''' </summary>
    Public Function Lista_Tipos_Ajuste_Manual(pCadena_id As Integer) As Boolean
        Try
            Dim lQueyr As New TQuery(_TransaccionLDCOM.Conexion)
            lQueyr.Selected(New TField("A", "ID"))
            lQueyr.Selected(New TField("A", "Nombre"))
            lQueyr.Selected(New TField("CASE A.Estado When 1 then 'SI' else 'NO' End as Activo"))
            lQueyr.From(New TFrom("SAP_TipoAsiento", "A", True))
            lQueyr.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            lQueyr.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(pCadena_id))
            lQueyr.OrdenBy(New TField("A", "ID"), TipoOrden.Ascendente)
            If lQueyr.Open Then
                _Data.Tables.Add(lQueyr.Data)
                Return True
            Else
                Save_Msg(Me, lQueyr.MSG_Error, "List_Tipos_Ajuste")
                _MsgError = lQueyr.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one SAP entry type, keyed by Col.Empresa, Col.Cadena and Col.ID, into Col.
    ''' </summary>
    Public Function ListKey_Tipos_Ajuste_SAP() As Boolean
        Try
            Dim lQueyr As New TQuery(_TransaccionLDCOM.Conexion)
            lQueyr.Selected(New TField("A", "ID"))
            lQueyr.Selected(New TField("A", "Nombre"))
            lQueyr.Selected(New TField("A", "Estado"))
            lQueyr.From(New TFrom("SAP_TipoAsiento", "A", True))
            lQueyr.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            lQueyr.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena))
            lQueyr.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(_Cols.ID))
            If lQueyr.Open Then
                ' Record_Load_Tipos reads Tables(0), so _Data is cleared before this result is
                ' added.
                Clear()
                _Data.Tables.Add(lQueyr.Data)
                ' There is no row count check. When nothing matches, Record_Load_Tipos has no
                ' Rows(0) to read, and the exception is caught below, returning False with its
                ' message.
                Record_Load_Tipos()
                Return True
            Else
                Save_Msg(Me, lQueyr.MSG_Error, "List_Tipos_Ajuste")
                _MsgError = lQueyr.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates Nombre and Estado of the entry type keyed by Col.Empresa, Col.Cadena and Col.ID.
    ''' </summary>
    Public Function Modify_Tipo_Asientos() As Boolean
        Try
            Dim lModify As New TUpdate(_TransaccionLDCOM.Conexion)
            lModify.Table = "SAP_TipoAsiento"
            lModify.SetValue("Nombre", New TValue(_Cols.Nombre))
            lModify.SetValue("Estado", New TValue(_Cols.Estado))
            ' A TField holding GETDATE() puts the expression into the statement, so the server's
            ' clock sets the date instead of a client value.
            lModify.SetValue("Fecha_Actualizacion", New TField("GETDATE()"))
            lModify.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            lModify.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena))
            lModify.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(_Cols.ID))
            If lModify.Execute Then
                Return True
            Else
                Save_Msg(Me, lModify.MSG_Error, "Modify")
                _MsgError = lModify.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one SAP entry type with the ID given in Col. Unlike Insert_SAP, no ID is generated
    ''' here.
    ''' </summary>
    Public Function Insert_SAP_Tipo_Asiento() As Boolean
        Try
            Dim lInsert As New TInsert(_TransaccionLDCOM.Conexion)
            lInsert.Table = "SAP_TipoAsiento"
            lInsert.Into("Emp_Id", New TValue(_Cols.Empresa))
            lInsert.Into("Cadena_id", New TValue(_Cols.Cadena))
            lInsert.Into("ID", New TValue(_Cols.ID))
            lInsert.Into("Nombre", New TValue(_Cols.Nombre))
            lInsert.Into("Estado", New TValue(_Cols.Estado))
            If lInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, lInsert.MSG_Error, "Insert")
                _MsgError = lInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Bulk-loads entry types from the first table of pDsCuentas through a uniquely named work
    ''' table. It rejects the whole file when an ID repeats within it or already exists in
    ''' SAP_TipoAsiento. Otherwise it copies all rows in one INSERT ... SELECT and drops the work
    ''' table. Every failure drops the table and returns False.
    ''' </summary>
    Public Function Insert_SAP_Tipo_Asiento_Masivo(pDsCuentas As DataSet) As Boolean
        Dim lresult As Boolean
        Dim strGuid As String
        strGuid = System.Guid.NewGuid.ToString
        Dim TempTable As String   ' Aqui almacenamos el nombre de la tabla
        Dim TempIndex As String
        ' The GUID prefix keeps concurrent loads in separate tables, as in Insert_SAP_Masivo.
        TempTable = "Temp_Tipos" + Mid(strGuid, 1, 8)
        TempIndex = "Temp_Tipos" + Mid(strGuid, 1, 8)
        Try
            'Primero creamos la tabla temporal 
            Using connection As New SqlClient.SqlConnection(_TransaccionLDCOM.Conexion.StringDeConexion)
                Try
                    Dim SBTemp As New StringBuilder("")
                    ' Bulk copy maps by position, so the source table's columns must come in the
                    ' order Emp_Id, Cadena_Id, ID, Nombre.
                    SBTemp.Append("Create Table " & TempTable & " (")
                    SBTemp.Append("Emp_Id varchar(3),")
                    SBTemp.Append("Cadena_Id varchar(3),")
                    SBTemp.Append("ID nvarchar(60),")
                    SBTemp.Append("Nombre nvarchar(400))")
                    SBTemp.Append("Create NonClustered Index " & TempIndex & " On " & TempTable & " (Emp_Id, Cadena_Id,ID) ")
                    Dim sqlCommand As New SqlClient.SqlCommand(SBTemp.ToString, connection)
                    sqlCommand.Connection.Open()
                    sqlCommand.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
            ' Ahora procedemos a cargar la tabla temporal, para ello vamos a usar bulk copy
            Using bulkCopy As New SqlClient.SqlBulkCopy(_TransaccionLDCOM.Conexion.StringDeConexion)
                bulkCopy.DestinationTableName = TempTable
                bulkCopy.BulkCopyTimeout = 30
                Try
                    bulkCopy.WriteToServer(pDsCuentas.Tables(0))
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
            'Necesitamos adicionar columna secuencia llamda consecutivo
            Dim SbC As New StringBuilder("")
            SbC.Append("Alter Table " & TempTable & " add Consecutivo bigint identity(1,1) ")
            Using connection As New SqlClient.SqlConnection(_TransaccionLDCOM.Conexion.StringDeConexion)
                Dim sqlCommand2 As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & TempTable & "') Begin " & SbC.ToString & "  End", connection)
                sqlCommand2.Connection.Open()
                sqlCommand2.ExecuteNonQuery()
            End Using
            'Ahora comenzamos los procesos de validacion , primero que no vengan duplicados en el archivo
            Dim lQueyr As New TQuery(_TransaccionLDCOM.Conexion)
            lQueyr.Selected(New TField("A", "Emp_Id"))
            lQueyr.Selected(New TField("A", "Cadena_Id"))
            lQueyr.Selected(New TField("A", "ID"))
            lQueyr.From(New TFrom(TempTable, "A", True))
            lQueyr.GroupBy("A", "Emp_Id")
            lQueyr.GroupBy("A", "Cadena_Id")
            ' As in the account load, HAVING rides on the last GROUP BY column. A repeated
            ' company, chain and ID combination fails the whole file.
            lQueyr.GroupBy("A", "ID Having count(1) > 1")
            If Not lQueyr.Open Then
                Throw New Exception(lQueyr.MSG_Error)
            Else
                If lQueyr.RowCount > 0 Then
                    Throw New Exception("No se permiten duplicados en el archivo.")
                Else
                    lQueyr = Nothing
                    ' Ahora validaremos que no vengan Tipos de asientos ya existentes en el Catalogo 
                    lQueyr = New TQuery(_TransaccionLDCOM.Conexion)
                    lQueyr.Selected(New TField("A", "Emp_Id"))
                    lQueyr.Selected(New TField("A", "Cadena_Id"))
                    lQueyr.Selected(New TField("A", "ID"))
                    lQueyr.From(New TFrom(TempTable, "A", True))
                    lQueyr.From(New TFrom("SAP_TipoAsiento", "B", True))
                    lQueyr.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                    lQueyr.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))
                    lQueyr.Where(New TField("A", "ID"), OperadoresFiltros.Igual, New TField("B", "ID"))
                    If Not lQueyr.Open Then
                        Throw New Exception(lQueyr.MSG_Error)
                    Else
                        If lQueyr.RowCount > 0 Then
                            Throw New Exception("Ya existen en el catálogo, tipos de asientos definidas en el archivo.")
                        Else
                            lQueyr = Nothing
                            ' With a From set, the values given as TField name columns of the work
                            ' table, so the builder produces an INSERT ... SELECT and copies every
                            ' staged row in one statement.
                            Dim lInsert As New TInsert(_TransaccionLDCOM.Conexion)
                            lInsert.Clear()
                            lInsert.Table = "SAP_TipoAsiento"
                            lInsert.Into("Emp_id", New TField("Emp_id"))
                            lInsert.Into("Cadena_id", New TField("Cadena_id"))
                            lInsert.Into("ID", New TField("ID"))
                            lInsert.Into("Nombre", New TField("Nombre"))
                            lInsert.Into("Fecha_Actualizacion", New TField("getdate()"))
                            ' Every loaded type starts active, and Fecha_Actualizacion comes from
                            ' getdate() on the server.
                            lInsert.Into("Estado", New TValue(True))
                            lInsert.From(New TFrom(TempTable, True))
                            If Not lInsert.Execute Then
                                Throw New Exception("SAP_TipoAsiento " & lInsert.MSG_Error & " " & lInsert.SQL)
                            Else
                                'Ahora procedemos a eliminar la tabla temporal
                                Using connection As New SqlClient.SqlConnection(_TransaccionLDCOM.Conexion.StringDeConexion)
                                    Try
                                        Dim sqlCommand2 As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & TempTable & "') Begin Drop Table " & TempTable & " End", connection)
                                        sqlCommand2.Connection.Open()
                                        sqlCommand2.ExecuteNonQuery()
                                    Catch ex As Exception
                                        Throw New Exception(ex.Message)
                                    End Try
                                End Using
                                lresult = True
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Using connection As New SqlClient.SqlConnection(_TransaccionLDCOM.Conexion.StringDeConexion)
                Dim sqlCommand2 As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & TempTable & "') Begin Drop Table " & TempTable & " End", connection)
                sqlCommand2.Connection.Open()
                sqlCommand2.ExecuteNonQuery()
            End Using
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return lresult
    End Function


    ''' <summary>
    ''' Searches active SAP accounts for a company and chain, keeping only accounts that are a
    ''' parent of some row. The result is ordered by Nivel and then Cuenta, with Cuenta returned
    ''' under the name ID.
    ''' </summary>
    Public Function List_BusquedaSAP(ByVal Param As ParamFilter) As Boolean
        Try
            ' This query is never opened. It is passed below as the subquery of an IN filter and
            ' yields every Padres value, which holds a parent's ID, for the company and chain.
            Dim lQueryH As New TQuery(_TransaccionLDCOM.Conexion)
            lQueryH.Selected(New TField("B", "Padres"))
            lQueryH.From(New TFrom("SAP_Catalogo", "B", True))
            lQueryH.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            lQueryH.Where(New TField("B", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))

            Dim lQuery As New TQuery(_TransaccionLDCOM.Conexion)
            lQuery.Selected(New TField("A", "Cuenta", "ID"))
            lQuery.Selected(New TField("A", "Nombre"))
            lQuery.Selected(New TField("A", "Padres", "Padre"))
            lQuery.From(New TFrom("SAP_Catalogo", "A", True))
            lQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            lQuery.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            lQuery.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(1))
            ' The ID IN (Padres) test keeps accounts that have at least one child. Leaf accounts
            ' never appear in this search.
            lQuery.Where(New TField("A", "ID"), OperadoresFiltros.En, Nothing, lQueryH)
            ' The pattern is matched against Cuenta and Nombre joined together. For example,
            ' Cuenta "1101" and Nombre "Caja" are searched as "1101Caja", so the text may hit
            ' either part.
            lQuery.Where(New TField("A", "Cuenta + Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            lQuery.OrdenBy(New TField("A", "Nivel"), TipoOrden.Ascendente)
            lQuery.OrdenBy(New TField("A", "Cuenta"), TipoOrden.Ascendente)
            If lQuery.Open Then
                _Eof = (lQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(lQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, lQuery.MSG_Error, "List_BusquedaSAP")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Catalogo counterpart of List_BusquedaSAP. It keeps accounts of the company given in
    ''' Param.Cadena that are some row's parent, with the parent key read from the last six
    ''' characters of Padres as in List_Niveles.
    ''' </summary>
    Public Function List_Busqueda(ByVal Param As ParamFilter) As Boolean
        Try
            Dim lQueryH As New TQuery(_TransaccionLDCOM.Conexion)
            ' The subquery decodes Padres to the parent's numeric ID. A.ID IN that set keeps only
            ' accounts with children, for example a row whose Padres ends in "000023" makes ID 23
            ' eligible.
            lQueryH.Selected(New TField("CAST(SUBSTRING(Padres,LEN(padres) - 5,6) as int)"))
            lQueryH.From(New TFrom("Catalogo", "B", True))
            lQueryH.Where(New TField("B", "Empresa"), OperadoresFiltros.Igual, New TValue(Param.Cadena))

            Dim lQuery As New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "Cuenta", "ID"))
            lQuery.Selected(New TField("A", "Nombre"))
            lQuery.Selected(New TField("", "CAST(SUBSTRING(Padres,LEN(padres) - 5,6) as int)", "Padre"))
            lQuery.From(New TFrom("Catalogo", "A", True))
            lQuery.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            lQuery.Where(New TField("A", "ID"), OperadoresFiltros.En, Nothing, lQueryH)
            lQuery.Where(New TField("A", "Cuenta + Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            lQuery.OrdenBy(New TField("A", "Cuenta"), TipoOrden.Ascendente)
            lQuery.OrdenBy(New TField("A", "Nivel"), TipoOrden.Ascendente)
            If lQuery.Open Then
                _Eof = (lQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(lQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, lQuery.MSG_Error, "List_Busqueda")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


#End Region

#Region "Metodos Especificos de Datos para db"

    ''' <summary>
    '''  Carga los datos aportados en el DataSet a la fila actual del objeto (this) 
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first so that no value from a previous record survives if a read below
        ' throws.
        _Cols.Initialize()
        ' Only the first row is read. Callers must Clear _Data before adding their result, so that
        ' Tables(0) is that result and not an older table.
        Dim Fila As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Empresa = Fila("Empresa")
        _Cols.ID = Fila("ID")
        _Cols.Cuenta = Fila("Cuenta")
        _Cols.Nombre = Fila("Nombre")
        _Cols.Padres = Fila("Padres")
        _Cols.Tipo = Fila("Tipo")
        _Cols.Nivel = Fila("Nivel")
        _Cols.Estado = Fila("Estado")
        _Cols.Actualizacion = Fila("Fecha_Actualizacion")
        Fila = Nothing
    End Sub

    ''' <summary>
    ''' Loads the first row of Tables(0) into Col for an entry type. The query behind it selects
    ''' only ID, Nombre and Estado.
    ''' </summary>
    Public Sub Record_Load_Tipos()
        ' Empresa and Cadena are saved and restored around Initialize because the query does not
        ' return them. Without this, Col would lose the key used for the lookup.
        Dim lEmpresa = _Cols.Empresa
        Dim lCadena = _Cols.Cadena
        _Cols.Initialize()
        _Cols.Empresa = lEmpresa
        _Cols.Cadena = lCadena
        Dim Fila As DataRow = _Data.Tables(0).Rows(0)
        _Cols.ID = Fila("ID")
        _Cols.Nombre = Fila("Nombre")
        ' Estado comes back as a boolean and is stored as 1 or 0 in Col.Estado.
        _Cols.Estado = IIf(Fila("Estado") = True, 1, 0)
        Fila = Nothing
    End Sub
    ''' <summary>
    '''  Aqui obtenemos el proximo consecutivo de la tabla, para los casos de tablas
    '''  con llave simple e identity
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetNext_Identity() As Long
        ' Returns the fixed value 1. Catalogo inserts through Insert do not set ID, and SAP
        ' inserts use GetNext_IdentitySAP instead.
        Return 1
    End Function

    ''' <summary>
    ''' The next ID is the largest numeric ID for the company and chain plus one, and non-numeric
    ''' IDs are ignored. Example: IDs "7", "12" and "X1" give 13. isnull turns an empty set into 0,
    ''' so the first ID is 1. A failed query throws with the query's error.
    ''' </summary>
    Public Function GetNext_IdentitySAP() As Long
        Dim lQuery = New TQuery(_TransaccionLDCOM.Conexion)
        lQuery.Selected(New TField("", "isnull(max(CAST(A.id AS BIGINT)),0)", "Maximo"))
        lQuery.From(New TFrom("SAP_Catalogo", "A", True))
        lQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
        lQuery.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena))
        lQuery.Where(New TField("", "isnumeric(A.ID)"), OperadoresFiltros.Igual, New TValue(1))
        If lQuery.Open Then
            If (IsDBNull(lQuery.Data.Rows(0).Item("Maximo"))) Then
                Return 1
            Else
                Return lQuery.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(lQuery.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Aqui verificamos si una cuenta tiene hijos en la estructura
    ''' </summary>
    ''' <returns>True si no tiene hijos</returns>
    ''' <remarks></remarks>
    Private Function EsHoja(pDatos As DataTable) As Boolean
        ' Filters the query result to rows whose Cuenta starts with the current account code.
        ' Col.Cuenta is placed inside the filter's quotes as given.
        Dim nView As New DataView(pDatos, pDatos.Columns("Cuenta").ToString() + " like '" + _Cols.Cuenta + "%'", "", DataViewRowState.CurrentRows)
        ' Exactly one match means only the account itself begins with its code. For example, with
        ' "1101", rows "1101" and "110101" give 2, so the account is not a leaf. No match gives 0,
        ' which also returns False.
        If (nView.Count = 1) Then
            EsHoja = True
        Else
            EsHoja = False
        End If
    End Function


#End Region


End Class
