' Stores rows of Precio_Parametro_Proveedor, each a company and supplier pair with an update
' stamp. Insert writes the pair held in Col. Remove deletes every pair of Col's company. ListKey
' checks that one exact pair exists and copies it back into Col through Record_Load. List fills
' _Data with the company's suppliers and their names. Every method catches its own errors and
' answers False, with the message in _MsgError.
Imports System
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
''' <summary>
''' Keeps, per company, the suppliers the price parameters take into account; the supplier
''' counterpart of TPrecioParametroCosto. Insert, Remove and ListKey take their keys from Col.
''' </summary>
Public Class TPrecioParametroProveedor
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' The current row. Insert, Remove and ListKey take their filters from it, and ListKey and List
    ''' both reset it.
    ''' </summary>
    Private _Cols As New TRegPrecioParametroProveedor
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegPrecioParametroProveedor
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPrecioParametroProveedor)
            _Cols = Value
        End Set
    End Property

#Region "Funciones Mantenimientos"
    Public Overrides Function Insert() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TInsert
        Try
            Sql = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Sql.Table = "Precio_Parametro_Proveedor"
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            ' The update date is the local clock at the moment of the insert, not a value taken
            ' from Col.
            Sql.Into("Parametro_Fec_Actualizacion", New TValue(Now()))
            ' Single-line If: when Execute fails, the error is logged under "Insert", stored, and
            ' False is returned.
            If Sql.Execute = True Then Return True Else Save_Msg(Me, Sql.MSG_Error, "Insert") : _MsgError = Sql.MSG_Error : Return False
        Catch ex As Exception
            ' The log tag is the literal method name, not ex.Source.
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A row holds only its key, so there is nothing to change.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only Emp_Id is filtered: every supplier of that company is deleted at once.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TDelete
        Try
            Sql = New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Sql.Table = "Precio_Parametro_Proveedor"
            ' Col.Prov_Id is never read here, so a company's whole supplier set goes in one
            ' statement.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If Sql.Execute = True Then Return True Else Save_Msg(Me, Sql.MSG_Error, "Remove") : _MsgError = Sql.MSG_Error : Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
#Region "Lists"
    Public Overrides Function ListKey() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TQuery
        Try
            Sql = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Prov_Id"))
            Sql.From(New TFrom("Precio_Parametro_Proveedor", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            ' A False result can mean a failed query or no matching row. Only the no-row case sets
            ' _Eof, so a failed query leaves _Eof as the previous call left it.
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear comes before the add, so the query's table is the one left at
                    ' Tables(0), the only table Record_Load reads.
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                ' Col is reset when nothing is found, so a caller never keeps the pair it searched
                ' for as if it had been loaded.
                _Cols.Initialize()
                Return False
            End If
            Save_Msg(Me, Sql.MSG_Error, "ListKey")
            _MsgError = Sql.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The company's suppliers with their names (Empresa, ID, Nombre: the columns Insert reads back).
    ''' True even with no rows: callers check Eof.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TQuery
        Try
            Sql = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id", "Empresa"))
            Sql.Selected(New TField("A", "Prov_Id", "ID"))
            Sql.Selected(New TField("B", "Prov_Nombre", "Nombre"))
            Sql.From(New TFrom("Precio_Parametro_Proveedor", "A", True))
            Sql.From(New TFrom("Proveedor", "B", True))
            ' These two conditions join the tables through the Where clause. A supplier id with no
            ' matching Proveedor row for that company is left out of the list.
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("B", "Prov_Id"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Sql.Open Then
                ' For example, 0 rows gives _Eof True while the function still returns True.
                _Eof = (Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' List never calls Record_Load. Its columns are renamed to Empresa, ID and Nombre,
                ' and Record_Load looks for Emp_Id and Prov_Id.
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, Sql.MSG_Error, "List")
            _MsgError = Sql.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
#Region "Funciones Generadas"
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Prov_Id = .Item("Prov_Id")
        End With
    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        ' Both key parts come from Col, so nothing is generated and 0 is returned.
        Return 0
    End Function
#End Region

End Class
