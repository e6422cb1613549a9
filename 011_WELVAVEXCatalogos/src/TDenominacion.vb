' Manages the Denominacion table, where each value has a numeric id and an update timestamp,
' through the working record in Col. Insert refuses a value that already exists and otherwise
' takes the next id from GetNext_Identity; Modify and Remove target a row by Col's id, and Remove
' first writes a TBitTablaBorrar entry naming the table and the id. ListKey loads one row into
' Col, List fills the inherited _Data for display, and Lista returns the same query as a list of
' records. Failures end as False or Nothing with the text in _MsgError, and nothing here calls
' Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TDenominacion
    Inherits TManagerTable
#Region "Constructor"
    Private _Cols As TRegDenominacion

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegDenominacion()
    End Sub

    Public Property Col() As TRegDenominacion
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegDenominacion)
            _Cols = Value
        End Set
    End Property
#End Region

    Public Overrides Function Insert() As Boolean
        Try
            ' The duplicate check on Denominacion_Valor runs before any id is taken, so a repeated
            ' value returns False with a message and nothing is inserted; a failed lookup also
            ' returns False.
            Dim sBusco As New TQuery(_Transaccion.Conexion)
            sBusco.Selected(New TField("A", "Denominacion_Valor"))
            sBusco.From(New TFrom("Denominacion", "A", True))
            sBusco.Where(New TField("A", "Denominacion_Valor"), OperadoresFiltros.Igual, New TValue(_Cols.Valor))
            If sBusco.Open() Then
                If sBusco.RowCount > 0 Then
                    _MsgError = "Ya existe una denominación con el valor " & _Cols.Valor
                    Return False
                Else
                    Dim iSql As New TInsert(_Transaccion.Conexion)
                    ' The id is the current maximum plus one, e.g. existing ids 1, 2 and 7 give 8,
                    ' and an empty table gives 1; if that query fails GetNext_Identity throws and
                    ' the Catch turns it into False.
                    _Cols.Denominacion_Id = GetNext_Identity()
                    iSql.Table = "Denominacion"
                    iSql.Into("Denominacion_Id", New TValue(_Cols.Denominacion_Id))
                    iSql.Into("Denominacion_Valor", New TValue(_Cols.Valor))
                    ' The timestamp is set from the local clock on insert, and Modify refreshes it
                    ' the same way.
                    iSql.Into("Denominacion_Fec_Actualizacion", New TValue(Now))
                    If iSql.Execute Then
                        Return True
                    Else
                        _MsgError = iSql.MSG_Error
                        Return False
                    End If
                End If
            Else
                _MsgError = sBusco.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the value and timestamp change; the id in Col selects the row and is never rewritten,
    ''' and unlike Insert no duplicate-value check runs.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim uSql As New TUpdate(_Transaccion.Conexion)
            uSql.Table = "Denominacion"
            uSql.SetValue("Denominacion_Valor", New TValue(_Cols.Valor))
            uSql.SetValue("Denominacion_Fec_Actualizacion", New TValue(Now))
            uSql.Where(New TField("Denominacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Denominacion_Id))
            If uSql.Execute Then
                Return True
            Else
                _MsgError = uSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' The deletion entry is written first and the delete runs only if it succeeds; a
            ' failed entry is thrown so the Catch puts oBit's message in _MsgError.
            Dim oBit As New TBitTablaBorrar(_Transaccion.Conexion)
            oBit.Col.Tabla_Nombre = "Denominacion"
            oBit.Col.Consecutivo = _Cols.Denominacion_Id
            If oBit.Insert Then
                Dim dSql As New TDelete(_Transaccion.Conexion)
                dSql.Table = "Denominacion"
                dSql.Where(New TField("Denominacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Denominacion_Id))
                If dSql.Execute Then
                    Return True
                Else
                    _MsgError = dSql.MSG_Error
                    Return False
                End If
            Else
                Throw New Exception(oBit.MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Selects the raw column names without aliases because Record_Load reads Denominacion_Id and
    ''' Denominacion_Valor by those names.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim sSql As New TQuery(_Transaccion.Conexion)
            sSql.Selected(New TField("A", "Denominacion_Id"))
            sSql.Selected(New TField("A", "Denominacion_Valor"))
            sSql.From(New TFrom("Denominacion", "A", True))
            sSql.Where(New TField("A", "Denominacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Denominacion_Id))
            If sSql.Open Then
                If sSql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sSql.Data)
                    Record_Load()
                    Return True
                Else
                    ' No match marks _Eof and clears Col, so callers cannot mistake old field
                    ' values for a hit.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aliases the columns as Id and Nombre for display, so Col is reset afterwards rather than
    ''' loaded; the Id filter uses equality, the Nombre filter uses Parecido with a TConjunto, and
    ''' any other filter type returns every row.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim sSql As New TQuery(_Transaccion.Conexion)
            sSql.Selected(New TField("A", "Denominacion_Id", "Id"))
            sSql.Selected(New TField("A", "Denominacion_Valor", "Nombre"))
            sSql.From(New TFrom("Denominacion", "A", True))
            If Param.TipoFiltro = TParam.Id Then
                sSql.Where(New TField("A", "Denominacion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                sSql.Where(New TField("A", "Denominacion_Valor"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If sSql.Open Then
                ' True is returned even with zero rows; _Eof carries whether anything was found.
                _Eof = sSql.RowCount <= 0
                Clear()
                _Data.Tables.Add(sSql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but leaves _Data, _Eof and Col untouched, building one
    ''' TRegDenominacion per row from the Id and Nombre aliases.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegDenominacion)
        Try
            Dim sSql As New TQuery(_Transaccion.Conexion)
            Dim res As New List(Of TRegDenominacion)
            sSql.Selected(New TField("A", "Denominacion_Id", "Id"))
            sSql.Selected(New TField("A", "Denominacion_Valor", "Nombre"))
            sSql.From(New TFrom("Denominacion", "A", True))
            If Param.TipoFiltro = TParam.Id Then
                sSql.Where(New TField("A", "Denominacion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                sSql.Where(New TField("A", "Denominacion_Valor"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If sSql.Open Then
                res = (From q In sSql.Data.Rows.Cast(Of Object)()
                       Select New TRegDenominacion With {
                       .Denominacion_Id = q("Id"),
                       .Valor = q("Nombre")
                   }).ToList()
            Else
                ' A failed query is thrown into the Catch, so the caller gets Nothing rather than
                ' a list and must test for it, while a query with no rows yields an empty list.
                Throw New Exception(sSql.MSG_Error)
            End If
            Return res
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Denominacion_Id = .Item("Denominacion_Id")
            _Cols.Valor = .Item("Denominacion_Valor")
        End With
    End Sub

    ''' <summary>
    ''' MAX over an empty table returns one row holding DBNull, which is why that case gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim sMax As New TQuery(_Transaccion.Conexion)
        sMax.Selected(New TMax(New TField("A", "Denominacion_Id"), "Maximo"))
        sMax.From(New TFrom("Denominacion", "A", True))
        If sMax.Open Then
            If IsDBNull(sMax.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return sMax.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Throws instead of returning False, so the calling method's Catch turns the failure
            ' into its own error message.
            Throw New Exception(sMax.MSG_Error)
        End If
    End Function

End Class
