' Returns every branch row of the Sucursal table, with its company id, branch id and name, as
' typed records for a dashboard. Unlike the other dashboard readers, it uses no join, no Distinct
' and no row filter. The inherited table-manager operations are overridden as stubs returning
' False or 0, so Sucursal_ListaDashboard is the only working member.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TSucursalDash
    Inherits TManagerTable

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Private _Cols As New TRegSucursalDash
    ''' <summary>
    ''' Always returns 0, since this reader never inserts rows and needs no identity.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    Public Overrides Function Insert() As Boolean
        Return False
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return False
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    Public Function Sucursal_ListaDashboard() As List(Of TRegSucursalDash)

        Try
            Dim oSel As New TQuery(_Transaccion.Conexion)
            Dim listRegistro As New List(Of TRegSucursalDash)

            ' The aliases EmpId, Id and Nombre must match the keys read in the projection below.
            oSel.Selected(New TField("A", "Emp_Id", "EmpId"))
            oSel.Selected(New TField("A", "Suc_Id", "Id"))
            oSel.Selected(New TField("A", "Suc_Nombre", "Nombre"))

            oSel.From(New TFrom("Sucursal", "A", True))

            ' An Open failure returns Nothing, and an Open that yields no rows returns an empty
            ' list.
            If oSel.Open Then
                If oSel.RowCount > 0 Then
                    ' Every row is mapped without a filter, so a table with 12 branches yields 12
                    ' records in the order the query returns them.
                    listRegistro = (From p In oSel.Data.Rows Select New TRegSucursalDash With
                                    {
                                        .Emp_Id = p("EmpId"),
                                        .Suc_Id = p("Id"),
                                        .Nombre = p("Nombre")
                                    }).ToList
                End If
            Else
                listRegistro = Nothing
            End If

            Return listRegistro

        Catch ex As Exception
            ' The exception message is logged and stored in _MsgError, so a caller that gets
            ' Nothing can find out why.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try


    End Function

End Class
