' Replaces the module registry rows in Seg_Modulo, each holding a name, four version numbers, a
' count named Versiones_Atras and an assembly name. SegModulo_Inserta first calls Remove, then
' copies each list entry into the shared _Cols record and calls Insert. Insert turns _Cols into a
' single TInsert on the _Transaccion connection. Errors from the data builders or from exceptions
' are logged through Save_Msg and stored in _MsgError. The public operations signal them by
' returning False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TDashSegModulo
    Inherits TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub
    ''' <summary>
    ''' Single record reused for every row. Insert reads all eight fields from it, and
    ''' SegModulo_Inserta overwrites them per entry.
    ''' </summary>
    Private _Cols As New TRegSegModuloDash
    Public Property Col() As TRegSegModuloDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSegModuloDash)
            _Cols = value
        End Set
    End Property
    Private _Usuario As TRegSegUsuario
    Public Property Usuario() As TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As TRegSegUsuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the eight _Cols fields and stamps Modulo_Fec_Actualizacion with Now, so the stored
    ''' time is the moment of the insert. On failure, the builder's message is logged under "Insert"
    ''' and kept in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim pInsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            pInsert.Table = "Seg_Modulo"
            pInsert.Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Modulo_Id))
            pInsert.Into("Modulo_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            pInsert.Into("Modulo_Major", New WELVAVEX.AccesoDatos.TValue(_Cols.Major))
            pInsert.Into("Modulo_Minor", New WELVAVEX.AccesoDatos.TValue(_Cols.Minor))
            pInsert.Into("Modulo_Release", New WELVAVEX.AccesoDatos.TValue(_Cols.Release))
            pInsert.Into("Modulo_Build", New WELVAVEX.AccesoDatos.TValue(_Cols.Build))
            pInsert.Into("Modulo_Versiones_Atras", New WELVAVEX.AccesoDatos.TValue(_Cols.Versiones_Atras))
            pInsert.Into("Modulo_AssemblyName", New WELVAVEX.AccesoDatos.TValue(_Cols.AssemblyName))
            pInsert.Into("Modulo_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If pInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, pInsert.MSG_Error, "Insert")
                _MsgError = pInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim pUpdate As New TUpdate(_Transaccion.Conexion)
            If pUpdate.Execute Then
                Return True
            Else
                Save_Msg(Me, pUpdate.MSG_Error, "Modify")
                _MsgError = pUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim pDelete As New TDelete(_Transaccion.Conexion)
            ' The only setting on the delete is the table name. No filter on Modulo_Id is applied
            ' here.
            pDelete.Table = "Seg_Modulo"
            If pDelete.Execute Then
                Return True
            Else
                Save_Msg(Me, pDelete.MSG_Error, "Remove")
                _MsgError = pDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' All eight fields that Insert writes are copied from each entry before the call. A failing
    ''' Remove or insert raises an exception caught below, so the method returns False with the
    ''' message in _MsgError. Rows inserted before the failure were already executed on the shared
    ''' connection. An empty list returns True once Remove succeeds.
    ''' </summary>
    Public Function SegModulo_Inserta(ByVal pListaModulo As List(Of TRegSegModuloDash)) As Boolean
        Try
            If Remove() Then
                For Each reg In pListaModulo
                    _Cols.Modulo_Id = reg.Modulo_Id
                    _Cols.Nombre = reg.Nombre
                    _Cols.Major = reg.Major
                    _Cols.Minor = reg.Minor
                    _Cols.Release = reg.Release
                    _Cols.Build = reg.Build
                    _Cols.Versiones_Atras = reg.Versiones_Atras
                    _Cols.AssemblyName = reg.AssemblyName
                    If Not Insert() Then
                        Throw New Exception(MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

    End Sub

    ''' <summary>
    ''' Computes the next Modulo_Id as the table's maximum plus one. With ids 1, 2 and 5 present the
    ''' result is 6. An empty table makes the maximum NULL and the result 1, which is also returned
    ''' when the query cannot be opened.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim SQL As New TQuery(_Transaccion.Conexion)
        SQL.Selected(New TMax(New TField("A", "Modulo_Id"), "Maximo"))
        SQL.From(New TFrom("Seg_Modulo", "A", True))

        If SQL.Open Then
            If IsDBNull(SQL.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return SQL.Data.Rows(0)("Maximo") + 1
            End If

        Else
            Return 1
        End If
    End Function
End Class
