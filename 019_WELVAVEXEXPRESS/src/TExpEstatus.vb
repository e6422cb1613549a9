' Reads status records of one company from the Exp_Estatus table into TRegExpEstatus objects.
' Lista builds a TQuery that selects id and name, filters by Param.Empresa, sorts by name and maps
' every result row into a list. Record_Load copies the first row of the inherited _Data into the
' single record held in _Cols, which Col exposes.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TExpEstatus
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The current record, filled by Record_Load; the Col setter can replace it entirely.
    ''' </summary>
    Private _Cols As TRegExpEstatus
    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegExpEstatus
    End Sub

    Public Property Col As TRegExpEstatus
        Get
            Return _Cols
        End Get
        Set(value As TRegExpEstatus)
            _Cols = value
        End Set
    End Property

#Region "***** Crud *****"
    Public Overrides Function Insert() As Boolean
        Return True
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    Public Overrides Function ListKey() As Boolean

        Return (True)
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

        Return True
    End Function

#End Region

    Public Function Lista(Param As ParamFilter) As List(Of TRegExpEstatus)
        Try

            Dim Tbl As TQuery = New TQuery(_Transaccion.Conexion)
            Dim Rows As List(Of TRegExpEstatus) = New List(Of TRegExpEstatus)

            ' The aliases Id and Nombre are the keys the mapping below reads, so both places must
            ' change together.
            Tbl.Selected(New TField("A", "Estatus_Id", "Id"))
            Tbl.Selected(New TField("A", "Estatus_Nombre", "Nombre"))
            Tbl.From(New TFrom("Exp_Estatus", "A", True))
            Tbl.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            Tbl.OrdenBy(New TField("A", "Estatus_Nombre"), TipoOrden.Ascendente)

            If Tbl.Open Then
                ' If the query matches nothing, the result is an empty list rather than Nothing.
                Rows = (From Me1 In Tbl.Data.Rows Select New TRegExpEstatus With {
                            .Estatus_Id = Me1("Id"),
                            .Nombre = Me1("Nombre")}).ToList()
            Else
                ' Throwing sends an open failure into the Catch, so callers get Nothing and the
                ' message in _MsgError.
                Throw New Exception(Tbl.msg_Error)

            End If

            Return Rows
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Requires _Data to hold at least one table with at least one row; otherwise this index
        ' raises an exception.
        Dim Row As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = Row("Emp_Id")
        _Cols.Estatus_Id = Row("Estatus_Id")
        _Cols.Nombre = Row("Estatus_Nombre")
        _Cols.Fec_Actualizacion = Row("Estatus_Fec_Actualizacion")

        Row = Nothing

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function


End Class
