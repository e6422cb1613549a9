' Keeps the Seg_Empresa_x_Usuario rows in step with a list of company-user pairs, using the
' transaction connection from the TManagerTable base. EmpresaXUsuario_Inserta drives the work. It
' calls Remove first. Then, for each list entry, it copies Emp_Id and Usuario_Id into the shared
' _Cols buffer and calls Insert, which reads that buffer. Any failing step logs through
' MENSAJES.Metodos.Save_Msg and leaves its text in _MsgError. The bulk method rethrows that text,
' so its catch turns any failure into False. GetNext_Identity computes a next id as a stored
' maximum plus one.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TDashEmpresaXUsuario
    Inherits TManagerTable


#Region "miembros estaticos"
#End Region

#Region "miembros de instancia"
    ''' <summary>
    ''' Column buffer that Insert reads. Callers set it through Col, or the bulk method fills it
    ''' before each Insert. After a non-empty bulk run it holds the last entry copied.
    ''' </summary>
    Private _Cols As TRegSegEmpresaXUsuarioDash
    Private _Usuario As TRegSegUsuario

#End Region

#Region "Propiedades"
    Public Property Col() As TRegSegEmpresaXUsuarioDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSegEmpresaXUsuarioDash)
            _Cols = value
        End Set
    End Property


    Public Property Usuario() As TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As TRegSegUsuario)
            _Usuario = value
        End Set
    End Property
#End Region

#Region "Sobrecarga de propiedades"
#End Region

#Region "Metodos Publicos"
#Region "Metodos nuevos"

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegSegEmpresaXUsuarioDash
    End Sub


    ''' <summary>
    ''' Writes one row from _Cols and stamps ExU_Fec_Actualizacion with Now, which is the
    ''' application machine's clock at call time. If execution fails, it returns False and leaves
    ''' the builder's error in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim LSql As TInsert
            LSql = New TInsert(_Transaccion.Conexion)
            LSql.Table = "Seg_Empresa_x_Usuario"
            LSql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            LSql.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            LSql.Into("ExU_Fec_Actualizacion", New TValue(Now))
            If LSql.Execute Then
                Return True
            End If
            MENSAJES.Metodos.Save_Msg(Me, LSql.MSG_Error, "Insert")
            _MsgError = LSql.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim LSql As TUpdate
            LSql = New TUpdate(_Transaccion.Conexion)
            If LSql.Execute Then
                Return True
            End If
            MENSAJES.Metodos.Save_Msg(Me, LSql.MSG_Error, "Modify")
            _MsgError = LSql.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Issues a delete on Seg_Empresa_x_Usuario with only the table set here. It reports failure
    ''' the same way Insert does.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim LSql As TDelete
            LSql = New TDelete(_Transaccion.Conexion)
            LSql.Table = "Seg_Empresa_x_Usuario"
            If LSql.Execute Then
                Return True
            End If
            MENSAJES.Metodos.Save_Msg(Me, LSql.MSG_Error, "Remove")
            _MsgError = LSql.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' With an empty list, only Remove runs and the result is True. A Nothing list throws after
    ''' Remove has already run and ends in False. A failing Insert stops the loop at that entry, and
    ''' earlier inserts are not undone here. Its message is logged twice: once inside Insert, then
    ''' again by this catch.
    ''' </summary>
    Public Function EmpresaXUsuario_Inserta(ByVal pLista As List(Of TRegSegEmpresaXUsuarioDash)) As Boolean
        Try

            If Me.Remove Then

                For Each Reg As TRegSegEmpresaXUsuarioDash In pLista
                    _Cols.Emp_Id = Reg.Emp_Id
                    _Cols.Usuario_Id = Reg.Usuario_Id
                    If Not Me.Insert Then

                        Throw New Exception(Me.MSG_Error)

                    End If
                Next
            Else
                Throw New Exception(Me.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()


    End Sub

    ''' <summary>
    ''' Reads MAX(Nivel1_id) from Nivel1 as Maximo. A stored maximum of 7 gives 8. A NULL maximum,
    ''' as with no rows, gives 1, and so does a query that fails to open.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Qry As New TQuery(Me._Transaccion.Conexion)

        _Qry.Selected(New TMax(New TField("A", "Nivel1_id"), "Maximo"))
        _Qry.From(New TFrom("Nivel1", "A", True))
        If _Qry.Open Then
            If IsDBNull(_Qry.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return _Qry.Data.Rows(0)("Maximo") + 1
            End If
        End If
        Return 1
    End Function

#End Region
#End Region
End Class
