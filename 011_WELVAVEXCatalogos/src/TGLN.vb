' Reads and writes the GLN table, whose rows are keyed by Emp_Id plus GLN_Id and carry three level
' ids and a description, through the query objects on the connection passed to the constructor.
' The Col record is shared state: Insert, Modify, Remove and ListKey take their key from it, and
' ListKey loads the found row back into it through Record_Load. List and Lista both search within
' one company. List leaves the rows in _Data with renamed columns, while Lista returns them as a
' list of records. Failures are logged with Save_Msg and their text is kept in _MsgError.
Imports WELVAVEX.AccesoDatos
Public Class TGLN
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "    Definiciones"

    Private _Cols As WELVAVEX.AccesoTablas.TRegGLN

#End Region

#Region "    Constructores"

    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

        ' Col starts as an empty TRegGLN, so callers can fill its key before the first ListKey.
        _Cols = New WELVAVEX.AccesoTablas.TRegGLN

    End Sub

#End Region

    Public Property Col() As WELVAVEX.AccesoTablas.TRegGLN
        Get
            Return _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegGLN)
            _Cols = Value
        End Set
    End Property

#Region "   Métodos Generales"

    Public Overrides Function Insert() As Boolean
        Try
            Dim Q1 As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Q1.Table = "GLN"
            Q1.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Q1.Into("GLN_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.GLN_Id))
            Q1.Into("Nivel1_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_Id))
            Q1.Into("Nivel2_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_Id))
            Q1.Into("Nivel3_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel3_Id))
            Q1.Into("GLN_Descripcion", New WELVAVEX.AccesoDatos.TValue(_Cols.Descripcion))
            ' The update date comes from Now at the moment of the call, so Col needs no value for
            ' it; Modify stamps it again.
            Q1.Into("GLN_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))               ' fecha de actualizacion
            If Q1.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Insert")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes the level ids and description of the row matching both Col.Emp_Id and Col.GLN_Id.
    ''' The key columns are only filters here, so changing a key needs Remove and Insert. Failures
    ''' are logged under the name "Update".
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Q1 As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Q1.Table = "GLN"
            Q1.SetValue("Nivel1_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_Id))
            Q1.SetValue("Nivel2_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_Id))
            Q1.SetValue("Nivel3_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel3_Id))
            Q1.SetValue("GLN_Descripcion", New WELVAVEX.AccesoDatos.TValue(_Cols.Descripcion))
            Q1.SetValue("GLN_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            Q1.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Q1.Where(New WELVAVEX.AccesoDatos.TField("GLN_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.GLN_Id))
            If Q1.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Update")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim q1 As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            q1.Table = "GLN"
            q1.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            ' Both key parts are required, so only the one GLN of that company is removed.
            q1.Where(New WELVAVEX.AccesoDatos.TField("GLN_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.GLN_Id))

            If q1.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q1.MSG_Error, "Remove")
                _MsgError = q1.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both Emp_Id and GLN_Id in Col must be set. GLN_Fec_Actualizacion is not selected, so it is
    ''' never loaded back into Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            ' estructura de la consulta
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "GLN_Id"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_Id"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Id"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel3_Id"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "GLN_Descripcion"))

            ' tabla de consulta
            Q1.From(New WELVAVEX.AccesoDatos.TFrom("GLN", "A", True))

            ' filtro
            Q1.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Q1.Where(New WELVAVEX.AccesoDatos.TField("A", "GLN_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.GLN_Id))

            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' A copy is added so that _Data owns its table independently of Q1.
                    _Data.Tables.Add(Q1.Data.Copy)

                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' On a miss Col is reinitialized instead of keeping the searched key.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "ListKey")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try


            Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)


            ' estructura de la consulta
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "GLN_Id", "GLN"))            ' como nombre del indice lista
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "GLN_Descripcion", "Descripción"))

            ' tabla de consulta
            Q1.From(New WELVAVEX.AccesoDatos.TFrom("GLN", "A", True))

            '   Filtro por si esta especificado
            Q1.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            ' The company filter always applies. TipoFiltro Identificacion adds an exact GLN_Id
            ' match, and Nombre adds a Parecido match on the description. Any other value lists
            ' every GLN of Param.Empresa.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Identificacion Then
                Q1.Where(New TField("A", "GLN_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Identificacion))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Q1.Where(New TField("A", "GLN_Descripcion"), OperadoresFiltros.Parecido, New WELVAVEX.AccesoDatos.TValue(Param.Nombre))
            End If

            If Q1.Open Then
                ' An empty result still returns True; only _Eof tells the caller nothing matched.
                _Eof = (Q1.RowCount <= 0)     'estado de grabacion
                Clear()
                _Data.Tables.Add(Q1.Data)
                _MsgError = ""
                ' Col is reset so it does not stand for any row of the list.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "List")
                _MsgError = Q1.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but returns records instead of filling _Data, so _Data, _Eof and
    ''' Col are left as they were. Each record carries only GLN_Id and Descripcion. An empty list
    ''' means nothing matched and Nothing means failure, so callers must tell the two apart.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegGLN)
    Try
        Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        Dim Clientes As New List(Of WELVAVEX.AccesoTablas.TRegGLN)

        ' estructura de la consulta
        Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "GLN_Id", "GLN"))                                ' como nombre del indice lista
        Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "GLN_Descripcion", "Descripción"))

        ' tabla de consulta
        Q1.From(New WELVAVEX.AccesoDatos.TFrom("GLN", "A", True))

        '   Filtro por si esta especificado
        Q1.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Identificacion Then
                Q1.Where(New TField("A", "GLN_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Identificacion))
        ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Q1.Where(New TField("A", "GLN_Descripcion"), OperadoresFiltros.Parecido, New WELVAVEX.AccesoDatos.TValue(Param.Nombre))
            End If

        If Q1.Open Then
                ' Rows are read through the aliases, so renaming an alias in Selected must be
                ' matched here.
                Clientes = (From DR In Q1.Data.Rows
                            Select New WELVAVEX.AccesoTablas.TRegGLN With {.GLN_Id = DR("GLN"), .Descripcion = DR("Descripción")}).ToList()
            Else
                ' Throwing sends a query failure through the same Catch as any other exception, so
                ' both cases end in logging and Nothing.
                Throw New Exception(Q1.MSG_Error)
        End If

            Return Clientes


    Catch ex As Exception
        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return Nothing
    End Try
End Function

#End Region

#Region "    Métodos privados"

    ''' <summary>
    ''' Precondition: the first table in _Data has a row with the original column names, as only
    ''' ListKey's result has.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim DR As DataRow
        _Cols.Initialize()
        DR = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = DR("Emp_Id")
        _Cols.GLN_Id = DR("GLN_Id")
        _Cols.Nivel1_Id = DR("Nivel1_Id")
        _Cols.Nivel2_Id = DR("Nivel2_Id")
        _Cols.Nivel3_Id = DR("Nivel3_Id")
        _Cols.Descripcion = DR("GLN_Descripcion")

        DR = Nothing
    End Sub

    ''' <summary>
    ''' Always returns a fixed 1; no next key is computed here.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#End Region

End Class
