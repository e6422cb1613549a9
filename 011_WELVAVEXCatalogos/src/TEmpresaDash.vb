' Reads the company list for a dashboard through the table manager base class, mapping each row of
' the Empresa table into a TRegEmpresaDash record. Empresa_ListaDashboard does this work: it
' renames the selected columns by alias, and its mapping reads those aliases back. The base-class
' overrides have empty bodies.
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos


Public Class TEmpresaDash
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private _Cols As New TRegEmpresaDash()

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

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
    ''' Selects twelve columns from every Empresa row, with no filter. An empty table yields an
    ''' empty list, because lst starts as a new list and the mapping runs only when RowCount is
    ''' above zero. A failed Open yields Nothing, and so does any exception, which is also logged
    ''' and kept in _MsgError.
    ''' </summary>
    Public Function Empresa_ListaDashboard() As List(Of TRegEmpresaDash)
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Dim lst As New List(Of TRegEmpresaDash)
            ' Each alias given here, such as "Id" for Emp_Id, is the name the mapping below reads,
            ' so renaming one needs the matching change there.
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id", "Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Calendario_Id", "Calendario_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre", "Nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Cedula", "Cedula"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Direccion", "Direccion"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Email", "Email"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Fax", "Fax"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Telefono", "Telefono"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Site", "Site"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Mision", "Mision"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Razon_Social", "Razon_Social"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre_Comercial", "NombComercial"))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Empresa", "A", True))

            If (Query.Open) Then


                If (Query.RowCount > 0) Then
                    ' Rows are cast to Object, so each n.Item call is bound only at run time, and
                    ' a misspelled alias fails when the query runs rather than at compile time.
                    lst = (From n In Query.Data.Rows.Cast(Of Object)()
                          Let Item = New TRegEmpresaDash() With {
                          .Emp_Id = n.Item("Id"), .Calendario_Id = n.Item("Calendario_Id"),
                          .Nombre = n.Item("Nombre"), .Cedula = n.Item("Cedula"),
                          .Direccion = n.Item("Direccion"), .Email = n.Item("Email"),
                          .Fax = n.Item("Fax"), .Telefono = n.Item("Telefono"),
                          .Site = n.Item("Site"), .Mision = n.Item("Mision"),
                          .Razon_Social = n.Item("Razon_Social"), .Nombre_Comercial = n.Item("NombComercial")
                      }
                          Select Item).ToList()
                End If
            Else
                lst = Nothing

            End If
            Return lst

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return Nothing
        End Try
    End Function

End Class
