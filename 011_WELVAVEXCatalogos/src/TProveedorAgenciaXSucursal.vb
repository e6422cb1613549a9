' Reads and writes rows of Proveedor_Agencia_x_Sucursal, which link an empresa, a sucursal and a
' proveedor to an agencia along with its purchase days, on top of TManagerTable. Col holds one
' record: Insert and Remove take their values and key from it, Modify chains the two, and ListKey
' fills it from the first row it reads through Record_Load. List instead leaves its rows in _Data
' and resets Col. Every method writes on _Transaccion's connection, and on failure logs through
' Save_Msg, stores the text in _MsgError and returns False instead of throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TProveedorAgenciaXSucursal : Inherits TManagerTable

#Region "Variables privadas"
    ''' <summary>
    ''' Current record buffer, read as key and values by Insert, Remove and ListKey, and written by
    ''' Record_Load.
    ''' </summary>
    Private _Cols As New TRegProveedorAgenciaXSucursal
#End Region

#Region "Propiedades publicas"
    Public Property Col() As TRegProveedorAgenciaXSucursal
        Get
            Return _Cols
        End Get
        Set(value As TRegProveedorAgenciaXSucursal)
            _Cols = value
        End Set
    End Property
#End Region

#Region "Metodos generador"
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Writes every column from _Cols except the update date, which is always stamped with Now, so
    ''' any Fec_Actualizacion set in Col is ignored.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim ins As New TInsert(_Transaccion.Conexion)
            ins.Table = "Proveedor_Agencia_x_Sucursal"
            ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ins.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            ins.Into("Agencia_Id", New TValue(_Cols.Agencia_Id))
            ins.Into("PXS_Dias_Compra", New TValue(_Cols.Dias_Compra))
            ins.Into("PXS_Fec_Actualizacion", New TValue(Now))
            If ins.Execute Then
                Return True
            End If
            Save_Msg(Me, ins.MSG_Error, "Insert")
            _MsgError = ins.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Update is done as a delete followed by an insert of the same _Cols, so its key fields must
    ''' hold the existing row's key; Insert runs only when Remove reports success.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            If Remove() Then
                Return Insert()
            End If
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message

            Return False
        End Try
    End Function
    ''' <summary>
    ''' The filter has no Agencia_Id, so it deletes every agency row for that empresa, sucursal and
    ''' proveedor: with rows for agencias 1 and 2 under the same three keys, both go.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)
            del.Table = "Proveedor_Agencia_x_Sucursal"
            del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            del.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            If del.Execute Then
                Return True
            End If
            Save_Msg(Me, del.MSG_Error, "Remove")
            _MsgError = del.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists A and B in FROM and joins them through the WHERE equalities on Emp_Id, Prov_Id and
    ''' Agencia_Id, so a link whose agency has no Proveedor_Agencia row is not found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)

            qry.Selected(New TField("A", "Emp_Id"))
            qry.Selected(New TField("A", "Suc_Id"))
            qry.Selected(New TField("A", "Prov_Id"))
            qry.Selected(New TField("A", "Agencia_Id"))
            qry.Selected(New TField("B", "Agencia_Nombre"))
            qry.Selected(New TField("A", "PXS_Dias_Compra"))
            qry.Selected(New TField("A", "PXS_Fec_Actualizacion"))
            qry.From(New TFrom("Proveedor_Agencia_x_Sucursal", "A", True))
            qry.From(New TFrom("Proveedor_Agencia", "B", True))

            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            qry.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            qry.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
            qry.Where(New TField("B", "Agencia_Id"), OperadoresFiltros.Igual, New TField("A", "Agencia_Id"))

            If qry.Open Then
                ' With zero rows, _Eof is set, Col is reset and False is returned; the caller can
                ' tell this from a query error only by the "No hay datos" text in _MsgError.
                If qry.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes the new result Tables(0), which Record_Load reads.
                    Clear()
                    _Data.Tables.Add(qry.Data)
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
            Save_Msg(Me, qry.MSG_Error, "ListKey")
            _MsgError = qry.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Starts from Proveedor, inner joins its agencies and then their links to the sucursal in
    ''' Param, so only proveedores with at least one agency assigned to that sucursal appear.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Dim J2 As New TJoin(TTipoJoin.Inner, "Proveedor_Agencia", "B", True)
            J2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            J2.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("P", "Prov_Id"))

            Dim J3 As New TJoin(TTipoJoin.Inner, "Proveedor_Agencia_x_Sucursal", "A", True)
            J3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            J3.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("B", "Prov_Id"))
            J3.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TField("B", "Agencia_Id"))
            ' The sucursal filter sits in the join condition; with an inner join it drops rows
            ' just as a WHERE test would.
            J3.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("A", "Emp_Id"))
            qry.Selected(New TField("A", "Suc_Id"))
            qry.Selected(New TField("P", "Prov_Id"))
            qry.Selected(New TField("P", "Prov_Nombre"))
            qry.Selected(New TField("B", "Agencia_Id"))
            qry.Selected(New TField("B", "Agencia_Nombre"))
            qry.Selected(New TField("A", "PXS_Dias_Compra"))
            qry.Selected(New TField("A", "PXS_Fec_Actualizacion"))
            qry.From(New TFrom("Proveedor", "P", True))
            qry.From(J2)
            qry.From(J3)

            ' The empresa filter is applied on B, whose Emp_Id the joins tie to both P and A.
            qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If qry.Open Then
                ' Unlike ListKey, an empty result still returns True; callers must check Eof
                ' instead.
                _Eof = qry.RowCount <= 0

                Clear()
                _Data.Tables.Add(qry.Data)
                _MsgError = ""
                ' Col is reset rather than loaded, since the result may hold many rows.
                _Cols.Initialize()
                Return True
            End If

            Save_Msg(Me, qry.MSG_Error, "List")
            _MsgError = qry.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads only the first row of Tables(0) and expects at least one row, which ListKey checks
    ''' before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        Dim row As DataRow = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = CInt(row("Emp_Id"))
        _Cols.Suc_Id = CInt(row("Suc_Id"))
        _Cols.Prov_Id = CInt(row("Prov_Id"))
        _Cols.Agencia_Id = CInt(row("Agencia_Id"))
        _Cols.Agencia_Nombre = CStr(row("Agencia_Nombre"))
        _Cols.Dias_Compra = CStr(row("PXS_Dias_Compra"))
        _Cols.Fec_Actualizacion = CDate(row("PXS_Fec_Actualizacion"))

        row = Nothing
    End Sub
    ''' <summary>
    ''' Returns a fixed 1; Insert takes every key from _Cols rather than from a generated identity.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region

End Class
