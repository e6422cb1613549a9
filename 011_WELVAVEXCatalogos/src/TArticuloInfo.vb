' Data access for the Articulo_Info table, built on TManagerTable and sharing its connection,
' transaction, data set, end-of-data flag and error message. ListKey finds one row by the company
' and article id held in Col and loads it into the inherited data set. Lista returns id/name pairs
' for a company, optionally narrowed by name or id and sorted by name. Errors in both are logged
' through Save_Msg and kept in _MsgError, so callers check the return value and then read that
' message.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Precio

#Region "Artículos"

Public Class TArticuloInfo

    Inherits TManagerTable
    ''' <summary>
    ''' Holds the key values that ListKey filters on, so callers set Emp_Id and Articulo_Id here
    ''' before calling it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegArticuloInfo

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegArticuloInfo
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegArticuloInfo)
            _Cols = value
        End Set
    End Property

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Articulo_Id"))
            Sql.Selected(New TField("A", "Articulo_Nombre"))
            Sql.From(New TFrom("Articulo_Info", "A", True))
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' The data set is cleared before the new result table is added, and
                    ' Record_Load runs only once that table is in place.
                    Me.Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' When no row matches, _Eof is True, the message is "No hay datos" and
                    ' Initialize resets Col, so it no longer holds the key that was searched for.
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else

                ' A failed Open logs the query error and returns False without changing _Eof or
                ' the data set.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch exception As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, exception.Message, exception.Source)
            _MsgError = exception.Message
            ListKey = False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean

    End Function

    Protected Overrides Sub Record_Load()

    End Sub
    Public Overrides Function Remove() As Boolean

    End Function

    Public Function Lista(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegArticuloInfo)
        Try

            Dim Sql As New TQuery(_Transaccion.Conexion)
            Dim Retornos As New List(Of TRegArticuloInfo)
            Sql.Selected(New TField("A", "Articulo_Id", "Id"))
            Sql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            Sql.From(New TFrom("Articulo_Info", "A", True))
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Any TipoFiltro other than Nombre or Id leaves only the company filter, so every
            ' article of that company is returned.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Sql.Where(New TField("Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Sql.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

            If Sql.Open Then
                ' Rows are read by the Id and Nombre aliases set in Selected, and only Articulo_Id
                ' and Nombre are filled on each record.
                Retornos = (From A In Sql.Data.Rows
                            Select New TRegArticuloInfo With {.Articulo_Id = A("Id"),
                                                              .Nombre = A("Nombre")}).ToList()
            Else
                ' Throwing sends an Open failure to the Catch, so the caller gets Nothing, while a
                ' query with no matches gives an empty list.
                Throw New Exception(Sql.MSG_Error)
            End If
            Lista = Retornos
        Catch exception As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, exception.Message, exception.Source)
            _MsgError = exception.Message
            Lista = Nothing
        End Try
    End Function

End Class
#End Region
