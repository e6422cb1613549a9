' Reads the Proveedor_Cedi_x_Cadena row that gives the Prov_Id for a combination of company,
' Cedi_Id and Cadena_Id. ListKey queries with the keys already set in Col. On a hit it hands the
' result to Record_Load, which copies the first row back into _Cols.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TProveedorCedixCadena
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private _Cols As New TRegProveedorCedixCadena
    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As WELVAVEX.AccesoTablas.TRegProveedorCedixCadena
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegProveedorCedixCadena)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
    End Function

    Public Overrides Function Modify() As Boolean
    End Function

    Public Overrides Function Remove() As Boolean
    End Function

    ''' <summary>
    ''' Requires Emp_Id, Cedi_Id and Cadena_Id to be set in _Cols beforehand. On a hit, Clear runs
    ''' before the query table is added, so Record_Load reads this result at index 0. With no rows
    ''' it sets _Eof, stores "No hay datos" and resets _Cols through Initialize.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim vSql As New TQuery(_Transaccion.Conexion)
            vSql.Selected(New TField("A", "Emp_Id"))
            vSql.Selected(New TField("A", "Cedi_Id"))
            vSql.Selected(New TField("A", "Cadena_Id"))
            vSql.Selected(New TField("A", "Prov_Id"))
            vSql.From(New TFrom("Proveedor_Cedi_x_Cadena", "A", True))
            vSql.Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vSql.Where(New TField("Cedi_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Cedi_Id))
            vSql.Where(New TField("Cadena_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            If vSql.Open = True Then
                If vSql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(vSql.Data)
                    Record_Load()
                    Return (True)
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return (False)
                End If
            Else
                Throw New Exception(vSql.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
    End Function

    ''' <summary>
    ''' Reads only row 0 of the first table, so it depends on ListKey having just added a non-empty
    ''' table; any further rows are ignored.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Cedi_Id = .Item("Cedi_Id")
            _Cols.Cadena_Id = .Item("Cadena_Id")
            _Cols.Prov_Id = .Item("Prov_Id")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
    End Function

End Class
