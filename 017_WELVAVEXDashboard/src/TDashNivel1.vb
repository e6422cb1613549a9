' Replaces the contents of the Nivel1 table with a list of dashboard records supplied by the
' caller, and computes the next Nivel1_id. The shared _Cols record passes data between the steps:
' Nivel1_Inserta copies each list item into it, and Insert reads from it, so Insert writes
' whatever _Cols holds when it is called. Each data method catches its own exceptions, logs them
' with Save_Msg and stores the text in _MsgError. It then returns False instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TDashNivel1
    Inherits TManagerTable

    ''' <summary>
    ''' This is the single working record that Insert reads and Record_Load resets. Col returns this
    ''' same instance, so any edits a caller makes to it go straight into the next Insert.
    ''' </summary>
    Private _Cols As TRegNivel1Dash = New TRegNivel1Dash

    Private _Usuario As TRegSegUsuario

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegNivel1Dash
        Get
            Return _Cols
        End Get
        Set(value As TRegNivel1Dash)
            _Cols = value
        End Set
    End Property

    Property Usuario As TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(value As TRegSegUsuario)
            _Usuario = value
        End Set

    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim lst As New TInsert(_Transaccion.Conexion)
            lst.Table = "Nivel1"

            lst.Into("Emp_id", New TValue(_Cols.Emp_id))
            lst.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
            lst.Into("Nivel1_Nombre", New TValue(_Cols.Nombre))
            ' The update timestamp comes from the clock at the moment of each call, not from the
            ' record, so each row in a batch gets its own time.
            lst.Into("Nivel1_Fec_Actualizacion", New TValue(Now))

            If lst.Execute() Then
                Return True
            Else
                Call Save_Msg(Me, lst.MSG_Error, "Insert")
                _MsgError = lst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim lst As New TUpdate(_Transaccion.Conexion)

            If lst.Execute() Then
                Return True
            Else
                Call Save_Msg(Me, lst.MSG_Error, "Modify")
                _MsgError = lst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim lst As New TDelete(_Transaccion.Conexion)
            ' Only the table name is set here, and no row condition is added before Execute.
            lst.Table = "Nivel1"

            If lst.Execute() Then
                Return True
            Else
                Call Save_Msg(Me, lst.MSG_Error, "Remove")
                _MsgError = lst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both listing overrides return True without running any query, so they load no data.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Remove must succeed before any insert runs, so an empty list only removes and then returns
    ''' True. If an insert fails, its error text is rethrown, which stops the loop at that record.
    ''' The Catch below then logs the error and returns False. This method does not undo rows it has
    ''' already inserted.
    ''' </summary>
    Public Function Nivel1_Inserta(ByVal pListaNivel1 As List(Of TRegNivel1Dash)) As Boolean
        Try
            If Me.Remove() Then
                For Each reg As TRegNivel1Dash In pListaNivel1
                    Me._Cols.Nivel1_id = reg.Nivel1_id
                    Me._Cols.Emp_id = reg.Emp_id
                    Me._Cols.Nombre = reg.Nombre
                    If Not Me.Insert Then
                        Throw New Exception(Me.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(Me.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
    End Sub

    ''' <summary>
    ''' Metodo GetNextIdentity
    ''' Función que devuelve el siguiente valor de identity que le corresponde a la tabla
    ''' </summary>
    ''' <returns>Devuelve un valor LONG que contiene el valor del siguiente identity</returns>
    ''' <remarks>Función que devuelve el siguiente valor de identity</remarks>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qry As New TQuery(_Transaccion.Conexion)
        qry.Selected(New TMax(New TField("A", "Nivel1_id"), "Maximo"))
        qry.From(New TFrom("Nivel1", "A", True))
        If qry.Open() Then
            ' MAX over an empty table returns one row whose value is NULL, and that case yields 1.
            ' If the maximum is 7, the result is 8. A failed query also yields 1.
            If IsDBNull(qry.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return qry.Data.Rows(0)("Maximo") + 1
            End If
        Else

            Return 1
        End If
    End Function

End Class
