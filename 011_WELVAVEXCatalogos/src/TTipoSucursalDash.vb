' Builds the dashboard list of branch types, returning only types that at least one row of the
' sucursal table uses for the same company. Of the overrides, only TipoSucursal_ListaDashboard
' runs a query.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TTipoSucursalDash
    Inherits TManagerTable
    Private _Cols As TRegTipoSucursalDash = New TRegTipoSucursalDash

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "Metodos"

    Public Overrides Function Insert() As Boolean
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
    End Function

    Public Overrides Function ListKey() As Boolean
    End Function

    Public Overrides Function Modify() As Boolean
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    Public Overrides Function Remove() As Boolean
    End Function

    ''' <summary>
    ''' Returns an empty list when no rows match, and Nothing when the query fails or an exception
    ''' is caught.
    ''' </summary>
    Public Function TipoSucursal_ListaDashboard() As List(Of TRegTipoSucursalDash)
        Try
            Dim _Lista As New List(Of TRegTipoSucursalDash)
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            Dim _Exists As New TExists(_Transaccion.Conexion)

            _Tabla.Selected(New TField("A", "Emp_id", "EmpId"))
            _Tabla.Selected(New TField("A", "TipoSucursal_Id", "TipoId"))
            _Tabla.Selected(New TField("A", "TipoSucursal_Nombre", "Nombre"))
            _Tabla.From(New TFrom("Tipo_Sucursal", "A", True))
            ' Type id 0 is kept out in SQL, before any rows are read.
            _Tabla.Where(New TField("A", "TipoSucursal_Id"), OperadoresFiltros.Diferente, New TValue(0))

            ' NotExits = False makes this an EXISTS test; the subquery is correlated to row A on
            ' both the company and the type id, so a type counts only if a branch of the same
            ' company uses it.
            _Exists.NotExits = False
            _Exists.From(New TFrom("sucursal", "B", True))
            _Exists.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            _Exists.Where(New TField("B", "TipoSucursal_id"), OperadoresFiltros.Igual, New TField("A", "TipoSucursal_Id"))

            _Tabla.AndExits(_Exists)

            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    ' Where A("TipoId") converts the id to Boolean, so a row passes only when its
                    ' id is nonzero; the SQL filter has already removed 0.
                    _Lista = (From A In _Tabla.Data.Rows
                              Where A("TipoId")
                              Select New TRegTipoSucursalDash With {
                                  .Emp_Id = CInt(A("EmpId")),
                                  .TipoSucursal_Id = CInt(A("TipoId")),
                                  .Nombre = CStr(A("Nombre"))}).ToList
                End If
            Else
                _Lista = Nothing
            End If
            Return _Lista

        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    Protected Overrides Function GetNext_Identity() As Long
    End Function

#End Region
End Class
