' Manages the Camion table one company at a time, holding the current truck in a TRegCamion that
' callers fill through Col before calling the write methods. Insert, Modify and Remove build
' insert, update and delete statements on the inherited transaction connection, keyed by Emp_Id
' and Camion_Id. ListKey reads one row back into that record through Record_Load, List fills the
' inherited data set for display, and Lista and Lista_HandHeld return typed lists. Failures are
' logged through MENSAJES and kept in _MsgError, and the methods report them as False or Nothing
' instead of throwing.
Option Explicit On

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TCamion
    Inherits TManagerTable

    ''' <summary>
    ''' Current record: the key fields must be set here before Insert, Modify, Remove or ListKey,
    ''' and ListKey overwrites it with the row it reads back.
    ''' </summary>
    Dim _Cols As New TRegCamion

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegCamion
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCamion)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim Query As New TInsert(_Transaccion.Conexion)

            ' Insert assigns the id itself, so any Camion_Id the caller set is replaced, and
            ' Emp_Id must already be set because the next id is counted per company. For example,
            ' if that company's highest Camion_Id is 7, the new row gets 8 and Col.Camion_Id holds
            ' 8 after the call.
            _Cols.Camion_Id = CInt(GetNext_Identity())
            Query.Table = "Camion"
            Query.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Query.Into("Camion_Id", New TValue(_Cols.Camion_Id))
            Query.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Query.Into("Camion_Nombre", New TValue(_Cols.Nombre))
            Query.Into("Camion_Peso_Maximo", New TValue(_Cols.Peso_Maximo))
            Query.Into("Camion_Volumen", New TValue(_Cols.Volumen))
            ' The update timestamp comes from the local clock at the moment of the call, not from
            ' the caller's record.
            Query.Into("Camion_Fec_Actualizacion", New TValue(Now))

            ' A failed execute is logged under the method name, and its message is kept in
            ' _MsgError for callers that only see False.
            If Query.Execute = False Then
                MENSAJES.Save_Msg(Me, Query.MSG_Error, "Insert")
                _MsgError = Query.MSG_Error

                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Query As New TUpdate(_Transaccion.Conexion)

            Query.Table = "Camion"
            ' Only name, weight, volume, branch and timestamp are written; Emp_Id and Camion_Id
            ' serve only as the filter, so this method cannot move a truck to another company or
            ' renumber it.
            Query.SetValue("Camion_Nombre", New TValue(_Cols.Nombre))
            Query.SetValue("Camion_Peso_Maximo", New TValue(_Cols.Peso_Maximo))
            Query.SetValue("Camion_Volumen", New TValue(_Cols.Volumen))
            Query.SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
            Query.SetValue("Camion_Fec_Actualizacion", New TValue(Now))
            ' Both key columns are needed in the filter; without Camion_Id every truck of the
            ' company would be updated.
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Camion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Camion_Id))

            If Query.Execute = False Then
                MENSAJES.Save_Msg(Me, Query.MSG_Error, "Modify")
                _MsgError = Query.MSG_Error

                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Query As New TDelete(_Transaccion.Conexion)

            Query.Table = "Camion"
            ' Both key columns are needed here as well; without Camion_Id the delete would reach
            ' every truck of the company.
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Camion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Camion_Id))

            If Query.Execute = False Then
                MENSAJES.Save_Msg(Me, Query.MSG_Error, "Remove")
                _MsgError = Query.MSG_Error

                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Camion_Id"))
            Query.Selected(New TField("A", "Camion_Nombre"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Camion_Peso_Maximo"))
            Query.Selected(New TField("A", "Camion_Volumen"))
            Query.From(New TFrom("Camion", "A", True))
            ' Expects Emp_Id and Camion_Id already set in Col; the filter on both keys selects the
            ' row that Record_Load then reads.
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Camion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Camion_Id))
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False

                    ' Record_Load reads the first row of Tables(0), so the fresh result is added
                    ' after Clear and before the load.
                    Clear()
                    _Data.Tables.Add(Query.Data)

                    Record_Load()

                    Return True
                Else
                    ' An empty result returns False like a query failure, but only this branch
                    ' sets _Eof and the fixed message, and it resets Col so values from a previous
                    ' truck do not remain.
                    _Eof = True
                    _MsgError = "No hay datos"

                    _Cols.Initialize()

                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error

                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            ' These aliases are display captions; the bracketed one carries a space and an accent,
            ' unlike the plain aliases that Lista reads back by name.
            Query.Selected(New TField("A", "Camion_Id", "Id"))
            Query.Selected(New TField("A", "Camion_Nombre", "Nombre"))
            Query.Selected(New TField("A", "Camion_Peso_Maximo", "[Peso Máximo]"))
            Query.Selected(New TField("A", "Camion_Volumen", "Volumen"))
            Query.From(New TFrom("Camion", "A", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' TipoFiltro adds at most one extra condition: a similarity match on the name, an
            ' exact match on the id, or, for any other value, only the company filter.
            If Param.TipoFiltro = TParam._Nombre Then
                Query.Where(New TField("A", "Camion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam._Id Then
                Query.Where(New TField("A", "Camion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Query.OrdenBy(New TField("A", "Camion_Nombre"), TipoOrden.Ascendente)

            If Query.Open() Then
                ' Zero rows still returns True; an empty result is reported only through _Eof.
                _Eof = (Query.RowCount <= 0)

                Clear()
                _Data.Tables.Add(Query.Data)

                _MsgError = ""
                ' Col is reset because the result may hold many trucks and no single row is loaded
                ' into it.
                _Cols.Initialize()

                Return True
            Else
                MENSAJES.Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error

                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Lista(Param As ParamFilter) As List(Of TRegCamion)
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim Lst As New List(Of TRegCamion)

            Query.Selected(New TField("A", "Camion_Id", "Id"))
            Query.Selected(New TField("A", "Camion_Nombre", "Nombre"))
            Query.Selected(New TField("A", "Suc_Id", "SucId"))
            ' Aliases carry no spaces or brackets because the projection below reads each column
            ' by these exact names; renaming one here means renaming it there too.
            Query.Selected(New TField("A", "Camion_Peso_Maximo", "Peso_Máximo"))
            Query.Selected(New TField("A", "Camion_Volumen", "Volumen"))
            Query.From(New TFrom("Camion", "A", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam._Nombre Then
                Query.Where(New TField("A", "Camion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam._Id Then
                Query.Where(New TField("A", "Camion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Query.OrdenBy(New TField("A", "Camion_Nombre"), TipoOrden.Ascendente)

            If Query.Open() Then
                ' Each row becomes a new TRegCamion; Emp_Id is not selected, so these records keep
                ' whatever value TRegCamion starts with.
                Lst = (From A In Query.Data.Rows.Cast(Of Object)() Select New TRegCamion With {.Camion_Id = A("Id"), .Suc_Id = A("SucId"), .Nombre = A("Nombre"), .Peso_Maximo = A("Peso_Máximo"), .Volumen = A("Volumen")}).ToList

            Else
                ' Throwing routes a query failure into the same catch as conversion errors, so a
                ' failure returns Nothing while an empty result returns an empty list.
                Throw New Exception(Query.MSG_Error)
            End If

            Return Lst
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function Lista_HandHeld(Param As ParamFilter) As List(Of TRegCamion)
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim Lst As New List(Of TRegCamion)

            Query.Selected(New TField("A", "Camion_Id", "Id"))
            Query.Selected(New TField("A", "Camion_Nombre", "Nombre"))
            Query.Selected(New TField("A", "Suc_Id", "SucId"))
            Query.Selected(New TField("A", "Camion_Peso_Maximo", "Peso_Máximo"))
            Query.Selected(New TField("A", "Camion_Volumen", "Volumen"))
            Query.From(New TFrom("Camion", "A", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Unlike Lista, this also restricts the rows to the branch given in Param.CEDI,
            ' compared against Suc_Id.
            Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))
            If Param.TipoFiltro = TParam._Nombre Then
                Query.Where(New TField("A", "Camion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam._Id Then
                Query.Where(New TField("A", "Camion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Query.OrdenBy(New TField("A", "Camion_Nombre"), TipoOrden.Ascendente)

            If Query.Open() Then
                Lst = (From A In Query.Data.Rows.Cast(Of Object)() Select New TRegCamion With {.Camion_Id = A("Id"), .Suc_Id = A("SucId"), .Nombre = A("Nombre"), .Peso_Maximo = A("Peso_Máximo"), .Volumen = A("Volumen")}).ToList

            Else
                Throw New Exception(Query.MSG_Error)
            End If

            Return Lst
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        Dim R As DataRow

        ' Col is reset first, then the key columns are converted with CInt without a null check,
        ' while name, weight and volume fall back to an empty string or 0 when null.
        _Cols.Initialize()

        R = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CInt(R("Emp_Id"))
        _Cols.Camion_Id = CInt(R("Camion_Id"))
        _Cols.Suc_Id = CInt(R("Suc_Id"))
        _Cols.Nombre = CStr(IIf(IsDBNull(R("Camion_Nombre")) = False, R("Camion_Nombre"), ""))
        _Cols.Peso_Maximo = CDbl(IIf(IsDBNull(R("Camion_Peso_Maximo")) = False, R("Camion_Peso_Maximo"), 0))
        _Cols.Volumen = CDbl(IIf(IsDBNull(R("Camion_Volumen")) = False, R("Camion_Volumen"), 0))

        R = Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)

        ' MAX is taken over the rows of one company, so ids are numbered separately for each
        ' Emp_Id.
        Query.Selected(New TMax(New TField("A", "Camion_id"), "Maximo"))
        Query.From(New TFrom("Camion", "A", True))
        Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If Query.Open Then
            ' A company with no trucks yields a NULL maximum, so the first id is 1; otherwise the
            ' result is the maximum plus one, for example 12 gives 13.
            If IsDBNull(Query.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return CLng(Query.Data.Rows(0)("Maximo") + 1)
            End If
        Else
            ' A failed query throws, so the calling method's catch logs it and returns False.
            Throw New Exception(Query.MSG_Error)
        End If
    End Function
End Class
