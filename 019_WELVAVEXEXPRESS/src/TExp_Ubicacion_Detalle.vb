' Reads one row of the Exp_Ubicacion_Detalle table and updates its coordinates, using the record
' held in _Cols as both input and output. Callers fill Emp_Id, Ubicacion_Id and Detalle_Id in Col,
' then call ListKey to load that row into _Cols through Record_Load, or call Modify_Coordenadas to
' write Latitud and Longitud back. Both methods run on the connection of the inherited
' _Transaccion and report failure by returning False, with the text in _MsgError and a Save_Msg
' entry.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Parametros

Public Class TExp_Ubicacion_Detalle : Inherits TManagerTable
    Dim _Cols As New Accesotablas.TRegUbicacion_Detalle
    Dim _Bitacora As New TBitacoraSQL
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Shared record: the key fields set here drive the WHERE clauses, and ListKey overwrites every
    ''' field with the loaded row.
    ''' </summary>
    Public Property Col() As Accesotablas.TRegUbicacion_Detalle
        Get
            Return _Cols
        End Get
        Set(ByVal Value As Accesotablas.TRegUbicacion_Detalle)
            _Cols = Value
        End Set
    End Property
    Overrides Function Insert() As Boolean

    End Function
    Overrides Function Modify() As Boolean

    End Function
    ''' <summary>
    ''' Writes only Latitud and Longitud from _Cols, so the caller must set the three key fields and
    ''' both coordinates first; other columns of the row keep their stored values.
    ''' </summary>
    Function Modify_Coordenadas() As Boolean
        Try
            Dim _Mod As New TUpdate(_Transaccion.Conexion)
            With _Mod
                .Table = "Exp_Ubicacion_Detalle"
                .SetValue("Latitud", New TValue(_Cols.Latitud))
                .SetValue("Longitud", New TValue(_Cols.Longitud))
                ' The row is matched on all three of Emp_Id, Ubicacion_Id and Detalle_Id, so only
                ' the one detail row with that full key is changed.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_Id))
                .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))
                If .Execute Then
                    Return True
                Else
                    ' The failure is logged under the name "Modify" although the method is
                    ' Modify_Coordenadas.
                    Save_Msg(Me, .msg_error, "Modify")
                    _MsgError = .msg_error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Overrides Function Remove() As Boolean

    End Function
    ''' <summary>
    ''' Loads the single row whose three key fields equal those in _Cols, selecting every column
    ''' that Record_Load later reads by name.
    ''' </summary>
    Overrides Function ListKey() As Boolean
        Try
            Dim _query As New TQuery(_Transaccion.Conexion)
            'picklist
            _query.Selected(New TField("A", "Emp_Id"))
            _query.Selected(New TField("A", "Ubicacion_Id"))
            _query.Selected(New TField("A", "Ubicacion_Nombre"))
            _query.Selected(New TField("A", "Ubicacion_Localidad"))
            _query.Selected(New TField("A", "Ubicacion_Num_Localidad"))
            _query.Selected(New TField("A", "Detalle_Id"))
            _query.Selected(New TField("A", "Nivel1_Id"))
            _query.Selected(New TField("A", "Nivel2_Id"))
            _query.Selected(New TField("A", "Nivel3_Id"))
            _query.Selected(New TField("A", "Nivel4_Id"))
            _query.Selected(New TField("A", "Ubicacion_Barrio"))
            _query.Selected(New TField("A", "Color_Id"))
            _query.Selected(New TField("A", "Ubicacion_Lado"))
            _query.Selected(New TField("A", "Ubicacion_Senas"))
            _query.Selected(New TField("A", "CC_Id"))
            _query.Selected(New TField("A", "Zona_Id"))
            _query.Selected(New TField("A", "Ubicacion_Observaciones"))
            _query.Selected(New TField("A", "Ubicacion_Ultima_Orden"))
            _query.Selected(New TField("A", "Ubicacion_Ultimo_CI"))
            _query.Selected(New TField("A", "Ubicacion_Ultimo_RFC"))
            _query.Selected(New TField("A", "Ubicacion_Ecommerce"))
            _query.Selected(New TField("A", "Latitud"))
            _query.Selected(New TField("A", "Longitud"))
            _query.From(New TFrom("Exp_Ubicacion_Detalle", "A", True))
            _query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _query.Where(New TField("A", "Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_id))
            _query.Where(New TField("A", "Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))
            If _query.Open() Then
                If _query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added because Record_Load reads
                    ' _Data.Tables(0), which must be this query's result.
                    Clear()
                    _Data.Tables.Add(_query.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' With no row found, _Cols is reset, so the key values the caller set are lost
                    ' as well.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _query.MSG_Error, "ListKey")
                _MsgError = _query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Overrides Function List(ByVal Param As ParamFilter) As Boolean

    End Function

    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols, mapping each column by name; it needs
    ''' at least one row, which ListKey checks before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Ubicacion_Id = .Item("Ubicacion_Id")
            _Cols.Ubicacion_Nombre = .Item("Ubicacion_Nombre")
            _Cols.Ubicacion_Localidad = .Item("Ubicacion_Localidad")
            _Cols.Ubicacion_Num_Localidad = .Item("Ubicacion_Num_Localidad")
            _Cols.Detalle_Id = .Item("Detalle_Id")
            _Cols.Nivel1_Id = .Item("Nivel1_Id")
            _Cols.Nivel2_Id = .Item("Nivel2_Id")
            _Cols.Nivel3_Id = .Item("Nivel3_Id")
            _Cols.Nivel4_Id = .Item("Nivel4_Id")
            _Cols.Ubicacion_Barrio = .Item("Ubicacion_Barrio")
            _Cols.Color_Id = .Item("Color_Id")
            _Cols.Ubicacion_Lado = .Item("Ubicacion_Lado")
            _Cols.Ubicacion_Senas = .Item("Ubicacion_Senas")
            _Cols.Cc_Id = .Item("CC_Id")
            _Cols.Zona_Id = .Item("Zona_Id")
            _Cols.Ubicacion_Observaciones = .Item("Ubicacion_Observaciones")
            _Cols.Ubicacion_Ultima_Orden = .Item("Ubicacion_Ultima_Orden")
            _Cols.Ubicacion_Ultimo_Ci = .Item("Ubicacion_Ultimo_CI")
            _Cols.Ubicacion_Ultimo_Rfc = .Item("Ubicacion_Ultimo_RFC")
            _Cols.Ubicacion_Ecommerce = .Item("Ubicacion_Ecommerce")
            _Cols.Latitud = .Item("Latitud")
            _Cols.Longitud = .Item("Longitud")
        End With
    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

End Class
