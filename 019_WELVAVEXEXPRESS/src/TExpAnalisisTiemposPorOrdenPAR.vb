' Reads rows of Exp_Analisis_Tiempos_Por_Orden_PAR through TQuery objects built on the inherited
' transaction connection, and runs the Exp_Analiza_Tiempo_Ordenes_Par procedure, while Insert,
' Modify, Remove and GetNext_Identity work on Exp_Zona. Every method takes its keys from the
' single record held in Col, so callers fill Col's fields before calling. Lista returns its
' results as a list of typed records, whereas ListKey leaves them in the inherited _Data and _Eof
' state. The methods with a catch log failures through Save_Msg, copy the message to _MsgError and
' answer False or Nothing; GetNext_Identity has no catch and throws.
Imports System.Management.Instrumentation
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CAT
Imports WELVAVEX.INV
Imports WELVAVEX.MENSAJES

Public Class TExpAnalisisTiemposPorOrdenPAR
    Inherits TManagerTable

    ''' <summary>
    ''' The one record whose fields feed every filter, value and procedure parameter in this class;
    ''' ListKey's empty-result path and Record_Load reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegExp_Analisis_Tiempos_Por_Orden_PAR

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegExp_Analisis_Tiempos_Por_Orden_PAR
        Set(value As TRegExp_Analisis_Tiempos_Por_Orden_PAR)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

    ''' <summary>
    ''' Adds a row carrying only Emp_Id and CC_id from Col. A false Execute and a thrown exception
    ''' both end in False, with the message logged under "Insert" and kept in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim T As New TInsert(_Transaccion.Conexion)
            With T

                .Table = "Exp_Zona"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("CC_id", New TValue(_Cols.CC_id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports failures the same way as Insert, but under the label "Update", and matches the
    ''' target row on both Emp_Id and CC_id.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim T As New TUpdate(_Transaccion.Conexion)

            With T
                .Table = "Exp_Zona"
                .SetValue("Zona_Descripcion", New TValue(_Cols.CC_id))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Update")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks for rows in Exp_Sucursal_x_Zona that match the same Emp_Id and CC_id first. When that
    ''' query returns any row, the method answers False with its own message and does not attempt
    ''' the delete.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' consulta

            Dim U As New TQuery(_Transaccion.Conexion)
            With U
                .Selected(New TField("A", "Emp_Id"))
                .From(New TFrom("Exp_Sucursal_x_Zona", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
                If .Open Then
                    If .RowCount > 0 Then
                        Save_Msg(Me, "No se puede eliminar la zona hasta eliminar las sucursales", "Remove")
                        _MsgError = "No se puede eliminar la zona hasta eliminar las sucursales"
                        Return False
                    End If
                End If
            End With

            Dim T As New TDelete(_Transaccion.Conexion)
            With T
                .Table = "Exp_Zona"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Lista, filters on all five key fields of Col with exact equality and skips no zero
    ''' values. It answers True only when at least one row comes back, after handing the rows to
    ''' _Data and Record_Load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim U As New TQuery(_Transaccion.Conexion)
            With U
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "CC_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Estatus"))
                .Selected(New TField("A", "Orden_Lista"))
                .Selected(New TField("A", "Suc_Nombre"))
                .Selected(New TField("A", "Entro"))
                .Selected(New TField("A", "Salio"))
                .Selected(New TField("A", "Duro"))
                .Selected(New TField("A", "Orden"))
                .Selected(New TField("A", "Despacho"))
                .Selected(New TField("A", "Factura"))
                .Selected(New TField("A", "Ruta"))
                .Selected(New TField("A", "Terminada"))
                .Selected(New TField("A", "Duro_Orden"))
                .Selected(New TField("A", "Duro_Despacho"))
                .Selected(New TField("A", "Duro_Factura"))
                .Selected(New TField("A", "Duro_Ruta"))
                .Selected(New TField("A", "Estimado"))
                .Selected(New TField("A", "Estimado_Cambio"))
                .Selected(New TField("A", "Diferencia"))
                .Selected(New TField("A", "Retraso"))
                .Selected(New TField("A", "Estado"))
                .From(New TFrom("Exp_Analisis_Tiempos_Por_Orden_PAR", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
                .Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(Col.CC_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Col.Suc_Id))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(Col.Orden_Id))
                .Where(New TField("A", "Estatus"), OperadoresFiltros.Igual, New TValue(Col.Estatus))
                ' _Eof reports whether a record is loaded. It is False after a hit, and True after
                ' a miss, when the message is "No hay datos" and Col is reset. A failed Open
                ' leaves _Eof as it was and only records the query's error.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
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
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns every row for Col.Emp_Id as typed records, sorted by Suc_Id and then Orden_Lista.
    ''' There are three distinct outcomes: a filled list, an empty list when nothing matches, and
    ''' Nothing when the query fails or a row cannot be converted. Callers must therefore test for
    ''' Nothing before using Count.
    ''' </summary>
    Public Function Lista() As List(Of TRegExp_Analisis_Tiempos_Por_Orden_PAR)
        Dim linst As List(Of TRegExp_Analisis_Tiempos_Por_Orden_PAR) = Nothing
        Try
            Dim U As New TQuery(_Transaccion.Conexion)
            With U
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "CC_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Estatus"))
                .Selected(New TField("A", "Orden_Lista"))
                .Selected(New TField("A", "Suc_Nombre"))
                .Selected(New TField("A", "Entro"))
                .Selected(New TField("A", "Salio"))
                .Selected(New TField("A", "Duro"))
                .Selected(New TField("A", "Orden"))
                .Selected(New TField("A", "Despacho"))
                .Selected(New TField("A", "Factura"))
                .Selected(New TField("A", "Ruta"))
                .Selected(New TField("A", "Terminada"))
                .Selected(New TField("A", "Duro_Orden"))
                .Selected(New TField("A", "Duro_Despacho"))
                .Selected(New TField("A", "Duro_Factura"))
                .Selected(New TField("A", "Duro_Ruta"))
                .Selected(New TField("A", "Estimado"))
                .Selected(New TField("A", "Estimado_Cambio"))
                .Selected(New TField("A", "Diferencia"))
                .Selected(New TField("A", "Retraso"))
                .Selected(New TField("A", "Estado"))

                .From(New TFrom("Exp_Analisis_Tiempos_Por_Orden_PAR", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
                ' CC_id and Orden_Id act as filters only when they are above zero, so zero means
                ' "any". For example, Emp_Id 3, CC_id 0 and Orden_Id 15 filter on Emp_Id = 3 and
                ' Orden_Id = 15 only.
                If Col.CC_id > 0 Then
                    .Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(Col.CC_id))
                End If

                If Col.Orden_Id > 0 Then
                    .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(Col.Orden_Id))
                End If

                ' Rows come back grouped by Suc_Id, and in Orden_Lista order within each group.
                ' The LINQ projection and ToList below keep that order in the returned list.
                .OrdenBy("A", "Suc_Id", TipoOrden.Ascendente)
                .OrdenBy("A", "Orden_Lista", TipoOrden.Ascendente)

                If .Open Then
                    If .Data.Rows.Count > 0 Then
                        ' fs is the base the five time columns are measured from. Each ...TS field
                        ' is the stored value minus fs, expressed as a TimeSpan. For example, a
                        ' Duro value 1 hour 30 minutes after fs gives TimeSpan.FromSeconds(5400),
                        ' which is 01:30:00, and a value one day and 15 minutes after fs gives
                        ' 1.00:15:00.
                        Dim fs As New DateTime(1900, 1, 1)
                        ' Each field is converted late-bound from the DataRow. A DBNull in
                        ' Estimado, Diferencia, Duro, Entro or Salio makes CDate throw an
                        ' InvalidCastException, and the catch turns that into a Nothing result for
                        ' the whole list.
                        linst = (From q In .Data.Rows Select New TRegExp_Analisis_Tiempos_Por_Orden_PAR With {.Emp_Id = q("Emp_Id"),
                                                                                                        .CC_id = q("CC_id"),
                                                                                                        .Suc_Id = q("Suc_Id"),
                                                                                                        .Orden_Id = q("Orden_Id"),
                                                                                                        .Estatus = q("Estatus"),
                                                                                                        .Orden_Lista = q("Orden_Lista"),
                                                                                                        .Suc_Nombre = q("Suc_Nombre"),
                                                                                                        .Entro = q("Entro"),
                                                                                                        .Salio = q("Salio"),
                                                                                                        .Duro = q("Duro"),
                                                                                                        .Orden = q("Orden"),
                                                                                                        .Despacho = q("Despacho"),
                                                                                                        .Factura = q("Factura"),
                                                                                                        .Ruta = q("Ruta"),
                                                                                                        .Terminada = q("Terminada"),
                                                                                                        .Duro_Orden = q("Duro_Orden"),
                                                                                                        .Duro_Despacho = q("Duro_Despacho"),
                                                                                                        .Duro_Factura = q("Duro_Factura"),
                                                                                                        .Duro_Ruta = q("Duro_Ruta"),
                                                                                                        .Estimado = q("Estimado"),
                                                                                                        .Estimado_Cambio = q("Estimado_Cambio"),
                                                                                                        .Diferencia = q("Diferencia"),
                                                                                                        .Retraso = q("Retraso"), .Estado = q("Estado"), .EstimadoTS = TimeSpan.FromSeconds((CDate(q("Estimado")) - fs).TotalSeconds), .DiferenciaTS = TimeSpan.FromSeconds((CDate(q("Diferencia")) - fs).TotalSeconds), .DuroTS = TimeSpan.FromSeconds((CDate(q("Duro")) - fs).TotalSeconds),
                                                                                                        .EntroTS = TimeSpan.FromSeconds((CDate(q("Entro")) - fs).TotalSeconds), .SalioTS = TimeSpan.FromSeconds((CDate(q("Salio")) - fs).TotalSeconds)}).ToList
                    Else
                        linst = New List(Of TRegExp_Analisis_Tiempos_Por_Orden_PAR)
                    End If
                    Return linst
                Else
                    Save_Msg(Me, .MSG_Error, "Lista")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Passes Col's Emp_Id, CC_id and Orden_Id as input parameters, in that order, and answers True
    ''' when the procedure executes. It does not read back or load any rows itself.
    ''' </summary>
    Public Function Exp_Analiza_Tiempo_Ordenes_Par() As Boolean
        Try
            Dim SP As New TStoreProcedure(_Transaccion.Conexion)

            SP.SpName = "Exp_Analiza_Tiempo_Ordenes_Par"

            SP.Param(New TValue(Col.Emp_Id), TTipoParamSP.Input)
            SP.Param(New TValue(Col.CC_id), TTipoParamSP.Input)
            SP.Param(New TValue(Col.Orden_Id), TTipoParamSP.Input)

            If SP.Execute Then
                Return True
            Else
                ' Turning a failed Execute into an exception routes it through the single catch.
                ' That catch logs with ex.Source as its context label instead of a fixed method
                ' name.
                Throw New Exception(SP.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Called from ListKey once _Data holds the result table; it begins by resetting Col through
    ''' Initialize.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
        End With
    End Sub

    ''' <summary>
    ''' Computes the next Zona_id for Col's Emp_Id and CC_id as the current maximum plus one. With
    ''' Zona_id values 1, 4 and 7 it returns 8. With no matching rows, MAX yields NULL and the
    ''' result is 1. A failed query throws with the query's message, so callers must catch it
    ''' themselves.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim T As New TQuery(_Transaccion.Conexion)
        With T
            .Selected(New TMax(New TField("A", "Zona_id"), "Maximo"))
            .From(New TFrom("Exp_Zona", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_id))
            If .Open Then
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0)("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function


End Class
