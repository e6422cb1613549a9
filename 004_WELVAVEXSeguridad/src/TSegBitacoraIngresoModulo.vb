' Writes one access-log row to Seg_Bitacora_Ingreso_Modulo per call, using the values in the
' record held in Col. Insert and Sincronizar follow the same path. Each first gets a per-module id
' from GetNext_Bitacora_Id and stores it back in Col, then sends a single INSERT over the
' inherited transaction's connection. They differ only in the date column: Insert lets the
' database stamp it, while Sincronizar keeps the date already in the record. Failures are logged
' through Save_Msg, kept in _MsgError and returned as False instead of being thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Namespace WELVAVEX.Seguridad
Public Class TSegBitacoraIngresoModulo : Inherits WELVAVEX.AccesoTablas.TManagerTable


    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    ''' <summary>
    ''' The record that both insert methods read column by column; each call also overwrites its
    ''' Bitacora_id, so after a call Col holds the id that was written.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegBitacoraIngresoModulo

    ''' <summary>
    ''' Fill Col before calling Insert or Sincronizar, because every inserted value except the date
    ''' in Insert comes from it.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegBitacoraIngresoModulo

        Get
            Col = _Cols

        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegBitacoraIngresoModulo)
            _Cols = Value

        End Set
    End Property


    Protected Overrides Sub Record_Load()

        Throw New NotImplementedException
    End Sub

    Public Overrides Function Insert() As Boolean


        Try
            Dim Proc As New TInsert(Me._Transaccion.Conexion)
            ' Numbering restarts for each Modulo_Id, so two modules can each have a row with
            ' Bitacora_id 1. If the lookup throws, the Catch below turns it into a False result
            ' carrying the query's message.
            _Cols.Bitacora_id = GetNext_Bitacora_Id(_Cols.Modulo)
            Proc.Table = "Seg_Bitacora_Ingreso_Modulo"
            Proc.Into("Bitacora_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Bitacora_id))
            Proc.Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Modulo))
            Proc.Into("Usuario_Login", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario))
            ' Passed as a TField instead of a TValue, so Getdate() goes into the statement as SQL
            ' text and the row gets the database server's clock; Col's Fecha is not used here.
            Proc.Into("Bitacora_Fecha", New WELVAVEX.AccesoDatos.TField("Getdate()"))
            Proc.Into("Bitacora_Ingreso", New WELVAVEX.AccesoDatos.TValue(_Cols.Ingreso))
            Proc.Into("Bitacora_Tipo_Validacion", New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo_Validacion))
            Proc.Into("Bitacora_Param_Validacion", New WELVAVEX.AccesoDatos.TValue(_Cols.Param_Usuario))
            Proc.Into("Bitacora_Param_Modulo", New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo_Validacion_Modulo))
            Proc.Into("Bitacora_Empresa", New WELVAVEX.AccesoDatos.TValue(_Cols.Empresa))
            Proc.Into("Bitacora_Sucursal", New WELVAVEX.AccesoDatos.TValue(_Cols.Sucursal))
            Proc.Into("Bitacora_Caja", New WELVAVEX.AccesoDatos.TValue(_Cols.Caja))

            ' Execute failure is reported both to the message log and to _MsgError, so callers can
            ' read the reason after a False.
            If Not Proc.Execute Then
                Save_Msg(Me, Proc.MSG_Error, "Insert")
                Me._MsgError = Proc.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean

        Throw New NotImplementedException
    End Function

    Public Overrides Function Modify() As Boolean

        Throw New NotImplementedException
    End Function

    Public Overrides Function ListKey() As Boolean

        Throw New NotImplementedException
    End Function

    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Throw New NotImplementedException
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' The next id is the highest Bitacora_id for that Modulo_Id plus one, so 41 gives 42. No rows
    ''' (MAX is NULL) give 1; a failed query raises its error.
    ''' </summary>
    Private Function GetNext_Bitacora_Id(ByVal pModulo_Id As Integer) As Long
        Dim qMax As New TQuery(Me._Transaccion.Conexion)

        qMax.Selected(New TMax(New TField("A", "Bitacora_id"), "Maximo"))
        qMax.From(New TFrom("Seg_Bitacora_Ingreso_Modulo", "A", True))
        qMax.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
        If qMax.Open Then
            If IsDBNull(qMax.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return qMax.Data.Rows(0).Item("Maximo") + 1
            End If
        End If
        ' Reached only when the MAX query fails to open; Insert and Sincronizar catch this and
        ' return False.
        Throw New Exception(qMax.MSG_Error)
    End Function
    ''' <summary>
    ''' Same insert as Insert, except that the date comes from Col's Fecha, so a row copied from
    ''' elsewhere keeps its original time. Bitacora_id is still recomputed from this table, not
    ''' taken from the record.
    ''' </summary>
    Function Sincronizar() As Boolean
        Try
            Dim Proc As New TInsert(Me._Transaccion.Conexion)
            _Cols.Bitacora_id = GetNext_Bitacora_Id(_Cols.Modulo)
            Proc.Table = "Seg_Bitacora_Ingreso_Modulo"
            Proc.Into("Bitacora_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Bitacora_id))
            Proc.Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Modulo))
            Proc.Into("Usuario_Login", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario))
            ' TValue binds the record's own date; contrast the Getdate() expression used by
            ' Insert.
            Proc.Into("Bitacora_Fecha", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha))
            Proc.Into("Bitacora_Ingreso", New WELVAVEX.AccesoDatos.TValue(_Cols.Ingreso))
            Proc.Into("Bitacora_Tipo_Validacion", New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo_Validacion))
            Proc.Into("Bitacora_Param_Validacion", New WELVAVEX.AccesoDatos.TValue(_Cols.Param_Usuario))
            Proc.Into("Bitacora_Param_Modulo", New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo_Validacion_Modulo))
            Proc.Into("Bitacora_Empresa", New WELVAVEX.AccesoDatos.TValue(_Cols.Empresa))
            Proc.Into("Bitacora_Sucursal", New WELVAVEX.AccesoDatos.TValue(_Cols.Sucursal))
            Proc.Into("Bitacora_Caja", New WELVAVEX.AccesoDatos.TValue(_Cols.Caja))

            If Not Proc.Execute Then
                Save_Msg(Me, Proc.MSG_Error, "Sincronizar")
                Me._MsgError = Proc.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
End Namespace
