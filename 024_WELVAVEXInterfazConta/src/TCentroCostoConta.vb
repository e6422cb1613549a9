' Reads and writes cost-center catalog rows in two databases. The connection given to the base
' class serves Catalogo_Centro_Costo, and a second transaction serves SAP_Catalogo_Centro_Costo
' and the staging tables. Lookups take their keys from the shared _Cols record (Empresa, Cadena,
' Centro_Costo, Padres) and put the result table into the inherited _Data. Single-record lookups
' then copy the first row back into _Cols through Record_Load, while list methods leave the rows
' in _Data and reset _Cols. The single insert turns the parent code in Padres into a level and a
' parent ID before taking the next numeric ID. The bulk insert stages a DataSet in a uniquely
' named table, validates it, and moves it into the catalog level by level in one SQL batch.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports System.Text

''' <summary>
''' Instances keep state between calls, so the key fields in _Cols must be set before a lookup or
''' insert is called, and those calls may change _Cols themselves.
''' </summary>
Public Class TCentroCostoConta
    Inherits TManagerTable
    ' *******************************************************************
    Private _Cols As TRegCentroCosto
    ''' <summary>
    ''' Transaction on the pConexionLDCOM connection. Methods working on SAP_Catalogo_Centro_Costo
    ''' or the temporary tables build their queries on this one, while the base _Transaccion is used
    ''' by ListKey, List_Niveles and List_Nombres.
    ''' </summary>
    Private _TransaccionLDCOM As TTransaction
    '  Metodo Constructor asigna coneccion a la base, y definicion de la Tabla
    Public Sub New(ByVal pConexion As Acceso_Generico, pConexionLDCOM As Acceso_Generico)
        ' The base class receives pConexion, which becomes the _Transaccion that the non-SAP
        ' methods query through.
        MyBase.New(pConexion)
        _TransaccionLDCOM = New TTransaction(pConexionLDCOM)
        ' _Cols starts as a new record; callers fill its keys through Col before running lookups
        ' or inserts.
        _Cols = New TRegCentroCosto
    End Sub

    ''' <summary>
    ''' Exposes the same record that the queries read their filters from and that Record_Load writes
    ''' into, so setting it replaces the input and output of every later call.
    ''' </summary>
    Public Property Col() As TRegCentroCosto
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCentroCosto)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
    End Function

    ''' <summary>
    ''' Looks up one row of Catalogo_Centro_Costo by company and cost-center code. It loads that row
    ''' into _Cols only when EsHoja accepts the result, and returns False when there are no rows,
    ''' when the query fails, or when EsHoja rejects the result.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            ' ***********************************************************************
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            ' ***********************************************************************
            Sql.Selected(New TField("A", "Empresa"))
            Sql.Selected(New TField("A", "ID"))
            Sql.Selected(New TField("A", "Centro_Costo"))
            Sql.Selected(New TField("A", "Nombre"))
            Sql.Selected(New TField("A", "Padres"))
            Sql.Selected(New TField("A", "Nivel"))
            Sql.Selected(New TField("A", "Estado"))
            Sql.Selected(New TField("A", "Fecha_Actualizacion"))
            Sql.From(New TFrom("Catalogo_Centro_Costo", "A", True))
            ' The code is wrapped in TConjuntoString, while the company is passed as a plain
            ' TValue.
            Sql.Where(New TField("A", "Centro_Costo"), OperadoresFiltros.Igual, New TConjuntoString(Me._Cols.Centro_Costo))
            Sql.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
            ' ***********************************************************************
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    ' EsHoja runs over the rows just returned. When it returns False, the method
                    ' returns False without touching _MsgError or _Cols, unlike the empty and
                    ' failure branches.
                    If EsHoja(Sql.Data) = True Then
                        Me._Data.Tables.Add(Sql.Data)
                        Me.Record_Load()
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' With no rows, _Eof is set, a message is stored, and _Cols is re-initialized,
                    ' so the keys the caller set are lost.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                ' Query failure: the builder's message is logged under the label "ListKey" and
                ' kept in _MsgError for the caller.
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
            ' ***********************************************************************
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' SAP counterpart of ListKey, run on the second transaction. It filters by company, chain,
    ''' code, dimension and active state, and applies the same EsHoja check before loading the row.
    ''' </summary>
    Public Function ListKey_SAP(pDimension As Integer) As Boolean
        Try
            ' ***********************************************************************
            Dim Sql As New TQuery(Me._TransaccionLDCOM.Conexion)
            ' ***********************************************************************
            Sql.Selected(New TField("A", "Emp_id", "Empresa"))
            Sql.Selected(New TField("A", "ID"))
            Sql.Selected(New TField("A", "Centro_Costo"))
            Sql.Selected(New TField("A", "Nombre"))
            Sql.Selected(New TField("A", "Padres"))
            Sql.Selected(New TField("A", "Nivel"))
            ' The SAP query supplies Estado as the constant 1 and Fecha_Actualizacion from
            ' TGetDate, so Record_Load finds every column it reads.
            Sql.Selected(New TValue("1", "Estado"))
            Sql.Selected(New TGetDate("Fecha_Actualizacion"))
            Sql.From(New TFrom("SAP_Catalogo_Centro_Costo", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cadena))
            ' Here the table's ID column, not its Centro_Costo column, is compared with the code
            ' held in _Cols.Centro_Costo.
            Sql.Where(New TField("A", "ID"), OperadoresFiltros.Igual, New TConjuntoString(Me._Cols.Centro_Costo))
            Sql.Where(New TField("A", "Dimension_ID"), OperadoresFiltros.Igual, New TConjuntoString(pDimension))
            ' Only rows with Estado 1 are considered.
            Sql.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(1))
            ' ***********************************************************************
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    If EsHoja(Sql.Data) = True Then
                        Me._Data.Tables.Add(Sql.Data)
                        Me.Record_Load()
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                ' The failure label is "ListKey" here too, so log entries from the SAP variants
                ' carry the same source name.
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
            ' ***********************************************************************
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Variant of ListKey_SAP that matches the Centro_Costo column instead of ID, ignores
    ''' Dimension_ID, and loads the first row without the EsHoja check.
    ''' </summary>
    Public Function ListKey_SAP_Manual() As Boolean
        Try
            ' ***********************************************************************
            Dim Sql As New TQuery(Me._TransaccionLDCOM.Conexion)
            ' ***********************************************************************
            Sql.Selected(New TField("A", "Emp_id", "Empresa"))
            Sql.Selected(New TField("A", "ID"))
            Sql.Selected(New TField("A", "Centro_Costo"))
            Sql.Selected(New TField("A", "Nombre"))
            Sql.Selected(New TField("A", "Padres"))
            Sql.Selected(New TField("A", "Nivel"))
            Sql.Selected(New TValue("1", "Estado"))
            Sql.Selected(New TGetDate("Fecha_Actualizacion"))
            Sql.From(New TFrom("SAP_Catalogo_Centro_Costo", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cadena))
            ' Compares the catalog's own Centro_Costo column, unlike ListKey_SAP, which compares
            ' ID.
            Sql.Where(New TField("A", "Centro_Costo"), OperadoresFiltros.Igual, New TConjuntoString(Me._Cols.Centro_Costo))
            Sql.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(1))
            ' ***********************************************************************
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    ' Any non-empty result is accepted; Record_Load copies the first row into
                    ' _Cols.
                    Me._Data.Tables.Add(Sql.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
            ' ***********************************************************************
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
    End Function

    Public Overrides Function Remove() As Boolean
    End Function

    ''' <summary>
    ''' Lists the whole hierarchy of one company from Catalogo_Centro_Costo into _Data, with each
    ''' row's parent given as an integer taken from the tail of Padres.
    ''' </summary>
    Public Function List_Niveles(ByVal Param As ParamFilter) As Boolean
        Try
            ' ***********************************************************************
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            ' ***********************************************************************
            Sql.Selected(New TField("A", "ID"))
            Sql.Selected(New TField("A", "Centro_Costo"))
            Sql.Selected(New TField("A", "Nombre"))
            Sql.Selected(New TField("A", "Nivel"))
            ' SUBSTRING(Padres, LEN(Padres) - 5, 6) takes the last six characters. For a
            ' 12-character Padres it reads characters 7 to 12, which are then cast to int as
            ' Padre. A non-numeric tail makes the cast, and so the query, fail.
            Sql.Selected(New TField("", "CAST(SUBSTRING(Padres,LEN(padres) - 5,6) as int)", "Padre"))
            Sql.From(New TFrom("Catalogo_Centro_Costo", "A", True))
            Sql.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Sorted by code and then by level, so rows come out grouped by code.
            Sql.OrdenBy(New TField("A", "Centro_Costo"), TipoOrden.Ascendente)
            Sql.OrdenBy(New TField("A", "Nivel"), TipoOrden.Ascendente)
            ' ***********************************************************************
            If Sql.Open Then
                ' An empty result still counts as success. Only _Eof tells the caller that there
                ' are no rows.
                Me._Eof = (Sql.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                ' _Cols is reset rather than loaded, because list results stay in _Data as a
                ' table.
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List_Niveles")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' SAP hierarchy for one company, chain and dimension. Padres is returned unchanged as Padre,
    ''' because inserts into this table store the parent's ID there (see Insert_SAP_CC and the bulk
    ''' batch).
    ''' </summary>
    Public Function List_NivelesSAP(ByVal Param As ParamFilter) As Boolean
        Try
            ' ***********************************************************************
            Dim Sql As New TQuery(Me._TransaccionLDCOM.Conexion)
            ' ***********************************************************************
            Sql.Selected(New TField("A", "Centro_Costo"))
            Sql.Selected(New TField("A", "Nombre"))
            Sql.Selected(New TField("A", "Nivel"))
            Sql.Selected(New TField("A", "Padres", "Padre"))
            Sql.Selected(New TField("A", "ID"))
            Sql.From(New TFrom("SAP_Catalogo_Centro_Costo", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            ' Param.Id is used as the Dimension_ID filter.
            Sql.Where(New TField("A", "Dimension_ID"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Sql.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(1))
            Sql.OrdenBy(New TField("A", "Centro_Costo"), TipoOrden.Ascendente)
            ' ***********************************************************************
            If Sql.Open Then
                Me._Eof = (Sql.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                ' The failure label is "List_Niveles", shared with the non-SAP method.
                Save_Msg(Me, Sql.MSG_Error, "List_Niveles")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as List_NivelesSAP but without the dimension filter, so active rows of every dimension
    ''' for the company and chain are listed together.
    ''' </summary>
    Public Function List_NivelesSAP_Manual(ByVal Param As ParamFilter) As Boolean
        Try
            ' ***********************************************************************
            Dim Sql As New TQuery(Me._TransaccionLDCOM.Conexion)
            ' ***********************************************************************
            Sql.Selected(New TField("A", "Centro_Costo"))
            Sql.Selected(New TField("A", "Nombre"))
            Sql.Selected(New TField("A", "Nivel"))
            Sql.Selected(New TField("A", "Padres", "Padre"))
            Sql.Selected(New TField("A", "ID"))
            Sql.From(New TFrom("SAP_Catalogo_Centro_Costo", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            Sql.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(1))
            Sql.OrdenBy(New TField("A", "Centro_Costo"), TipoOrden.Ascendente)
            ' ***********************************************************************
            If Sql.Open Then
                Me._Eof = (Sql.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List_Niveles")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the level of the parent named by the code in _Cols.Padres, looked up in the SAP
    ''' catalog for the same company and chain.
    ''' </summary>
    Public Function ListKey_CuentaSAP_Nivel() As Long
        Try
            ' ***********************************************************************
            Dim Sql As New TQuery(Me._TransaccionLDCOM.Conexion)
            ' ***********************************************************************
            Sql.Selected(New TField("A", "Nivel"))
            Sql.From(New TFrom("SAP_Catalogo_Centro_Costo", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cadena))
            ' Padres must still hold the parent's Centro_Costo code at this point, not its ID.
            Sql.Where(New TField("A", "Centro_Costo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Padres))
            ' ***********************************************************************
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    ' The Nivel value of the first matching row is converted to the Long return
                    ' type.
                    Return Sql.Data.Rows(0)("Nivel")
                Else
                    ' A missing parent gives 1, so the caller's +1 yields level 2, the same level
                    ' the bulk insert gives to root rows.
                    Return 1
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey_CuentaSAP_Nivel")
                Me._MsgError = Sql.MSG_Error
                ' On query failure the method returns 0 and sets _MsgError; the caller can only
                ' tell this apart by checking the message.
                Return 0
            End If
            ' ***********************************************************************
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the parent named by the code in _Cols.Padres, or an empty string when no
    ''' such row exists or the query fails.
    ''' </summary>
    Public Function ListKey_CuentaSAP_Padres() As String
        Try
            ' ***********************************************************************
            Dim Sql As New TQuery(Me._TransaccionLDCOM.Conexion)
            ' ***********************************************************************
            Sql.Selected(New TField("A", "ID"))
            Sql.From(New TFrom("SAP_Catalogo_Centro_Costo", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cadena))
            Sql.Where(New TField("A", "Centro_Costo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Padres))
            ' ***********************************************************************
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    ' The stored ID is returned as the parent reference that gets written into the
                    ' child's Padres column.
                    Return Sql.Data.Rows(0)("ID")
                Else
                    ' Not finding the parent is not an error: _MsgError stays as it was, so
                    ' Insert_SAP_CC goes on and stores an empty Padres.
                    Return ""
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey_CuentaSAP_Padres")
                Me._MsgError = Sql.MSG_Error
                Return ""
            End If
            ' ***********************************************************************
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Inserts the single cost center held in _Cols into SAP_Catalogo_Centro_Costo on the second
    ''' transaction. It derives the level and the parent ID from the parent code when one is given.
    ''' </summary>
    Public Function Insert_SAP_CC() As Boolean
        Try
            ' ***********************************************************************
            Dim Sql As New TInsert(Me._TransaccionLDCOM.Conexion)
            ' ***********************************************************************
            If Me._Cols.Padres <> "" Then
                ' _MsgError is cleared first because both lookups report failure only through it.
                Me._MsgError = ""
                ' Example: if the parent row has Nivel 3, the new row gets 4. If the parent is not
                ' found, the lookup returns 1 and the row gets 2. If the query fails, Nivel
                ' becomes 0 + 1 but the method returns before inserting.
                Me._Cols.Nivel = Me.ListKey_CuentaSAP_Nivel() + 1
                If Me._MsgError <> "" Then Return False
                ' This must run after the level lookup, because both lookups filter on Padres and
                ' this line replaces the parent code with the parent's ID.
                Me._Cols.Padres = Me.ListKey_CuentaSAP_Padres()
                If Me._MsgError <> "" Then Return False
            End If

            Sql.Table = "SAP_Catalogo_Centro_Costo"
            ' _Cols.ID is set before the insert runs, so it holds the new number even if the
            ' insert then fails. GetNext_IdentitySAP throws on query failure, and the Catch below
            ' handles that.
            Me._Cols.ID = GetNext_IdentitySAP()
            Sql.Into("Emp_Id", New TValue(Me._Cols.Empresa))
            Sql.Into("ID", New TValue(Me._Cols.ID))
            Sql.Into("Cadena_Id", New TValue(Me._Cols.Cadena))
            Sql.Into("Centro_Costo", New TValue(Me._Cols.Centro_Costo))
            Sql.Into("Nombre", New TValue(Me._Cols.Nombre))
            Sql.Into("Padres", New TValue(Me._Cols.Padres))
            Sql.Into("Nivel", New TValue(Me._Cols.Nivel))
            ' Estado 1, Dimension_ID 1 and Dimension_Nombre "Centro Costo" are fixed. These are
            ' the same pair that List_Nombres returns as constants.
            Sql.Into("Estado", New TValue(1))
            Sql.Into("Dimension_ID", New TValue(1))
            Sql.Into("Dimension_Nombre", New TValue("Centro Costo"))

            ' ***********************************************************************
            If Sql.Execute Then

                Return True
            Else
                ' The insert failure is logged under the label "Insert", and the message is kept
                ' in _MsgError.
                Save_Msg(Me, Sql.MSG_Error, "Insert")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If

            ' ***********************************************************************
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Bulk-loads new cost centers from the first table of pDsCuentas. It stages the rows in a
    ''' temporary table, rejects the whole file on duplicates, existing codes or unknown parents,
    ''' then inserts the rows level by level with new IDs, and drops the staging table on success or
    ''' failure.
    ''' </summary>
    Public Function Insert_SAP_CC_Masivo(pDsCuentas As DataSet) As Boolean
        Dim vGuid As String = System.Guid.NewGuid.ToString
        ' The first 8 characters of a new GUID make the staging table name unique per call, for
        ' example "Temp_Centros" followed by the GUID's first hex block.
        Dim cNombreTempCentros As String = "Temp_Centros" & Mid(vGuid, 1, 8)
        ' The index is given the same name as the table.
        Dim cNombrIndexCentros As String = "Temp_Centros" & Mid(vGuid, 1, 8)
        Try

            '---- Creamos la tabla temporal
            Using SqlCnx As New SqlClient.SqlConnection(Me._TransaccionLDCOM.Conexion.StringDeConexion)
                Try
                    Dim StrCreateTable_Tmp As New StringBuilder("")
                    ' The column order matters: the bulk copy below fills these columns by
                    ' position (Emp_Id, Cadena_Id, ID, Centro, Nombre, Padre, Padre_Id).
                    StrCreateTable_Tmp.Append("Create Table " & cNombreTempCentros & " (")
                    StrCreateTable_Tmp.Append("Emp_Id varchar(3),")
                    StrCreateTable_Tmp.Append("Cadena_Id varchar(3),")
                    StrCreateTable_Tmp.Append("ID nvarchar(32),")
                    StrCreateTable_Tmp.Append("Centro nvarchar(32),")
                    StrCreateTable_Tmp.Append("Nombre nvarchar(120),")
                    StrCreateTable_Tmp.Append("Padre nvarchar(60),")
                    StrCreateTable_Tmp.Append("Padre_Id nvarchar(30))")
                    ' The index on company, chain and code is created in the same batch as the
                    ' table.
                    StrCreateTable_Tmp.Append("Create NonClustered Index " & cNombrIndexCentros & " On " & cNombreTempCentros & " (Emp_Id, Cadena_Id,Centro) ")
                    Dim SqlComand As New SqlClient.SqlCommand(StrCreateTable_Tmp.ToString, SqlCnx)
                    SqlComand.Connection.Open()
                    SqlComand.ExecuteNonQuery()
                Catch ex As System.Exception
                    ' Errors are re-thrown so the outer Catch drops the staging table and reports
                    ' the message.
                    Throw New System.Exception(ex.Message)
                End Try
            End Using

            '--- Pasamos las cuentas a la tabla Temporal
            Using Sqlbulk As New SqlClient.SqlBulkCopy(Me._TransaccionLDCOM.Conexion.StringDeConexion)
                Sqlbulk.DestinationTableName = cNombreTempCentros
                ' Bulk copy timeout of 30 seconds.
                Sqlbulk.BulkCopyTimeout = 30
                Try
                    ' With no column mappings, SqlBulkCopy matches DataTable columns to table
                    ' columns by ordinal, so the input table must follow the CREATE TABLE order
                    ' above.
                    Sqlbulk.WriteToServer(pDsCuentas.Tables(0))
                Catch ex As System.Exception
                    Throw New System.Exception(ex.Message)
                End Try
            End Using

            '----- Creamos el consecutivo .
            Dim StrAlterTable_Tmp As New StringBuilder("")
            ' The identity column numbers the staged rows. The final batch uses it to order new
            ' IDs and to join computed IDs back to their rows.
            StrAlterTable_Tmp.Append("Alter Table " & cNombreTempCentros & " add Consecutivo bigint identity(1,1) ")
            Using SqlCnx As New SqlClient.SqlConnection(Me._TransaccionLDCOM.Conexion.StringDeConexion)
                ' The ALTER runs only if the staging table exists, checked by name in sys.objects.
                Dim SqlCmd As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & cNombreTempCentros & "') Begin " & StrAlterTable_Tmp.ToString & "  End", SqlCnx)
                SqlCmd.Connection.Open()
                SqlCmd.ExecuteNonQuery()
            End Using

            '---- Creamso la columna de Nivel
            Dim StrAlterTableNIvel As New StringBuilder("")
            ' Adding a NOT NULL column with DEFAULT 1 gives every staged row Nivel 1. Roots are
            ' raised to 2 further below, and other rows get their level from the parent during the
            ' batch.
            StrAlterTableNIvel.Append("Alter Table " & cNombreTempCentros & " add Nivel smallint not null default(1) ")
            Using SqlCnx As New SqlClient.SqlConnection(Me._TransaccionLDCOM.Conexion.StringDeConexion)
                Dim Sqlcmd As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & cNombreTempCentros & "') Begin " & StrAlterTableNIvel.ToString & "  End", SqlCnx)
                Sqlcmd.Connection.Open()
                Sqlcmd.ExecuteNonQuery()
            End Using

            '-------- Verificamos que no existan duplicados
            Dim Sqlverif_Duplic As New TQuery(Me._TransaccionLDCOM.Conexion)
            Sqlverif_Duplic.Selected(New TField("A", "Emp_Id"))
            Sqlverif_Duplic.Selected(New TField("A", "Cadena_Id"))
            Sqlverif_Duplic.Selected(New TField("A", "Centro"))
            Sqlverif_Duplic.From(New TFrom(cNombreTempCentros, "A", True))
            Sqlverif_Duplic.GroupBy("A", "Emp_Id")
            Sqlverif_Duplic.GroupBy("A", "Cadena_Id")
            ' The HAVING clause is appended through the last GROUP BY field text. The result lists
            ' every company, chain and code triple that appears more than once.
            Sqlverif_Duplic.GroupBy("A", "Centro Having count(1) > 1")
            If Not Sqlverif_Duplic.Open Then
                Throw New System.Exception(Sqlverif_Duplic.MSG_Error)
            End If
            ' Example: two rows with the same Emp_Id, Cadena_Id and Centro give one group, so the
            ' whole file is rejected.
            If Sqlverif_Duplic.RowCount > 0 Then
                Throw New System.Exception("No se permiten duplicados en el archivo.")
            End If
            Sqlverif_Duplic = Nothing

            '--- Verificamos que no contenga centros que ya existen
            Dim SqlVerif_ExistentesCat As New TQuery(Me._TransaccionLDCOM.Conexion)
            SqlVerif_ExistentesCat.Selected(New TField("A", "Emp_Id"))
            SqlVerif_ExistentesCat.Selected(New TField("A", "Cadena_Id"))
            SqlVerif_ExistentesCat.Selected(New TField("A", "Centro"))
            SqlVerif_ExistentesCat.From(New TFrom(cNombreTempCentros, "A", True))
            ' Listing both tables in FROM with the equalities below acts as an inner join. Any
            ' staged code already present in the catalog for the same company and chain rejects
            ' the file.
            SqlVerif_ExistentesCat.From(New TFrom("SAP_Catalogo_Centro_Costo", "B", True))
            SqlVerif_ExistentesCat.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            SqlVerif_ExistentesCat.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))
            SqlVerif_ExistentesCat.Where(New TField("A", "Centro"), OperadoresFiltros.Igual, New TField("B", "Centro_Costo"))
            If Not SqlVerif_ExistentesCat.Open Then
                Throw New System.Exception(SqlVerif_ExistentesCat.MSG_Error)
            End If
            If SqlVerif_ExistentesCat.RowCount > 0 Then
                Throw New System.Exception("Ya existen en el catálogo, Centros de Costo definidos en el archivo.")
            End If
            SqlVerif_ExistentesCat = Nothing

            '------ Verificamos que los padres que se estan enviando tengan un nodo
            Dim SqlConsVali_Padres As New TQuery(Me._TransaccionLDCOM.Conexion)
            SqlConsVali_Padres.Selected(New TField("A", "Emp_Id"))
            SqlConsVali_Padres.Selected(New TField("A", "Cadena_Id"))
            SqlConsVali_Padres.Selected(New TField("A", "Centro"))
            SqlConsVali_Padres.From(New TFrom(cNombreTempCentros, "A", True))
            ' Both subqueries filter by the Emp_Id and Cadena_Id of the first input row only,
            ' converted with CLng. An empty input table makes Rows(0) throw, which goes to the
            ' Catch.
            SqlConsVali_Padres.Where(New TField("A", "Padre"), OperadoresFiltros.No_En, New TField("Select Centro From " & cNombreTempCentros & " with(Nolock) Where Emp_Id = " & CLng(pDsCuentas.Tables(0).Rows(0)("Emp_Id")) & " And Cadena_Id = " & CLng(pDsCuentas.Tables(0).Rows(0)("Cadena_Id")) & ""))
            SqlConsVali_Padres.Where(New TField("A", "Padre"), OperadoresFiltros.No_En, New TField("Select Centro_Costo From SAP_Catalogo_Centro_Costo with(Nolock) Where Emp_Id = " & CLng(pDsCuentas.Tables(0).Rows(0)("Emp_Id")) & " And Cadena_Id = " & CLng(pDsCuentas.Tables(0).Rows(0)("Cadena_Id")) & ""))
            ' Padre "0" marks a root and is exempt. Any other parent must exist either among the
            ' staged codes or in the catalog.
            SqlConsVali_Padres.Where(New TField("A", "Padre"), OperadoresFiltros.Diferente, New TValue("0"))

            If Not SqlConsVali_Padres.Open Then
                Throw New System.Exception(SqlConsVali_Padres.MSG_Error)
            End If
            If SqlConsVali_Padres.RowCount > 0 Then
                Throw New System.Exception("Se indicaron padres en el archivo que no existen en SAP_Catalogo_Centro_Costo ni en el propio archivo.")
            End If
            SqlConsVali_Padres = Nothing

            '---- Asignamos el nivel 2 a los centros con padre 0 (root)
            Dim SqlUpPadreZero As New TUpdate(Me._TransaccionLDCOM.Conexion)
            SqlUpPadreZero.Table = cNombreTempCentros
            SqlUpPadreZero.SetValue("Nivel", New TValue(2))
            SqlUpPadreZero.Where(New TField("Padre"), OperadoresFiltros.Igual, New TValue("0"))
            If Not SqlUpPadreZero.Execute Then
                Throw New System.Exception("No fue posible actualizar los datos de los niveles.")
            End If

            '--- Recorremos la tabla temporal
            Using Sqlbulk As New SqlClient.SqlConnection(Me._TransaccionLDCOM.Conexion.StringDeConexion)
                Try
                    '--- Creamos el procedimiento para Actualizar los datos de padre_id en la tabla y los niveles.
                    Dim StrProcedimiento As New StringBuilder("")
                    ' @primera makes the root handling run only on the first pass; later passes
                    ' resolve parents against the catalog instead.
                    StrProcedimiento.Append("Declare @primera bit")
                    StrProcedimiento.Append(vbCrLf)
                    StrProcedimiento.Append("declare @id bigint")
                    StrProcedimiento.Append(vbCrLf)
                    StrProcedimiento.Append("set @id=0")
                    StrProcedimiento.Append(vbCrLf)
                    StrProcedimiento.Append("set @primera=1")
                    StrProcedimiento.Append(vbCrLf)
                    ' The loop condition is re-checked after every pass's delete.
                    StrProcedimiento.Append("while exists (select top 1 1 from " & cNombreTempCentros & ")")
                    StrProcedimiento.Append(vbCrLf)
                    StrProcedimiento.Append(" BEGIN")
                    StrProcedimiento.Append(vbCrLf)
                    StrProcedimiento.Append("  if @primera= 1")
                    StrProcedimiento.Append(vbCrLf)
                    StrProcedimiento.Append("Begin")
                    StrProcedimiento.Append("  set @primera=0 ")
                    StrProcedimiento.Append(vbCrLf)
                    ' On the first pass roots get an empty Padre_id. CAST('' AS bigint) is 0,
                    ' which differs from -1, so roots qualify for this pass's insert and are
                    ' stored with an empty Padres.
                    StrProcedimiento.Append("  update " & cNombreTempCentros & " set Padre_id = '' where Padre='0'")
                    StrProcedimiento.Append(vbCrLf)
                    StrProcedimiento.Append("End")
                    StrProcedimiento.Append(vbCrLf)
                    StrProcedimiento.Append("Else")
                    StrProcedimiento.Append(" begin")
                    StrProcedimiento.Append(vbCrLf)
                    ' Later passes join each staged row to the catalog row whose Centro_Costo
                    ' equals its Padre code. They store that row's ID as Padre_id and set the
                    ' level to the parent's Nivel + 1, so a parent inserted in pass n lets its
                    ' children resolve in pass n + 1.
                    StrProcedimiento.Append("  update " & cNombreTempCentros & " set Padre_id = b.ID, Nivel = b.Nivel + 1  from " & cNombreTempCentros & " a inner join SAP_Catalogo_Centro_Costo b on a.Emp_id = b.Emp_id	and a.Cadena_id = b.Cadena_id and a.Padre = b.Centro_Costo")
                    StrProcedimiento.Append(vbCrLf)
                    StrProcedimiento.Append(" End ")
                    StrProcedimiento.Append(vbCrLf)
                    ' @id is recomputed on every pass from the largest numeric ID in the catalog
                    ' for the first row's company and chain, so it includes IDs handed out by
                    ' earlier passes.
                    StrProcedimiento.Append(" select @id=isnull(max(CAST(Id AS BIGINT)),0) from SAP_Catalogo_Centro_Costo where emp_id = " & CLng(pDsCuentas.Tables(0).Rows(0)("Emp_Id")) & " and cadena_id = " & CLng(pDsCuentas.Tables(0).Rows(0)("cadena_id")) & " and isnumeric(ID) = 1 ")
                    '--- creamos todo el procedimiento para la actualización de los datos en la tabla temporal
                    StrProcedimiento.Append(vbCrLf)
                    ' Eligible rows (Padre_id castable and not -1; a NULL Padre_id makes the test
                    ' unknown, so the row waits) are numbered by Consecutivo. Example: @id 40 and
                    ' eligible Consecutivo 5, 6 and 9 give IDs 41, 42 and 43.
                    StrProcedimiento.Append(" update " & cNombreTempCentros & "
                                        Set ID = cast(tmp.new_id as nvarchar) 
		                                from " & cNombreTempCentros & "  a
		                                inner join (select consecutivo,@id+ROW_NUMBER() over(order by consecutivo) new_id
                    from " & cNombreTempCentros & "
					                               where cast(Padre_id as bigint) <> -1) tmp
			                           on a.consecutivo = tmp.consecutivo ")
                    StrProcedimiento.Append(vbCrLf)
                    ' Rows are copied with Padre_id as Padres, Estado 1, the current date, and the
                    ' fixed dimension 1 "Centro Costo", using the same eligibility test as the ID
                    ' update.
                    StrProcedimiento.Append(" Insert into SAP_Catalogo_Centro_Costo
			                          (Emp_id,ID,Centro_Costo,Nombre,Padres,Nivel,Estado,Fecha_Actualizacion,Cadena_id,Dimension_ID, Dimension_Nombre)
		                               Select Emp_id,id,Centro,nombre,padre_id,Nivel,1,getdate(),Cadena_id,1,'Centro Costo'
		                               from " & cNombreTempCentros & "
		                               Where cast(Padre_id as bigint)<>-1 ")
                    StrProcedimiento.Append(vbCrLf)
                    ' The inserted rows are removed so that the next pass sees only rows whose
                    ' parent was not resolved yet.
                    StrProcedimiento.Append(" delete from " & cNombreTempCentros & " where cast(Padre_id as bigint)<>-1 ")
                    StrProcedimiento.Append(vbCrLf)
                    StrProcedimiento.Append(" END ")
                    Dim cCmd As New SqlClient.SqlCommand(StrProcedimiento.ToString, Sqlbulk)
                    cCmd.Connection.Open()
                    cCmd.ExecuteNonQuery()
                Catch ex As System.Exception
                    Throw New System.Exception(ex.Message)
                End Try
            End Using

            Using SqlCnx As New SqlClient.SqlConnection(Me._TransaccionLDCOM.Conexion.StringDeConexion)
                Try
                    ' On success the staging table is dropped, guarded by the same existence
                    ' check.
                    Dim SqlCmd As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & cNombreTempCentros & "') Begin Drop Table " & cNombreTempCentros & " End", SqlCnx)
                    SqlCmd.Connection.Open()
                    SqlCmd.ExecuteNonQuery()
                Catch ex As System.Exception
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
            Return True
        Catch ex As System.Exception
            ' On any failure, the staging table is dropped before the message is logged and
            ' stored, so a rejected file leaves no staging table behind.
            Using SqlCnx As New SqlClient.SqlConnection(Me._TransaccionLDCOM.Conexion.StringDeConexion)
                Dim SqlCmd As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & cNombreTempCentros & "') Begin Drop Table " & cNombreTempCentros & " End", SqlCnx)
                SqlCmd.Connection.Open()
                SqlCmd.ExecuteNonQuery()
            End Using
            ' ***********************************************************************
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 when no numeric ID exists, and throws with the query's error when the query
    ''' fails.
    ''' </summary>
    Public Function GetNext_IdentitySAP() As Long
        ' Next numeric ID for the company and chain in _Cols, taken as the catalog's largest
        ' numeric ID plus one.
        Dim SqlMax_Secuen As New TQuery(Me._TransaccionLDCOM.Conexion)
        ' ISNULL turns the MAX over no rows into 0, so this aggregate returns one row with 0
        ' rather than NULL when nothing matches.
        SqlMax_Secuen.Selected(New TField("", "isnull(max(CAST(A.id AS BIGINT)),0)", "Maximo"))
        SqlMax_Secuen.From(New TFrom("SAP_Catalogo_Centro_Costo", "A", True))
        SqlMax_Secuen.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
        SqlMax_Secuen.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cadena))
        ' Only IDs for which ISNUMERIC returns 1 take part, so non-numeric IDs do not affect the
        ' maximum.
        SqlMax_Secuen.Where(New TField("", "isnumeric(A.ID)"), OperadoresFiltros.Igual, New TValue(1))
        ' ***********************************************************************
        If SqlMax_Secuen.Open = True Then
            ' ***********************************************************************
            If IsDBNull(SqlMax_Secuen.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' Example: numeric IDs 7 and 12 give a maximum of 12, so the next ID is 13. With
                ' none, the maximum is 0, so the result is 1.
                Return SqlMax_Secuen.Data.Rows(0)("Maximo") + 1
            End If

            ' ***********************************************************************
        Else
            ' Unlike the other methods here, a failed query throws instead of returning a flag, so
            ' callers need a Try block (Insert_SAP_CC has one).
            Throw New System.Exception(SqlMax_Secuen.MSG_Error)
        End If
        ' ***********************************************************************
    End Function
    ''' <summary>
    ''' Returns, without reading any table, a single row with ID 1 and Nombre "Centro Costo". These
    ''' are the dimension values that the SAP inserts write.
    ''' </summary>
    Public Function List_Nombres(ByVal Param As ParamFilter) As Boolean
        Try
            ' ***********************************************************************
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            ' ***********************************************************************
            Sql.Selected(New TValue("1", "ID"))
            Sql.Selected(New TValue("Centro Costo", "Nombre"))
            ' ***********************************************************************
            If Sql.Open Then
                ' A constant SELECT yields one row, so _Eof is normally False here.
                Me._Eof = (Sql.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List_Nombres")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
            ' ***********************************************************************
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists each distinct Dimension_ID and Dimension_Nombre pair among active rows of the company
    ''' and chain, sorted by dimension, as ID and Nombre columns.
    ''' </summary>
    Public Function List_NombresSAP(ByVal Param As ParamFilter) As Boolean
        Try
            ' ***********************************************************************
            Dim Sql As New TQuery(Me._TransaccionLDCOM.Conexion)
            ' ***********************************************************************
            Sql.Distinct = True
            Sql.Selected(New TField("A", "Dimension_ID", "ID"))
            Sql.Selected(New TField("A", "Dimension_Nombre", "Nombre"))
            Sql.From(New TFrom("SAP_Catalogo_Centro_Costo", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            Sql.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(1))
            Sql.OrdenBy(New TField("A", "Dimension_ID"), TipoOrden.Ascendente)
            ' ***********************************************************************
            If Sql.Open Then
                Me._Eof = (Sql.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List_NombresSAP")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
            ' ***********************************************************************
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols. The result must contain every
    ''' column read below, which is why the SAP queries alias and synthesize columns to these names.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        ' Only row 0 is read; any further rows stay in _Data.
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Empresa = .Item("Empresa")
            Me._Cols.ID = .Item("ID")
            Me._Cols.Centro_Costo = .Item("Centro_Costo")
            Me._Cols.Nombre = .Item("Nombre")
            Me._Cols.Padres = .Item("Padres")
            Me._Cols.Nivel = .Item("Nivel")
            Me._Cols.Estado = .Item("Estado")
            Me._Cols.Actualizacion = .Item("Fecha_Actualizacion")
        End With
    End Sub

    ''' <summary>
    ''' Fixed at 1; the SAP inserts take their IDs from GetNext_IdentitySAP instead.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
    ''' <summary>
    ''' Counts the rows of pDatos whose Centro_Costo starts with the code in _Cols.Centro_Costo, and
    ''' returns True only when that count is exactly one.
    ''' </summary>
    Private Function EsHoja(ByVal pDatos As System.Data.DataTable) As Boolean
        ' Example: for code "100", the filter is Centro_Costo like '100%'. Rows "100" and "1001"
        ' give a count of 2, so the result is False; "100" alone gives True. The code is inserted
        ' into the filter text unchanged.
        Dim dv As New System.Data.DataView(pDatos, pDatos.Columns("Centro_Costo").ToString & " like '" & Me._Cols.Centro_Costo & "%'", "", DataViewRowState.CurrentRows)
        If dv.Count = 1 Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
