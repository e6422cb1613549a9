' Builds one TRegListaFiltro by running the same query against five numbered tables. Lista calls
' Filtro with 1 to 5, and Filtro builds the table and column names from that number. Each table is
' read on its own, so a failure in one leaves only that list empty while the others still load.
' _MsgError keeps the last error raised.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Namespace WELVAVEX.PlanLealtad
    ''' <summary>
    ''' Reads the five member filter tables Socio_Frecuente_Filtro1 to Socio_Frecuente_Filtro5
    ''' (see TFiltro1 to TFiltro5) into one TRegListaFiltro.
    ''' </summary>
    Public Class TListaFiltro : Inherits WELVAVEX.AccesoTablas.TManagerTable
        Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Public Function Lista() As TRegListaFiltro
            Dim Result As New TRegListaFiltro
            Result.Initialize()
            Result.Filtro1 = Filtro(1)
            Result.Filtro2 = Filtro(2)
            Result.Filtro3 = Filtro(3)
            Result.Filtro4 = Filtro(4)
            Result.Filtro5 = Filtro(5)
            Return Result
        End Function

        ''' <summary>
        ''' With pNumero = 3, the query reads Filtro3_Id and Filtro3_Nombre from
        ''' Socio_Frecuente_Filtro3, aliases them Id and Nombre, and orders the rows by name.
        ''' </summary>
        Private Function Filtro(ByVal pNumero As Integer) As List(Of TRegFiltro)
            Dim MReturn As New List(Of TRegFiltro)
            Try
                Dim SQL As New TQuery(_Transaccion.Conexion)
                SQL.Selected(New TField("A", "Filtro" & pNumero & "_Id", "Id"))
                SQL.Selected(New TField("A", "Filtro" & pNumero & "_Nombre", "Nombre"))
                SQL.From(New TFrom("Socio_Frecuente_Filtro" & pNumero, "A", True))
                SQL.OrdenBy(New TField("A", "Filtro" & pNumero & "_Nombre"), TipoOrden.Ascendente)
                If SQL.Open Then
                    For Each MRow As DataRow In SQL.Data.Rows
                        Dim Reg As New TRegFiltro
                        ' Id is read with no DBNull check. A null throws into the Catch, and the
                        ' list returned keeps only the rows added before it.
                        Reg.Id = MRow("Id")
                        Reg.Nombre = IIf(IsDBNull(MRow("Nombre")), "", MRow("Nombre"))
                        MReturn.Add(Reg)
                    Next
                Else
                    ' The failure is logged under "Lista", and the method still returns an empty
                    ' list rather than Nothing.
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Lista")
                    _MsgError = SQL.MSG_Error
                End If
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
            End Try
            Return MReturn
        End Function
    End Class
End Namespace
