' Keeps rows of the Precio_Articulo_Exceden_Costo table, one per company, article import, article
' and provider, each holding net cost, gross cost, maximum price, their current counterparts and a
' state. Callers fill Col with a record, then call Insert, Modify or Remove, each of which builds
' one statement on the connection of _Transaccion. ListKey reads rows back by company and import
' and copies the first row into Col through Record_Load. List instead fills the data set with a
' joined grid for display and leaves Col reset. On failure every method logs through Save_Msg,
' stores the text in _MsgError and returns False.
Imports System
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TPrecioArticuloExcedenCosto
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Holds the current record: Insert, Modify and Remove take their keys and values from it, and
    ''' Record_Load writes into it.
    ''' </summary>
    Private _Cols As New TRegPrecioArticuloExcedenCosto
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Assigning Col replaces the whole record object, so later statements read from the newly
    ''' assigned instance.
    ''' </summary>
    Public Property Col() As TRegPrecioArticuloExcedenCosto
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPrecioArticuloExcedenCosto)
            _Cols = Value
        End Set
    End Property

#Region "Funciones Mantenimientos"
    ''' <summary>
    ''' Inserts the Col record; Art_Exc_Fecha_Actualizacion is not taken from Col but stamped with
    ''' the local clock at call time.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TInsert
        Try
            Sql = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Sql.Table = "Precio_Articulo_Exceden_Costo"
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("Articulo_Importacion_id", New TValue(_Cols.Articulo_Importacion_id))
            Sql.Into("Articulo_Id", New TValue(_Cols.Articulo_id))
            Sql.Into("Prov_id", New TValue(_Cols.Prov_id))
            Sql.Into("Art_Exc_Costo_Neto", New TValue(_Cols.Art_Exc_Costo_Neto))
            Sql.Into("Art_Exc_Costo_Neto_Actual", New TValue(_Cols.Art_Exc_Costo_Neto_Actual))
            Sql.Into("Art_Exc_Costo_Bruto", New TValue(_Cols.Art_Exc_Costo_Bruto))
            Sql.Into("Art_Exc_Costo_Bruto_Actual", New TValue(_Cols.Art_Exc_Costo_Bruto_Actual))
            Sql.Into("Art_Exc_Precio_Maximo", New TValue(_Cols.Art_Exc_Precio_Maximo))
            Sql.Into("Art_Exc_Precio_Maximo_Actual", New TValue(_Cols.Art_Exc_Precio_Maximo_Actual))
            Sql.Into("Art_Exc_Estado", New TValue(_Cols.Art_Exc_Estado))
            Sql.Into("Art_Exc_Fecha_Actualizacion", New TValue(Now()))
            ' A False result from Execute and a caught exception end the same way: the message is
            ' logged under the action name and kept in _MsgError.
            If Sql.Execute = True Then Return True Else Save_Msg(Me, Sql.MSG_Error, "Insert") : _MsgError = Sql.MSG_Error : Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the seven value columns of the row matched by all four key columns; the key columns
    ''' and Art_Exc_Fecha_Actualizacion are left as they were.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TUpdate
        Try
            Sql = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Sql.Table = "Precio_Articulo_Exceden_Costo"
            Sql.SetValue("Art_Exc_Costo_Neto", New TValue(_Cols.Art_Exc_Costo_Neto))
            Sql.SetValue("Art_Exc_Costo_Neto_Actual", New TValue(_Cols.Art_Exc_Costo_Neto_Actual))
            Sql.SetValue("Art_Exc_Costo_Bruto", New TValue(_Cols.Art_Exc_Costo_Bruto))
            Sql.SetValue("Art_Exc_Costo_Bruto_Actual", New TValue(_Cols.Art_Exc_Costo_Bruto_Actual))
            Sql.SetValue("Art_Exc_Precio_Maximo", New TValue(_Cols.Art_Exc_Precio_Maximo))
            Sql.SetValue("Art_Exc_Precio_Maximo_Actual", New TValue(_Cols.Art_Exc_Precio_Maximo_Actual))
            Sql.SetValue("Art_Exc_Estado", New TValue(_Cols.Art_Exc_Estado))
            ' These are the same four columns Insert writes as keys, so Modify reaches a row only
            ' when Col carries all four of its values.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Articulo_Importacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Importacion_id))
            Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))
            Sql.Where(New TField("Prov_id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_id))
            If Sql.Execute = True Then Return True Else Save_Msg(Me, Sql.MSG_Error, "Update") : _MsgError = Sql.MSG_Error : Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the article of Col from its import in its company.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TDelete
        Try
            Sql = New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Sql.Table = "Precio_Articulo_Exceden_Costo"
            ' Only three columns are filtered, with no Prov_id condition, so rows for the same
            ' company, import and article are removed for every provider in one call.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Articulo_Importacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Importacion_id))
            Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))
            If Sql.Execute = True Then Return True Else Save_Msg(Me, Sql.MSG_Error, "Remove") : _MsgError = Sql.MSG_Error : Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
#Region "Lists"
    ''' <summary>
    ''' Filters by company and import only, not by article or provider. With three articles under
    ''' one import, the query returns three rows and Col receives just the first.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TQuery
        Try
            Sql = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Articulo_Importacion_id"))
            Sql.Selected(New TField("A", "Articulo_Id"))
            Sql.Selected(New TField("A", "Prov_id"))
            Sql.Selected(New TField("A", "Art_Exc_Costo_Neto"))
            Sql.Selected(New TField("A", "Art_Exc_Costo_Neto_Actual"))
            Sql.Selected(New TField("A", "Art_Exc_Costo_Bruto"))
            Sql.Selected(New TField("A", "Art_Exc_Costo_Bruto_Actual"))
            Sql.Selected(New TField("A", "Art_Exc_Precio_Maximo"))
            Sql.Selected(New TField("A", "Art_Exc_Precio_Maximo_Actual"))
            Sql.Selected(New TField("A", "Art_Exc_Estado"))
            Sql.From(New TFrom("Precio_Articulo_Exceden_Costo", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Articulo_Importacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Importacion_id))
            If Sql.Open Then
                ' Unlike List, an empty result counts as failure here: Col is reset and _MsgError
                ' gets a fixed message, without logging through Save_Msg.
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the display grid for the company, import and state given in Param; Col is not filled
    ''' from the result.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TQuery
        Try
            Sql = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' A constant 0 is exposed as the ID column on every row.
            Sql.Selected(New TField("", "0", "ID"))
            Sql.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Sql.Selected(New TField("A", "Articulo_id", "Articulo"))
            Sql.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Art_Exc_Costo_Neto", "Art_Exc_Costo_Neto"))
            Sql.Selected(New TField("A", "Art_Exc_Costo_Neto_Actual", "Art_Exc_Costo_Neto_Actual"))
            Sql.Selected(New TField("A", "Art_Exc_Costo_Bruto", "Art_Exc_Costo_Bruto"))
            Sql.Selected(New TField("A", "Art_Exc_Costo_Bruto_Actual", "Art_Exc_Costo_Bruto_Actual"))
            Sql.Selected(New TField("A", "Art_Exc_Precio_Maximo", "Art_Exc_Precio_Maximo"))
            Sql.Selected(New TField("A", "Art_Exc_Precio_Maximo_Actual", "Art_Exc_Precio_Maximo_Actual"))
            Sql.Selected(New TField("C", "Prov_Id", "Prov_Id"))
            Sql.Selected(New TField("C", "Prov_Nombre", "Prov_Nombre"))
            Sql.From(New TFrom("Precio_Articulo_Exceden_Costo", "A", True))
            Sql.From(New TFrom("Articulo", "B", True))
            Sql.From(New TFrom("Proveedor", "C", True))
            ' These four conditions join A to Articulo on company and article and to Proveedor on
            ' company and provider, so a row whose article or provider has no match is dropped
            ' from the grid.
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("C", "Prov_Id"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Articulo_Importacion_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ' Only rows whose Art_Exc_Estado equals Param.Estado are returned.
            Sql.Where(New TField("A", "Art_Exc_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
            If Sql.Open Then
                ' An empty result still returns True, so callers have to check Eof to tell "no
                ' rows" apart from a successful query with rows.
                _Eof = (Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' Col is reset after List, so any record that ListKey loaded earlier is discarded.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
#Region "Funciones Generadas"
    ''' <summary>
    ''' Copies the first row of the first table into Col column by column. It needs at least one
    ''' row, and ListKey calls it only after RowCount is positive.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Importacion_id = .Item("Articulo_Importacion_id")
            _Cols.Articulo_id = .Item("Articulo_Id")
            _Cols.Prov_id = .Item("Prov_id")
            _Cols.Art_Exc_Costo_Neto = .Item("Art_Exc_Costo_Neto")
            _Cols.Art_Exc_Costo_Neto_Actual = .Item("Art_Exc_Costo_Neto_Actual")
            _Cols.Art_Exc_Costo_Bruto = .Item("Art_Exc_Costo_Bruto")
            _Cols.Art_Exc_Costo_Bruto_Actual = .Item("Art_Exc_Costo_Bruto_Actual")
            _Cols.Art_Exc_Precio_Maximo = .Item("Art_Exc_Precio_Maximo")
            _Cols.Art_Exc_Precio_Maximo_Actual = .Item("Art_Exc_Precio_Maximo_Actual")
            _Cols.Art_Exc_Estado = .Item("Art_Exc_Estado")
        End With
    End Sub
    ''' <summary>
    ''' Returns a fixed value rather than reading any sequence or table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region


End Class
