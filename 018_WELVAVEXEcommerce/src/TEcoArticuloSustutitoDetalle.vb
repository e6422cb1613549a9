' Maps rows of table Eco_Articulo_Sustituto_Detalle, which link articles to a substitute group
' within a company, onto the single record held in _Cols. Callers fill the key fields of Col, then
' call Insert, Remove, RemoveOne or ListKey, each of which builds a statement on the connection of
' _Transaccion from those fields. ListKey puts a found row into _Data, and Record_Load copies it
' back into _Cols. Lista instead returns a group's articles, joined with Eco_Articulo for their
' names, as a separate list. Failures are logged with Save_Msg and kept in _MsgError, and methods
' return False or Nothing rather than throwing, except GetNext_Identity.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoDatos.SqlServer
Imports WELVAVEX.MENSAJES

Public Class TEcoArticuloSustutitoDetalle
    Inherits TManagerTable
    ''' <summary>
    ''' Single record buffer: its key fields are the inputs to Insert, Remove, RemoveOne and
    ''' ListKey, and Record_Load overwrites it with a loaded row.
    ''' </summary>
    Private _Cols As TRegEcoArticuloSustitutoDetalle

    ''' <summary>
    ''' Setting this replaces the buffer that every data method reads, so a caller can prepare a
    ''' record elsewhere and pass it in whole.
    ''' </summary>
    Public Property Col() As TRegEcoArticuloSustitutoDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegEcoArticuloSustitutoDetalle)
            _Cols = Value
        End Set
    End Property

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

        ' Created here so Col can be filled right after construction.
        _Cols = New TRegEcoArticuloSustitutoDetalle
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            'Bloque de código generado
            Dim oInsert As New TInsert(_Transaccion.Conexion)

            oInsert.Table = "Eco_Articulo_Sustituto_Detalle"
            oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oInsert.Into("Sustituto_Id", New TValue(_Cols.Sustituto_Id))
            oInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            ' The update timestamp comes from the local clock at insert time, not from _Cols.
            oInsert.Into("Sustituto_Fec_Actualizacion", New TValue(Now))

            ' A failed execute is logged and kept in _MsgError rather than raised, so callers must
            ' check the False result.
            If oInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, oInsert.MSG_Error, "Insert")
                _MsgError = oInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            'Bloque de código generado
            Dim oDelete As New TDelete(_Transaccion.Conexion)

            oDelete.Table = "Eco_Articulo_Sustituto_Detalle"

            ' Filters only on company and group, so every article row of that substitute group is
            ' deleted; RemoveOne adds Articulo_Id to delete a single row.
            oDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oDelete.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))

            If oDelete.Execute Then
                Return True
            Else
                Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            'Bloque de código generado
            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "Emp_Id"))
            oQuery.Selected(New TField("A", "Sustituto_Id"))
            oQuery.Selected(New TField("A", "Articulo_Id"))
            oQuery.From(New TFrom("Eco_Articulo_Sustituto_Detalle", "A", True))
            ' All three key columns are matched, so only the exact combination held in _Cols is
            ' found.
            oQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            oQuery.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If oQuery.Open Then
                If oQuery.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0), so Clear runs just before this result is added
                    ' as the table it will read.
                    Clear()
                    _Data.Tables.Add(oQuery.Data)

                    Record_Load()
                    Return True
                Else
                    ' On no match the buffer is reset and _Eof is set, so values from an earlier
                    ' load are not left in Col.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Save_Msg(Me, oQuery.MSG_Error, "ListKey")
                _MsgError = oQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Function RemoveOne() As Boolean
        Try
            'Bloque de código generado
            Dim oDelete As New TDelete(_Transaccion.Conexion)

            oDelete.Table = "Eco_Articulo_Sustituto_Detalle"

            oDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oDelete.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            ' Adding Articulo_Id narrows the delete to one article of the group, unlike Remove.
            oDelete.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If oDelete.Execute Then
                Return True
            Else
                Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    Public Function Lista(ByVal pEmp_Id As Integer, ByVal pSustituto As Integer) As List(Of TRegEcoArticuloSustitutoDetalle)
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)
            Dim i As New List(Of TRegEcoArticuloSustitutoDetalle)
            Dim row As DataRow

            oQuery.Selected(New TField("A", "Emp_Id"))
            ' The aliases Sustituto, Articulo and Nombre are the names the loop below reads back
            ' from each row.
            oQuery.Selected(New TField("A", "Sustituto_Id", "Sustituto"))
            oQuery.Selected(New TField("A", "Articulo_Id", "Articulo"))
            oQuery.Selected(New TField("A", "Articulo_Id"))
            oQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))

            oQuery.From(New TFrom("Eco_Articulo_Sustituto_Detalle", "A", True))
            oQuery.From(New TFrom("Eco_Articulo", "B", True))
            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            oQuery.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TValue(pSustituto))
            ' Joins each detail row to its Eco_Articulo row by Articulo_Id to get the article
            ' name.
            oQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If oQuery.Open Then
                If oQuery.RowCount > 0 Then

                    For Each row In oQuery.Data.Rows
                        Dim ArtSus As New TRegEcoArticuloSustitutoDetalle
                        ' Only Sustituto_Id, Articulo_Id and Articulo_Nombre are copied into each
                        ' record.
                        ArtSus.Sustituto_Id = CInt(row("Sustituto"))
                        ArtSus.Articulo_Id = CStr(row("Articulo"))
                        ArtSus.Articulo_Nombre = CStr(row("Nombre"))
                        i.Add(ArtSus)

                    Next
                Else
                    ' Returns Nothing both when no row matches and when the query fails, so
                    ' callers never get an empty list and must test for Nothing.
                    i = Nothing
                End If
            Else
                i = Nothing
            End If

            Return i

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Reads only the first row; ListKey calls this only after checking that RowCount is above
        ' zero.
        With _Data.Tables(0).Rows(0)

            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Sustituto_Id = CInt(.Item("Sustituto_Id"))
            _Cols.Articulo_Id = CStr(.Item("Articulo_Id"))
        End With
    End Sub

    ''' <summary>
    ''' Next Consecutivo for the company in _Cols.Emp_Id is MAX plus one; for example, a maximum of
    ''' 7 gives 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim oQuery As New TQuery(_Transaccion.Conexion)

        oQuery.Selected(New TMax(New TField("A", "Consecutivo"), "Maximo"))
        oQuery.From(New TFrom("Eco_Articulo_Sustituto_Detalle", "A", True))
        oQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If oQuery.Open Then
            ' MAX yields NULL when the company has no rows, so numbering starts at 1.
            If IsDBNull(oQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return CLng(oQuery.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            ' Unlike the other methods, this throws on query failure, so the caller must handle
            ' the exception.
            Throw New Exception(oQuery.MSG_Error)
        End If
    End Function

End Class
