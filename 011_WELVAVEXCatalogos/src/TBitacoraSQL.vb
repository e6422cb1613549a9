Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos

Namespace Global.WELVAVEX.BITACORASQL

    ''' <summary>
    ''' Log of the SQL that changed a table (the deletes of the catalogs), kept for the
    ''' synchronizer. Add collects the statements; Guardar writes them as rows of Bitacora_SQL
    ''' through the synchronizer's connection (New TTransaction(), registry key
    ''' HKLM\Software\CyvoDor\Sincronizador), all in one transaction, and then forgets them.
    ''' </summary>
    Public Class TBitacoraSQL

        Private Class TEntrada
            Public Tabla As String
            Public Sql As String
            Public Emp_Id As Integer
            Public Suc_Id As Integer
            Public Caja_Id As Integer
            Public Bodega_Id As Integer
            Public Referencia As String
        End Class

        Private _Entradas As New List(Of TEntrada)
        Private _Concepto As String = ""
        Private _MsgError As String = ""

        ''' <summary>Who changed the table; callers set their class name.</summary>
        Public Property Concepto() As String
            Get
                Return _Concepto
            End Get
            Set(ByVal value As String)
                _Concepto = value
            End Set
        End Property

        Public ReadOnly Property MSG_Error() As String
            Get
                Return _MsgError
            End Get
        End Property

        Public Sub Add(ByVal pTabla As String, ByVal pSql As String, ByVal pEmp_Id As Integer,
                       Optional ByVal pSuc_Id As Integer = 0, Optional ByVal pCaja_Id As Integer = 0,
                       Optional ByVal pBodega_Id As Integer = 0, Optional ByVal pReferencia As String = "")
            _Entradas.Add(New TEntrada With {.Tabla = pTabla, .Sql = pSql, .Emp_Id = pEmp_Id, .Suc_Id = pSuc_Id,
                                            .Caja_Id = pCaja_Id, .Bodega_Id = pBodega_Id, .Referencia = pReferencia})
        End Sub

        ''' <summary>
        ''' Writes the collected statements. False with MSG_Error when they could not be written;
        ''' they are then kept for another call.
        ''' </summary>
        Public Function Guardar() As Boolean
            _MsgError = ""
            If _Entradas.Count = 0 Then Return True
            Try
                Dim _Transaccion As New TTransaction()
                Using SqlCn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                    SqlCn.Open()
                    Using SqlTr As SqlTransaction = SqlCn.BeginTransaction()
                        For Each _Entrada As TEntrada In _Entradas
                            Dim cmdInsert As New SqlCommand("Insert Into Bitacora_SQL (Bitacora_Fecha, Bitacora_Concepto, Tabla_Nombre, Bitacora_Sentencia, Emp_Id, Suc_Id, Caja_Id, Bodega_Id, Bitacora_Referencia) " &
                                                            "Values (@Fecha, @Concepto, @Tabla, @Sentencia, @Emp_Id, @Suc_Id, @Caja_Id, @Bodega_Id, @Referencia)", SqlCn, SqlTr)
                            cmdInsert.Parameters.AddWithValue("@Fecha", Now)
                            cmdInsert.Parameters.AddWithValue("@Concepto", If(_Concepto, ""))
                            cmdInsert.Parameters.AddWithValue("@Tabla", If(_Entrada.Tabla, ""))
                            cmdInsert.Parameters.AddWithValue("@Sentencia", If(_Entrada.Sql, ""))
                            cmdInsert.Parameters.AddWithValue("@Emp_Id", _Entrada.Emp_Id)
                            cmdInsert.Parameters.AddWithValue("@Suc_Id", _Entrada.Suc_Id)
                            cmdInsert.Parameters.AddWithValue("@Caja_Id", _Entrada.Caja_Id)
                            cmdInsert.Parameters.AddWithValue("@Bodega_Id", _Entrada.Bodega_Id)
                            cmdInsert.Parameters.AddWithValue("@Referencia", If(_Entrada.Referencia, ""))
                            cmdInsert.ExecuteNonQuery()
                        Next
                        SqlTr.Commit()
                    End Using
                End Using
                _Entradas.Clear()
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
