' Reads and writes rows of the Proveedor_Ftp table, keyed by the pair Emp_Id and Ftp_Id, through
' the query builders of the data access library on the base class's transaction connection. The
' current row lives in Col. Insert, Modify and Remove take their key and values from Col, so the
' caller fills Col first. ListKey loads one matching row back into Col through Record_Load. List
' fills the base data set with an Id/Nombre result and resets Col. On failure the public methods
' record the message through Save_Msg and in _MsgError and return False instead of throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TProveedor_Ftp
    Inherits TManagerTable

    Private _Cols As New TRegProveedor_Ftp()

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegProveedor_Ftp
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegProveedor_Ftp)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim E As New TInsert(_Transaccion.Conexion)
            ' Ftp_Id is numbered per company, so Emp_Id must already be set in Col. The new key is
            ' written back into Col so the caller can read it after Insert. If GetNext_Identity
            ' throws, the Catch below turns that into False.
            Me._Cols.FTP_Id = Me.GetNext_Identity
            E.Table = "Proveedor_Ftp"
            E.Into("Emp_id", New TValue(Me._Cols.Emp_Id))
            E.Into("Ftp_Id", New TValue(Me._Cols.FTP_Id))
            E.Into("Ftp_Nombre", New TValue(Me._Cols.FTP_Nombre))
            ' Only Insert writes the timestamp column; Modify does not change it.
            E.Into("Ftp_Fec_Actualizacion", New TValue(Now))
            If E.Execute Then
                Return True
            Else
                Call Save_Msg(Me, E.MSG_Error, "Insert")
                Me._MsgError = E.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim E As New TUpdate(_Transaccion.Conexion)

            E.Table = "Proveedor_Ftp"
            ' Only the name can change here; the key pair in the Where clauses picks the row.
            E.SetValue("Ftp_Nombre", New TValue(Me._Cols.FTP_Nombre))
            E.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            E.Where(New TField("Ftp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.FTP_Id))

            If E.Execute Then
                Return True
            Else
                Call Save_Msg(Me, E.MSG_Error, "Modify")
                Me._MsgError = E.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False
        End Try
    End Function

    Public Overrides Function Remove() As [Boolean]
        Try

            Dim E As New TDelete(_Transaccion.Conexion)
            E.Table = "Proveedor_Ftp"
            E.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            E.Where(New TField("Ftp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.FTP_Id))

            If E.Execute Then
                Return True
            Else
                Call Save_Msg(Me, E.MSG_Error, "Remove")
                Me._MsgError = E.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q As New TQuery(Me._Transaccion.Conexion)

            Q.Selected(New TField("A", "Emp_id"))
            Q.Selected(New TField("A", "Ftp_Id"))
            Q.Selected(New TField("A", "Ftp_Nombre"))
            Q.From(New WELVAVEX.AccesoDatos.TFrom("Proveedor_Ftp", "A", True))
            Q.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Q.Where(New TField("Ftp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.FTP_Id))

            If Q.Open Then
                If Q.RowCount > 0 Then
                    ' On a hit, earlier results are cleared before the new table is added.
                    ' Record_Load then reads table 0, so the new table must be the only one.
                    _Eof = False
                    MyBase.Clear()
                    Me._Data.Tables.Add(Q.Data)
                    Call Me.Record_Load()

                    Return True
                Else
                    ' Col is reset so values from an earlier load do not stay behind after a miss.
                    _Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                ' An open failure falls through to the Return False at the end of the function.
                Call Save_Msg(Me, Q.MSG_Error, "ListKey")
                Me._MsgError = Q.MSG_Error
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
        End Try

        Return False
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim Q As New TQuery(Me._Transaccion.Conexion)

            ' The columns are aliased to Id and Nombre, and Emp_Id is not selected, so Record_Load
            ' cannot read this result.
            Q.Selected(New TField("A", "Ftp_Id", "Id"))
            Q.Selected(New TField("A", "Ftp_Nombre", "Nombre"))
            Q.From(New WELVAVEX.AccesoDatos.TFrom("Proveedor_Ftp", "A", True))

            ' ClaveId filters on both company and id from Param. CampoNombre does a Parecido match
            ' on the name with no company filter. Any other TipoFiltro adds no filter and returns
            ' all rows.
            If Param.TipoFiltro = TParam.ClaveId Then
                Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                Q.Where(New TField("A", "Ftp_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.CampoNombre Then
                Q.Where(New TField("A", "Ftp_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Q.Open Then
                ' An empty result still returns True, so callers must check Eof to tell whether
                ' anything matched.
                _Eof = (Q.RowCount <= 0)
                MyBase.Clear()
                Me._Data.Tables.Add(Q.Data)
                Me._MsgError = ""
                ' Col is cleared because List does not fill it from the result.
                Me._Cols.Initialize()

                Return True
            Else
                Call Save_Msg(Me, Q.MSG_Error, "List")
                Me._MsgError = Q.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        ' Only the first row is read, and ListKey calls this only after checking that at least one
        ' row came back. The column names must match the ones ListKey selects.
        With Me._Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.FTP_Id = .Item("Ftp_Id")
            _Cols.FTP_Nombre = .Item("Ftp_Nombre")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim Q As New TQuery(Me._Transaccion.Conexion)

        Q.Selected(New TMax(New TField("A", "Ftp_Id"), "Maximo"))
        Q.From(New TFrom("Proveedor_Ftp", "A", True))
        Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))

        If Q.Open Then
            ' MAX over no rows is NULL, so a company's first record gets 1. If its existing ids
            ' are 1, 2 and 5, the next one is 6.
            If IsDBNull(Q.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Q.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Throws instead of returning a flag, so the caller's Try block must handle the error,
            ' as Insert's does.
            Throw New Exception(Q.MSG_Error)
        End If
    End Function

End Class
