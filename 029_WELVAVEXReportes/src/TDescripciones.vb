' Reads and writes rows of the Report_Descripciones table through the data-access query builders,
' on the connection of the transaction inherited from TManagerTable. The current record lives in
' _Cols, exposed as Col. Insert, Modify and Remove take their values from it, and ListKey fills it
' through Record_Load. Set Col.Report_ID before calling Modify, Remove, ListKey or List, since
' each filters on it. Failures return False rather than throwing, after logging with Save_Msg and
' keeping the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TDescripciones
    Inherits TManagerTable

#Region "Propiedades "
    ''' <summary>
    ''' Current record shared by every method: the write methods read from it, while ListKey and
    ''' List overwrite or reset it.
    ''' </summary>
    Private _Cols As New TRegDescripciones
    Public Property Col As TRegDescripciones
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegDescripciones)
            _Cols = value
        End Set
    End Property
#End Region

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "Metodos "
    Public Overrides Function Insert() As Boolean
        Try

            Dim _Insert As New TInsert(Me._Transaccion.Conexion)

            _Insert.Table = "Report_Descripciones"
            ' The ID comes from a separate MAX+1 query. If that query fails it throws, and the
            ' Catch below turns this into False. The new ID is not written back to _Cols.
            _Insert.Into("Report_ID", New TValue(GetNext_Identity()))
            _Insert.Into("Report_Desc", New TValue(_Cols.Desc))
            _Insert.Into("Report_Imagen", New TValue(_Cols.Imagen))
            ' The timestamp is the client clock (Now), not the database server's time.
            _Insert.Into("Report_Fec_Actualizacion", New TValue(Now))

            If _Insert.Execute Then
                Return True
            Else
                Save_Msg(Me, _Insert.MSG_Error, "Insert")
                Me._MsgError = _Insert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try

            Dim _Update As New TUpdate(Me._Transaccion.Conexion)

            _Update.Table = "Report_Descripciones"
            _Update.SetValue("Report_Desc", New TValue(_Cols.Desc))
            _Update.SetValue("Report_Imagen", New TValue(_Cols.Imagen))
            _Update.SetValue("Report_Fec_Actualizacion", New TValue(Now))
            ' Only the row matching _Cols.Report_ID changes; Report_Titulo and
            ' Report_Consulta_BD_Replica keep their stored values.
            _Update.Where(New TField("Report_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Report_ID))


            If _Update.Execute Then
                Return True
            Else
                Save_Msg(Me, _Update.MSG_Error, "Modify")
                Me._MsgError = _Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try

            Dim _Delete As New TDelete(Me._Transaccion.Conexion)

            _Delete.Table = "Report_Descripciones"
            _Delete.Where(New TField("Report_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Report_ID))
            If _Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, _Delete.MSG_Error, "Remove")
                Me._MsgError = _Delete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Loads the row matching _Cols.Report_ID, including the title and replica flag that List
    ''' leaves out. With no row it sets _Eof, resets _Cols and returns False, so check _Eof to tell
    ''' "not found" from a database error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Query As New TQuery(Me._Transaccion.Conexion)
            _Query.Selected(New TField("A", "Report_ID"))
            _Query.Selected(New TField("A", "Report_Desc"))
            _Query.Selected(New TField("A", "Report_Imagen"))
            _Query.Selected(New TField("A", "Report_Titulo"))
            _Query.Selected(New TField("A", "Report_Consulta_BD_Replica"))
            _Query.From(New TFrom("Report_Descripciones", "A", True))
            _Query.Where(New TField("A", "Report_ID"), OperadoresFiltros.Igual, New TValue(Me._Cols.Report_ID))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    Me._Eof = False
                    ' Record_Load reads Tables(0), so the result must be the first table of _Data
                    ' after Clear.
                    Me.Clear()
                    Me._Data.Tables.Add(_Query.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                Me._MsgError = _Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills _Data with the ID, description and image of rows matching _Cols.Report_ID. Unlike
    ''' ListKey it returns True on zero rows, with only _Eof showing that nothing was found. It also
    ''' resets _Cols, so Col holds no loaded record afterwards.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _Query As New TQuery(Me._Transaccion.Conexion)
            _Query.Selected(New TField("A", "Report_ID"))
            _Query.Selected(New TField("A", "Report_Desc"))
            _Query.Selected(New TField("A", "Report_Imagen"))

            _Query.From(New TFrom("Report_Descripciones", "A", True))
            _Query.Where(New TField("A", "Report_ID"), OperadoresFiltros.Igual, New TValue(Me._Cols.Report_ID))

            If _Query.Open Then
                Me._Eof = (_Query.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(_Query.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else

                Save_Msg(Me, _Query.MSG_Error, "List")
                Me._MsgError = _Query.MSG_Error
                Return False

            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of _Data's first table into _Cols, so at least one row must exist. A
    ''' NULL in any column makes its conversion throw, which ListKey's Catch reports as False.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()

        With Me._Data.Tables(0).Rows(0)

            Me._Cols.Report_ID = CLng(.Item("Report_ID"))
            Me._Cols.Desc = CStr(.Item("Report_Desc"))
            Me._Cols.Imagen = CStr(.Item("Report_Imagen"))
            Me._Cols.Titulo = CStr(.Item("Report_Titulo"))
            Me._Cols.Replica = CBool(.Item("Report_Consulta_BD_Replica"))

        End With
    End Sub
    ''' <summary>
    ''' With an empty table MAX gives NULL, so this returns 1. A failed query throws with its error.
    ''' If the current maximum is 7, the result is 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim _Query As New TQuery(Me._Transaccion.Conexion)

        _Query.Selected(New TMax(New TField("A", "Report_ID"), "Maximo"))
        _Query.From(New TFrom("Report_Descripciones", "A", True))
        If _Query.Open Then
            If IsDBNull(_Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return CLng(_Query.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            Throw New Exception(_Query.MSG_Error)
        End If

    End Function
#End Region

End Class
