Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Namespace Global.WELVAVEX.Mensajes

    ''' <summary>
    ''' The message log every part writes its errors to. Messages go to System.Diagnostics.Trace,
    ''' so the host's config file decides where they are kept (a listener in system.diagnostics).
    ''' The overload with a connection writes the message as a row of Msg_Mensaje.
    ''' </summary>
    Public Module Metodos

        <Extension()>
        Public Sub Save_Msg(ByVal de As Object, ByVal ErrorDescription As String, ByVal ErrorSource As String)
            Trace.TraceError("{0} [{1}]: {2}", If(de Is Nothing, "", de.GetType().FullName), ErrorSource, ErrorDescription)
        End Sub

        <Extension()>
        Public Sub Save_Msg(ByVal de As Object, ByVal ErrorDescription As String)
            Save_Msg(de, ErrorDescription, "")
        End Sub

        ' VB binds an unqualified Save_Msg(...) inside a class as Me.Save_Msg(...), so the sender
        ' the caller names comes second: these two pass it on.
        <Extension()>
        Public Sub Save_Msg(ByVal pLlamador As Object, ByVal de As Object, ByVal ErrorDescription As String, ByVal ErrorSource As String)
            Save_Msg(de, ErrorDescription, ErrorSource)
        End Sub

        <Extension()>
        Public Sub Save_Msg(ByVal pLlamador As Object, ByVal de As Object, ByVal ErrorDescription As String)
            Save_Msg(de, ErrorDescription, "")
        End Sub

        Public Sub Save_Msg(ByVal ErrorDescription As String, ByVal ErrorSource As String)
            Save_Msg(Nothing, ErrorDescription, ErrorSource)
        End Sub

        Public Sub Save_Msg(ByVal ErrorDescription As String)
            Save_Msg(Nothing, ErrorDescription, "")
        End Sub

        ''' <summary>Logs the exception and gives back its message.</summary>
        Public Function Save_Msg(ByVal pExcepcion As Exception) As String
            Save_Msg(Nothing, pExcepcion.Message, pExcepcion.Source)
            Return pExcepcion.Message
        End Function

        ''' <summary>Save_Msg(ex) inside a class binds as Me.Save_Msg(ex): logged under the caller.</summary>
        <Extension()>
        Public Function Save_Msg(ByVal de As Object, ByVal pExcepcion As Exception) As String
            Save_Msg(de, pExcepcion.Message, pExcepcion.Source)
            Return pExcepcion.Message
        End Function

        ''' <summary>
        ''' Logs every row of every table of the messages a point of sale sends, under its module.
        ''' Gives back "" when all were logged, else the error.
        ''' </summary>
        Public Function Save_Msg(ByVal pDatos As DataSet, ByVal pModulo As Integer) As String
            Try
                For Each vTabla As DataTable In pDatos.Tables
                    For Each vFila As DataRow In vTabla.Rows
                        Save_Msg(Nothing, String.Join(" | ", vFila.ItemArray), "Modulo " & pModulo & " " & vTabla.TableName)
                    Next
                Next
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>Writes the message as a row of Msg_Mensaje through the connection's string.</summary>
        Public Sub Save_Msg(ByVal pConexion As AccesoDatos.Acceso_Generico, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pModulo_Id As Integer, ByVal pFecha As Date, ByVal pCodigo As String, ByVal pDescripcion As String, ByVal pDescripcion_Full As String)
            Using vConexion As New SqlConnection(pConexion.StringDeConexion)
                Dim vComando As New SqlCommand("Insert Into dbo.Msg_Mensaje (Emp_Id, Suc_Id, Caja_Id, Modulo_Id, Mensaje_Fecha, Mensaje_Codigo, Mensaje_Descripcion, Mensaje_Descripcion_Full) Values (@Emp_Id, @Suc_Id, @Caja_Id, @Modulo_Id, @Fecha, @Codigo, @Descripcion, @Descripcion_Full)", vConexion)
                vComando.Parameters.AddWithValue("@Emp_Id", pEmp_Id)
                vComando.Parameters.AddWithValue("@Suc_Id", pSuc_Id)
                vComando.Parameters.AddWithValue("@Caja_Id", pCaja_Id)
                vComando.Parameters.AddWithValue("@Modulo_Id", pModulo_Id)
                vComando.Parameters.AddWithValue("@Fecha", pFecha)
                vComando.Parameters.AddWithValue("@Codigo", If(pCodigo, ""))
                vComando.Parameters.AddWithValue("@Descripcion", If(pDescripcion, ""))
                vComando.Parameters.AddWithValue("@Descripcion_Full", If(pDescripcion_Full, ""))
                vConexion.Open()
                vComando.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Logs the SQL text a report ran, under its report type (part 029 TReporteBase).</summary>
        Public Sub Save_SQL(ByVal pSQL As String, ByVal pTipo As Object)
            Trace.TraceInformation("SQL [{0}]: {1}", pTipo, pSQL)
        End Sub
    End Module
End Namespace
