' Keeps the Pais table of countries, keyed by company and country number, through the
' TManagerTable base class. The caller fills Col with the current record. Insert, Modify and
' Remove then run one SQL statement each on the base class's transaction connection. ListKey loads
' one country into Col. List fills the shared data set with a filtered list, and Lista returns the
' same list as objects. Every method catches its own errors, logs them through Save_Msg and leaves
' the text in _MsgError, so callers check the Boolean or Nothing result rather than catching
' exceptions.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TPais
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record. It is the source of values for the write methods, and ListKey fills it
    ''' through Record_Load.
    ''' </summary>
    Private _Cols As WELVAVEX.AccesoTablas.TRegPais

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New WELVAVEX.AccesoTablas.TRegPais
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegPais

        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegPais)
            _Cols = value
        End Set
    End Property


    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            ' The key is always computed here, and any Pais_Id the caller set is replaced. Emp_Id
            ' must be set first because the number is per company. After a successful insert,
            ' Col.Pais_Id holds the new number. If the lookup throws, the Catch below turns it
            ' into a False result.
            _Cols.Pais_Id = Me.GetNext_Identity

            Sql.Table = "Pais"
            Sql.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Into("Pais_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Pais_Id))
            Sql.Into("Pais_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            ' Now is the local clock of the machine running this code, not the database server's
            ' time.
            Sql.Into("Pais_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))


            If Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            Sql.Table = "Pais"

            ' Only the name and the timestamp change. Emp_Id and Pais_Id are the key used in the
            ' Where below, so they must already hold the row to update.
            Sql.SetValue("Pais_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            Sql.SetValue("Pais_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            Sql.Where(New TField("Emp_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Pais_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Pais_Id))

            If Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            Sql.Table = "Pais"

            ' Both key parts are required. Filtering on Emp_Id alone would delete every country of
            ' the company.
            Sql.Where(New TField("Emp_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Pais_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Pais_Id))

            If Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Pais_Id"))
            Sql.Selected(New TField("A", "Pais_Nombre"))

            Sql.From(New TFrom("Pais", "A", True))

            Sql.Where(New TField("Emp_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Pais_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Pais_Id))

            If Sql.Open() Then
                ' Open can succeed with no rows, so the empty case is handled separately. _Eof is
                ' set to True, Col is reset and the method returns False with "No hay datos".
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear comes before the add so the new result becomes Tables(0), which is the
                    ' table Record_Load reads.
                    Me.Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
            End If

            ' Reached only when Open fails. The error is already logged in the Else branch above.
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)


            ' Columns are renamed to Id and Nombre, so this result cannot be read by Record_Load,
            ' which expects Pais_Id and Pais_Nombre.
            Sql.Selected(New TField("A", "Pais_Id", "Id"))
            Sql.Selected(New TField("A", "Pais_Nombre", "Nombre"))

            Sql.From(New TFrom("Pais", "A", True))

            Sql.Where(New TField("Emp_Id"), , New WELVAVEX.AccesoDatos.TValue(Param.Empresa))

            ' A text filter matches on the name with the Parecido operator, and a number filter
            ' matches the exact Pais_Id. Any other TipoFiltro adds no filter, so every country of
            ' the company is listed.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Cadena Then
                Sql.Where(New TField("A", "Pais_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Numero Then
                Sql.Where(New TField("A", "Pais_Id"), , New WELVAVEX.AccesoDatos.TValue(Param.Id))
            End If

            Sql.OrdenBy(New TField("A", "Pais_Nombre"))

            If Sql.Open() Then
                ' Unlike ListKey, an empty result still returns True. Callers tell it apart
                ' through _Eof, which is True when RowCount is 0 or less.
                _Eof = (Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' Col is reset because the list does not select a current record.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
            End If

            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the same query as List but does not touch _Data, _Eof or Col. An empty result gives
    ''' an empty list, while any failure gives Nothing with the message in _MsgError.
    ''' </summary>
    Public Function Lista(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegPais)
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim ListaDatos As New List(Of WELVAVEX.AccesoTablas.TRegPais)

            Sql.Selected(New TField("A", "Pais_Id", "Id"))
            Sql.Selected(New TField("A", "Pais_Nombre", "Nombre"))

            Sql.From(New TFrom("Pais", "A", True))

            Sql.Where(New TField("Emp_Id"), , New WELVAVEX.AccesoDatos.TValue(Param.Empresa))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Cadena Then
                Sql.Where(New TField("A", "Pais_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Numero Then
                Sql.Where(New TField("A", "Pais_Id"), , New WELVAVEX.AccesoDatos.TValue(Param.Id))
            End If

            Sql.OrdenBy(New TField("A", "Pais_Nombre"))

            If Sql.Open() Then

                ' Only Pais_Id and Nombre are filled. Emp_Id keeps the default of a new TRegPais.
                ListaDatos = (From A In Sql.Data.Rows
                              Select New WELVAVEX.AccesoTablas.TRegPais With {
                                  .Pais_Id = A("Id"),
                                  .Nombre = A("Nombre")
                                  }).ToList

            Else
                ' The exception is thrown so the failure goes through the Catch below, which logs
                ' it and returns Nothing.
                Throw New System.Exception(Sql.MSG_Error)
            End If

            Return ListaDatos
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Copies row 0 of Tables(0) into Col. It needs at least one row, which ListKey checks before
    ''' calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim dRow As DataRow

        _Cols.Initialize()

        dRow = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = dRow("Emp_Id")
        _Cols.Pais_Id = dRow("Pais_Id")
        ' A null name becomes an empty string. The key columns are assigned as they are.
        _Cols.Nombre = IIf(Not IsDBNull(dRow("Pais_Nombre")), dRow("Pais_Nombre"), "")


        dRow = Nothing
    End Sub

    ''' <summary>
    ''' Gives the next country number for _Cols.Emp_Id as MAX(Pais_Id) + 1. For example, if the
    ''' highest number is 7, this returns 8. A company with no countries gets 1; a failed query
    ''' throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        Sql.Selected(New WELVAVEX.AccesoDatos.TMax(New TField("A", "Pais_id"), "Maximo"))
        Sql.From(New TFrom("Pais", "A", True))
        Sql.Where(New TField("Emp_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

        If Sql.Open() Then
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        End If
        ' Reached only when Open fails. Insert catches this exception and reports it as a failed
        ' insert.
        Throw New Exception(Sql.MSG_Error)
    End Function

End Class
