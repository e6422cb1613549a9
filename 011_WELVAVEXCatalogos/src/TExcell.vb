' Reads spreadsheet data through OLE DB. Carga_Excell opens a workbook file and loads every row of
' its Codigos sheet into a new DataSet. GetSchemaTable opens a connection from the string it is
' given and lists the tables that connection exposes. The two methods share no state and can be
' called in any order.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TExcell
    Inherits TManagerTable
    Private _Cols As New TRegSegMenu
#Region "Eventos"

    Sub New(pConexion As Acceso_Generico)

        MyBase.New(pConexion)
    End Sub

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Entrega una unica tabla para poder recorrerla
    ''' </summary>
    Public Function Carga_Excell(pArchivoExcell As String) As DataSet

        Dim AdaptadorExcell As OleDb.OleDbDataAdapter
        Dim ConexionExcell As OleDb.OleDbConnection
        Dim DataSE As DataSet
        Dim Ds As DataSet

        DataSE = New DataSet
        ' HDR=YES makes the first sheet row supply the column names, so that row is not returned
        ' as data; the workbook path is placed straight into Data Source.
        ConexionExcell = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & pArchivoExcell & ";Extended Properties=""Excel 8.0;HDR=YES;""")


        ' In the Jet Excel driver, a bracketed name ending in $ selects the whole worksheet, here
        ' the one named Codigos.
        AdaptadorExcell = New OleDb.OleDbDataAdapter("Select * from [Codigos$]", ConexionExcell)
        Ds = New DataSet("DatosExcell")
        ' Fill opens the connection itself and closes it again afterwards, so the result is one
        ' table in a DataSet named DatosExcell.
        AdaptadorExcell.Fill(Ds)
        Return Ds

    End Function


    Public Function GetSchemaTable(connectionString As String) As DataTable

        ' The Using block closes the connection on return; the returned DataTable stays usable
        ' after that.
        Using connnection As New OleDb.OleDbConnection(connectionString)

            connnection.Open()
            ' Here the GUID value is used to specify an OLEDB provider schema Tables 

            Dim dt As DataTable = connnection.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New [Object]() {Nothing, Nothing, Nothing, "TABLE"})

            Return dt
        End Using

    End Function

    Overrides Function Insert() As Boolean

    End Function

    Overrides Function Modify() As Boolean

    End Function

    Overrides Function Remove() As Boolean

    End Function

    Overrides Function ListKey() As Boolean

    End Function

    Overrides Function List(Param As ParamFilter) As Boolean

    End Function

#End Region

#Region "Metodos Heredados"
    Protected Overrides Sub Record_Load()

    End Sub

    Protected Overrides Function GetNext_Identity() As Long

    End Function
#End Region
End Class
