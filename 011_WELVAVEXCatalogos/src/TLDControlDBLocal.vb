' Maps the LDControlDBLocal table onto a record-buffer class. Callers fill Col and call Insert,
' Modify or Remove, or call ListKey to load one row by Control_Id into Col. List and
' Automatico_List instead leave a whole result table in the inherited _Data and reset Col;
' Automatico_List reads the separate LDControlDBLocalAutomatico table. Every operation builds its
' statement with the AccesoDatos query builders on the inherited transaction's connection. On
' failure it logs the error through Metodos.Save_Msg and returns False with the text in _MsgError,
' and Insert numbers new rows itself through GetNext_Identity.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TLDControlDBLocal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Record buffer used by every method: write operations read their values from it, ListKey
    ''' fills it through Record_Load, and the list methods reset it with Initialize.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegLDControlDBLocal

    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col replaces the buffer that later Insert, Modify, Remove and ListKey calls read
    ''' from or fill.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegLDControlDBLocal
        Get
            Col = _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegLDControlDBLocal)
            _Cols = value
        End Set
    End Property


    Public Overrides Function Insert() As Boolean
        Try

            ' The new key comes from GetNext_Identity, not from Col.Control_Id, and Col is not
            ' updated with it afterwards. If that lookup fails it throws, and the Catch below
            ' turns the error into a False result.
            Dim Query As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Query.Table = "LDControlDBLocal"
            Query.Into("Control_Id", New WELVAVEX.AccesoDatos.TValue(GetNext_Identity))
            Query.Into("Control_Version", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Control_Version))
            Query.Into("Control_Orden", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Control_Orden))
            Query.Into("Control_SQL", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Control_SQL))


            ' A failed execution is logged under the name "Insert" and its message is kept in
            ' _MsgError, so callers must check the Boolean and read the reason from there.
            If Query.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "Insert")
                Me._MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Dim Query As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            Query.Table = "LDControlDBLocal"
            Query.SetValue("Control_Version", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Control_Version))
            Query.SetValue("Control_Orden", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Control_Orden))
            Query.SetValue("Control_SQL", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Control_SQL))
            ' Rows are matched on Col.Control_Id, which the update never rewrites, so the caller
            ' must load or set that key before calling Modify.
            Query.Where(New WELVAVEX.AccesoDatos.TField("Control_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Control_Id))

            If Query.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "Modify")
                Me._MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Dim Query As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            Query.Table = "LDControlDBLocal"
            ' Only Col.Control_Id matters here; the other values in Col are ignored by the delete.
            Query.Where(New WELVAVEX.AccesoDatos.TField("Control_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Control_Id))
            If Query.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "Remove")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Control_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Control_Version"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Control_Orden"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Control_SQL"))


            Query.From(New WELVAVEX.AccesoDatos.TFrom("LDControlDBLocal", "A", True))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Control_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Control_Id))

            ' Unlike List, an empty result counts as failure: Eof is set, Col is reset to defaults
            ' and the method returns False with the message "No hay datos".
            If Query.Open Then
                If Query.RowCount > 0 Then
                    Me._Eof = False
                    ' Clear must run before the table is added because Record_Load reads
                    ' Tables(0), which has to be this result.
                    Me.Clear()
                    Me._Data.Tables.Add(Query.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If

            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "ListKey")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        'Lista de acuerdo a filtros comunes

        Try

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            ' Control_Id comes back under the alias Id, so code reading _Data after List must use
            ' the column name Id.
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Control_Id", "Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Control_Orden", "Control_Orden"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Control_Version", "Control_Version"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Control_SQL", "Control_SQL"))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("LDControlDBLocal", "A", True))
            ' Param.Id is compared with Control_Version, not Control_Id: for example, Param.Id 3
            ' returns every row of version 3, ordered by Control_Orden ascending.
            Query.Where(New WELVAVEX.AccesoDatos.TField("Control_Version"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            Query.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Control_Orden"), TipoOrden.Ascendente)

            ' An empty result still returns True with Eof set; the rows stay in _Data and Col is
            ' reset rather than loaded from them.
            If Query.Open Then
                Me._Eof = True
                If Query.RowCount > 0 Then Me._Eof = False
                Me.Clear()
                Me._Data.Tables.Add(Query.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "List")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Function Automatico_List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        'Lista de acuerdo a filtros comunes

        Try

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            With Query
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Control_Id", "Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Script", "Script"))
                .From(New WELVAVEX.AccesoDatos.TFrom("LDControlDBLocalAutomatico", "A", True))
                ' Keeps rows whose Control_Id is strictly above Param.Id; for example, Param.Id 5
                ' yields ids 6 and up, so passing the last processed id returns only later
                ' scripts.
                .Where(New WELVAVEX.AccesoDatos.TField("Control_Id"), OperadoresFiltros.Mayor, New WELVAVEX.AccesoDatos.TValue(Param.Id))
                ' Each WhereOR call pairs a match on 0 with a match on the caller's Empresa,
                ' Sucursal or Caja value, so a row holding 0 in one of those columns is not
                ' narrowed by that parameter.
                .WhereOR(True, New TWhere(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(0)), New TWhere(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa)))
                .WhereOR(True, New TWhere(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(0)), New TWhere(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal)))
                .WhereOR(True, New TWhere(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(0)), New TWhere(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Param.Caja)))
                .OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"), TipoOrden.Ascendente)
            End With

            ' Same contract as List: True on any successful query even when empty, with Eof
            ' telling whether rows exist and Col reset.
            If Query.Open Then
                Me._Eof = True
                If Query.RowCount > 0 Then Me._Eof = False
                Me.Clear()
                Me._Data.Tables.Add(Query.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "Automatico_List")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        ' Resetting first ensures no value from an earlier record survives in the buffer.
        Me._Cols.Initialize()
        ' Reads only the first row of the first table, which ListKey has just checked is
        ' non-empty. Null columns become 0 or an empty string, while Control_Id is taken as
        ' stored.
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Control_Id = .Item("Control_Id")
            Me._Cols.Control_Version = IIf(Not IsDBNull(.Item("Control_Version")), .Item("Control_Version"), 0)
            Me._Cols.Control_Orden = IIf(Not IsDBNull(.Item("Control_Orden")), .Item("Control_Orden"), 0)
            Me._Cols.Control_SQL = IIf(Not IsDBNull(.Item("Control_SQL")), .Item("Control_SQL"), "")

        End With
    End Sub

    ''' <summary>
    ''' Next key is MAX(Control_Id) + 1, e.g. a highest id of 41 gives 42. An empty table yields a
    ''' NULL maximum and so 1, and a failed query throws with the query's error message.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' The maximum is taken over the whole table with no filter.
        Dim SQL As New TQuery(Me._Transaccion.Conexion)
        SQL.Selected(New WELVAVEX.AccesoDatos.TMax(New TField("A", "Control_Id"), "Maximo"))
        SQL.From(New TFrom("LDControlDBLocal", "A", True))
        If SQL.Open Then
            If IsDBNull(SQL.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return SQL.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(SQL.MSG_Error)
        End If
    End Function

End Class
