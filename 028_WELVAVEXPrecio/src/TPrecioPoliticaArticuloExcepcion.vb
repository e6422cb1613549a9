' Reads and writes rows of Precio_Politica_X_Articulo_Excepcion, which holds only the company,
' policy and article keys, with the same builders and transaction connection as the policy-article
' table. The Col record carries keys into Insert, Modify, Remove and ListKey, and ListKey loads
' the found row back into it. List fills the inherited data set with the policy's excepted
' articles and their names, leaving Col reset. On failure the public methods log the error, keep
' it in _MsgError and return False instead of throwing.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TPrecioPoliticaArticuloExcepcion
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record. It supplies the keys for every statement and receives the row loaded by
    ''' Record_Load.
    ''' </summary>
    Private _Cols As TRegPrecioPoliticaArticuloExcepcion

    ''' <summary>
    ''' Passes the connection to the base class and starts with an empty record.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegPrecioPoliticaArticuloExcepcion
    End Sub

    Public Property Col() As TRegPrecioPoliticaArticuloExcepcion
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPrecioPoliticaArticuloExcepcion)
            _Cols = Value
        End Set
    End Property

#Region "Metodos Generador"

    ''' <summary>
    ''' Inserts only the three key columns. This table has no amount or modification date.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            With New TInsert(_Transaccion.Conexion)
                .Table = "Precio_Politica_X_Articulo_Excepcion"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Politica_Id", New TValue(_Cols.Politica_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                If .Execute Then
                    Return True
                End If
                ' Execute returned False without an exception, so the builder's message is logged
                ' under Insert and exposed through _MsgError.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The WHERE clause already fixes Articulo_Id to the value being set, so only rows with that
    ''' full key are touched, and they keep the same article.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            With New TUpdate(_Transaccion.Conexion)
                .Table = "Precio_Politica_X_Articulo_Excepcion"
                .SetValue("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Politica_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                If .Execute Then
                    Return True
                End If
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Update")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only company and policy are filtered, so all exception rows of that policy in that company
    ''' are deleted in one call.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            With New TDelete(_Transaccion.Conexion)
                .Table = "Precio_Politica_X_Articulo_Excepcion"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Politica_Id))
                If .Execute Then
                    Return True
                End If
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks for the exact key in _Cols. It returns True with _Cols loaded from the row, or False
    ''' with _Eof set when there is no match.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Politica_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .From(New TFrom("Precio_Politica_X_Articulo_Excepcion", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Politica_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Politica_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' The old tables are cleared first so the new result is Tables(0), the one
                        ' Record_Load reads.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' A missing row is reported only through _MsgError and _Eof and is not
                        ' logged. _Cols is reset so callers do not see the searched key as if it
                        ' were found.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                End If
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the excepted articles of policy Param.Id in company Param.Empresa, with names joined
    ''' from Articulo_Info and the article key renamed ID.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Emp_Id", "Emp_Id"))
                .Selected(New TField("A", "Politica_Id", "Politica_Id"))
                .Selected(New TField("A", "Articulo_Id", "ID"))
                .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                .From(New TFrom("Precio_Politica_X_Articulo_Excepcion", "A", True))
                .From(New TFrom("Articulo_Info", "B", True))
                ' An inner join on company and article, so exceptions whose article has no
                ' Articulo_Info row are not listed.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

                ' Agregado de filtro
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Politica_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                If .Open Then
                    ' Zero rows is still success, with _Eof True. The record is reset, so after
                    ' List, Col holds no row.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                End If
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the three keys of Tables(0), Rows(0) into _Cols. It is called only after ListKey
    ''' confirmed at least one row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim row As DataRow
        _Cols.Initialize()
        row = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CInt(row.Item("Emp_Id"))
        _Cols.Politica_Id = CLng(row.Item("Politica_Id"))
        _Cols.Articulo_Id = CStr(row.Item("Articulo_Id"))
        row = Nothing
    End Sub

    ''' <summary>
    ''' Gives the next Politica_Id for the company: MAX plus one, so existing 3 gives 4. Both a
    ''' DBNull maximum (no rows) and a failed Open return 1. There is no Try here, so exceptions
    ''' propagate to the caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64
        With New TQuery(_Transaccion.Conexion)
            .Selected(New TMax(New TField("A", "Politica_Id"), "Maximo"))
            .From(New TFrom("Precio_Politica_X_Articulo_Excepcion", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Return 1
            End If
        End With
    End Function

#End Region


End Class
