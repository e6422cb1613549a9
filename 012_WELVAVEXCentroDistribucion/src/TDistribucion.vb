' Manages distribution records made of a header, detail rows and distribution rows. The record
' lives in _Cols and the loaded tables go into the shared _Data set. Insert, Modify, Aplicar and
' Remove each run their step methods in a fixed order inside one transaction on _Transaccion. A
' step that returns False becomes an exception, so the whole set rolls back and its message stays
' in _MsgError. Modify, Remove and Aplicar first re-read the header and stop if it is gone or
' already applied. ListKey loads one header and then calls Cargar_Distribucion, while
' Cargar_Boletas picks a local, exterior or article-based loader for a new distribution.
Imports WELVAVEX.MENSAJES.Metodos
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.Comunicacion
Partial Public Class TDistribucion
    Inherits TManagerTable

#Region "Variables Locales"
    ''' <summary>
    ''' Record of the current distribution. Its key fields filter the reads, ListKey refills it from
    ''' the header row, and List or a missing key resets it with Initialize.
    ''' </summary>
    Private _Cols As New TRegDistribucion
#End Region


#Region "Propiedades"

    ''' <summary>
    ''' Insert, Modify, Remove, Aplicar and ListKey all read _Cols directly, so replacing the record
    ''' here changes what the next call acts on.
    ''' </summary>
    Property Col As TRegDistribucion
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegDistribucion)
            Me._Cols = value
        End Set
    End Property

#End Region

#Region "Constructores"

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region "Metodos Generados"

    ''' <summary>
    ''' Writes the header, detail and distribution in that order as one unit. The first step that
    ''' fails raises its _MsgError, so nothing is committed and the caller gets False with the
    ''' message.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)

            If Not Insertar_Detalle() Then Throw New Exception(_MsgError)

            If Not Insertar_Distribucion() Then Throw New Exception(_MsgError)

            ' When the provider does not distribute, the boleta's state changes in the same
            ' transaction, so the distribution and the state change commit or roll back together.
            If Not _Cols.Prov_Distribuye Then
                If Not Cambiar_Estado_Boleta() Then Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    Public Overrides Function Modify() As Boolean
        Try
            ' Declared locally, so the state check fills its own DataSet and leaves alone the
            ' _Data already loaded for the caller.
            Dim _Data As New DataSet

            ' The current header state is read before the transaction starts. A missing row means
            ' another user deleted it, and state AP means another user already applied it. Either
            ' case aborts with a message naming Dist_id.
            If ListDist(_Data) Then
                If _Data.Tables(0).Rows(0).Item("Dist_Estado") = "AP" Then Throw New Exception("La Distribución " & _Cols.Dist_id & " fue aplicada por otro usuario.")
            Else
                Throw New Exception("La Distribución " & _Cols.Dist_id & " fue eliminada por otro usuario.")
            End If

            ' Uses the same step order as Insert, and any failure rolls all three writes back
            ' together.
            _Transaccion.BeginTransaction()

            If Not Modificar_Encabezado() Then Throw New Exception(_MsgError)

            If Not Modificar_Detalle() Then Throw New Exception(_MsgError)

            If Not Modificar_Distribucion() Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim _Data As New DataSet

            ' Same state check as Modify. The row read here is also the only source of Boleta_Id
            ' once the header is deleted below.
            If ListDist(_Data) Then
                If _Data.Tables(0).Rows(0).Item("Dist_Estado") = "AP" Then Throw New Exception("La Distribución " & _Cols.Dist_id & " fue aplicada por otro usuario.")
            Else
                Throw New Exception("La Distribución " & _Cols.Dist_id & " fue eliminada por otro usuario.")
            End If

            _Transaccion.BeginTransaction()

            ' Deletes in the reverse of Insert's order: distribution rows first, the header last.
            If Not Borrar_Distribucion() Then Throw New Exception(_MsgError)

            If Not Borrar_Detalle() Then Throw New Exception(_MsgError)

            If Not Borrar_Encabezado() Then Throw New Exception(_MsgError)

            ' Uses the Boleta_Id captured before the delete to update the boleta's state inside
            ' the same transaction.
            If Not Actualizar_Estado_Boleta(_Data.Tables(0).Rows(0).Item("Boleta_Id")) Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Loads one header by Emp_id, Suc_id and Dist_id from _Cols and stores it in _Data as table
    ''' Encabezado. It then adds the related tables through Cargar_Distribucion and returns that
    ''' call's result.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)

            _Tabla.Selected(New TField("A", "Consecutivo"))
            _Tabla.Selected(New TField("A", "Emp_id"))
            _Tabla.Selected(New TField("A", "Suc_id"))
            _Tabla.Selected(New TField("A", "Dist_id"))
            _Tabla.Selected(New TField("A", "Dist_Estado"))
            _Tabla.Selected(New TField("A", "Dist_Comentario"))
            _Tabla.Selected(New TField("A", "Dist_Porcentaje"))
            _Tabla.Selected(New TField("A", "Dist_Politica"))
            _Tabla.Selected(New TField("A", "Boleta_tipo"))
            _Tabla.Selected(New TField("A", "Boleta_id"))
            _Tabla.Selected(New TField("A", "Dist_Fecha_Crea"))
            _Tabla.Selected(New TField("A", "Dist_Fecha_Aplica"))
            _Tabla.Selected(New TField("A", "Dist_usuario_Crea"))
            _Tabla.Selected(New TField("A", "Dist_Usuario_aplica"))
            _Tabla.Selected(New TField("A", "Prov_Distribuye"))
            _Tabla.Selected(New TField("A", "Dist_Fecha_PreDistribucion"))
            _Tabla.Selected(New TField("A", "Dist_Clase"))

            _Tabla.From(New TFrom("Inv_Dist_Encabezado", "A", True))

            _Tabla.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Tabla.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _Tabla.Where(New TField("A", "Dist_id"), OperadoresFiltros.Igual, New TValue(_Cols.Dist_id))

            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the add, so _Data holds only this header plus the tables
                    ' Cargar_Distribucion appends after it.
                    Clear()

                    _Tabla.Data.TableName = "Encabezado"
                    _Data.Tables.Add(_Tabla.Data)

                    ' Bodega_id is taken from _Cols before Cargar_Encabezado runs. The header
                    ' query selects no Bodega_id column, so the filter keeps the value _Cols held
                    ' on entry.
                    Dim _Bodega_id As Integer = _Cols.Bodega_id
                    Cargar_Encabezado()

                    Dim _Param As New ParamFilter
                    _Param.Empresa = _Cols.Emp_id
                    _Param.Sucursal = _Cols.Suc_id
                    _Param.DistribucionID = _Cols.Dist_id
                    _Param.DocId = _Cols.Boleta_id
                    _Param.Bodega = _Bodega_id
                    _Param.Prov_Distribuye = _Cols.Prov_Distribuye
                    Return Cargar_Distribucion(_Param)

                Else
                    ' No matching header: _Eof is set, the record is reset and False is returned
                    ' with "No hay datos".
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Tabla.MSG_Error, "ListKey")
                _MsgError = _Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Fills _Data with a header list for Param.Empresa and Param.Sucursal, with the columns Id,
    ''' Porcentaje, Tipo, Boleta and Fecha.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            ' Fecha shows the creation date by default and the applied date when Dist_Estado is
            ' AP.
            Dim _Estado As New TCase(New TField("Dist_Estado"), New TDateTOString(New TField("A", "Dist_Fecha_Crea"), 2, ""), "Fecha")
            _Estado.AddWhen(New TValue("AP"), New TDateTOString(New TField("A", "Dist_Fecha_Aplica"), 2, ""))

            ' Tipo reads LOCAL when Boleta_tipo is 0 and EXTERIOR for any other value.
            Dim _Tipo As New TCase(New TField("Boleta_tipo"), New TValue("EXTERIOR"), "Tipo")
            _Tipo.AddWhen(New TValue(0), New TValue("LOCAL"))


            Dim _Tabla As New TQuery(_Transaccion.Conexion)

            _Tabla.Selected(New TField("A", "Dist_id", "Id"))
            _Tabla.Selected(New TField("A", "Dist_Porcentaje", "Porcentaje"))
            _Tabla.Selected(_Tipo)
            _Tabla.Selected(New TField("A", "Boleta_id", "Boleta"))
            _Tabla.Selected(_Estado)

            _Tabla.From(New TFrom("Inv_Dist_Encabezado", "A", True))

            _Tabla.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Tabla.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            ' For state AP the range applies to the applied date, otherwise to the creation date.
            ' The range excludes FechaDesde and includes FechaHasta, so a row stamped exactly at
            ' FechaDesde is left out.
            If Param.Estado = "AP" Then
                _Tabla.Where(New TField("A", "Dist_Fecha_Aplica"), OperadoresFiltros.Mayor, New TValue(Param.FechaDesde))
                _Tabla.Where(New TField("A", "Dist_Fecha_Aplica"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))

            Else
                _Tabla.Where(New TField("A", "Dist_Fecha_Crea"), OperadoresFiltros.Mayor, New TValue(Param.FechaDesde))
                _Tabla.Where(New TField("A", "Dist_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))

            End If

            ' TO means all states, so no state filter is added.
            If Param.Estado <> "TO" Then
                _Tabla.Where(New TField("A", "Dist_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
            End If

            If _Tabla.Open Then
                ' An empty result still returns True, and callers tell it apart through _Eof.
                _Eof = _Tabla.RowCount <= 0

                Clear()

                _Data.Tables.Add(_Tabla.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, _Tabla.MSG_Error, "List")
                _MsgError = _Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

#End Region


#Region "Metodos publicos"

    ''' <summary>
    ''' With an article code it loads by article. Without one, a TipoFiltro equal to
    ''' T_Factura_Contado_Manual takes the local boleta path and any other value takes the exterior
    ''' path.
    ''' </summary>
    Public Function Cargar_Boletas(pParam As ParamFilter) As Boolean

        If String.IsNullOrEmpty(pParam.Articulo) Then
            If pParam.TipoFiltro = TParam.T_Factura_Contado_Manual Then
                Return Boletas_Locales(pParam)
            Else
                Return Boletas_Exteriores(pParam)
            End If

        Else
            Return Articulos(pParam)
        End If

    End Function


    ''' <summary>
    ''' Appends articles, sucursales, clients and, last, a suggested table to _Data without clearing
    ''' it first, so their positions follow this order.
    ''' </summary>
    Public Function Boletas_Locales(pParam As ParamFilter) As Boolean

        Dim _Tbl_Articulos As DataTable = Nothing
        Dim _Tbl_Sucursales As DataTable = Nothing
        Dim _Tbl_Clientes As DataTable = Nothing

        '------------------------------------------------Articulos---------------------------------------------------
        _Tbl_Articulos = Cargar_Articulos(pParam)

        ' An empty article table means the boleta is missing or already distributed, and nothing
        ' is added to _Data in that case.
        If _Tbl_Articulos.Rows.Count = 0 Then
            _MsgError = "No se encontró la boleta solicitada o ya fue distribuida"
            Return False
        End If

        '---------------------------------------------------Sucursales-----------------------------------------------
        _Tbl_Sucursales = Cargar_Sucursales(pParam, True)

        ' Cargar_Sucursales reports failure through _MsgError rather than a return value, so the
        ' message must be empty on entry for this check to mean success.
        If Not String.IsNullOrEmpty(_MsgError) Then Return False

        '-----------------------------------------Clientes-----------------------------------------------
        _Tbl_Clientes = Cargar_Clientes_Boletas(pParam)

        _Data.Tables.Add(_Tbl_Articulos)
        _Data.Tables.Add(_Tbl_Sucursales)
        _Data.Tables.Add(_Tbl_Clientes)
        '--------------------------------------------------Sugerido------------------------------------------
        Dim _Sugerido As DataTable = Nothing
        ' With provider distribution the suggested table is always added. Otherwise the historical
        ' one is added only when it exists.
        If pParam.Prov_Distribuye Then
            _Sugerido = Cargar_Sugerido(pParam)
            _Data.Tables.Add(_Sugerido)
        Else
            _Sugerido = Cargar_Sugerido_BoletaHist(pParam)
            If Not IsNothing(_Sugerido) Then
                _Data.Tables.Add(_Sugerido)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Unlike the local path, the historical suggested table is loaded and added first, before the
    ''' article check.
    ''' </summary>
    Public Function Boletas_Exteriores(pParam As ParamFilter) As Boolean

        Dim _Tbl_Articulos As DataTable = Nothing
        Dim _Tbl_Sucursales As DataTable = Nothing
        Dim _Tbl_Clientes As DataTable = Nothing
        '--------------------------------------------------Sugerido HISTORICO------------------------------------------
        Dim _Sugerido As DataTable = Nothing
        ' Starts at 0 and goes to the historical load before the article load, so any value that
        ' load sets reaches Cargar_Articulos_Ext.
        Dim _Prov_Distribuye As Integer = 0
        _Sugerido = Cargar_Sugerido_BoletaExtHist(pParam, _Prov_Distribuye)
        If Not IsNothing(_Sugerido) Then
            _Data.Tables.Add(_Sugerido)
        End If

        '------------------------------------------------Articulos---------------------------------------------------
        _Tbl_Articulos = Cargar_Articulos_Ext(pParam, _Prov_Distribuye)

        ' By this point the historical suggested table may already be in _Data even though False
        ' is returned.
        If _Tbl_Articulos.Rows.Count = 0 Then
            _MsgError = "No se encontró la boleta solicitada o ya fue distribuida"
            Return False
        End If

        '---------------------------------------------------Sucursales-----------------------------------------------
        _Tbl_Sucursales = Cargar_Sucursales(pParam, False)

        If Not String.IsNullOrEmpty(_MsgError) Then Return False

        '-----------------------------------------Clientes-----------------------------------------------
        _Tbl_Clientes = Cargar_Clientes_Boletas_Ext(pParam)

        _Data.Tables.Add(_Tbl_Articulos)
        _Data.Tables.Add(_Tbl_Sucursales)
        _Data.Tables.Add(_Tbl_Clientes)

        Return True
    End Function


    ''' <summary>
    ''' Adds the tables that belong to an existing distribution to _Data. ListKey calls it right
    ''' after loading the header into _Cols.
    ''' </summary>
    Public Function Cargar_Distribucion(pParam As ParamFilter) As Boolean

        Try
            Dim _Tbl_Articulos As DataTable = Nothing
            Dim _Tbl_Sucursales As DataTable = Nothing
            '---------------------------------------------------Sucursales-----------------------------------------------
            If _Cols.Clase = "BOL" Then
                If _Cols.tipo = 1 Then
                    _Tbl_Sucursales = Cargar_Sucursales_Distribucion(pParam, False)
                Else
                    _Tbl_Sucursales = Cargar_Sucursales_Distribucion(pParam, True)
                End If
            Else
                _Tbl_Sucursales = Cargar_Sucursales_Articulos(pParam)
            End If

            '------------------------------------------------Articulos---------------------------------------------------
            _Tbl_Articulos = Cargar_Articulos_Distribucion(pParam)

            ' Checked after both loads, so an error from either stops the method before any table
            ' is added.
            If Not String.IsNullOrEmpty(_MsgError) Then Return False

            _Data.Tables.Add(_Tbl_Articulos)

            ' The sucursal table is optional and is only added when one was returned.
            If Not IsNothing(_Tbl_Sucursales) Then
                _Data.Tables.Add(_Tbl_Sucursales)
            End If
            '--------------------------------------------------Sugerido------------------------------------------
            If _Cols.Estado = "GU" Then
                Dim _Sugerido As DataTable = Nothing
                If pParam.Prov_Distribuye Then
                    _Sugerido = Cargar_Sugerido(pParam)
                    _Data.Tables.Add(_Sugerido)
                Else
                    _Sugerido = Cargar_Sugerido_BoletaHist(pParam)
                    If Not IsNothing(_Sugerido) Then
                        _Data.Tables.Add(_Sugerido)
                    End If
                End If

            End If


            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Re-checks the state like Modify, then saves the header with the apply variant and saves
    ''' detail and distribution. It then applies the result to sucursales and to clients, all in one
    ''' transaction, so a failed apply also undoes the saves.
    ''' </summary>
    Public Function Aplicar() As Boolean

        Try
            Dim _Data As New DataSet

            If ListDist(_Data) Then
                If _Data.Tables(0).Rows(0).Item("Dist_Estado") = "AP" Then Throw New Exception("La Distribución " & _Cols.Dist_id & " fue aplicada por otro usuario.")
            Else
                Throw New Exception("La Distribución " & _Cols.Dist_id & " fue eliminada por otro usuario.")
            End If

            _Transaccion.BeginTransaction()

            If Not Modificar_Aplicar_Encabezado() Then Throw New Exception(_MsgError)

            If Not Modificar_Detalle() Then Throw New Exception(_MsgError)

            If Not Modificar_Distribucion() Then Throw New Exception(_MsgError)

            If Not Aplicar_Dist_Suc() Then Throw New Exception(_MsgError)

            If Not Aplicar_Dist_Clientes() Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Article-based load: the article table must have rows, and the sucursales for those articles
    ''' are added when returned.
    ''' </summary>
    Public Function Articulos(pParam As ParamFilter) As Boolean

        Dim _Tbl_Articulos As DataTable = Nothing
        Dim _Tbl_Sucursales As DataTable = Nothing
        Dim _Tbl_Clientes As DataTable = Nothing
        Dim _Tbl_Sugerido As DataTable = Nothing

        '------------------------------------------------Articulos---------------------------------------------------
        _Tbl_Articulos = Cargar_Distribucion_Articulos(pParam)

        If _Tbl_Articulos.Rows.Count = 0 Then
            _MsgError = "El artículo no esta asociado a la bodega del CEDI o no esta activo para la venta."
            Return False
        End If

        '---------------------------------------------------Sucursales-----------------------------------------------
        _Tbl_Sucursales = Cargar_Sucursales_Articulos(pParam)

        If Not String.IsNullOrEmpty(_MsgError) Then Return False

        _Data.Tables.Add(_Tbl_Articulos)

        If Not IsNothing(_Tbl_Sucursales) Then
            _Data.Tables.Add(_Tbl_Sucursales)
        End If

        If Not IsNothing(_Tbl_Clientes) Then
            _Data.Tables.Add(_Tbl_Clientes)
        End If

        If Not IsNothing(_Tbl_Sugerido) Then
            _Data.Tables.Add(_Tbl_Sugerido)
        End If

        Return True

    End Function


#End Region

End Class
