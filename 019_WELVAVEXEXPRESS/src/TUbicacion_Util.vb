''' <summary>
''' Permite Controlar la forma como se realizan las ubicaciones, si son obligatorias o recogidas
''' </summary>
Public Class TUbicacion_Util
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Implementación de la APi
    ''' </summary>
    Private _Cols As WELVAVEX.AccesoTablas.TRegUbicacion_Util = New WELVAVEX.AccesoTablas.TRegUbicacion_Util
    Private _Bitacora As BITACORASQL.TBitacoraSQL = New BITACORASQL.TBitacoraSQL

    ''' <summary>
    ''' Idioma Español (VENEZUELA)
    ''' 2 */ Cuando se crea una instancia de la clase se debe derivar el objeto Acceso_Generico 
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        ' The connection goes to the inherited TManagerTable; every statement below is built on
        ' the inherited _Transaccion.Conexion.
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    '''  Es la Columna a trabajar, la misma debe ser contralada por los argumentos de llamadas para que solo traiga un REGISTRO
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegUbicacion_Util
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegUbicacion_Util)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        ' Insert returns False without touching the database or setting _MsgError, so rows in
        ' Exp_Ubicacion_Util are not created through this class.
        Return False

    End Function

    Public Overrides Function Modify() As Boolean
        Try
            ' Only the four columns that describe the applied location are written: Loc_Aplicada,
            ' its date and the final latitude and longitude. The initial coordinates, requester
            ' and company fields keep their stored values, so Col must already hold
            ' Loc_Solicitud_Id, usually loaded through ListKey and then changed.
            Dim pModify As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            pModify.Table = "Exp_Ubicacion_Util"
            pModify.SetValue("Loc_Aplicada", New AccesoDatos.TValue(_Cols.Loc_Aplicada))
            pModify.SetValue("Loc_Fecha_Aplicada", New AccesoDatos.TValue(_Cols.Loc_Fecha_Aplicada))
            pModify.SetValue("Loc_Latitud_Final", New AccesoDatos.TValue(_Cols.Loc_Latitud_Final))
            pModify.SetValue("Loc_Longitud_Final", New AccesoDatos.TValue(_Cols.Loc_Longitud_Final))
            ' Loc_Solicitud_Id is the only filter, so every row carrying that request id receives
            ' the same four values.
            pModify.Where(New AccesoDatos.TField("Loc_Solicitud_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Loc_Solicitud_Id))
            If pModify.Execute() Then
                Return True
            Else
                ' On a failed execute the error is logged with "Modify" as its source and also
                ' kept in _MsgError, so the caller can read the reason after getting False.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pModify.MSG_Error, "Modify")
                _MsgError = pModify.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged with ex.Source rather than the method name; both failure paths
            ' return False.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        ' Remove returns False and deletes nothing.
        Return False

    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            ' ListKey reads the row whose Loc_Solicitud_Id equals Col's, selecting every column
            ' that Record_Load copies back.
            Dim pQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)
            pQuery.Selected(New AccesoDatos.TField("A", "Loc_Solicitud_Id"))
            pQuery.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            pQuery.Selected(New AccesoDatos.TField("A", "CC_Id"))
            pQuery.Selected(New AccesoDatos.TField("A", "Ubicacion_Id"))
            pQuery.Selected(New AccesoDatos.TField("A", "Detalle_Id"))
            pQuery.Selected(New AccesoDatos.TField("A", "Loc_Aplicada"))
            pQuery.Selected(New AccesoDatos.TField("A", "Loc_Fecha_Aplicada"))
            pQuery.Selected(New AccesoDatos.TField("A", "Usuario_Id_Solicita"))
            pQuery.Selected(New AccesoDatos.TField("A", "Loc_Fecha_Solicitud"))
            pQuery.Selected(New AccesoDatos.TField("A", "Loc_Latitud_Inicial"))
            pQuery.Selected(New AccesoDatos.TField("A", "Loc_Longitud_Inicial"))
            pQuery.Selected(New AccesoDatos.TField("A", "Loc_Latitud_Final"))
            pQuery.Selected(New AccesoDatos.TField("A", "Loc_Longitud_Final"))
            pQuery.From(New AccesoDatos.TFrom("Exp_Ubicacion_Util", "A", True))
            pQuery.Where(New AccesoDatos.TField("A", "Loc_Solicitud_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Loc_Solicitud_Id))

            If pQuery.Open() Then
                ' There are three outcomes. Rows found: the result replaces _Data, Col is filled
                ' from the first row and the method returns True. No rows: _Eof is set, Col is
                ' reset and the request id set before the call is lost. Query failure: the error
                ' is logged and Col is left as it was.
                If pQuery.RowCount > 0 Then
                    _Eof = False
                    ' Clear is called before the result table is added, and Record_Load then reads
                    ' Tables(0).Rows(0).
                    Clear()
                    _Data.Tables.Add(pQuery.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, pQuery.MSG_Error, "ListKey")
                _MsgError = pQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        ' List always returns False, so this table cannot be browsed through a ParamFilter.
        Return False
    End Function

    ''' <summary>
    ''' Para poder recibir un solo registro
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Col is reset first and then filled from the first row only; each value is copied
        ' straight from the row.
        _Cols.Initialize()
        ' This needs at least one table with one row in _Data; ListKey calls it only after
        ' RowCount > 0.
        With _Data.Tables(0).Rows(0)
            _Cols.Loc_Solicitud_Id = .Item("Loc_Solicitud_Id")
            _Cols.Emp_id = .Item("Emp_Id")
            _Cols.CC_Id = .Item("CC_Id")
            _Cols.Ubicacion_Id = .Item("Ubicacion_Id")
            _Cols.Detalle_Id = .Item("Detalle_Id")
            _Cols.Loc_Aplicada = .Item("Loc_Aplicada")
            _Cols.Loc_Fecha_Aplicada = .Item("Loc_Fecha_Aplicada")
            _Cols.Usuario_Id_Solicita = .Item("Usuario_Id_Solicita")
            _Cols.Loc_Fecha_Solicitud = .Item("Loc_Fecha_Solicitud")
            _Cols.Loc_Latitud_Inicial = .Item("Loc_Latitud_Inicial")
            _Cols.Loc_Longitud_Inicial = .Item("Loc_Longitud_Inicial")
            _Cols.Loc_Latitud_Final = .Item("Loc_Latitud_Final")
            _Cols.Loc_Longitud_Final = .Item("Loc_Longitud_Final")

        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' Returns 0 because Insert never builds a row that would need a new id.
        Return 0

    End Function

 
End Class
