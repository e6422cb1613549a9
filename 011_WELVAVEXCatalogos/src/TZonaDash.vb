' Builds the dashboard list of zones, taking each zone once with its company, id, name and
' description. Of the overrides, only Zona_ListaDashboard runs a query.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TZonaDash
    Inherits TManagerTable
    Private _Cols As TRegZonaDash = New TRegZonaDash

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
    ''' Returns an empty list when no rows come back, and Nothing when the query fails or an
    ''' exception is caught.
    ''' </summary>
    Public Function Zona_ListaDashboard() As List(Of TRegZonaDash)
        Try
            Dim _Lista As New List(Of TRegZonaDash)
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            ' The left join matches on zona_Id alone, so zones with no branch still appear and the
            ' company is not compared.
            Dim _Join As New TJoin(TTipoJoin.Left, "Sucursal", "B", True)
            _Join.Where(New TField("A", "zona_Id"), OperadoresFiltros.Igual, New TField("B", "zona_Id"))
            ' No Sucursal columns are selected, so DISTINCT folds the copies a zone gets from
            ' several branches into one row; a zone with three branches comes back once.
            _Tabla.Distinct = True
            _Tabla.Selected(New TField("A", "Emp_id", "EmpId"))
            _Tabla.Selected(New TField("A", "Zona_Id", "ZonaId"))
            _Tabla.Selected(New TField("A", "Zona_Nombre", "Nombre"))
            _Tabla.Selected(New TField("A", "Zona_descripcion", "Descripcion"))
            _Tabla.From(New TFrom("Zona", "A", True))
            _Tabla.From(_Join)
            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    ' With no SQL filter on the zone id, Where A("ZonaId") drops zone 0 here. CStr
                    ' on Descripcion throws on a null, and the method then returns Nothing.
                    _Lista = (From A In _Tabla.Data.Rows
                              Where A("ZonaId")
                              Select New TRegZonaDash With {
                                  .Emp_Id = CInt(A("EmpId")),
                                  .Zona_Id = CInt(A("ZonaId")),
                                  .Nombre = CStr(A("Nombre")),
                                  .Descripcion = CStr(A("Descripcion"))}).ToList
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
