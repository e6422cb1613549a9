' Maintains the Zona table through one shared record buffer. Zona_Inserta runs Remove and then
' inserts each zone by copying it into _Cols and calling Insert. ListKey reads one zone by the
' Emp_Id and Zona_Id in _Cols and hands the row to Record_Load, which refills the buffer.
' GetNext_Identity derives the next Zona_Id from the table's current maximum. Every command uses
' the inherited _Transaccion connection. Insert, Remove, ListKey and Zona_Inserta log failures
' with Save_Msg, keep them in _MsgError and return False, while GetNext_Identity has no handler of
' its own.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TDashZona
    Inherits TManagerTable
    ''' <summary>
    ''' Holds the search keys for ListKey and the values for Insert; Record_Load and Zona_Inserta
    ''' overwrite it.
    ''' </summary>
    Private _Cols As New TRegZonaDash
    Private _Usuario As TRegSegUsuario

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.new(pConexion)
    End Sub

#Region "Propiedades"
    Public Property Col() As TRegZonaDash
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegZonaDash)
            Me._Cols = value
        End Set
    End Property
    Public Property Usuario() As TRegSegUsuario
        Get
            Return Me._Usuario
        End Get
        Set(ByVal value As TRegSegUsuario)
            Me._Usuario = value
        End Set
    End Property

#End Region
#Region "Métodos de acceso a Datos"
    ''' <summary>
    ''' Inserts one zone from _Cols. Zona_Fec_Actualizacion is stamped with Now, the local clock of
    ''' the machine running this code when each row is built, not a value carried by the record.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim wComando As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            With wComando
                .Table = "Zona"
            End With
            wComando.Into("Zona_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Zona_Id))
            wComando.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
            wComando.Into("Zona_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Nombre))
            wComando.Into("Zona_descripcion", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Descripcion))
            wComando.Into("Zona_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If wComando.Execute Then
                Return True
            Else
                Save_Msg(Me, wComando.MSG_Error, "Insert")
                Me._MsgError = wComando.MSG_Error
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
            Dim wComando As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            If wComando.Execute Then
                Return True
            Else
                Save_Msg(Me, wComando.MSG_Error, "Modify")
                Me._MsgError = wComando.MSG_Error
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
            ' No condition is attached, so the delete is not limited to the Emp_Id or Zona_Id in
            ' _Cols.
            Dim wComando As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            With wComando
                .Table = "Zona"
            End With
            If wComando.Execute Then
                Return True
            Else
                Save_Msg(Me, wComando.MSG_Error, "Remove")
                Me._MsgError = wComando.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Emp_Id and Zona_Id must already be set in _Cols, since both filters are built from the
    ''' buffer.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim wComando As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            wComando.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            wComando.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Id"))
            wComando.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Nombre"))
            wComando.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_descripcion"))
            wComando.From(New WELVAVEX.AccesoDatos.TFrom("Zona", "A", True))
            wComando.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
            wComando.Where(New WELVAVEX.AccesoDatos.TField("Zona_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Zona_Id))
            ' A successful query that finds no rows is still reported as False, so callers must
            ' check _Eof or the message to tell "not found" from a query failure.
            If wComando.Open Then
                If wComando.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(wComando.Data)
                    ' Record_Load reads Tables(0).Rows(0), so it is only called here, after the
                    ' result table has been added and RowCount is above zero.
                    Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    ' On not-found the buffer is reinitialised. A caller that needs the search
                    ' keys again should keep its own copy.
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, wComando.MSG_Error, "ListKey")
                Me._MsgError = wComando.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Remove must succeed before any insert. Each item's four fields are then copied into _Cols
    ''' and inserted in list order, and the first failure stops the loop with False after earlier
    ''' rows have executed. The update time is not copied from the items, because Insert stamps it.
    ''' </summary>
    Public Function Zona_Inserta(pListaEmpresa As List(Of TRegZonaDash)) As Boolean
        Try
            If Remove() Then
                For Each wReg As TRegZonaDash In pListaEmpresa
                    With Me._Cols
                        .Zona_Id = wReg.Zona_Id
                        .Emp_Id = wReg.Emp_Id
                        .Nombre = wReg.Nombre
                        .Descripcion = wReg.Descripcion
                    End With
                    If Not Insert() Then
                        Throw New Exception(Me.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(Me.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Cols from the first row of the first table in _Data, which ListKey loads just before
    ''' calling it. Emp_Id and Zona_Id are assigned as read, while a database null in Zona_Nombre or
    ''' Zona_descripcion becomes an empty string.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Zona_Id = .Item("Zona_Id")
            Me._Cols.Nombre = IIf(IsDBNull(.Item("Zona_Nombre")) = False, .Item("Zona_Nombre"), "")
            Me._Cols.Descripcion = IIf(IsDBNull(.Item("Zona_descripcion")) = False, .Item("Zona_descripcion"), "")
        End With
    End Sub

    ''' <summary>
    ''' Returns one more than the largest Zona_Id across the whole Zona table, with no Emp_Id
    ''' filter; for example, a maximum of 7 yields 8. A failed query also yields 1. There is no Try
    ''' block, so exceptions reach the caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim wComando As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
        wComando.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Zona_Id"), "Maximo"))
        wComando.From(New WELVAVEX.AccesoDatos.TFrom("Zona", "A", True))
        If wComando.Open Then
            ' MAX over an empty table still returns one row holding DBNull, which is why Rows(0)
            ' can be read and the null maps to 1.
            If IsDBNull(wComando.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return wComando.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Return 1
        End If
    End Function
#End Region
End Class
