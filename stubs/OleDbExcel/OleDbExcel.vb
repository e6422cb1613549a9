' STAND-IN, not OLE DB: Jet's Excel provider (Microsoft.Jet.OLEDB.4.0), which 011 TExcell reads
' workbooks through, is Windows only, and Mono's System.Data.OleDb can't reach it. This holds only
' what TExcell calls (OleDbConnection with GetOleDbSchemaTable/OleDbSchemaGuid.Tables,
' OleDbDataAdapter.Fill) and reads the workbook (.xls or .xlsx) named by "Data Source" with the
' ExcelDataReader package: "Select * from [Sheet$]" gives the rows of that sheet, the first row
' giving the column names (HDR=YES), each column typed after its first value.
' Compiled into part 011 (WELVAVEXCatalogos.vbproj): types declared in the part's own sources are
' the ones its code binds before the framework's System.Data.OleDb, and they are Friend, so no other
' part sees them.

Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports ExcelDataReader

Namespace Global.System.Data.OleDb

    Friend Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Archivo As String

        Public Sub New(pConnectionString As String)
            Dim cadena As New DbConnectionStringBuilder With {.ConnectionString = pConnectionString}
            Archivo = CStr(cadena("Data Source"))
        End Sub

        Public Sub Open()
            If Not File.Exists(Archivo) Then Throw New FileNotFoundException("The workbook was not found.", Archivo)
        End Sub

        ''' <summary>The reader over each sheet of the workbook, in turn.</summary>
        Friend Sub Recorrer(pHoja As Action(Of IExcelDataReader))
            Using flujo = File.Open(Archivo, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using lector = ExcelReaderFactory.CreateReader(flujo)
                    Do
                        pHoja(lector)
                    Loop While lector.NextResult()
                End Using
            End Using
        End Sub

        ''' <summary>Tables: one row per sheet, TABLE_NAME as Jet names it ("Sheet$").</summary>
        Public Function GetOleDbSchemaTable(pSchema As Guid, pRestricciones As Object()) As DataTable
            Dim tabla As New DataTable("Tables")
            For Each columna In {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE"}
                tabla.Columns.Add(columna, GetType(String))
            Next
            Recorrer(Sub(l) tabla.Rows.Add(Nothing, Nothing, l.Name & "$", "TABLE"))
            Return tabla
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Friend Class OleDbDataAdapter
        Private ReadOnly _Select As String
        Private ReadOnly _Conexion As OleDbConnection

        Public Sub New(pSelect As String, pConexion As OleDbConnection)
            _Select = pSelect
            _Conexion = pConexion
        End Sub

        ''' <summary>Adds the sheet's rows to pDatos as the table "Table"; returns how many.</summary>
        Public Function Fill(pDatos As DataSet) As Integer
            Dim hoja = Regex.Match(_Select, "\[(.+)\$\]").Groups(1).Value
            Dim tabla As DataTable = Nothing
            _Conexion.Open()
            _Conexion.Recorrer(Sub(l)
                                   If tabla IsNot Nothing OrElse Not String.Equals(l.Name, hoja, StringComparison.OrdinalIgnoreCase) OrElse Not l.Read() Then Return
                                   tabla = New DataTable("Table")
                                   Dim filas As New List(Of Object())
                                   For i = 0 To l.FieldCount - 1
                                       tabla.Columns.Add(If(Convert.ToString(l.GetValue(i)), "F" & (i + 1)))
                                   Next
                                   While l.Read()
                                       filas.Add(Enumerable.Range(0, tabla.Columns.Count).Select(Function(i) If(i < l.FieldCount, l.GetValue(i), Nothing)).ToArray())
                                   End While
                                   For i = 0 To tabla.Columns.Count - 1
                                       Dim primero = filas.Select(Function(f) f(i)).FirstOrDefault(Function(v) v IsNot Nothing)
                                       If primero IsNot Nothing Then tabla.Columns(i).DataType = primero.GetType()
                                   Next
                                   For Each f In filas
                                       tabla.Rows.Add(f.Select(Function(v, i) If(v Is Nothing OrElse v.GetType() IsNot tabla.Columns(i).DataType, DBNull.Value, v)).ToArray())
                                   Next
                               End Sub)
            If tabla Is Nothing Then Throw New InvalidOperationException("The Microsoft Jet database engine could not find the object '" & hoja & "$'.")
            pDatos.Tables.Add(tabla)
            Return tabla.Rows.Count
        End Function
    End Class

    Friend NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
    End Class

End Namespace
