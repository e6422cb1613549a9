' Maintains item ("artículo") records in the Articulo and Articulo_Info tables, plus their linked
' rows for providers, taxes, branches, attributes and equivalences, all through the inherited
' _Transaccion connection. Public operations read their keys and options from the _Cols record and
' call helper routines in a fixed order. Each helper signals failure by returning False and
' leaving text in _MsgError; the caller turns that into an exception so that one Catch block logs
' it, stores the message and, where a transaction was opened, rolls back. Insert,
' Insert_Variacion, Modify, ModifyVariacion, Eliminar_Variacion and
' Insertar_Estadisticas_Venta_Diaria open and close their own transaction. The remaining methods
' work on whatever transaction state the connection already has.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Torverix
Imports WELVAVEX.AccesoTablas

Partial Public Class TArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Column values of the current item. Every write method takes Emp_Id, Articulo_Id and its
    ''' option flags from here, so callers must fill it through Col before calling.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegArticulo
    Private _ColsEcommerce As WELVAVEX.AccesoTablas.TRegEcoArticulo
    Private Const Tipo_Reg_Simplificado As Integer = 2
    Private Const Incluir_Hijos As Integer = 100

    ''' <summary>
    ''' Collects the SQL text of each delete so it can be saved as an audit trail.
    ''' Eliminar_Variacion replaces it with a new instance first, so entries from an earlier call
    ''' are not saved twice.
    ''' </summary>
    Private _Bitacora As New WELVAVEX.BITACORASQL.TBitacoraSQL

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As WELVAVEX.AccesoTablas.TRegArticulo
        Set(value As WELVAVEX.AccesoTablas.TRegArticulo)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property
    Public ReadOnly Property Codigo_Validado() As String
        Get
            Return _Codigo_Validador
        End Get
    End Property
    Private _Codigo_Validador As String
    Private _Prov_Id As Integer
    ''' <summary>
    ''' Backed by _Prov_Id, which is a separate value from _Cols.Prov_Id. Insert tests only
    ''' _Cols.Prov_Id when deciding whether to link a provider.
    ''' </summary>
    Public Property Proveedor() As Integer
        Set(ByVal value As Integer)
            Me._Prov_Id = value
        End Set
        Get
            Return Me._Prov_Id
        End Get
    End Property
    Private _Agencia_id As Integer
    Public Property Agencia_Id() As Integer
        Set(ByVal value As Integer)
            Me._Agencia_id = value
        End Set
        Get
            Return Me._Agencia_id
        End Get
    End Property
    Private _Siguiente_Codigo As String
    Public Property Siguiente_Codigo() As String
        Set(ByVal value As String)
            Me._Siguiente_Codigo = value
        End Set
        Get
            Return Me._Siguiente_Codigo

        End Get
    End Property

    ''' <summary>
    ''' Se utiliza para modificar la propiedad Articulo_Compuesto que tiene los Articulos compuestos
    ''' </summary>
    ''' <param name="pArticulo_Id">Es el Id (codigo) del Articulo</param>
    ''' <param name="pEsCompuesto">Valor a aplicar</param>
    ''' <returns>Devulve true sino ha ocurrido ningun error y false en el caso contrario</returns>
    ''' <remarks>
    ''' Fecha de Creación:     22/07/2015
    ''' </remarks>
    Public Function Modificar_EsCompuesto(ByVal pArticulo_Id As String, ByVal pEsCompuesto As Boolean) As Boolean
        ' Applies the flag to Articulo and then to Articulo_Info. For each table it reads the
        ' current value first and updates only when the value differs, so an unchanged row keeps
        ' its Articulo_Fec_Actualizacion. This method does not begin or commit a transaction, so
        ' an update to the first table is not undone here if the second table fails. Errors are
        ' logged under the method name and the method returns False; _MsgError is not set on this
        ' path.
        Try
            Dim sQuery As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            sQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            sQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Compuesto"))
            sQuery.From(New WELVAVEX.AccesoDatos.TFrom("Articulo", "A", True))
            ' The filter uses Articulo_Id only, with no Emp_Id. The flag is compared only on the
            ' first returned row, but the update then applies to every row with that Id.
            sQuery.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
            If (sQuery.Open) Then
                ' When no row is found, nothing is written and the method continues, so a missing
                ' item still ends in True.
                If (sQuery.RowCount > 0) Then
                    ' CBool throws on a DBNull value. That exception lands in the Catch and the
                    ' method returns False.
                    If (CBool(sQuery.Data.Rows(0).Item("Articulo_Compuesto")) <> pEsCompuesto) Then
                        Dim sUpdate As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
                        sUpdate.Table = "Articulo"
                        sUpdate.SetValue("Articulo_Compuesto", New WELVAVEX.AccesoDatos.TValue(pEsCompuesto))
                        ' Getdate() is passed as a field expression rather than a value, so the
                        ' database server's clock stamps the row instead of the client's.
                        sUpdate.SetValue("Articulo_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TField("Getdate()"))
                        sUpdate.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
                        If Not sUpdate.Execute() Then
                            Throw New Exception(sUpdate.MSG_Error)
                        End If
                    End If
                End If
            Else
                Throw New Exception(sQuery.MSG_Error)
            End If
            ' The same query object is reused for the second table. It is cleared first so the
            ' earlier selections, source and filter do not carry over.
            sQuery.Clear()
            sQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            sQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Compuesto"))
            sQuery.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Info", "A", True))
            sQuery.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
            If (sQuery.Open) Then
                If (sQuery.RowCount > 0) Then
                    If (CBool(sQuery.Data.Rows(0).Item("Articulo_Compuesto")) <> pEsCompuesto) Then
                        Dim sUpdate As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
                        sUpdate.Table = "Articulo_Info"
                        sUpdate.SetValue("Articulo_Compuesto", New WELVAVEX.AccesoDatos.TValue(pEsCompuesto))
                        sUpdate.SetValue("Articulo_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TField("Getdate()"))
                        sUpdate.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
                        If Not sUpdate.Execute() Then
                            Throw New Exception(sUpdate.MSG_Error)
                        End If
                    End If
                End If
            Else
                Throw New Exception(sQuery.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_EsCompuesto")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Se utiliza para modificar la propiedad Articulo_Codigo_Principal que tiene los Articulos el codigo con el que van a ingresar a la BD
    ''' </summary>
    ''' <param name="pArticulo_Id">Es el Id (codigo) del Articulo</param>
    ''' <param name="pCodigoPrincipal">Valor a aplicar</param>
    ''' <returns>Devulve true sino ha ocurrido ningun error y false en el caso contrario</returns>
    ''' <remarks>
    ''' Fecha de Creación:     08/01/2018
    ''' </remarks>
    Public Function Modificar_Codigo_Principal(ByVal pArticulo_Id As String, ByVal pCodigoPrincipal As String) As Boolean

        ' Unconditionally overwrites Articulo_Codigo_Principal in Articulo only; Articulo_Info is
        ' not touched. Failures are recorded in _MsgError but are not logged through Save_Msg.
        Try

            Dim sUpdate As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            sUpdate.Table = "Articulo"
            sUpdate.SetValue("Articulo_Codigo_Principal", New WELVAVEX.AccesoDatos.TValue(pCodigoPrincipal))
            sUpdate.SetValue("Articulo_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TField("Getdate()"))
            sUpdate.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
            If Not sUpdate.Execute() Then
                _MsgError = sUpdate.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception

            _MsgError = ex.Message
            Return False

        End Try

    End Function


    Public Function Insertar_Estadisticas_Venta_Diaria() As Boolean
        Try

            ' All inserts share one transaction, so the first row that fails rolls back every row
            ' already inserted by this call.
            _Transaccion.BeginTransaction()

            ' If _Data is Nothing, the loop is skipped and an empty transaction is committed, so
            ' the method returns True.
            If (Not IsNothing(_Data)) Then
                ' Tables(0) throws when _Data holds no tables. The Catch then logs the error,
                ' rolls back and returns False.
                If (Not IsNothing(_Data.Tables(0))) Then
                    For Each fila As DataRow In _Data.Tables(0).Rows
                        ' Only rows whose Procesado column equals "Correcto" are inserted; rows
                        ' with any other value are skipped without error. Each row is handed to
                        ' Insertar_Registro_Estadisticas_Venta_Diaria, which reports failure
                        ' through _MsgError.
                        If (fila("Procesado") = "Correcto") Then
                            If Not (Insertar_Registro_Estadisticas_Venta_Diaria(fila)) Then
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Next
                End If
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Se utiliza para Buscar los Articulos en base su nombre
    ''' </summary>
    ''' <returns>Retorna un datatable con los Articulos de mas a menos parecidos según su nombre</returns>
    ''' <remarks>
    ''' Fecha de creación: 16/10/2014
    ''' </remarks>
    Public Function BuscarXNombre(pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        ' The Boolean only reports success. On success the found rows are available afterwards as
        ' the "Articulos" table in _Data.
        Dim sBuscar_X_Nombre As Boolean = False
        Try
            Dim spStore As New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)

            spStore.ResultData = True
            spStore.SpName = "INV_Prefactura_BuscarArt"
            ' Parameters are positional, so they must stay in this order to match the procedure:
            ' Empresa, Sucursal, Bodega, Nombre, Cliente.
            spStore.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Empresa), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            spStore.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Sucursal), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            spStore.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Bodega), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            spStore.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Nombre), WELVAVEX.AccesoDatos.TTipoParamSP.Input) 'En esta opcion se envia el nombre del Articulo
            spStore.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Cliente), WELVAVEX.AccesoDatos.TTipoParamSP.Input)

            If Not (spStore.Execute) Then
                WELVAVEX.MENSAJES.Save_Msg(Me, spStore.MSG_Error, "BuscarXNombre")
                _MsgError = spStore.MSG_Error
                sBuscar_X_Nombre = False
            Else
                ' The object's data is cleared before the result is attached, so after a
                ' successful search the "Articulos" table is the one callers read.
                Me.Clear()
                spStore.Data.TableName = "Articulos"
                _Data.Tables.Add(spStore.Data)
                sBuscar_X_Nombre = True
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            sBuscar_X_Nombre = False
        End Try
        Return sBuscar_X_Nombre
    End Function


    ''' <summary>
    ''' Inserta el Articulo Nuevo
    ''' </summary>
    ''' <returns>retorna True si el registro de Articulo  fue insertado Correctamente o False en el Caso contrario</returns>
    ''' <remarks>
    ''' Fecha de Creación:     30/01/2014
    '''    </remarks>
    Public Overrides Function Insert() As Boolean

        ' Writes the item row first, before any row that links to it. Optional associations
        ' follow, each guarded by a flag in _Cols. Any helper returning False raises its
        ' _MsgError, so the whole insert is rolled back as one unit.
        Try
            _Transaccion.BeginTransaction()

            'Se Inserta la información en la Tabla Articulo
            If Not (Insertar_Articulo()) Then
                Throw New Exception(_MsgError)
            End If

            'SE AGREGA AL PROVEEDOR DE SER NECESARIO
            If (_Cols.Prov_Id <> 0) Then
                If Not Asociar_Articulo_Proveedor() Then
                    Throw New Exception(_MsgError)
                End If

                If Not Asociar_Articulo_Proveedor_Agencia() Then
                    Throw New Exception(_MsgError)
                End If

                If Not Asociar_Articulo_Proveedor_CEDI() Then
                    Throw New Exception(_MsgError)
                End If
            End If


            'SI EXISTE UNA SERIE DE IMPUESTOS ENTONCES SE AÑADE DICHA INFORMACION
            If (_Cols.Paga_Impuestos = True) Then
                ' Both an empty list and "N/A" mean there are no taxes to link. For example,
                ' Paga_Impuestos True with Lista_Impuestos "N/A" inserts no tax rows, and the
                ' insert still succeeds. Any other string is passed on to
                ' Asociar_Articulo_Impuestos_Ficha.
                If _Cols.Lista_Impuestos = "" Then

                ElseIf _Cols.Lista_Impuestos = "N/A" Then

                Else
                    If Not (Asociar_Articulo_Impuestos_Ficha()) Then
                        Throw New Exception(_MsgError)
                    End If
                End If
            End If

            ' Branch associations are created only when Aplicar_Todas_Sucursales is True.
            If _Cols.Aplicar_Todas_Sucursales = True Then
                If Not Asociar_Articulo_Sucursales() Then
                    Throw New Exception(_MsgError)
                End If
            End If

            _Transaccion.Commit()
            Return True


        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserta un articulo con atributos de la ficha
    ''' </summary>
    ''' <param name="pArticuloAtributo">Lista de subatributos del padre que se van a crear</param>
    ''' <remarks>
    ''' Fecha de Creación:     14/06/2013
    ''' </remarks>
    Public Function Insert_Variacion(ByVal pArticuloAtributo As List(Of WELVAVEX.AccesoTablas.TRegArticuloAtributo)) As Boolean
        ' Everything runs in one transaction, in this order: ModificarArticuloVariacion, then
        ' Insertar_Articulo_Variacion, then each attribute with its detail rows, then
        ' ModificarConsecutivoVariacion last. A Nothing list makes the For Each throw, which rolls
        ' everything back.
        Try

            _Transaccion.BeginTransaction()

            If Not ModificarArticuloVariacion() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Articulo_Variacion() Then
                Throw New Exception(_MsgError)
            End If

            For Each Atributo As WELVAVEX.AccesoTablas.TRegArticuloAtributo In pArticuloAtributo

                ' Overwrites Articulo_Id on the caller's own attribute objects with the Id held in
                ' Col after the item insert, so the caller's list is changed by this call.
                Atributo.Articulo_Id = Me.Col.Articulo_Id

                ' Each helper is built on this object's connection so its inserts run alongside
                ' the item insert.
                Dim pArticuloA As WELVAVEX.Catalogos.TArticuloAtributo = New WELVAVEX.Catalogos.TArticuloAtributo(_Transaccion.Conexion)
                pArticuloA.Col = Atributo

                If Not pArticuloA.Insert Then
                    Throw New Exception(pArticuloA.MSG_Error)
                End If


                ' Detail rows are inserted inside the attribute loop because each one needs the Id
                ' of its parent attribute. That Id is read from pArticuloA.Col after the
                ' attribute's Insert.
                For Each Detalle As WELVAVEX.AccesoTablas.TRegArticuloAtributoDetalle In Atributo.AtributosDetalle

                    Detalle.Articulo_Atributo_Id = pArticuloA.Col.Id

                    Dim pArticuloAD As WELVAVEX.Catalogos.TArticuloAtributoDetalle = New WELVAVEX.Catalogos.TArticuloAtributoDetalle(_Transaccion.Conexion)
                    pArticuloAD.Col = Detalle

                    If Not pArticuloAD.Insert Then
                        Throw New Exception(pArticuloAD.MSG_Error)
                    End If

                Next

            Next


            If Not ModificarConsecutivoVariacion() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Public Function Eliminar_Variacion() As Boolean
        ' Deletes from child to parent: each attribute's detail rows, then the attributes,
        ' equivalences, Articulo and Articulo_Info. Every delete is scoped by the Emp_Id,
        ' Articulo_Id and, for deletion records, Consecutivo held in _Cols. Each delete's SQL is
        ' added to _Bitacora. For Articulo_Atributo, Articulo_Equivalente and Articulo, a
        ' TBitTablaBorrar record naming the table is also inserted; Articulo_Info gets no such
        ' record.
        Try
            _Transaccion.BeginTransaction()

            'Eliminar todos los atributos por cada articulo
            Dim pArticuloA As WELVAVEX.Catalogos.TArticuloAtributo = New WELVAVEX.Catalogos.TArticuloAtributo(_Transaccion.Conexion)
            Dim sRegArticuloAtributo As New List(Of WELVAVEX.AccesoTablas.TRegArticuloAtributo)
            Dim sRegArticulo As New WELVAVEX.AccesoTablas.TRegArticulo
            Dim sParams As New WELVAVEX.AccesoTablas.ParamFilter

            _Bitacora = New WELVAVEX.BITACORASQL.TBitacoraSQL
            sRegArticulo.Articulo_Id = _Cols.Articulo_Id
            sParams.Empresa = _Cols.Emp_Id

            ' The attribute list is fetched using only the item Id and the company, because the
            ' detail rows can only be reached through each attribute's Id.
            sRegArticuloAtributo = pArticuloA.Lista_Todos_Atributos_Articulo(sRegArticulo, sParams)

            For Each Atributo As WELVAVEX.AccesoTablas.TRegArticuloAtributo In sRegArticuloAtributo
                Dim DelArticuloAtributoDetalle As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                DelArticuloAtributoDetalle.Table = "Articulo_Atributo_Detalle"
                ' Detail rows are filtered by Articulo_Atributo_Id alone, one delete per
                ' attribute. An item with no attributes skips this loop entirely.
                DelArticuloAtributoDetalle.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Atributo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Atributo.Id))

                If Not DelArticuloAtributoDetalle.Execute Then
                    Throw New Exception(DelArticuloAtributoDetalle.MSG_Error)
                End If

                _Bitacora.Add("Articulo_Atributo_Detalle", DelArticuloAtributoDetalle.SQL, _Cols.Emp_Id)
            Next

            'Elimina todos los atributos del Articulo
            Dim DelArticuloAtributo As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            DelArticuloAtributo.Table = "Articulo_Atributo"
            DelArticuloAtributo.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            DelArticuloAtributo.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))

            If Not DelArticuloAtributo.Execute Then
                ' On failure the database message is replaced by a fixed text saying the item is
                ' related to other data or has linked transactions. The same replacement happens
                ' for the equivalence and Articulo deletes. The detail and Articulo_Info deletes
                ' keep the library's message instead.
                Throw New Exception("El artículo no puede ser eliminado debido a que está relacionado o cuenta con transacciones enlazadas")
            End If

            Dim pTablaBorrar As New TBitTablaBorrar(_Transaccion.Conexion)
            pTablaBorrar.Col.Tabla_Nombre = "Articulo_Atributo"
            ' The deletion record is keyed by table name and the item's Consecutivo, so
            ' _Cols.Consecutivo must be filled before calling.
            pTablaBorrar.Col.Consecutivo = _Cols.Consecutivo

            If Not pTablaBorrar.Insert Then
                Throw New Exception(pTablaBorrar.MSG_Error)
            End If

            _Bitacora.Add("Articulo_Atributo", DelArticuloAtributo.SQL, _Cols.Emp_Id)

            'Eliminar Convertires
            Dim DelArticuloEquivalente As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            DelArticuloEquivalente.Table = "Articulo_Equivalente"
            DelArticuloEquivalente.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            DelArticuloEquivalente.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))

            If Not DelArticuloEquivalente.Execute Then
                Throw New Exception("El artículo no puede ser eliminado debido a que está relacionado o cuenta con transacciones enlazadas")
            End If

            Dim pTablaBorrarC As New TBitTablaBorrar(_Transaccion.Conexion)
            pTablaBorrarC.Col.Tabla_Nombre = "Articulo_Equivalente"
            pTablaBorrarC.Col.Consecutivo = _Cols.Consecutivo

            If Not pTablaBorrarC.Insert Then
                Throw New Exception(pTablaBorrarC.MSG_Error)
            End If

            _Bitacora.Add("Articulo_Equivalente", DelArticuloEquivalente.SQL, _Cols.Emp_Id)


            'Eliminar los articulos
            Dim DelArticulo As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            DelArticulo.Table = "Articulo"
            DelArticulo.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            DelArticulo.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))

            If Not DelArticulo.Execute Then
                Throw New Exception("El artículo no puede ser eliminado debido a que está relacionado o cuenta con transacciones enlazadas")
            End If

            Dim pTablaBorrarA As New TBitTablaBorrar(_Transaccion.Conexion)
            pTablaBorrarA.Col.Tabla_Nombre = "Articulo"
            pTablaBorrarA.Col.Consecutivo = _Cols.Consecutivo

            If Not pTablaBorrarA.Insert Then
                Throw New Exception(pTablaBorrarA.MSG_Error)
            End If

            _Bitacora.Add("Articulo", DelArticulo.SQL, _Cols.Emp_Id)


            'Eliminar los articulos sin familia
            Dim DelArticulos As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            DelArticulos.Table = "Articulo_Info"
            DelArticulos.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            DelArticulos.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))

            If Not DelArticulos.Execute Then
                Throw New Exception(DelArticulos.MSG_Error)
            End If

            _Bitacora.Add("Articulo_Info", DelArticulos.SQL, _Cols.Emp_Id)

            ' The deletes are committed before the audit log is saved, and the log is saved in a
            ' second transaction. If saving the log fails, only that second transaction rolls
            ' back, the deletions stay permanent, and the method still returns False.
            _Transaccion.Commit()
            _Transaccion.BeginTransaction()

            If Not _Bitacora.Guardar Then
                Throw New Exception(_Bitacora.MSG_Error)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function


    Public Function InsertarHijo() As Boolean
        ' Inserts a child item with Factor_Unitario forced to 1, then restores the caller's
        ' factor. For example, a factor of 12 is inserted as 1 and is back at 12 in _Cols before
        ' ActualizarFactor runs. Insert has already committed by the time the parent updates below
        ' run, and no transaction is opened here. A later failure therefore leaves the child row
        ' in place, and the Catch does not roll back. When Codigo_Padre is empty, the call is just
        ' Insert with factor 1 and returns True.
        Try
            Dim sFactor_Ori As Integer
            sFactor_Ori = _Cols.Factor_Unitario
            _Cols.Factor_Unitario = 1
            If (Insert()) Then
                'SE MODIFICA PARA LLEVAR EL FACTOR DEL ORIGINAL
                _Cols.Factor_Unitario = sFactor_Ori
                If (_Cols.Codigo_Padre <> "") Then
                    Dim sUpdate As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
                    sUpdate.Table = "Articulo"
                    ' The parent row, found by Emp_Id and Codigo_Padre, gets the new child's Id in
                    ' Articulo_Codigo_Hijo. This is done in both Articulo and Articulo_Info.
                    sUpdate.SetValue("Articulo_Codigo_Hijo", New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                    sUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                    sUpdate.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Codigo_Padre))

                    Dim sUpdateI As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
                    sUpdateI.Table = "Articulo_Info"
                    sUpdateI.SetValue("Articulo_Codigo_Hijo", New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                    sUpdateI.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                    sUpdateI.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Codigo_Padre))

                    ' And (not AndAlso) evaluates both sides, so the Articulo_Info update runs
                    ' even when the Articulo update fails. The reported error prefers the Articulo
                    ' message when it is non-empty and otherwise uses the Articulo_Info message.
                    If (sUpdate.Execute And sUpdateI.Execute) Then

                        If Not ActualizarFactor() Then
                            Throw New Exception(_MsgError)
                        End If

                        'Se Inserta la compatibilidad del articulo en consecutivos
                        'asociando el hijo a todas las bodegas de padres a la que pertenecen las sucursales que el articulo padre tenga

                        If Not AsociarArticuloHijoASucursalesBodegas() Then
                            Throw New Exception(_MsgError)
                        End If

                        If Not AsociarImpuestoAlHijo(_Cols.Codigo_Padre, _Cols.Articulo_Id) Then
                            Throw New Exception(_MsgError)
                        End If

                        'INSERTAR LOS PROVEEDORES DEL PADRE EN EL PROVEEDOR DEL HIJO
                        'EN CASO DE QUE NO EXISTAN
                        If AsociarProveedoresAlHijo() = False Then
                            Throw New Exception(_MsgError)
                        End If

                    Else
                        Throw New Exception(If(String.IsNullOrEmpty(sUpdate.MSG_Error), sUpdateI.MSG_Error, sUpdate.MSG_Error))
                    End If
                End If
            Else
                ' The factor is also restored on the failure path, so the caller's record ends
                ' with its original value whichever way Insert returns.
                _Cols.Factor_Unitario = sFactor_Ori
                Throw New Exception(_MsgError)
            End If
            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Modifica el Articulo
    ''' </summary>
    ''' <returns>Devuelve True si el Articulo fue modificado , y False si ocurrio un error</returns>
    ''' <remarks>
    ''' Fecha de Creación:     30/01/2014
    ''' </remarks>
    Public Overrides Function Modify() As Boolean
        ' Runs three steps in one transaction: ModificarEstado, then ModificarArticulo, then
        ' Modificar_Articulo_Menudeo_Precio_Depende_Padre. The first failure rolls back the
        ' others, and the method returns False with _MsgError set.
        Try
            _Transaccion.BeginTransaction()

            If Not ModificarEstado() Then
                Throw New Exception(_MsgError)
            End If

            'Se Modifica la Informacion en la Tabla Articulo
            If Not (ModificarArticulo()) Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Articulo_Menudeo_Precio_Depende_Padre() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Follows the same pattern as Modify but uses ModificarArticuloVariacion and has no price
    ''' step.
    ''' </summary>
    Public Function ModifyVariacion() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Not ModificarEstado() Then
                Throw New Exception(_MsgError)
            End If

            If Not ModificarArticuloVariacion() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the item's Articulo_Info row has a parent or child code that is not empty.
    ''' A failed query also returns False, so callers can tell the two cases apart only through
    ''' _MsgError.
    ''' </summary>
    Public Function AsignadoAMenudeo() As Boolean
        Try
            Dim sQuery As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            ' The query selects the constant 1 because only whether a row exists matters, not its
            ' columns.
            sQuery.Selected(New WELVAVEX.AccesoDatos.TValue(1))
            sQuery.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Info", "A", True))
            sQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
            sQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Articulo_Id))
            sQuery.WhereOR(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Codigo_Padre"), OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(""))
            sQuery.WhereOR(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Codigo_Hijo"), OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(""))

            If (sQuery.Open) Then
                If (sQuery.RowCount > 0) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(sQuery.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
