' Maps the Eco_Marca table, whose brand rows are keyed by company and brand id, to a TRegEcoMarca
' record held in _Cols. Every statement is built with the TInsert, TUpdate, TDelete and TQuery
' builders on the inherited transaction's connection. Callers fill Col and then call Insert,
' Modify, Remove or ListKey, and ListKey copies the matching row back into Col through
' Record_Load. ListFiltro and Lista return separate lists without touching Col, and
' Marca_InsertaLDCOM brings the table in line with an incoming brand list. The data methods catch
' errors, log them through Save_Msg, copy the text to _MsgError and return False or Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data


Public Class TEcoMarca
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record: the write methods read keys and values from it, and ListKey and Record_Load
    ''' overwrite it; the constructor creates an empty one.
    ''' </summary>
    Private _Cols As TRegEcoMarca

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegEcoMarca
    End Sub
    ''' <summary>
    ''' The setter replaces the record by reference, so later changes the caller makes to that
    ''' object are seen by Insert, Modify and the others.
    ''' </summary>
    Public Property Col() As TRegEcoMarca
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoMarca)
            _Cols = value
        End Set
    End Property
#Region "Metodos"
    Public Overrides Function Insert() As Boolean
        Try
            Dim pSql As New TInsert(_Transaccion.Conexion)

            ' The id comes from GetNext_Identity, which takes the maximum per company, so Emp_Id
            ' must be set before calling Insert; the new id is written back into Col so the caller
            ' can read it, e.g. existing ids 1 to 7 give 8.
            _Cols.Marca_Id = GetNext_Identity()

            pSql.Table = "Eco_Marca"
            pSql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            pSql.Into("Marca_Id", New TValue(_Cols.Marca_Id))
            pSql.Into("Marca_Nombre", New TValue(_Cols.Nombre))
            pSql.Into("Marca_Estado", New TValue(_Cols.Estado))
            ' The timestamp is the local clock at the moment of the call, not a value from Col.
            pSql.Into("Marca_Fec_Actualizacion", New TValue(Now))

            If pSql.Execute() Then
                Return True
            End If
            Save_Msg(Me, pSql.MSG_Error, "Insert")
            _MsgError = pSql.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only name, state and timestamp are changed; the two key columns in the WHERE pick the row
    ''' and are never updated.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim pSql As New TUpdate(_Transaccion.Conexion)
            pSql.Table = "Eco_Marca"
            pSql.SetValue("Marca_Nombre", New TValue(_Cols.Nombre))
            pSql.SetValue("Marca_Estado", New TValue(_Cols.Estado))
            pSql.SetValue("Marca_Fec_Actualizacion", New TValue(Now))
            pSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            pSql.Where(New TField("Marca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Id))

            If pSql.Execute() Then
                Return True
            End If
            Save_Msg(Me, pSql.MSG_Error, "Modify")
            _MsgError = pSql.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the same company and brand key, so only that one brand row is targeted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim pSql As New TDelete(_Transaccion.Conexion)
            pSql.Table = "Eco_Marca"
            pSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            pSql.Where(New TField("Marca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Id))

            If pSql.Execute() Then
                Return True
            End If
            Save_Msg(Me, pSql.MSG_Error, "Remove")
            _MsgError = pSql.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim pSql As New TQuery(_Transaccion.Conexion)

            pSql.Selected(New TField("A", "Emp_Id"))
            pSql.Selected(New TField("A", "Marca_Id"))
            pSql.Selected(New TField("A", "Marca_Nombre"))
            pSql.Selected(New TField("A", "Marca_Estado"))
            pSql.From(New TFrom("Eco_Marca", "A", True))
            pSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            pSql.Where(New TField("Marca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Id))

            ' When rows are found, Clear runs before the result table is added so that it becomes
            ' Tables(0), which Record_Load reads; with no rows, Eof is set, Col is reset so no
            ' stale values stay, and False is returned with "No hay datos".
            If pSql.Open() Then
                If pSql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(pSql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            End If
            Save_Msg(Me, pSql.MSG_Error, "ListKey")
            _MsgError = pSql.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always restricted to Param.Empresa; TipoFiltro Nombre adds a Parecido match on the name,
    ''' Codigo compares Marca_Id with the value in Param.Nombre, and any other type returns every
    ''' brand of the company, ordered by name. Nothing is returned both when no rows match and when
    ''' Open fails, so callers must test for Nothing rather than for an empty list.
    ''' </summary>
    Public Function ListFiltro(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegEcoMarca)
        Try
            Dim pSql As New TQuery(_Transaccion.Conexion)
            Dim _Lista As New List(Of TRegEcoMarca)
            ' The aliases Id, Nombre and Estado are the column names the loop below reads from
            ' each row.
            pSql.Selected(New TField("A", "Marca_Id", "Id"))
            pSql.Selected(New TField("A", "Marca_Nombre", "Nombre"))
            pSql.Selected(New TField("A", "Marca_Estado", "Estado"))
            pSql.From(New TFrom("Eco_Marca", "A", True))
            pSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                pSql.Where(New TField("A", "Marca_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                pSql.Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If
            pSql.OrdenBy(New TField("A", "Marca_Nombre"), TipoOrden.Ascendente)
            If pSql.Open() Then
                If pSql.RowCount > 0 Then
                    For Each row As DataRow In pSql.Data.Rows
                        Dim Entidad As New TRegEcoMarca
                        Entidad.Marca_Id = row.Item("Id")
                        Entidad.Nombre = row.Item("Nombre")
                        Entidad.Estado = row.Item("Estado")
                        _Lista.Add(Entidad)
                    Next
                Else
                    _Lista = Nothing
                End If
            Else
                _Lista = Nothing
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every brand of the company whatever its state, with no ordering; Estado is not
    ''' selected, so it stays at the default of a new TRegEcoMarca, and Nothing replaces an empty
    ''' list.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegEcoMarca)
        Try
            Dim pSql As New TQuery(_Transaccion.Conexion)
            Dim _Lista As New List(Of TRegEcoMarca)
            pSql.Selected(New TField("A", "Marca_Id", "Id"))
            pSql.Selected(New TField("A", "Marca_Nombre", "Nombre"))
            pSql.From(New TFrom("Eco_Marca", "A", True))
            pSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If pSql.Open() Then
                If pSql.RowCount > 0 Then
                    For Each row As DataRow In pSql.Data.Rows
                        Dim Entidad As New TRegEcoMarca
                        Entidad.Marca_Id = row.Item("Id")
                        Entidad.Nombre = row.Item("Nombre")
                        _Lista.Add(Entidad)
                    Next
                Else
                    _Lista = Nothing
                End If
            Else
                _Lista = Nothing
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works in two phases: first every active ("A") brand of the company is marked "I", then each
    ''' brand in the list is updated to active with its new name, or inserted when no row has its
    ''' key. Example: active 1, 2, 3 and a list of 2 and 5 leave 1 and 3 inactive, 2 active and
    ''' renamed, and 5 inserted as active. An empty list leaves all brands inactive and returns
    ''' True.
    ''' </summary>
    Public Function Marca_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaMarca As List(Of WELVAVEX.AccesoTablas.TRegMarca)) As Boolean
        Try
            Dim pSql As New TUpdate(_Transaccion.Conexion)


            ' The same builder is reused, so Clear is needed before each statement to drop the SET
            ' values and WHERE conditions of the previous one.
            pSql.Clear()
            pSql.SetValue("Marca_Estado", New TValue("I"))
            pSql.Table = "Eco_Marca"
            pSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            pSql.Where(New TField("Marca_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            If Not pSql.Execute() Then
                Save_Msg(Me, pSql.MSG_Error, "Marca_InsertaLDCOM")
                _MsgError = pSql.MSG_Error
                Return False
            End If
            ' The first failure returns False at once; statements already run, including the
            ' deactivation, are not reverted by this method.
            For Each lns As TRegMarca In pListaMarca
                pSql.Clear()
                pSql.Table = "Eco_Marca"
                pSql.SetValue("Marca_Nombre", New TValue(lns.Nombre))
                pSql.SetValue("Marca_Estado", New TValue("A"))
                pSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                pSql.Where(New TField("Marca_Id"), OperadoresFiltros.Igual, New TValue(lns.Marca_Id))
                If pSql.Execute() Then
                    ' Zero affected rows means the key is not in the table yet, so the brand is
                    ' inserted with the id from the list rather than one from GetNext_Identity;
                    ' this insert sets no Marca_Fec_Actualizacion.
                    If pSql.RowAfected = 0 Then
                        Dim pSqlm As New TInsert(_Transaccion.Conexion)
                        pSqlm.Table = "Eco_Marca"
                        pSqlm.Into("Emp_Id", New TValue(pEmp_Id))
                        pSqlm.Into("Marca_Id", New TValue(lns.Marca_Id))
                        pSqlm.Into("Marca_Nombre", New TValue(lns.Nombre))
                        pSqlm.Into("Marca_Estado", New TValue("A"))
                        If Not pSqlm.Execute() Then
                            Save_Msg(Me, pSqlm.MSG_Error, "Insert")
                            _MsgError = pSqlm.MSG_Error
                            Return False
                        End If
                    End If
                Else
                    Save_Msg(Me, pSql.MSG_Error, "Modify")
                    _MsgError = pSql.MSG_Error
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

#End Region
    ''' <summary>
    ''' Requires at least one row in _Data.Tables(0), which ListKey guarantees before calling; only
    ''' the name is guarded against DBNull and becomes "" in that case.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        Dim row As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = row.Item("Emp_Id")
        _Cols.Marca_Id = row.Item("Marca_Id")
        _Cols.Estado = row.Item("Marca_Estado")
        _Cols.Nombre = IIf(Not IsDBNull(row.Item("Marca_Nombre")), row.Item("Marca_Nombre"), "")
        row = Nothing
    End Sub

    ''' <summary>
    ''' Computes MAX(Marca_Id) + 1 within the current company: a company with no brands gives a null
    ''' maximum and so 1, as does a failed Open. There is no Try here, so errors surface in Insert's
    ''' handler.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim pSql As New TQuery(_Transaccion.Conexion)
        pSql.Selected(New TMax(New TField("A", "Marca_Id"), "Maximo"))
        pSql.From(New TFrom("Eco_Marca", "A", True))
        pSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If pSql.Open Then
            If IsDBNull(pSql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return pSql.Data.Rows(0).Item("Maximo") + 1
            End If
        End If
        Return 1
    End Function
End Class
