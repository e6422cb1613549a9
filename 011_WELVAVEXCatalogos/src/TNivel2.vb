' Reads and writes rows of the Nivel2 table, each identified by the triple Emp_id, Nivel1_id and
' Nivel2_id, by building TInsert, TUpdate, TDelete and TQuery objects on the inherited
' transaction's connection. One current record lives in _Cols: callers set its key fields through
' Col, then Insert, Modify, Remove or ListKey read them, and ListKey fills the record back from
' the database through Record_Load and CargarTitulos. List fills the inherited _Data set, while
' Lista, Lista_Todos and Nivel2_ListaEcommerce return typed lists instead. The public methods
' report failures by logging through Metodos.Save_Msg and storing the text in _MsgError, returning
' False or Nothing rather than letting the error escape.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES

Public Class TNivel2
    Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "Declaraciones"
    ''' <summary>
    ''' The current record shared by every CRUD method; the constructor creates it, so it is not
    ''' Nothing unless a caller assigns Nothing through Col.
    ''' </summary>
    Private _Cols As TRegNivel2
#End Region
#Region "Constructor"

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegNivel2
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Returns the same instance the CRUD methods use, so fields written here before Insert,
    ''' Modify, Remove or ListKey are the ones those methods send, and fields read after ListKey are
    ''' the loaded ones.
    ''' </summary>
    Public Property Col() As TRegNivel2
        Get
            Return _Cols
        End Get
        Set(value As TRegNivel2)
            _Cols = value
        End Set
    End Property
#End Region
#Region "CRUD"
    Public Overrides Function Insert() As Boolean
        Try
            Dim obj As New TInsert(Me._Transaccion.Conexion)
            obj.Table = "Nivel2"
            ' The new id is worked out before the insert and written back into _Cols, so the
            ' caller can read it afterwards; for a company and Nivel1 whose highest Nivel2_id is 5
            ' the row gets 6.
            _Cols.Nivel2_id = GetNext_Identity()
            obj.Into("Emp_id", New TValue(_Cols.Emp_id))
            obj.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
            obj.Into("Nivel2_id", New TValue(_Cols.Nivel2_id))
            obj.Into("Nivel2_Nombre", New TValue(_Cols.Nombre))
            ' The update timestamp is taken from the local clock at the moment the statement is
            ' built.
            obj.Into("Nivel2_Fec_Actualizacion", New TValue(Now))
            If obj.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, obj.MSG_Error, "Insert")
                _MsgError = obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the name and the timestamp change; the three key columns are used solely to select the
    ''' row, so a key cannot be changed through this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim obj As New TUpdate(Me._Transaccion.Conexion)
            obj.Table = "Nivel2"
            obj.SetValue("Nivel2_Nombre", New TValue(_Cols.Nombre))
            obj.SetValue("Nivel2_Fec_Actualizacion", New TValue(Now))
            obj.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            obj.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            obj.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            If obj.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, obj.MSG_Error, "Modify")
                _MsgError = obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The delete is limited by the full composite key, so it targets at most the one Nivel2 row
    ''' under the given company and Nivel1.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try


            Dim obj As New TDelete(Me._Transaccion.Conexion)
            obj.Table = "Nivel2"
            obj.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            obj.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            obj.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            If obj.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, obj.MSG_Error, "Remove")
                _MsgError = obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one record by its full key; on success the inherited data set holds the row and _Cols
    ''' is filled, and with no match _Eof is set, _Cols is reset and False is returned with the
    ''' message "No hay datos".
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try


            Dim obj As New TQuery(Me._Transaccion.Conexion)
            obj.Selected(New TField("A", "Emp_id"))
            obj.Selected(New TField("A", "Nivel1_id"))
            obj.Selected(New TField("A", "Nivel2_id"))
            obj.Selected(New TField("A", "Nivel2_Nombre"))
            obj.From(New TFrom("Nivel2", "A", True))
            obj.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            obj.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            obj.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            If obj.Open Then
                If obj.RowCount > 0 Then
                    _Eof = False
                    ' The data set is cleared before the result table is added because Record_Load
                    ' reads Tables(0), which must be this query's table.
                    Clear()
                    _Data.Tables.Add(obj.Data)
                    Record_Load()
                    ' Titles are added after Record_Load, which begins by calling Initialize on
                    ' _Cols, so the configured level names end up on the loaded record.
                    CargarTitulos()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, obj.MSG_Error, "ListKey")
                _MsgError = obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Dim obj As TQuery
        Dim Titulo As String
        Try
            ' The header for the name column comes from the general parameters, falling back to
            ' the literal "Nivel2" when they cannot be loaded.
            Dim ParamGeneral As New TParametrosGeneral(Me._Transaccion.Conexion)
            If ParamGeneral.Load Then
                Titulo = ParamGeneral.Param.Nivel2_Name
            Else
                Titulo = "Nivel2"

            End If
            obj = New TQuery(Me._Transaccion.Conexion)
            obj.Selected(New TField("A", "Nivel2_id", "Id"))
            obj.Selected(New TField("A", "Nivel2_Nombre", Titulo))
            obj.From(New TFrom("Nivel2", "A", True))
            ' Company and Nivel1 are always filtered; TipoFiltro then adds either a Parecido match
            ' on the name or an equality on the id, and any other value adds no further condition.
            obj.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            obj.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
            If Param.TipoFiltro = TParam.Nombre Then
                obj.Where(New TField("A", "Nivel2_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                obj.Where(New TField("A", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If


            obj.OrdenBy(New TField("A", "Nivel2_Nombre"), TipoOrden.Ascendente)
            If obj.Open Then
                ' An empty result still returns True; callers must check _Eof, which becomes True
                ' when RowCount is 0.
                _Eof = Not (obj.RowCount > 0)
                Clear()
                _Data.Tables.Add(obj.Data)
                _MsgError = ""
                ' List leaves no current record, so _Cols is reset after the grid data is loaded.
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, obj.MSG_Error, "List")
                _MsgError = obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Gives a typed list of the Nivel2 entries under one company and Nivel1, using the same
    ''' filters as List but fixed column aliases; the result is an empty list when nothing matches
    ''' and Nothing when the query fails or an error is raised.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegNivel2)
        Dim obj As TQuery
        Dim Titulo As String
        Try
            Dim Reg As New List(Of TRegNivel2)
            Dim ParamGeneral As New TParametrosGeneral(Me._Transaccion.Conexion)
            If ParamGeneral.Load Then
                Titulo = ParamGeneral.Param.Nivel2_Name
            Else
                Titulo = "Nivel2"
            End If


            obj = New TQuery(Me._Transaccion.Conexion)
            obj.Selected(New TField("A", "Nivel2_id", "Id"))
            obj.Selected(New TField("A", "Nivel2_Nombre", "Nombre"))
            obj.From(New TFrom("Nivel2", "A", True))
            obj.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            obj.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))


            If Param.TipoFiltro = TParam.Nombre Then
                obj.Where(New TField("A", "Nivel2_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                obj.Where(New TField("A", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            obj.OrdenBy(New TField("A", "Nivel2_Nombre"), TipoOrden.Ascendente)
            If obj.Open Then
                If obj.RowCount > 0 Then
                    ' Each row becomes a record carrying only Nombre and Nivel2_id; the other
                    ' fields keep whatever values a new TRegNivel2 has.
                    Reg = (From A In obj.Data.Rows
                           Select New TRegNivel2 With {.Nombre = A("Nombre"),
                                                       .Nivel2_id = A("Id")}).ToList
                End If
            Else
                Reg = Nothing
            End If
            Return Reg
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Like Lista but spans every Nivel1 of the company, so Nivel1_id is also returned to tell
    ''' apart entries that share a Nivel2_id under different Nivel1 values.
    ''' </summary>
    Public Function Lista_Todos(ByVal Param As ParamFilter) As List(Of TRegNivel2)
        Dim obj As TQuery
        Dim Titulo As String
        Try
            Dim Reg As New List(Of TRegNivel2)
            Dim ParamGeneral As New TParametrosGeneral(Me._Transaccion.Conexion)
            If ParamGeneral.Load Then
                Titulo = ParamGeneral.Param.Nivel2_Name
            Else
                Titulo = "Nivel2"
            End If


            obj = New TQuery(Me._Transaccion.Conexion)
            obj.Selected(New TField("A", "Nivel1_id", "Nivel1_Id"))
            obj.Selected(New TField("A", "Nivel2_id", "Nivel2_Id"))
            obj.Selected(New TField("A", "Nivel2_Nombre", "Nombre"))
            obj.From(New TFrom("Nivel2", "A", True))
            obj.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                obj.Where(New TField("A", "Nivel2_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                obj.Where(New TField("A", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            obj.OrdenBy(New TField("A", "Nivel2_Nombre"), TipoOrden.Ascendente)
            If obj.Open Then
                If obj.RowCount > 0 Then
                    ' Rows are mapped by the aliases set in the query, so renaming an alias in
                    ' Selected requires the same change here.
                    Reg = (From A In obj.Data.Rows
                           Select New TRegNivel2 With {.Nombre = A("Nombre"),
                                                       .Nivel2_id = A("Nivel2_Id"),
                                                       .Nivel1_id = A("Nivel1_Id")}).ToList
                End If
            Else
                Reg = Nothing
            End If
            Return Reg
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads the first row of the first table without checking for rows, relying on ListKey to call
    ''' it only when RowCount is greater than zero.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Nivel1_id = .Item("Nivel1_id")
            _Cols.Nivel2_id = .Item("Nivel2_id")
            ' A database null name becomes an empty string, while the key columns are copied as
            ' they are.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Nivel2_Nombre")), .Item("Nivel2_Nombre"), "")
        End With
    End Sub
    ''' <summary>
    ''' Computes the next Nivel2_id as MAX plus one within the same company and Nivel1; when no rows
    ''' exist MAX is null and 1 is returned, and for a maximum of 7 the result is 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim obj As New TQuery(Me._Transaccion.Conexion)
        obj.Selected(New TMax(New TField("A", "Nivel2_id"), "Maximo"))
        obj.From(New TFrom("Nivel2", "A", True))
        obj.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        obj.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
        If obj.Open Then
            If IsDBNull(obj.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return obj.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query raises an error carrying the query message.
            Throw New Exception(obj.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Copies the configured display names of both levels into the current record, falling back to
    ''' the literals "Nivel1" and "Nivel2" when the general parameters do not load.
    ''' </summary>
    Private Sub CargarTitulos()


        Dim Tparam As New TParametrosGeneral(Me._Transaccion.Conexion)
        If Tparam.Load Then

            _Cols.Titulo_Nivel1 = Tparam.Param.Nivel1_Name
            _Cols.Titulo_Nivel2 = Tparam.Param.Nivel2_Name
        Else
            _Cols.Titulo_Nivel1 = "Nivel1"
            _Cols.Titulo_Nivel2 = "Nivel2"
        End If
    End Sub
    ''' <summary>
    ''' Returns every Nivel2 entry of one company across all Nivel1 values, with all three key
    ''' fields and the name; no ordering is requested, so the row order is whatever the database
    ''' returns, and as in Lista an empty list means no rows while Nothing means failure.
    ''' </summary>
    Public Function Nivel2_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegNivel2)
        Try
            Dim obj As New TQuery(Me._Transaccion.Conexion)
            Dim Reg As New List(Of TRegNivel2)

            obj.Selected(New TField("A", "Emp_id", "EmpId"))
            obj.Selected(New TField("A", "Nivel1_id", "Nivel1Id"))
            obj.Selected(New TField("A", "Nivel2_id", "Id"))
            obj.Selected(New TField("A", "Nivel2_Nombre", "Nombre"))
            obj.From(New TFrom("Nivel2", "A", True))
            obj.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If obj.Open Then
                If obj.RowCount > 0 Then
                    Reg = (From A In obj.Data.Rows
                           Select New TRegNivel2 With {.Emp_id = A("EmpId"),
                                                        .Nivel1_id = A("Nivel1Id"),
                                                        .Nombre = A("Nombre"),
                                                       .Nivel2_id = A("Id")}).ToList
                End If
            Else
                Reg = Nothing
            End If
            Return Reg
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region


End Class
