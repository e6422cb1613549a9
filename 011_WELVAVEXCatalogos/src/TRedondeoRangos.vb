' Reads and writes rounding ranges in the Redondeo_Rangos table, where each row is identified by a
' company id plus a Desde/Hasta pair and holds a level, a limit flag and a factor. One shared
' record, _Cols, carries the key and values into Insert, Modify, Remove and ListKey, and receives
' the row that ListKey finds. List fills the inherited _Data with labelled columns for display,
' while Lista and Lista_Para_Redondeo return typed lists. Callers must fill Col before calling
' these methods. Failures do not escape: writes return False, the list functions return Nothing,
' and the reason is kept in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TRedondeoRangos
    Inherits TManagerTable

    ''' <summary>
    ''' The single current record shared by every method here. It is read as input by the writes,
    ''' ListKey and both list functions, filled by Record_Load, and cleared by List and by a ListKey
    ''' that finds no row.
    ''' </summary>
    Dim _Cols As New TRegRedondeoRangos

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' The setter stores the caller's own instance rather than a copy. Later calls to Initialize in
    ''' List or ListKey therefore also clear the object the caller passed in.
    ''' </summary>
    Public Property Col As TRegRedondeoRangos
        Get
            Return _Cols
        End Get
        Set(value As TRegRedondeoRangos)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' Every column comes from _Cols, so Emp_id, Desde and Hasta must be set before
            ' calling. Nothing here checks that Desde is below Hasta or that the new range does
            ' not overlap an existing one.
            Dim Reg As New TInsert(_Transaccion.Conexion)
            With Reg
                .Table = "Redondeo_Rangos"
                .Into("Emp_Id", New TValue(_Cols.Emp_id))
                .Into("Redondeo_Desde", New TValue(_Cols.Desde))
                .Into("Redondeo_Hasta", New TValue(_Cols.Hasta))
                .Into("Redondeo_Nivel", New TValue(_Cols.Nivel))
                ' The update stamp is taken from the local clock at insert time, not from _Cols.
                ' Modify stamps it again the same way.
                .Into("Redondeo_Fec_Actualizacion", New TValue(Now))
                .Into("Redondeo_Limite", New TValue(_Cols.Limite))
                .Into("Redondeo_Factor", New TValue(_Cols.Factor))
                If .Execute() Then
                    Return True
                Else
                    ' The same failure pattern repeats in each write: a builder error is logged
                    ' with the method name, and an exception is logged with its source. Both store
                    ' the text in _MsgError so the caller can read it after getting False.
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Reg As New TUpdate(_Transaccion.Conexion)
            With Reg
                .Table = "Redondeo_Rangos"
                ' Only the level, limit, factor and stamp are rewritten. Emp_id, Desde and Hasta
                ' act purely as the row filter, so moving a range's bounds means calling Remove
                ' and then Insert.
                .SetValue("Redondeo_Nivel", New TValue(_Cols.Nivel))
                .SetValue("Redondeo_Limite", New TValue(_Cols.Limite))
                .SetValue("Redondeo_Factor", New TValue(_Cols.Factor))
                .SetValue("Redondeo_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("Redondeo_Desde"), , New TValue(_Cols.Desde))
                .Where(New TField("Redondeo_Hasta"), , New TValue(_Cols.Hasta))
                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' Deletes the one range named by the three key fields in _Cols. EliminarRangos below
            ' uses the company id alone instead.
            Dim Reg As New TDelete(_Transaccion.Conexion)
            With Reg
                .Table = "Redondeo_Rangos"
                .Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("Redondeo_Desde"), , New TValue(_Cols.Desde))
                .Where(New TField("Redondeo_Hasta"), , New TValue(_Cols.Hasta))
                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Reg As New TQuery(_Transaccion.Conexion)
            With Reg
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Redondeo_Desde"))
                .Selected(New TField("A", "Redondeo_Hasta"))
                .Selected(New TField("A", "Redondeo_Nivel"))
                .Selected(New TField("A", "Redondeo_Limite"))
                .Selected(New TField("A", "Redondeo_Factor"))
                .From(New TFrom("Redondeo_Rangos", "A"))
                .Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Redondeo_Desde"), , New TValue(_Cols.Desde))
                .Where(New TField("A", "Redondeo_Hasta"), , New TValue(_Cols.Hasta))

                If .Open Then
                    ' When more than one row comes back, Clear is called, the whole result is
                    ' attached to _Data, and Record_Load copies only the first row into _Cols.
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' A miss wipes _Cols, including the key the caller just set. Set Emp_id,
                        ' Desde and Hasta again before retrying or before calling Insert.
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            ' Builds the display text for the limit column: a Redondeo_Limite of 1 is shown as
            ' Inferior, and Superior is passed to the constructor. The numeric value is still
            ' returned separately as Limite_Id.
            Dim Tipo As New TCase(New TField("A", "Redondeo_Limite"), New TValue("Superior"), "Límite")
            Tipo.AddWhen(New TValue(1), New TValue("Inferior"))
            ' Turns the level into a place name, one decimal place per step. For example 1 gives
            ' hundredths, 0 tenths, -1 units and -3 hundreds. Only levels 1 through -7 are listed,
            ' and Nothing is passed to the constructor.
            Dim Nivel As New TCase(New TField("A", "Redondeo_Nivel"), Nothing, "Nivel")
            Nivel.AddWhen(New TValue(1), New TValue("Centesimas"))
            Nivel.AddWhen(New TValue(0), New TValue("Decimas"))
            Nivel.AddWhen(New TValue(-1), New TValue("Unidades"))
            Nivel.AddWhen(New TValue(-2), New TValue("Decenas"))
            Nivel.AddWhen(New TValue(-3), New TValue("Centenas"))
            Nivel.AddWhen(New TValue(-4), New TValue("Unidades de Mil"))
            Nivel.AddWhen(New TValue(-5), New TValue("Decenas de Mil"))
            Nivel.AddWhen(New TValue(-6), New TValue("Centenas de Mil"))
            Nivel.AddWhen(New TValue(-7), New TValue("Unidades de Millón"))

            Dim Reg As New TQuery(_Transaccion.Conexion)
            With Reg
                .Selected(New TField("A", "Redondeo_Desde", "Desde"))
                .Selected(New TField("A", "Redondeo_Hasta", "Hasta"))
                .Selected(New TField("A", "Redondeo_Nivel", "Nivel_Id"))
                .Selected(Nivel)
                .Selected(New TField("A", "Redondeo_Limite", "Limite_Id"))
                .Selected(Tipo)
                .From(New TFrom("Redondeo_Rangos", "A"))
                'Filtro por Empresa
                .Where(New TField("A", "Emp_id"), , New TValue(Param.Empresa))
                If .Open Then
                    ' An empty result still counts as success: the method returns True and only
                    ' _Eof shows that there are no rows. The table is aliased (Desde, Hasta,
                    ' Nivel_Id and so on), so Record_Load cannot read it.
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' The listing is not tied to a current record, so _Cols is reset, just as
                    ' after a ListKey miss.
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same filtered query as List but leaves _Data and _Eof untouched, returning objects
    ''' instead. The objects are read through the aliases Desde, Hasta, Nivel_Id and Limite_Id.
    ''' Emp_id and Factor are not selected, so those fields keep whatever the new object holds.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegRedondeoRangos)
        Try
            Dim ListaRangos As New List(Of TRegRedondeoRangos)

            Dim Tipo As New TCase(New TField("A", "Redondeo_Limite"), New TValue("Superior"), "Límite")
            Tipo.AddWhen(New TValue(1), New TValue("Inferior"))
            Dim Nivel As New TCase(New TField("A", "Redondeo_Nivel"), Nothing, "Nivel")
            Nivel.AddWhen(New TValue(1), New TValue("Centesimas"))
            Nivel.AddWhen(New TValue(0), New TValue("Decimas"))
            Nivel.AddWhen(New TValue(-1), New TValue("Unidades"))
            Nivel.AddWhen(New TValue(-2), New TValue("Decenas"))
            Nivel.AddWhen(New TValue(-3), New TValue("Centenas"))
            Nivel.AddWhen(New TValue(-4), New TValue("Unidades de Mil"))
            Nivel.AddWhen(New TValue(-5), New TValue("Decenas de Mil"))
            Nivel.AddWhen(New TValue(-6), New TValue("Centenas de Mil"))
            Nivel.AddWhen(New TValue(-7), New TValue("Unidades de Millón"))

            Dim Reg As New TQuery(_Transaccion.Conexion)
            With Reg
                .Selected(New TField("A", "Redondeo_Desde", "Desde"))
                .Selected(New TField("A", "Redondeo_Hasta", "Hasta"))
                .Selected(New TField("A", "Redondeo_Nivel", "Nivel_Id"))
                .Selected(Nivel)
                .Selected(New TField("A", "Redondeo_Limite", "Limite_Id"))
                .Selected(Tipo)
                .From(New TFrom("Redondeo_Rangos", "A"))
                'Filtro por Empresa
                .Where(New TField("A", "Emp_id"), , New TValue(Param.Empresa))
                If .Open Then
                    ' Each row becomes a new record; an empty result gives an empty list, not
                    ' Nothing.
                    ListaRangos = (From A In .Data.Rows
                                  Select New TRegRedondeoRangos With
                                  {.Desde = A("Desde"),
                                   .Hasta = A("Hasta"),
                                   .Nivel = A("Nivel_Id"),
                                   .Limite = A("Limite_Id")}).ToList
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return ListaRangos
        Catch ex As Exception
            _MsgError = ex.Message
            ' Nothing means failure with the reason in _MsgError, unlike an empty list, which
            ' means the company has no ranges. Save_Msg is not called here.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters on _Cols.Emp_id rather than a ParamFilter, so Col.Emp_id must be set first. It reads
    ''' the raw column names, and Factor is not selected, so the records it returns carry only
    ''' bounds, level and limit.
    ''' </summary>
    Public Function Lista_Para_Redondeo() As List(Of TRegRedondeoRangos)
        Try
            Dim ListaRangos As New List(Of TRegRedondeoRangos)
            Dim Reg As New TQuery(_Transaccion.Conexion)
            With Reg
                .Selected(New TField("A", "Redondeo_Desde"))
                .Selected(New TField("A", "Redondeo_Hasta"))
                .Selected(New TField("A", "Redondeo_Nivel"))
                .Selected(New TField("A", "Redondeo_Limite"))
                .From(New TFrom("Redondeo_Rangos", "A"))
                'Filtro por Empresa
                .Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
                If .Open Then
                    ListaRangos = (From A In .Data.Rows
                                  Select New TRegRedondeoRangos With
                                  {.Desde = A("Redondeo_Desde"),
                                   .Hasta = A("Redondeo_Hasta"),
                                   .Nivel = A("Redondeo_Nivel"),
                                   .Limite = A("Redondeo_Limite")}).ToList
                Else
                    Throw New Exception(.MSG_Error)
                End If
                Return ListaRangos
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Expects the raw Redondeo_ column names that ListKey selects, taken from the first row of the
    ''' first table in _Data. Initialize runs first, so any _Cols member not assigned below is reset
    ''' rather than left from an earlier record.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            'Llenamos la clase con los datos del Datareader
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Desde = .Item("Redondeo_Desde")
            _Cols.Hasta = .Item("Redondeo_Hasta")
            _Cols.Nivel = .Item("Redondeo_Nivel")
            _Cols.Limite = .Item("Redondeo_Limite")
            _Cols.Factor = .Item("Redondeo_Factor")
        End With
    End Sub

    'Valor del sequence

    Protected Overrides Function GetNext_Identity() As Long
        ' Returns a fixed 1. None of the statements in this class read an identity value, since
        ' rows are addressed by Emp_id, Desde and Hasta.
        Return 1
    End Function

    ''' <summary>
    ''' Deletes every range of the company in _Cols.Emp_id, whatever its bounds. Unlike the public
    ''' writes, it stores the error without calling Save_Msg.
    ''' </summary>
    Protected Function EliminarRangos() As Boolean
        Try
            Dim Reg As New TDelete(_Transaccion.Conexion)
            With Reg
                .Table = "Redondeo_Rangos"
                .Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
                If .Execute Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
