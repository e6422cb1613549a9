' Maps rows of the table Laboratorio_Descuento_Venta_Articulo, each linking a sale discount id to
' an article id with a percentage, to the single record held in Col. Insert, Modify and Remove
' take their key and values from Col. ListKey and ListKey_Articulo load one matching row into the
' inherited data set and copy it into Col through Record_Load, while List loads every matching row
' and leaves Col reset. All queries run on the connection of the inherited _Transaccion. The query
' methods catch their own errors, log them with Save_Msg, keep the message in _MsgError and return
' False, or Nothing for Lista, so callers must check the result and not wait for an exception.
Imports WELVAVEX.AccesoDatos
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

#Region "TDescuentoVentaLaboratorioArticulo"


Public Class TDescuentoVentaLaboratorioArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' The current record. Record_Load fills it, and the write and key lookups read it, so setting
    ''' Col replaces the object all of them work on.
    ''' </summary>
    Private _Cols As TRegLaboratorioDescuentoArticulo = New TRegLaboratorioDescuentoArticulo

    Public Property Col() As TRegLaboratorioDescuentoArticulo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegLaboratorioDescuentoArticulo)
            _Cols = value
        End Set
    End Property

#Region " Constructors "
    Public Sub New(ByVal pConexion As Global.WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region " Methods Overrides "
    ''' <summary>
    ''' Col.Id is not sent, so the database assigns the key. The update date is stamped here, so any
    ''' value the caller prepared is ignored.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim pSqlQuery As New TInsert(_Transaccion.Conexion)
            pSqlQuery.Table = "Laboratorio_Descuento_Venta_Articulo"
            pSqlQuery.Into("Laboratorio_Descuento_Venta_Id", New AccesoDatos.TValue(_Cols.DescuentoVenta))
            pSqlQuery.Into("Articulo_Id", New AccesoDatos.TValue(_Cols.Articulo_Id))
            pSqlQuery.Into("Laboratorio_Porcentaje", New AccesoDatos.TValue(_Cols.Porcentaje))
            ' Now is the clock of the machine running this code, not of the database server.
            pSqlQuery.Into("Laboratorio_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            If pSqlQuery.Execute() Then
                Dim pQryReturnIdent As New TQuery(_Transaccion.Conexion)
                ' @@IDENTITY is read on the same connection right after the insert to
                ' recover the new key. If this query does not open, Col.Id keeps its old
                ' value, yet Insert still returns True.
                pQryReturnIdent.Selected(New TField("@@IDENTITY"))
                If pQryReturnIdent.Open Then
                    ' CInt assumes the new identity fits in an Integer. A larger key would throw,
                    ' be caught below, and make Insert return False even though the row was
                    ' written.
                    _Cols.Id = CInt(pQryReturnIdent.Data.Rows(0)(0))
                End If
                Return True
            Else
                Save_Msg(Me, pSqlQuery.MSG_Error, "Insert")
                _MsgError = pSqlQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the percentage and the update date change. The row's discount id and article id stay as
    ''' stored, even if Col holds other values.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim pSqlQuery As TUpdate = New TUpdate(_Transaccion.Conexion)
            pSqlQuery.Table = "Laboratorio_Descuento_Venta_Articulo"
            pSqlQuery.SetValue("Laboratorio_Porcentaje", New AccesoDatos.TValue(_Cols.Porcentaje))
            pSqlQuery.SetValue("Laboratorio_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            ' The row is chosen by Col.Id alone, so Col.Id must come from Insert, ListKey or
            ' ListKey_Articulo first.
            pSqlQuery.Where(New TField("Laboratorio_Descuento_Venta_Articulo_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))
            If pSqlQuery.Execute Then
                Return True
            Else
                Save_Msg(Me, pSqlQuery.MSG_Error, "Modify")
                _MsgError = pSqlQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Col.Id alone. Col keeps its values afterwards, so a later Insert would write the
    ''' same data again.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim pSqlQuery As New TDelete(_Transaccion.Conexion)
            pSqlQuery.Table = "Laboratorio_Descuento_Venta_Articulo"
            pSqlQuery.Where(New TField("Laboratorio_Descuento_Venta_Articulo_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))
            If pSqlQuery.Execute Then
                Return True
            Else
                Save_Msg(Me, pSqlQuery.MSG_Error, "Remove")
                _MsgError = pSqlQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reloads the row whose key is Col.Id. When no row matches, Col is reset, so the key the
    ''' caller searched with is lost, and _Eof tells an empty result apart from a failed query.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim pSqlQuery As New TQuery(_Transaccion.Conexion)
            pSqlQuery.Selected(New TField("A", "Laboratorio_Descuento_Venta_Articulo_Id"))
            pSqlQuery.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
            pSqlQuery.Selected(New TField("A", "Articulo_Id"))
            pSqlQuery.Selected(New TField("A", "Laboratorio_Porcentaje"))
            pSqlQuery.From(New TFrom("Laboratorio_Descuento_Venta_Articulo", "A", True))


            pSqlQuery.Where(New TField("Laboratorio_Descuento_Venta_Articulo_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))


            If pSqlQuery.Open Then
                If pSqlQuery.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, so Record_Load reads this result
                    ' as table 0 and not an older one.
                    Me.Clear()
                    _Data.Tables.Add(pSqlQuery.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, pSqlQuery.MSG_Error, "ListKey")
                _MsgError = pSqlQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any TipoFiltro other than Articulo or Id adds no condition and lists the whole table. An
    ''' empty result still returns True, with _Eof set to True.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim pSqlQuery As New TQuery(_Transaccion.Conexion)
            pSqlQuery.Selected(New TField("A", "Laboratorio_Descuento_Venta_Articulo_Id"))
            pSqlQuery.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
            pSqlQuery.Selected(New TField("A", "Articulo_Id"))
            pSqlQuery.Selected(New TField("A", "Laboratorio_Porcentaje"))
            pSqlQuery.From(New TFrom("Laboratorio_Descuento_Venta_Articulo", "A", True))

            If Param.TipoFiltro = TParam.Articulo Then
                ' Param.Articulo is passed as a set for the En operator, so several article ids
                ' can be matched at once.
                pSqlQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New AccesoDatos.TConjunto(Param.Articulo))
            ElseIf Param.TipoFiltro = TParam.Id Then
                pSqlQuery.Where(New TField("A", "Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))

            End If

            pSqlQuery.OrdenBy(New TField("A", "Articulo_Id"), TipoOrden.Ascendente)
            If pSqlQuery.Open Then
                _Eof = (pSqlQuery.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(pSqlQuery.Data)
                _MsgError = ""
                ' Col is reset rather than loaded, so callers read the rows from the data set and
                ' not from Col.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, pSqlQuery.MSG_Error, "List")
                _MsgError = pSqlQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Methods "
    ''' <summary>
    ''' Only tests whether the discount id has any article rows. The data set and Col are left
    ''' untouched. False comes both from no rows (_MsgError "No hay datos") and from a failed query
    ''' (the query's message), so _MsgError separates the two.
    ''' </summary>
    Public Function ExistenArticulos(pIdDescuentoLab As Integer) As Boolean
        Try
            Dim pSqlQuery As New TQuery(_Transaccion.Conexion)
            pSqlQuery.Selected(New TField("A", "Laboratorio_Descuento_Venta_Articulo_Id"))
            pSqlQuery.From(New TFrom("Laboratorio_Descuento_Venta_Articulo", "A", True))
            pSqlQuery.Where(New TField("Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(pIdDescuentoLab))

            If pSqlQuery.Open Then
                If pSqlQuery.RowCount > 0 Then
                    _Eof = False
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                ' Failures here are logged under the label "ListKey".
                Save_Msg(Me, pSqlQuery.MSG_Error, "ListKey")
                _MsgError = pSqlQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds detached records instead of filling Col. The result is an empty list when nothing
    ''' matches and Nothing on any failure, so callers must test for Nothing before iterating.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegLaboratorioDescuentoArticulo)
        Try
            Dim pSqlQuery As New TQuery(_Transaccion.Conexion)
            Dim pRetorno As New List(Of TRegLaboratorioDescuentoArticulo)

            pSqlQuery.Selected(New TField("A", "Laboratorio_Descuento_Venta_Articulo_Id"))
            pSqlQuery.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
            pSqlQuery.Selected(New TField("A", "Laboratorio_Porcentaje"))
            pSqlQuery.Selected(New TField("A", "Articulo_Id"))
            pSqlQuery.Selected(New TField("A", "Laboratorio_Porcentaje"))
            pSqlQuery.From(New TFrom("Laboratorio_Descuento_Venta_Articulo", "A", True))

            ' The discount filter is always applied, whatever TipoFiltro is. Param.Id is turned
            ' into a string and wrapped as a set, even though the operator is Igual.
            pSqlQuery.Where(New TField("A", "Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.Igual, New AccesoDatos.TConjunto(CStr(Param.Id)))

            ' With TipoFiltro Id, the article is also matched, using Param.Nombre as the article
            ' id.
            If Param.TipoFiltro = TParam.Id Then pSqlQuery.Where(New TField("A", "Articulo_Id"), Global.WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New Global.WELVAVEX.AccesoDatos.TValue(Param.Nombre))

            pSqlQuery.OrdenBy(New TField("A", "Articulo_Id"), TipoOrden.Ascendente)

            If pSqlQuery.Open Then

                ' Unlike Record_Load, there is no DBNull guard here. A null article or percentage
                ' makes the cast throw, and the catch then turns the whole result into Nothing.
                pRetorno = (From A In pSqlQuery.Data.Rows.Cast(Of Object)() Select New TRegLaboratorioDescuentoArticulo With {.Id = CInt(A("Laboratorio_Descuento_Venta_Articulo_Id")), .DescuentoVenta = CInt(A("Laboratorio_Descuento_Venta_Id")), .Articulo_Id = CStr(A("Articulo_Id")), .Porcentaje = CDbl(A("Laboratorio_Porcentaje"))}).ToList
            Else
                ' Throwing sends a failed query to the same catch that logs it and returns
                ' Nothing.
                Throw New System.Exception(pSqlQuery.MSG_Error)
            End If

            Return pRetorno

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks a row up by its pair of discount id and article id taken from Col. On a match, Col
    ''' gets that row's Id and percentage. If several rows share the pair, only the first one
    ''' returned is loaded.
    ''' </summary>
    Public Function ListKey_Articulo() As Boolean
        Try
            Dim pSqlQuery As New TQuery(_Transaccion.Conexion)
            pSqlQuery.Selected(New TField("A", "Laboratorio_Descuento_Venta_Articulo_Id"))
            pSqlQuery.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
            pSqlQuery.Selected(New TField("A", "Articulo_Id"))
            pSqlQuery.Selected(New TField("A", "Laboratorio_Porcentaje"))
            pSqlQuery.From(New TFrom("Laboratorio_Descuento_Venta_Articulo", "A", True))

            pSqlQuery.Where(New TField("Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.DescuentoVenta))
            pSqlQuery.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Articulo_Id))

            If pSqlQuery.Open Then
                If pSqlQuery.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(pSqlQuery.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(pSqlQuery.MSG_Error)
            End If
        Catch ex As Exception
            ' Logged with the method name instead of ex.Source, unlike the other methods.
            Save_Msg(Me, ex.Message, "ListKey_Articulo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region " Methods Privates"

    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Reads only the first row of table 0, so it must run after a non-empty result was added to
    ''' _Data. ListKey and ListKey_Articulo check RowCount before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            ' The two id columns are cast without a DBNull check, so a null in either would throw.
            _Cols.Id = CInt(.Item("Laboratorio_Descuento_Venta_Articulo_Id"))
            _Cols.DescuentoVenta = CInt(.Item("Laboratorio_Descuento_Venta_Id"))
            _Cols.Articulo_Id = CStr(IIf(Not IsDBNull(.Item("Articulo_Id")), .Item("Articulo_Id"), ""))
            ' A null article becomes "" and a null percentage becomes 0, so a stored null reads
            ' back as 0.0 and cannot be told apart from a real zero.
            _Cols.Porcentaje = CDbl(IIf(Not IsDBNull(.Item("Laboratorio_Porcentaje")), .Item("Laboratorio_Porcentaje"), 0))

        End With
    End Sub

#End Region


End Class
#End Region
