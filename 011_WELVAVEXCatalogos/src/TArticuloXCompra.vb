' Reads and writes purchase-planning rows of Articulo_x_Compra, each keyed by company, branch,
' warehouse and article. Insert, Modify, Remove and the single-row and list reads all take their
' key from the record in Col, so the caller fills Col first; reads leave results in the inherited
' _Data table and most of them reset Col afterwards. ActualizarMinMax does bulk edits: it resets a
' set of private filter fields, fills them from an XML document through ObtenerValoresFromXML,
' selects the matching keys, updates each row, then writes a process-log entry.
' Obtener_Existencia_CEDI first works out whether the branch is itself a CEDI, then reads the CEDI
' stock and a computed excess into Col. Every query runs on the connection of the inherited
' _Transaccion, and every failure is reported through _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Torverix.TProgramacionInflado
Imports System.Xml
Imports WELVAVEX.Torverix

''' <summary>
''' Builds on TManagerTable and uses its members _Transaccion for the connection, _Data as the
''' result set, _Eof as the empty-result flag and _MsgError as the last error text.
''' </summary>
Public Class TArticuloXCompra
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Current record, used both as input (key and values for writes, key for reads) and as output
    ''' when a read loads a row into it.
    ''' </summary>
    Private _Cols As New TRegArticuloXCompra
    ''' <summary>
    ''' Company parsed from the XML in ActualizarMinMax; a value of 0 stops the bulk update before
    ''' any query runs.
    ''' </summary>
    Private _Empresa As Integer

    ''' <summary>
    ''' Branch list handed to TConjunto for an IN filter; when it is empty the bulk update does
    ''' nothing.
    ''' </summary>
    Dim _Sucursales As String

    ''' <summary>
    ''' Category and subcategory filters for the bulk update; a value of 0 leaves that level
    ''' unfiltered.
    ''' </summary>
    Dim _Categoria As Integer
    Dim _Subcategoria As Integer
    Dim _Subcategoria2 As Integer
    Dim _Subcategoria3 As Integer
    Dim _Subcategoria4 As Integer
    ''' <summary>
    ''' Casa filter on Articulo_Info; a value of 0 leaves it unfiltered.
    ''' </summary>
    Dim _Casa As Integer
    ''' <summary>
    ''' Article code from the XML; empty means no article filter, otherwise it is replaced by its
    ''' base article before filtering.
    ''' </summary>
    Dim _Articulo As String
    ''' <summary>
    ''' ABC class filter; empty or "T" leaves it unfiltered.
    ''' </summary>
    Dim _Rotacion As String
    ''' <summary>
    ''' Value written to AxC_Rotacion_Dias when _ActualizarPolitica is set.
    ''' </summary>
    Dim _Politica As Integer
    ''' <summary>
    ''' New minimum, maximum and minimum quantity, written only when their matching flags are set.
    ''' </summary>
    Dim _Min As Double
    Dim _Max As Double
    Dim _CantMin As Double

    ''' <summary>
    ''' Flags that decide which columns the bulk update writes; all four start False on each call.
    ''' </summary>
    Dim _ActualizarPolitica As Boolean
    Dim _ActualizarMinimo As Boolean
    Dim _ActualizarMaximo As Boolean
    Dim _ActualizarCantMinima As Boolean


    ''' <summary>
    ''' Hands the connection to the base manager, which the methods reach through _Transaccion.
    ''' </summary>
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Holds the key and values for the next operation; reads such as List reset it, so set the key
    ''' again before each call.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegArticuloXCompra
        Get
            Return _Cols
        End Get
        Set(ByVal pValue As WELVAVEX.AccesoTablas.TRegArticuloXCompra)
            _Cols = pValue
        End Set
    End Property
    ''' <summary>
    ''' Adds one row from Col, including the four key columns. AxC_Cantidad_Minima is not written
    ''' here; of the shown methods only ActualizarMinMax writes that column.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Mdf As New TInsert(Me._Transaccion.Conexion)

            Mdf.Table = "Articulo_x_Compra"


            Mdf.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Mdf.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Mdf.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
            Mdf.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            Mdf.Into("AxC_Existencia_Total", New TValue(_Cols.Existencia_Total))
            Mdf.Into("AxC_Transito", New TValue(_Cols.Transito))
            Mdf.Into("AxC_Promedio_Diario", New TValue(_Cols.Promedio_Diario))
            Mdf.Into("AxC_Promedio_Diario_60", New TValue(_Cols.Promedio_Diario_60))
            Mdf.Into("AxC_Promedio_Diario_90", New TValue(_Cols.Promedio_Diario_90))
            Mdf.Into("AxC_Promedio_Estacion", New TValue(_Cols.Promedio_Estacion))
            Mdf.Into("AxC_Promedio_Utilidad_Diario", New TValue(_Cols.Promedio_Utilidad_Diario))
            Mdf.Into("AxC_ABC", New TValue(_Cols.ABC))
            Mdf.Into("AxC_ABC_Auto", New TValue(_Cols.ABC_Auto))
            Mdf.Into("AxC_Activo", New TValue(_Cols.Activo))
            Mdf.Into("AxC_Rotacion_Dias", New TValue(_Cols.Rotacion_Dias))
            Mdf.Into("AxC_Rotacion_Maximo", New TValue(_Cols.Rotacion_Maximo))
            Mdf.Into("AxC_Rotacion_Minimo", New TValue(_Cols.Rotacion_Minimo))
            ' The timestamp comes from the application clock at call time, not from
            ' Col.Fec_Actualizacion.
            Mdf.Into("AxC_Fec_Actualizacion", New TValue(Now))

            ' On failure the builder's error text is kept so the caller can read it after getting
            ' False.
            If Mdf.Execute Then
                Return True
            End If
            Me._MsgError = Mdf.MSG_Error
            Return False
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every non-key column with Col's values for the row given by the four key columns.
    ''' Fields left at their defaults in Col are written as they are, so load the row first when
    ''' only some values should change.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Mdf As New TUpdate(Me._Transaccion.Conexion)

            Mdf.Table = "Articulo_x_Compra"

            Mdf.SetValue("AxC_Existencia_Total", New TValue(_Cols.Existencia_Total))
            Mdf.SetValue("AxC_Transito", New TValue(_Cols.Transito))
            Mdf.SetValue("AxC_Promedio_Diario", New TValue(_Cols.Promedio_Diario))
            Mdf.SetValue("AxC_Promedio_Diario_60", New TValue(_Cols.Promedio_Diario_60))
            Mdf.SetValue("AxC_Promedio_Diario_90", New TValue(_Cols.Promedio_Diario_90))
            Mdf.SetValue("AxC_Promedio_Estacion", New TValue(_Cols.Promedio_Estacion))
            Mdf.SetValue("AxC_Promedio_Utilidad_Diario", New TValue(_Cols.Promedio_Utilidad_Diario))
            Mdf.SetValue("AxC_ABC", New TValue(_Cols.ABC))
            Mdf.SetValue("AxC_ABC_Auto", New TValue(_Cols.ABC_Auto))
            Mdf.SetValue("AxC_Activo", New TValue(_Cols.Activo))
            Mdf.SetValue("AxC_Rotacion_Dias", New TValue(_Cols.Rotacion_Dias))
            Mdf.SetValue("AxC_Rotacion_Maximo", New TValue(_Cols.Rotacion_Maximo))
            Mdf.SetValue("AxC_Rotacion_Minimo", New TValue(_Cols.Rotacion_Minimo))
            Mdf.SetValue("AxC_Fec_Actualizacion", New TValue(Now))

            ' The four key columns together pick one row; changing any of them in Col targets a
            ' different row.
            Mdf.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Mdf.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Mdf.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Mdf.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))


            If Mdf.Execute Then
                Return True
            End If
            Me._MsgError = Mdf.MSG_Error
            Return False
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row matching the four key columns of Col; no other column is checked.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Mdf As New TDelete(Me._Transaccion.Conexion)

            Mdf.Table = "Articulo_x_Compra"

            Mdf.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Mdf.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Mdf.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Mdf.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Mdf.Execute Then
                Return True
            End If
            Me._MsgError = Mdf.MSG_Error
            Return False
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one row by full key, adding the article name from Articulo_Info and the last purchase
    ''' date and quantity from Articulo_x_Bodega. All three tables are joined through WHERE
    ''' equalities, so a row with no matching Articulo_Info or Articulo_x_Bodega row is not found
    ''' and the call returns False with "No hay datos".
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sel As New TQuery(Me._Transaccion.Conexion)

            Sel.Selected(New TField("A", "Consecutivo"))
            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Suc_Id"))
            Sel.Selected(New TField("A", "Bodega_Id"))
            Sel.Selected(New TField("A", "Articulo_Id"))
            Sel.Selected(New TField("B", "Articulo_Nombre"))
            Sel.Selected(New TField("A", "AxC_Existencia_Total"))
            Sel.Selected(New TField("A", "AxC_Transito"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario_60"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario_90"))
            Sel.Selected(New TField("A", "AxC_Promedio_Estacion"))
            Sel.Selected(New TField("A", "AxC_Promedio_Utilidad_Diario"))
            Sel.Selected(New TField("A", "AxC_ABC"))
            Sel.Selected(New TField("A", "AxC_ABC_Auto"))
            Sel.Selected(New TField("A", "AxC_Activo"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Dias"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Maximo"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Minimo"))
            Sel.Selected(New TField("A", "AxC_Fec_Actualizacion"))
            Sel.Selected(New TField("A", "AxC_Cantidad_Minima"))
            Sel.Selected(New TField("C", "AxB_Fec_Ult_Compra"))
            Sel.Selected(New TField("C", "AxB_Cant_Ult_Compra"))


            Sel.From(New TFrom("Articulo_X_Compra", "A", True))
            Sel.From(New TFrom("Articulo_Info", "B", True))
            Sel.From(New TFrom("Articulo_x_Bodega", "C", True))


            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sel.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sel.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Sel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            ' Links the article info to the row by company and article; the next pair repeats the
            ' same equalities with the sides swapped.
            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Sel.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sel.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' The active filter is added only when Col.Activo is set, so with Activo unset rows
            ' match whether or not they are active.
            If _Cols.Activo Then
                Sel.Where(New TField("A", "AxC_Activo"), OperadoresFiltros.Igual, New TValue(_Cols.Activo))
            End If

            ' Links the warehouse row by all four key columns, which supplies the AxB
            ' last-purchase columns that Record_Load needs.
            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sel.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            Sel.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("C", "Bodega_Id"))
            Sel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            ' With rows, _Data is replaced by the result and the first row is copied into Col; an
            ' empty result sets _Eof and clears Col.
            If Sel.Open Then
                If Sel.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Sel.Data)
                    Me.Record_Load()
                    Return True
                End If
                Me._Eof = True
                Me._MsgError = "No hay datos"
                ' Clearing Col also drops the key the caller set, so it has to be set again before
                ' a retry.
                _Cols.Initialize()
                Return False
            End If
            Me._MsgError = Sel.MSG_Error
            Return False
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same four-key filter as ListKey on Articulo_x_Compra alone and keeps the rows in
    ''' _Data. An empty result still returns True; _Eof tells the caller that no rows came back.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sel As New TQuery(Me._Transaccion.Conexion)

            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Suc_Id"))
            Sel.Selected(New TField("A", "Bodega_Id"))
            Sel.Selected(New TField("A", "Articulo_Id"))
            Sel.Selected(New TField("A", "AxC_Existencia_Total"))
            Sel.Selected(New TField("A", "AxC_Transito"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario_60"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario_90"))
            Sel.Selected(New TField("A", "AxC_Promedio_Estacion"))
            Sel.Selected(New TField("A", "AxC_Promedio_Utilidad_Diario"))
            Sel.Selected(New TField("A", "AxC_ABC"))
            Sel.Selected(New TField("A", "AxC_ABC_Auto"))
            Sel.Selected(New TField("A", "AxC_Activo"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Dias"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Maximo"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Minimo"))
            Sel.Selected(New TField("A", "AxC_Fec_Actualizacion"))

            Sel.From(New TFrom("Articulo_x_Compra", "A", True))

            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sel.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sel.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Sel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Sel.Open Then
                ' True when nothing matched, so callers check _Eof rather than the return value to
                ' detect an empty result.
                Me._Eof = Sel.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Sel.Data)
                Me._MsgError = ""
                ' Col is reset after the read, so results are read from _Data and the key must be
                ' set again for the next call.
                _Cols.Initialize()
                Return True
            End If
            Me._MsgError = Sel.MSG_Error
            Return False
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the matching rows as new record objects instead of filling _Data; _Eof and Col are
    ''' left untouched. Gives an empty list when nothing matches and Nothing on any failure, with
    ''' the reason in _MsgError.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloXCompra)
        Try
            Dim Sel As New TQuery(Me._Transaccion.Conexion)
            Dim _Lista As New List(Of WELVAVEX.AccesoTablas.TRegArticuloXCompra)
            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Suc_Id"))
            Sel.Selected(New TField("A", "Bodega_Id"))
            Sel.Selected(New TField("A", "Articulo_Id"))
            Sel.Selected(New TField("A", "AxC_Existencia_Total"))
            Sel.Selected(New TField("A", "AxC_Transito"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario_60"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario_90"))
            Sel.Selected(New TField("A", "AxC_Promedio_Estacion"))
            Sel.Selected(New TField("A", "AxC_Promedio_Utilidad_Diario"))
            Sel.Selected(New TField("A", "AxC_ABC"))
            Sel.Selected(New TField("A", "AxC_ABC_Auto"))
            Sel.Selected(New TField("A", "AxC_Activo"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Dias"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Maximo"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Minimo"))
            Sel.Selected(New TField("A", "AxC_Fec_Actualizacion"))

            Sel.From(New TFrom("Articulo_x_Compra", "A", True))


            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sel.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sel.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Sel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Sel.Open Then
                ' Each DataRow value is converted to the property type on assignment; a conversion
                ' error is caught below and turns the whole result into Nothing.
                _Lista = (From DR In Sel.Data.Rows Select New TRegArticuloXCompra With {.Emp_Id = DR("Emp_Id"),
                                                                                        .Suc_Id = DR("Suc_Id"),
                                                                                        .Bodega_Id = DR("Bodega_Id"),
                                                                                        .Articulo_Id = DR("Articulo_Id"),
                                                                                        .Existencia_Total = DR("AxC_Existencia_Total"),
                                                                                        .Transito = DR("AxC_Transito"),
                                                                                        .Promedio_Diario = DR("AxC_Promedio_Diario"),
                                                                                        .Promedio_Diario_60 = DR("AxC_Promedio_Diario_60"),
                                                                                        .Promedio_Diario_90 = DR("AxC_Promedio_Diario_90"),
                                                                                        .Promedio_Estacion = DR("AxC_Promedio_Estacion"),
                                                                                        .Promedio_Utilidad_Diario = DR("AxC_Promedio_Utilidad_Diario"),
                                                                                        .ABC = DR("AxC_ABC"),
                                                                                        .ABC_Auto = DR("AxC_ABC_Auto"),
                                                                                        .Activo = DR("AxC_Activo"),
                                                                                        .Rotacion_Dias = DR("AxC_Rotacion_Dias"),
                                                                                        .Rotacion_Maximo = DR("AxC_Rotacion_Maximo"),
                                                                                        .Rotacion_Minimo = DR("AxC_Rotacion_Minimo"),
                                                                                        .Fec_Actualizacion = DR("AxC_Fec_Actualizacion")}).ToList

            Else
                ' Turning a failed Open into an exception sends it to the same handler, so the
                ' caller always gets Nothing plus the message.
                Throw New Exception(Sel.MSG_Error)
            End If
            Return _Lista
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function



    ''' <summary>
    ''' Lists the location tree of one company, Nivel1 to Nivel2 to Nivel3 to branch, as flat rows
    ''' sorted by name at each level. The company comes from Param.Empresa, not from Col, and a
    ''' branch shows up only when its whole chain of levels exists.
    ''' </summary>
    Public Function ObtenerNivelesLocalizacion(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sel As New TQuery(Me._Transaccion.Conexion)
            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Emp_Nombre"))
            Sel.Selected(New TField("B", "Nivel1_Id"))
            Sel.Selected(New TField("B", "Nivel1_Nombre"))
            Sel.Selected(New TField("C", "Nivel2_Id"))
            Sel.Selected(New TField("C", "Nivel2_Nombre"))
            Sel.Selected(New TField("D", "Nivel3_Id"))
            Sel.Selected(New TField("D", "Nivel3_Nombre"))
            Sel.Selected(New TField("E", "Suc_Id"))
            Sel.Selected(New TField("E", "Suc_Nombre"))

            Sel.From(New TFrom("Empresa", "A", True))
            Sel.From(New TFrom("Nivel1", "B", True))
            Sel.From(New TFrom("Nivel2", "C", True))
            Sel.From(New TFrom("Nivel3", "D", True))
            Sel.From(New TFrom("Sucursal", "E", True))

            ' The only outside filter; every other condition chains one level to the one above it.
            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            Sel.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' Ids of 0 are excluded at every level, so level rows with id 0 never appear.
            Sel.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sel.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
            Sel.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sel.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            Sel.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            Sel.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))

            ' The branch must belong to the same company and to the exact Nivel1, Nivel2 and
            ' Nivel3 combination of its row.
            Sel.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sel.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            Sel.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            Sel.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
            Sel.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

            ' Sorting by company, then each level's name, then branch name keeps every branch next
            ' to its parent levels.
            Sel.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
            Sel.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
            Sel.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
            Sel.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
            Sel.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

            If Sel.Open Then
                Me._Eof = Sel.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Sel.Data)
                Me._MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            Me._MsgError = Sel.MSG_Error
            Return False
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Bulk-updates planning values from one request row. pDatos row 0 must contain XML, Modulo_Id,
    ''' Menu_Id, Menu_Nombre and Usuario_Id; any further rows are ignored. Returns True only after
    ''' every selected row has been updated.
    ''' </summary>
    Public Function ActualizarMinMax(ByVal pDatos As DataTable) As Boolean
        Try
            ' The fields persist between calls, so they are cleared first; without this, a tag
            ' missing from the new XML would reuse the previous request's value.
            _Empresa = 0
            _Sucursales = ""
            _Categoria = 0
            _Subcategoria = 0
            _Subcategoria2 = 0
            _Subcategoria3 = 0
            _Subcategoria4 = 0
            _Casa = 0
            _Articulo = ""
            _Rotacion = ""
            _Politica = 0
            _Min = 0
            _Max = 0
            _CantMin = 0
            _ActualizarPolitica = False
            _ActualizarMinimo = False
            _ActualizarMaximo = False
            _ActualizarCantMinima = False
            Dim vXML As String = ""
            ' With no request row there is neither XML nor log data, so the call stops here.
            If pDatos.Rows.Count > 0 Then
                vXML = pDatos.Rows(0)("XML")
            Else
                Me._MsgError = "No hay datos en la tabla"
                Return False
            End If

            ' Fills the private fields; a parse or conversion error is rethrown and caught below,
            ' so nothing gets updated.
            Me.ObtenerValoresFromXML(vXML)
            ' If the company is 0 or no branches are given, the block is skipped and the function
            ' reaches its end, returning False without setting a message.
            If _Empresa > 0 And _Sucursales <> "" Then
                Dim vSel As New TQuery(Me._Transaccion.Conexion)
                ' Short aliases name the key columns read back from each row in the update loop.
                vSel.Selected(New TField("A", "Emp_Id", "Emp"))
                vSel.Selected(New TField("A", "Suc_Id", "Suc"))
                vSel.Selected(New TField("A", "Bodega_Id", "Bod"))
                vSel.Selected(New TField("A", "Articulo_Id", "Art"))
                vSel.From(New TFrom("Articulo_X_Compra", "A", True))
                vSel.From(New TFrom("Articulo_Info", "B", True))
                vSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Empresa))
                ' One query covers all requested branches; the list is passed as the string
                ' TConjunto accepts.
                vSel.Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Sucursales))
                ' For example, Rotacion "A" restricts the update to rows whose AxC_ABC is "A",
                ' while "" or "T" keeps every class.
                If _Rotacion <> "" And _Rotacion <> "T" Then 'T = Todos
                    vSel.Where(New TField("A", "AxC_ABC"), OperadoresFiltros.Igual, New TValue(_Rotacion))
                End If
                If _Articulo <> "" Then
                    ' The code from the XML is mapped through Articulo_Equivalente, so giving an
                    ' equivalent code updates its base article's rows.
                    _Articulo = Determina_Equivalente(_Empresa, _Articulo)
                    vSel.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(_Articulo))
                End If
                ' The join with Articulo_Info is always present, so rows without article info are
                ' never updated, even when no category filter is set.
                vSel.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                vSel.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                ' Each level filters only when above 0; for example, Categoria 5 with every
                ' Subcategoria at 0 filters by category alone.
                If _Categoria > 0 Then
                    vSel.Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Categoria))
                End If
                If _Subcategoria > 0 Then
                    vSel.Where(New TField("B", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(_Subcategoria))
                End If
                If _Subcategoria2 > 0 Then
                    vSel.Where(New TField("B", "Subcategoria2_Id"), OperadoresFiltros.Igual, New TValue(_Subcategoria2))
                End If
                If _Subcategoria3 > 0 Then
                    vSel.Where(New TField("B", "Subcategoria3_Id"), OperadoresFiltros.Igual, New TValue(_Subcategoria3))
                End If
                If _Subcategoria4 > 0 Then
                    vSel.Where(New TField("B", "Subcategoria4_Id"), OperadoresFiltros.Igual, New TValue(_Subcategoria4))
                End If
                If _Casa > 0 Then
                    vSel.Where(New TField("B", "Casa_Id"), OperadoresFiltros.Igual, New TValue(_Casa))
                End If

                ' If the key query fails, its error is returned and no row is touched.
                If vSel.Open Then
                    ' One update builder is reused; Clear at the top of each pass drops the
                    ' previous row's table, values and conditions.
                    Dim vUpd As New TUpdate(Me._Transaccion.Conexion)
                    For Each DR As DataRow In vSel.Data.Rows
                        vUpd.Clear()
                        vUpd.Table = "Articulo_x_Compra"

                        ' Only flagged columns are set, while AxC_Fec_Actualizacion is always set,
                        ' so even with every flag False each matching row gets a new date.
                        If _ActualizarPolitica Then
                            vUpd.SetValue("AxC_Rotacion_Dias", New TValue(_Politica))
                        End If
                        If _ActualizarMaximo Then
                            vUpd.SetValue("AxC_Rotacion_Maximo", New TValue(_Max))
                        End If
                        If _ActualizarMinimo Then
                            vUpd.SetValue("AxC_Rotacion_Minimo", New TValue(_Min))
                        End If
                        If _ActualizarCantMinima Then
                            vUpd.SetValue("AxC_Cantidad_Minima", New TValue(_CantMin))
                        End If
                        vUpd.SetValue("AxC_Fec_Actualizacion", New TValue(Now))

                        ' Each update targets exactly the row selected, using the aliased key
                        ' values.
                        vUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(DR("Emp")))
                        vUpd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(DR("Suc")))
                        vUpd.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(DR("Bod")))
                        vUpd.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(DR("Art")))
                        ' The loop stops at the first failure; rows updated before it are not
                        ' undone here.
                        If Not vUpd.Execute() Then
                            Me._MsgError = vUpd.MSG_Error
                            Return False
                        End If
                    Next
                    ' The process log stores the raw XML with the module, menu and user. It is
                    ' written once every row update succeeded, including when the selection matched
                    ' zero rows.
                    Dim mBP As New TBitacoraProceso(Me._Transaccion.Conexion)
                    mBP.Col.Modulo_Id = pDatos.Rows(0)("Modulo_Id")
                    mBP.Col.Menu_Id = pDatos.Rows(0)("Menu_Id")
                    mBP.Col.Menu_Nombre = pDatos.Rows(0)("Menu_Nombre")
                    mBP.Col.Usuario_Id = pDatos.Rows(0)("Usuario_Id")
                    mBP.Col.XML = pDatos.Rows(0)("XML")
                    ' Whether the log insert succeeds does not change the True returned.
                    mBP.Insert()
                    Return True
                End If
                Me._MsgError = vSel.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like List, but Col.Articulo_Id goes into an IN filter through TConjunto, so one call can
    ''' cover several articles of a single branch and warehouse. The rows stay in _Data and Col is
    ''' reset.
    ''' </summary>
    Public Function Transitos_X_Articulos(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sel As New TQuery(Me._Transaccion.Conexion)

            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Suc_Id"))
            Sel.Selected(New TField("A", "Bodega_Id"))
            Sel.Selected(New TField("A", "Articulo_Id"))
            Sel.Selected(New TField("A", "AxC_Existencia_Total"))
            Sel.Selected(New TField("A", "AxC_Transito"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario_60"))
            Sel.Selected(New TField("A", "AxC_Promedio_Diario_90"))
            Sel.Selected(New TField("A", "AxC_Promedio_Estacion"))
            Sel.Selected(New TField("A", "AxC_Promedio_Utilidad_Diario"))
            Sel.Selected(New TField("A", "AxC_ABC"))
            Sel.Selected(New TField("A", "AxC_ABC_Auto"))
            Sel.Selected(New TField("A", "AxC_Activo"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Dias"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Maximo"))
            Sel.Selected(New TField("A", "AxC_Rotacion_Minimo"))
            Sel.Selected(New TField("A", "AxC_Fec_Actualizacion"))

            Sel.From(New TFrom("Articulo_x_Compra", "A", True))

            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sel.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sel.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            ' The article value has to be in the list format TConjunto accepts; the other three
            ' keys are single values.
            Sel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Cols.Articulo_Id))

            If Sel.Open Then
                Me._Eof = Sel.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Sel.Data)
                Me._MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            Me._MsgError = Sel.MSG_Error
            Return False
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the CEDI stock, the computed excess and the article's maximum CEDI excess for Col's
    ''' company, branch and article into Col. A branch marked as CEDI reads its own stock; any other
    ''' branch reads the stock of the CEDI linked to it in Sucursal_x_Cedi, always at the billing
    ''' warehouse.
    ''' </summary>
    Public Function Obtener_Existencia_CEDI() As Boolean
        Try
            ' Also stays False when the check query fails to open, so an error there is handled as
            ' if the branch were not a CEDI.
            Dim ModificaCEDI As Boolean = False
            Dim vSelCH As New TQuery(Me._Transaccion.Conexion)

            vSelCH.Selected(New TField("A", "Suc_id"))
            vSelCH.From(New TFrom("Sucursal", "A", True))

            vSelCH.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vSelCH.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vSelCH.Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(1))

            If vSelCH.Open Then
                If vSelCH.RowCount > 0 Then ModificaCEDI = True
            End If

            ' Excess as stock minus the stored maximum.
            Dim vExp1 As New TExpOperation(New TField("A", "AxC_Existencia_Total"),
                                           OperacionExp.Resta,
                                           New TField("A", "AxC_Rotacion_Maximo"))

            ' Excess as stock minus maximum times daily average, for rows where the maximum is
            ' counted in days of sales.
            Dim vExp2 As New TExpOperation(New TField("A", "AxC_Existencia_Total"),
                                           OperacionExp.Resta,
                                           New TExpOperation(New TField("A", "AxC_Rotacion_Maximo"),
                                                             OperacionExp.Mult,
                                                             New TField("A", "AxC_Promedio_Diario")))

            ' Picks vExp2 when AxC_Rotacion_Dias is 1 and vExp1 otherwise; for example, stock 120,
            ' maximum 10, daily average 8 gives 120 - 80 = 40 with value 1 and 120 - 10 = 110 with
            ' any other value.
            Dim vExp3 As New TCase(New TField("A", "AxC_Rotacion_Dias"), vExp1, "Exceso_CEDI")
            vExp3.AddWhen(New TValue(1), vExp2)

            ' Clamps the excess at zero; for example, stock 50 against maximum 80 gives -30 and is
            ' reported as 0.
            Dim vExp4 As New TCase(Nothing, New TValue(0), "Exceso_CEDI")
            vExp4.AddWhen(vExp3, OperadoresFiltros.Mayor, New TValue(0), vExp3)

            ' Left join for the article's maximum CEDI excess.
            Dim vJoinB As New TJoin(TTipoJoin.Left, "Articulo", "B", True)
            vJoinB.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            vJoinB.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' Matches the stock row's branch to Cedi_Id, so the rows found are CEDI stock, later
            ' filtered by the requesting branch in C.Suc_Id.
            Dim vJoinC As New TJoin(TTipoJoin.Left, "Sucursal_x_Cedi", "C", True)
            vJoinC.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            vJoinC.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Cedi_Id"))

            ' D is the stock row's own branch, and E reads that branch's parameters.
            Dim vJoinD As New TJoin(TTipoJoin.Left, "Sucursal", "D", True)
            vJoinD.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            vJoinD.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))

            Dim vJoinE As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "E", True)
            vJoinE.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            vJoinE.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

            Dim vSel As New TQuery(Me._Transaccion.Conexion)

            vSel.Selected(New TField("A", "AxC_Existencia_Total", "Existencia_CEDI"))
            vSel.Selected(New TField("B", "Articulo_MaximoExcesoCEDI", "MaximoExistencia_CEDI"))
            vSel.Selected(vExp4)

            vSel.From(New TFrom("Articulo_x_Compra", "A", True))
            ' A CEDI branch skips the CEDI link and reads its own stock through D.
            If Not ModificaCEDI Then
                vSel.From(vJoinC)
            End If
            vSel.From(vJoinD)
            vSel.From(vJoinE)
            ' vJoinE refers to D in its conditions, so D has to be added before E.
            vSel.From(vJoinB)

            vSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If ModificaCEDI Then
                vSel.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Else
                vSel.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            End If
            ' The warehouse must equal the branch's Bodega_Facturacion parameter; because E is
            ' tested in WHERE, rows without that parameter drop out despite the left join.
            vSel.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("E", "Parametro_Valor"))
            vSel.Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_Facturacion"))
            vSel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If vSel.Open Then
                ' Only the first row is copied into Col, while all rows stay in _Data.
                If vSel.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(vSel.Data)

                    Me._Cols.Existencia_CEDI = Me._Data.Tables(0).Rows(0)("Existencia_CEDI")
                    Me._Cols.Exceso_CEDI = Me._Data.Tables(0).Rows(0)("Exceso_CEDI")
                    Me._Cols.MaximoExceso_CEDI = Me._Data.Tables(0).Rows(0)("MaximoExistencia_CEDI")
                    Return True
                End If
                Me._Eof = True
                Me._MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
            ' Logs the query error under a fixed tag before returning; the catch below logs under
            ' ex.Source instead.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSel.MSG_Error, "ObtenerExistencia_CEDI")
            Me._MsgError = vSel.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


#Region "Metodos Recuperado de tabla Articulo"
    ''' <summary>
    ''' Returns the base article registered for a given equivalent code in Articulo_Equivalente, or
    ''' the code unchanged when there is no match, the query fails or an exception is raised.
    ''' Failures leave their text in _MsgError without stopping the caller; for example, if "X" is
    ''' listed as an equivalent of "Y", passing "X" returns "Y".
    ''' </summary>
    Private Function Determina_Equivalente(ByVal pEmp_id As Integer,
                                           ByVal pArt_id As String) As String
        Try
            Dim Sel As New TQuery(Me._Transaccion.Conexion)
            Sel.Selected(New TField("A", "Articulo_Id"))
            Sel.From(New TFrom("Articulo_Equivalente", "A", True))
            ' Filters the company without a table alias, unlike the other conditions.
            Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Sel.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))
            If Sel.Open Then
                If Sel.RowCount > 0 Then
                    Return Sel.Data.Rows(0)("Articulo_Id")
                End If
                Return pArt_id
            End If
            Me._MsgError = Sel.MSG_Error
            Return pArt_id
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return pArt_id
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Reads each child element of the document's second top-level node, which is the root element
    ''' when an XML declaration comes first. The element's name picks the field and its first
    ''' attribute supplies the value, whatever that attribute is called; for example, &lt;Empresa
    ''' v="3"/&gt; sets _Empresa to 3. Unknown names are skipped.
    ''' </summary>
    Private Sub ObtenerValoresFromXML(pXml As String)
        Try
            Dim Docxml As New XmlDocument
            ' With no resolver, no external resources the document references are fetched while it
            ' loads.
            Docxml.XmlResolver = Nothing
            Docxml.LoadXml(pXml)
            For Each Col As XmlNode In Docxml.ChildNodes.Item(1)

                ' An element with no attributes makes Item(0) Nothing, and reading its Value
                ' raises an exception that ends the parse.
                Dim vAtt As XmlNamedNodeMap = Col.Attributes
                Select Case Col.Name
                    Case "Empresa"
                        ' Values convert implicitly to the field type. A conversion error or a
                        ' malformed document is passed on to the caller, which then updates
                        ' nothing.
                        _Empresa = vAtt.Item(0).Value
                    Case "Sucursales"
                        _Sucursales = vAtt.Item(0).Value
                    Case "Categoria"
                        _Categoria = vAtt.Item(0).Value
                    Case "Subcategoria"
                        _Subcategoria = vAtt.Item(0).Value
                    Case "Subcategoria2"
                        _Subcategoria2 = vAtt.Item(0).Value
                    Case "Subcategoria3"
                        _Subcategoria3 = vAtt.Item(0).Value
                    Case "Subcategoria4"
                        _Subcategoria4 = vAtt.Item(0).Value
                    Case "Casa"
                        _Casa = vAtt.Item(0).Value
                    ' Names with accents such as "Artículo", "Política", "Mínimo" and "Máximo"
                    ' have to match exactly, accent included.
                    Case "Artículo"
                        _Articulo = vAtt.Item(0).Value
                    Case "Rotacion"
                        _Rotacion = vAtt.Item(0).Value
                    Case "Política"
                        _Politica = vAtt.Item(0).Value
                    Case "Mínimo"
                        _Min = vAtt.Item(0).Value
                    Case "Máximo"
                        _Max = vAtt.Item(0).Value
                    Case "CantMinima"
                        _CantMin = vAtt.Item(0).Value
                    Case "ActualizarPolitica"
                        ' Flags come from attribute text such as True or False; text that cannot
                        ' be converted raises an exception.
                        _ActualizarPolitica = vAtt.Item(0).Value
                    Case "ActualizarMinimo"
                        _ActualizarMinimo = vAtt.Item(0).Value
                    Case "ActualizarMaximo"
                        _ActualizarMaximo = vAtt.Item(0).Value
                    Case "ActualizarCantMinima"
                        _ActualizarCantMinima = vAtt.Item(0).Value
                End Select
            Next
        Catch ex As Exception
            ' Rethrowing sends the error on to ActualizarMinMax's handler, which records the
            ' message and returns False.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Copies row 0 of the first result table into Col after resetting it. It reads the AxB
    ''' last-purchase columns, and of the shown queries only ListKey selects them, so calling it
    ''' after the other reads would raise a missing-column error.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' The reset leaves fields that are not copied below, such as the CEDI values, at their
        ' defaults.
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Suc_Id = .Item("Suc_Id")
            Me._Cols.Bodega_Id = .Item("Bodega_Id")
            Me._Cols.Articulo_Id = .Item("Articulo_Id")
            Me._Cols.Existencia_Total = .Item("AxC_Existencia_Total")
            Me._Cols.Transito = .Item("AxC_Transito")
            Me._Cols.Promedio_Diario = .Item("AxC_Promedio_Diario")
            Me._Cols.Promedio_Diario_60 = .Item("AxC_Promedio_Diario_60")
            Me._Cols.Promedio_Diario_90 = .Item("AxC_Promedio_Diario_90")
            Me._Cols.Promedio_Estacion = .Item("AxC_Promedio_Estacion")
            Me._Cols.Promedio_Utilidad_Diario = .Item("AxC_Promedio_Utilidad_Diario")
            Me._Cols.ABC = .Item("AxC_ABC")
            Me._Cols.ABC_Auto = .Item("AxC_ABC_Auto")
            Me._Cols.Activo = .Item("AxC_Activo")
            Me._Cols.Rotacion_Dias = .Item("AxC_Rotacion_Dias")
            Me._Cols.Rotacion_Maximo = .Item("AxC_Rotacion_Maximo")
            Me._Cols.Rotacion_Minimo = .Item("AxC_Rotacion_Minimo")
            Me._Cols.Fec_Actualizacion = .Item("AxC_Fec_Actualizacion")

            Me._Cols.Fecha_Ult_Compra = .Item("AxB_Fec_Ult_Compra")
            Me._Cols.Cantidad_Ult_Compra = .Item("AxB_Cant_Ult_Compra")
        End With
    End Sub
    ''' <summary>
    ''' The shown Insert does not call this; each row's key comes from the four key columns in Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
