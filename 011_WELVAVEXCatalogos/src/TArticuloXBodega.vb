' Maps rows of the Articulo_X_Bodega table, which holds an article's stock, positions and averages
' per company, branch and warehouse, to insert, update, delete and query operations built with
' TInsert, TUpdate, TDelete and TQuery. The current record lives in _Cols. Writes take their four
' key fields (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id) and values from it, and ListKey reloads it
' from the database. Every operation runs on _Transaccion.Conexion and reports failure as False or
' Nothing, with the text kept in _MsgError. All but Lista also log it through
' MENSAJES.Metodos.Save_Msg. List leaves a name-sorted result table in _Data, while Lista returns
' the same kind of result as a list of records.
Imports System.Data
Imports System.Math
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TArticuloXBodega
    Inherits TManagerTable
    ''' <summary>
    ''' Shared state between callers and the table methods: Insert, Modify and Remove read it,
    ''' ListKey refills it, and a ListKey miss or a List call resets it with Initialize.
    ''' </summary>
    Dim _Cols As New TRegArticuloXBodega

    ''' <summary>
    ''' The connection goes to TManagerTable; the methods below never use pConexion directly and
    ''' take their connection from _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.new(pConexion)
    End Sub

    Public Property Col() As TRegArticuloXBodega
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegArticuloXBodega)
            _Cols = Value
        End Set
    End Property

#Region "Metodos de Operacion en la tabla"

    ''' <summary>
    ''' Writes one new row with every value column of _Cols plus the four key fields. The
    ''' AxB_Posicion_*_id columns that ListKey reads are not among the columns written here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try
            Dim Q As New TInsert(_Transaccion.Conexion)
            Q.Table = "Articulo_X_Bodega"
            Q.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Q.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Q.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
            Q.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            Q.Into("AxB_Comprometido", New TValue(_Cols.Comprometido))
            Q.Into("AxB_Existencia", New TValue(_Cols.Existencia))
            Q.Into("AxB_Existencia_Consignacion", New TValue(_Cols.Existencia_Consignacion))
            Q.Into("AxB_Existencia_Firme", New TValue(_Cols.Existencia_Firme))
            Q.Into("AxB_Posicion_A1", New TValue(_Cols.Posicion_A1))
            Q.Into("AxB_Posicion_A2", New TValue(_Cols.Posicion_A2))
            Q.Into("AxB_Posicion_A3", New TValue(_Cols.Posicion_A3))
            Q.Into("AxB_Posicion_B1", New TValue(_Cols.Posicion_B1))
            Q.Into("AxB_Posicion_B2", New TValue(_Cols.Posicion_B2))
            Q.Into("AxB_Posicion_B3", New TValue(_Cols.Posicion_B3))
            Q.Into("AxB_Promedio_Diario", New TValue(_Cols.Promedio_Diario))
            Q.Into("AxB_Promedio_Estacion", New TValue(_Cols.Promedio_Estacion))
            Q.Into("AxB_Activo", New TValue(_Cols.Activo))
            ' The update stamp comes from the local clock at the moment the insert is built, not
            ' from any value held in _Cols.
            Q.Into("AxB_Fec_Actualizacion", New TValue(Now))

            ' A builder failure is logged under the name "Insert", while an exception is logged
            ' under ex.Source. Either way the caller only sees False plus _MsgError.
            If Q.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "Insert")
                _MsgError = Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Key fields appear only in the WHERE part, so an update can change values but never move a
    ''' row to another company, branch, warehouse or article. Doing that takes Remove followed by
    ''' Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim Q As New TUpdate(_Transaccion.Conexion)
            Q.Table = "Articulo_X_Bodega"

            Q.SetValue("AxB_Comprometido", New TValue(_Cols.Comprometido))
            Q.SetValue("AxB_Existencia", New TValue(_Cols.Existencia))
            Q.SetValue("AxB_Existencia_Consignacion", New TValue(_Cols.Existencia_Consignacion))
            Q.SetValue("AxB_Existencia_Firme", New TValue(_Cols.Existencia_Firme))
            Q.SetValue("AxB_Posicion_A1", New TValue(_Cols.Posicion_A1))
            Q.SetValue("AxB_Posicion_A2", New TValue(_Cols.Posicion_A2))
            Q.SetValue("AxB_Posicion_A3", New TValue(_Cols.Posicion_A3))
            Q.SetValue("AxB_Posicion_B1", New TValue(_Cols.Posicion_B1))
            Q.SetValue("AxB_Posicion_B2", New TValue(_Cols.Posicion_B2))
            Q.SetValue("AxB_Posicion_B3", New TValue(_Cols.Posicion_B3))
            Q.SetValue("AxB_Promedio_Diario", New TValue(_Cols.Promedio_Diario))
            Q.SetValue("AxB_Promedio_Estacion", New TValue(_Cols.Promedio_Estacion))
            Q.SetValue("AxB_Activo", New TValue(_Cols.Activo))
            Q.SetValue("AxB_Fec_Actualizacion", New TValue(Now))

            ' All four key fields are filtered, so the update targets only the row whose full key
            ' equals the one currently in _Cols. A default key in _Cols matches only a row stored
            ' with those same values.
            Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Q.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Q.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "Modify")
                _MsgError = Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Only the key fields of _Cols matter here. The other values can be anything, and the same
    ''' four-part filter as Modify selects the row.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            Dim Q As New TDelete(_Transaccion.Conexion)
            Q.Table = "Articulo_X_Bodega"
            Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Q.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Q.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "Remove")
                _MsgError = Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the single row for the full key in _Cols, adding the article name and decimals from
    ''' Articulo_info. It returns True only when a row was found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim Q As New TQuery(_Transaccion.Conexion)

            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "Suc_Id"))
            Q.Selected(New TField("A", "Bodega_Id"))
            Q.Selected(New TField("A", "Articulo_Id"))

            Q.Selected(New TField("A", "AxB_Comprometido"))
            Q.Selected(New TField("B", "Articulo_Nombre"))
            Q.Selected(New TField("A", "AxB_Existencia"))
            Q.Selected(New TField("A", "AxB_Existencia_Consignacion"))
            Q.Selected(New TField("A", "AxB_Existencia_Firme"))
            Q.Selected(New TField("A", "AxB_Posicion_A1"))
            Q.Selected(New TField("A", "AxB_Posicion_A2"))
            Q.Selected(New TField("A", "AxB_Posicion_A3"))
            Q.Selected(New TField("A", "AxB_Posicion_B1"))
            Q.Selected(New TField("A", "AxB_Posicion_B2"))
            Q.Selected(New TField("A", "AxB_Posicion_B3"))
            Q.Selected(New TField("A", "AxB_Posicion_A1_id"))
            Q.Selected(New TField("A", "AxB_Posicion_A2_id"))
            Q.Selected(New TField("A", "AxB_Posicion_A3_id"))
            Q.Selected(New TField("A", "AxB_Posicion_B1_id"))
            Q.Selected(New TField("A", "AxB_Posicion_B2_id"))
            Q.Selected(New TField("A", "AxB_Posicion_B3_id"))
            Q.Selected(New TField("A", "AxB_Promedio_Diario"))
            Q.Selected(New TField("A", "AxB_Promedio_Estacion"))
            Q.Selected(New TField("A", "AxB_Activo"))
            Q.Selected(New TField("A", "AxB_Fec_Actualizacion"))

            Q.Selected(New TField("B", "Articulo_Decimales"))

            Q.From(New TFrom("Articulo_X_Bodega", "A", True))
            Q.From(New TFrom("Articulo_info", "B", True))

            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            ' These two conditions tie B to A by company and article. A warehouse row whose
            ' article has no Articulo_info row for the same company is therefore not returned.
            Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If Q.Open Then
                ' Clear runs before the new table is added, and Record_Load runs only after that,
                ' so it works on this result and not on an earlier one.
                If Q.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Q.Data)
                    Record_Load()
                    Return True
                Else
                    ' With no rows, _Eof is set and _Cols is reset, but _Data keeps whatever an
                    ' earlier call left in it. This case is not logged.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Me._Cols.Initialize()

                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "ListKey")
                _MsgError = Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills _Data with the Id and Nombre of the articles in one warehouse, sorted by name.
    ''' TipoFiltro Id narrows it to the exact article code returned by Determina_Equivalente. Nombre
    ''' applies a Parecido match on the name, and any other value lists the whole warehouse.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)

            Q.Selected(New TField("B", "Articulo_Id", "Id"))
            Q.Selected(New TField("B", "Articulo_Nombre", "Nombre"))

            Q.From(New TFrom("Articulo_X_Bodega", "A", True))
            Q.From(New TFrom("Articulo_Info", "B", True))

            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))

            Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If Param.TipoFiltro = TParam.Id Then
                Q.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Q.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            Q.OrdenBy("B", "Articulo_Nombre", TipoOrden.Ascendente)

            If Q.Open Then
                ' An empty result still returns True. For example, 0 rows give _Eof = True and 3
                ' rows give _Eof = False, so callers must check _Eof rather than the return value.
                _Eof = Not Q.RowCount > 0
                Me.Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                ' _Cols is reset after a list so that no record loaded earlier by ListKey remains
                ' as the current one.
                Me._Cols.Initialize()
                Return True

            Else
                MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "List")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the same warehouse query as List but returns records instead of filling _Data, and it
    ''' leaves _Eof and _Data untouched. Here the Id filter uses Parecido instead of Igual. On any
    ''' failure it returns Nothing rather than an empty list, sets _MsgError and logs nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegArticuloXBodega)
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)

            Dim lista_obj As New List(Of TRegArticuloXBodega)
            Q.Selected(New TField("B", "Articulo_Id", "Id"))
            Q.Selected(New TField("B", "Articulo_Nombre", "Nombre"))

            Q.From(New TFrom("Articulo_X_Bodega", "A", True))
            Q.From(New TFrom("Articulo_Info", "B", True))

            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))

            Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If Param.TipoFiltro = TParam.Id Then
                Q.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Parecido, New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ' Under this filter the Parecido match runs on an expression that combines the
                ' name with the article id, not on the name alone.
                Q.Where(New TField("B", "Articulo_Nombre + B.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            Q.OrdenBy("B", "Articulo_Nombre", TipoOrden.Ascendente)

            If Q.Open Then
                ' Only Articulo_Id and Articulo_Nombre are set on each record; every other field
                ' keeps its default. A null Id or Nombre makes CStr throw, which ends in the catch
                ' below.
                lista_obj = (From A In Q.Data.Rows
                             Select New TRegArticuloXBodega With {.Articulo_Id = CStr(A("Id")),
                                                                 .Articulo_Nombre = CStr(A("Nombre"))
                                                        }).ToList
            Else
                ' Throwing sends a query failure through the same catch as a mapping failure, so
                ' both end as Nothing with the message in _MsgError.
                Throw New Exception(Q.MSG_Error)
            End If

            Return lista_obj

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region

End Class
