' Reads Esquema_Email_Uso in two ways, each driven by a value the caller first sets in Col. Lista
' returns every layout of the classification in Col.Email_Clasificacion as records.
' Obtener_Esquema_Mail returns only the name of the layout whose type is Col.Email_Tipo. Both
' queries run on the inherited transaction's connection. Errors end up in _MsgError. Lista signals
' failure with Nothing, while Obtener_Esquema_Mail returns "" both when it fails and when nothing
' is found.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Namespace WELVAVEX.PlanLealtad
    ''' <summary>
    ''' Data access for table Esquema_Email_Uso: the e-mail layouts (Email_Tipo) by use and
    ''' classification. Col holds the filter.
    ''' </summary>
    Public Class TEsquemaEmailUso : Inherits WELVAVEX.AccesoTablas.TManagerTable
        ''' <summary>
        ''' Holds the filter values the two queries read. Replacing it through Col changes what the
        ''' next call selects.
        ''' </summary>
        Private _Cols As New TRegEsquemaEmailUso

        Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Public Property Col() As TRegEsquemaEmailUso
            Get
                Return _Cols
            End Get
            Set(ByVal value As TRegEsquemaEmailUso)
                _Cols = value
            End Set
        End Property

        ''' <summary>
        ''' The layouts of the classification in Col.Email_Clasificacion; Nothing when the query fails.
        ''' </summary>
        Public Function Lista() As List(Of TRegEsquemaEmailUso)
            Try
                Dim MReturn As New List(Of TRegEsquemaEmailUso)
                Dim SQL As New TQuery(_Transaccion.Conexion)
                SQL.Selected(New TField("A", "Email_Tipo"))
                SQL.Selected(New TField("A", "Email_Clasificacion"))
                SQL.Selected(New TField("A", "Email_Nombre"))
                SQL.Selected(New TField("A", "Email_Uso"))
                SQL.Selected(New TField("A", "Email_Fecha_Actualizacion"))
                SQL.From(New TFrom("Esquema_Email_Uso", "A", True))
                ' Only Email_Clasificacion filters the list; the other fields of Col play no part
                ' here.
                SQL.Where(New TField("A", "Email_Clasificacion"), OperadoresFiltros.Igual, New TValue(_Cols.Email_Clasificacion))
                ' Rows come back in alphabetical order of Email_Nombre, not in order of type.
                SQL.OrdenBy(New TField("A", "Email_Nombre"), TipoOrden.Ascendente)
                If Not SQL.Open Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Lista")
                    _MsgError = SQL.MSG_Error
                    Return Nothing
                End If
                For Each MRow As DataRow In SQL.Data.Rows
                    Dim Reg As New TRegEsquemaEmailUso
                    ' Initialize runs first, so Email_Fecha_Actualizacion keeps its initial value
                    ' when the column is null.
                    Reg.Initialize()
                    ' Email_Tipo is read with no DBNull check. A null there throws, and Lista
                    ' returns Nothing through the Catch, discarding the rows already built.
                    Reg.Email_Tipo = MRow("Email_Tipo")
                    Reg.Email_Clasificacion = IIf(IsDBNull(MRow("Email_Clasificacion")), "", MRow("Email_Clasificacion"))
                    Reg.Email_Nombre = IIf(IsDBNull(MRow("Email_Nombre")), "", MRow("Email_Nombre"))
                    Reg.Email_Uso = IIf(IsDBNull(MRow("Email_Uso")), "", MRow("Email_Uso"))
                    If Not IsDBNull(MRow("Email_Fecha_Actualizacion")) Then Reg.Email_Fecha_Actualizacion = MRow("Email_Fecha_Actualizacion")
                    MReturn.Add(Reg)
                Next
                Return MReturn
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The name of the layout whose type is Col.Email_Tipo, "" when there is none.
        ''' </summary>
        Public Function Obtener_Esquema_Mail() As String
            Try
                Dim SQL As New TQuery(_Transaccion.Conexion)
                SQL.Selected(New TField("A", "Email_Nombre"))
                SQL.From(New TFrom("Esquema_Email_Uso", "A", True))
                SQL.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Email_Tipo))
                ' Only the first row is used. If several rows shared the same type, the rest would
                ' be ignored. The DBNull check stops a null name from being returned as a value.
                If SQL.Open AndAlso SQL.RowCount > 0 AndAlso Not IsDBNull(SQL.Data.Rows(0)("Email_Nombre")) Then
                    Return SQL.Data.Rows(0)("Email_Nombre")
                End If
                ' This line is reached when the query fails, finds no row, or finds a null name.
                ' In all three cases _MsgError takes the query's own message, so the return value
                ' alone cannot tell absence from failure.
                _MsgError = SQL.MSG_Error
                Return ""
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return ""
            End Try
        End Function
    End Class
End Namespace
