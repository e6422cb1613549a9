' Reads and writes members' delivery addresses in table Exp_Ubicacion through one class built on
' TManagerTable, whose query builders (TQuery, TInsert, TUpdate, TDelete) all run on the
' _Transaccion connection. The Col record is the shared state. Callers fill it before Insert,
' Modify, Remove, ListKey or the list methods, which take their keys and values from it, and
' ListKey refills it through Record_Load. Insert and Modify first reject a name the same member
' already uses. When the record is marked principal, they then clear that flag on the member's
' other addresses before writing. Failures come back as False or Nothing, and most paths also put
' the text in _MsgError and log it through Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.COMUNICACION
Imports WELVAVEX.PARAMETROS
Imports System.Io

Namespace WELVAVEX.PlanLealtad

#Region "Plan Lealtad - Ubicacion_PL"

#Region "Tablas - Ubicacion_PL"

    'Tabla Exp_Ubicacion
    Public Class TUbicacion_PL
        Inherits TManagerTable
#Region "Constructores - Ubicacion_PL"
        ''' <summary>
        ''' Hands the connection to TManagerTable. _Transaccion is not declared in this class, so it
        ''' comes from the base, and every query below runs on its Conexion.
        ''' </summary>
        Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub
#End Region

#Region "Propiedades - Ubicacion_PL"

        ''' <summary>
        ''' Current record. Insert, Modify and Remove write or match on its values, ListKey and the
        ''' list methods take their filters (Emp_id, Socio_Id, Ubicacion_Direccion_Id) from it, and
        ''' Record_Load overwrites it with a loaded row.
        ''' </summary>
        Private _Cols As New TRegUbicacion_PL
        ''' <summary>
        ''' Callers set the keys and values here before calling an operation. Insert also writes the
        ''' new Ubicacion_Id back into it, and ListKey replaces its contents.
        ''' </summary>
        Public Property Col() As TRegUbicacion_PL
            Get
                Return _Cols
            End Get
            Set(ByVal Value As TRegUbicacion_PL)
                _Cols = Value
            End Set
        End Property

#End Region

#Region "CRUD - Ubicacion_PL"

        Public Overrides Function Insert() As Boolean
            ' The steps run in a fixed order: the duplicate-name check, then clearing other
            ' principal addresses, then numbering, then the insert. Each step that fails returns
            ' False before the next one runs, so a rejected name leaves the member's existing
            ' principal flag untouched.
            Try

                'Definicion de variables
                ' Names are unique per member. The check matches only Ubicacion_Nombre and
                ' Socio_Id, so another member can use the same name. On a match the method returns
                ' False, puts the message in _MsgError and writes nothing.
                Dim vQuery1 As New TQuery(_Transaccion.Conexion)
                'Verificando los datos
                With vQuery1
                    .Selected(New TField("Ubicacion_Nombre"))
                    .From(New TFrom("Exp_Ubicacion"))
                    .Where(New TField("Ubicacion_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_Nombre))
                    .Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Socio_Id))
                    If .Open Then
                        If .RowCount > 0 Then
                            _MsgError = "El nombre de la dirección de entrega ingresada ya existe. Ingrese otro nombre."
                            Return False
                        End If
                    End If
                End With

                ' This runs only when the new address is principal, so an ordinary address leaves
                ' the member's current principal as it is. Remover_Ubicacion_Principal sets
                ' _MsgError itself, so its failure is simply passed on as False.
                If _Cols.Ubicacion_Principal = True Then
                    If Not Remover_Ubicacion_Principal() Then
                        Return False
                    End If

                End If

                'Grabando la ubicación
                Dim vCmd As New TInsert(_Transaccion.Conexion)

                vCmd.Table = "Exp_Ubicacion"

                'Obteniendo el último ID
                _Cols.Ubicacion_Id = CInt(GetNext_Identity())

                'Definiendo los parámetros (Campos)
                vCmd.Into("Emp_Id", New TValue(_Cols.Emp_id))
                vCmd.Into("Ubicacion_Localidad", New TValue(_Cols.Ubicacion_Localidad))
                vCmd.Into("Ubicacion_Nombre", New TValue(_Cols.Ubicacion_Nombre))
                vCmd.Into("Ubicacion_Num_Localidad", New TValue(_Cols.Ubicacion_Num_Localidad))
                vCmd.Into("Nivel1_Id", New TValue(_Cols.Nivel1_Id))
                vCmd.Into("Nivel2_Id", New TValue(_Cols.Nivel2_Id))
                vCmd.Into("Nivel3_Id", New TValue(_Cols.Nivel3_Id))
                vCmd.Into("Nivel4_Id", New TValue(_Cols.Nivel4_Id))
                vCmd.Into("Socio_Id", New TValue(_Cols.Socio_Id))
                ' This is the number just taken from GetNext_Identity. It was stored in _Cols, so
                ' after a True result the caller can read the assigned Ubicacion_Id from Col.
                vCmd.Into("Ubicacion_Id", New TValue(_Cols.Ubicacion_Id))
                vCmd.Into("Ubicacion_Compania", New TValue(_Cols.Ubicacion_Compania))
                vCmd.Into("Ubicacion_Barrio", New TValue(_Cols.Ubicacion_Barrio))
                vCmd.Into("Ubicacion_Lado", New TValue(_Cols.Ubicacion_Lado))
                vCmd.Into("Ubicacion_Senas", New TValue(_Cols.Ubicacion_Senas))
                vCmd.Into("Ubicacion_Observaciones", New TValue(_Cols.Ubicacion_Observaciones))
                vCmd.Into("Ubicacion_Codigo_Postal", New TValue(_Cols.Ubicacion_Codigo_Postal))
                vCmd.Into("Ubicacion_Principal", New TValue(_Cols.Ubicacion_Principal))
                vCmd.Into("Ubicacion_Telefono", New TValue(_Cols.Ubicacion_Telefono))

                ' Execute signals failure by returning False and filling MSG_Error. The text is
                ' both logged and copied to _MsgError, so the caller sees what was logged.
                If vCmd.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vCmd.MSG_Error, "Insert")
                    _MsgError = vCmd.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                ' Any exception ends here as False with its message, including the one
                ' GetNext_Identity throws when its MAX query cannot open.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        Public Overrides Function Modify() As Boolean
            ' Updates the row identified by Emp_Id and Ubicacion_Direccion_Id with the values in
            ' Col. Socio_Id and Ubicacion_Id are not in the SET list, so the address stays with
            ' its member and keeps its number.
            Try


                'Definicion de variables
                Dim vQuery1 As New TQuery(_Transaccion.Conexion)
                'Verificando los datos
                With vQuery1
                    .Selected(New TField("Ubicacion_Nombre"))
                    .From(New TFrom("Exp_Ubicacion"))
                    .Where(New TField("Ubicacion_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_Nombre))
                    .Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Socio_Id))
                    ' This excludes the row being edited, so saving an address under its own
                    ' unchanged name is not taken as a duplicate. Example: editing address 12,
                    ' named Casa, finds only row 12; this filter drops it, so RowCount is 0 and
                    ' the save goes on. If address 15 of the same member is also named Casa,
                    ' RowCount is 1 and the edit is rejected.
                    .Where(New TField("Ubicacion_Direccion_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Ubicacion_Direccion_Id))
                    If .Open Then
                        If .RowCount > 0 Then
                            _MsgError = "El nombre de la dirección de entrega ingresada ya existe. Ingrese otro nombre."
                            Return False
                        End If
                    End If
                End With

                ' The clearing covers all of the member's addresses, including this one. The
                ' update below then writes Col's Ubicacion_Principal, which is True, back to this
                ' row, so it ends as the member's principal address.
                If _Cols.Ubicacion_Principal = True Then
                    If Not Remover_Ubicacion_Principal() Then
                        Return False
                    End If
                End If

                'Modificando la ubicación
                Dim vCmd As New TUpdate(_Transaccion.Conexion)

                vCmd.Table = "Exp_Ubicacion"

                'Definiendo los parámetros (Campos)
                vCmd.SetValue("Ubicacion_Localidad", New TValue(_Cols.Ubicacion_Localidad))
                vCmd.SetValue("Ubicacion_Nombre", New TValue(_Cols.Ubicacion_Nombre))
                vCmd.SetValue("Ubicacion_Num_Localidad", New TValue(_Cols.Ubicacion_Num_Localidad))
                vCmd.SetValue("Nivel1_Id", New TValue(_Cols.Nivel1_Id))
                vCmd.SetValue("Nivel2_Id", New TValue(_Cols.Nivel2_Id))
                vCmd.SetValue("Nivel3_Id", New TValue(_Cols.Nivel3_Id))
                vCmd.SetValue("Nivel4_Id", New TValue(_Cols.Nivel4_Id))
                vCmd.SetValue("Ubicacion_Compania", New TValue(_Cols.Ubicacion_Compania))
                vCmd.SetValue("Ubicacion_Barrio", New TValue(_Cols.Ubicacion_Barrio))
                vCmd.SetValue("Ubicacion_Lado", New TValue(_Cols.Ubicacion_Lado))
                vCmd.SetValue("Ubicacion_Senas", New TValue(_Cols.Ubicacion_Senas))
                vCmd.SetValue("Ubicacion_Observaciones", New TValue(_Cols.Ubicacion_Observaciones))
                vCmd.SetValue("Ubicacion_Codigo_Postal", New TValue(_Cols.Ubicacion_Codigo_Postal))
                vCmd.SetValue("Ubicacion_Principal", New TValue(_Cols.Ubicacion_Principal))
                vCmd.SetValue("Ubicacion_Telefono", New TValue(_Cols.Ubicacion_Telefono))

                'Definiendo los criterios de búsqueda (Filtros)
                vCmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                ' Both keys must match. A Col whose Emp_id differs from the row's company changes
                ' no row.
                vCmd.Where(New TField("Ubicacion_Direccion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_Direccion_Id))

                If vCmd.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vCmd.MSG_Error, "Modify")
                    _MsgError = vCmd.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        Public Overrides Function Remove() As Boolean
            ' A row is deleted only when company, address id and member all match, so an address
            ' id given with another member's Socio_Id deletes nothing.
            Try

                Dim vCmd As New TDelete(_Transaccion.Conexion)

                vCmd.Table = "Exp_Ubicacion"


                'Definiendo las condiciones (Filtros)
                vCmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                vCmd.Where(New TField("Ubicacion_Direccion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_Direccion_Id))
                vCmd.Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Socio_Id))

                If vCmd.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vCmd.MSG_Error, "Remove")
                    _MsgError = vCmd.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        '''Clase factory List Key
        Public Overrides Function ListKey() As Boolean
            ' Loads one address by Emp_Id and Ubicacion_Direccion_Id into Col. Found: True, with
            ' _Eof False. Not found: False, _Eof True, the message "No hay datos" and a freshly
            ' initialized Col. A failed query returns False without touching _Eof, so callers can
            ' tell an empty result from an error by _Eof.
            Try
                'Definicion de variables
                '=================================================
                Dim vQuery As New TQuery(_Transaccion.Conexion)

                ' Record_Load looks each column up by name, so every column it reads has to be
                ' selected here. Adding a field to the mapping means adding it to this list too.
                vQuery.Selected(New TField("A", "Ubicacion_Direccion_Id"))
                vQuery.Selected(New TField("A", "Socio_Id"))
                vQuery.Selected(New TField("A", "Emp_Id"))
                vQuery.Selected(New TField("A", "Ubicacion_Id"))
                vQuery.Selected(New TField("A", "Ubicacion_Nombre"))
                vQuery.Selected(New TField("A", "Ubicacion_Compania"))
                vQuery.Selected(New TField("A", "Ubicacion_Localidad"))
                vQuery.Selected(New TField("A", "Ubicacion_Num_Localidad"))
                vQuery.Selected(New TField("A", "Nivel1_Id"))
                vQuery.Selected(New TField("A", "Nivel2_Id"))
                vQuery.Selected(New TField("A", "Nivel3_Id"))
                vQuery.Selected(New TField("A", "Nivel4_Id"))
                vQuery.Selected(New TField("A", "Ubicacion_Barrio"))
                vQuery.Selected(New TField("A", "Ubicacion_Lado"))
                vQuery.Selected(New TField("A", "Ubicacion_Senas"))
                vQuery.Selected(New TField("A", "Ubicacion_Observaciones"))
                vQuery.Selected(New TField("A", "Ubicacion_Codigo_Postal"))
                vQuery.Selected(New TField("A", "Ubicacion_Principal"))
                vQuery.Selected(New TField("A", "Ubicacion_Telefono"))

                vQuery.From(New TFrom("Exp_Ubicacion", "A"))

                vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                ' No Socio_Id filter is applied, so the address is found by company and id alone,
                ' whichever member Col names.
                vQuery.Where(New TField("A", "Ubicacion_Direccion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_Direccion_Id))

                If vQuery.Open Then
                    If vQuery.RowCount > 0 Then
                        _Eof = False
                        ' Record_Load reads row 0 of _Data.Tables(0). That is why Clear runs
                        ' before the new result is added and the record is loaded from it.
                        Clear()
                        _Data.Tables.Add(vQuery.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "ListKey")
                    _MsgError = vQuery.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
            ' Returns id and name pairs, aliased Id and Nombre, for the company in Param.Empresa,
            ' optionally narrowed by id or by name and sorted by name. Unlike ListKey it returns
            ' True even when nothing matches. _Eof carries the empty case, and Col is reset
            ' because no single record is current afterwards.
            Try

                Dim vQuery As New TQuery(_Transaccion.Conexion)

                vQuery.Selected(New TField("A", "Ubicacion_Id", "Id"))
                vQuery.Selected(New TField("A", "Ubicacion_Nombre", "Nombre"))

                vQuery.From(New TFrom("Ubicacion", "A"))

                'Condiciones del estado
                vQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                'Condiciones de búsqueda (filtros)
                If Param.TipoFiltro = TParam.Id Then
                    ' Any TipoFiltro other than Id or Nombre adds no condition, so every address
                    ' of the company is listed.
                    vQuery.Where(New TField("Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then 'Construyendo el nombre
                    ' Name search uses the Parecido operator with a TConjunto instead of Igual, so
                    ' Param.Nombre does not have to equal the stored name exactly.
                    vQuery.Where(New TField("Ubicacion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                'Agrupamientos y Ordenamientos
                vQuery.OrdenBy(New TField("A", "Ubicacion_Nombre"), TipoOrden.Ascendente)

                'Ejecutando la consulta
                If vQuery.Open Then
                    ' A RowCount of 0 still counts as success. For example, three matches give
                    ' _Eof False, and none gives _Eof True with an empty table in _Data.
                    _Eof = (vQuery.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(vQuery.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "List")
                    _MsgError = vQuery.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

#End Region

#Region "Complementarios - Ubicacion_PL"


        Public Function Lista() As List(Of TRegUbicacion_PL)
            ' Returns every address of the company in Col.Emp_id, sorted by name, as new records
            ' separate from Col. No rows gives an empty list, while a failed query or an exception
            ' gives Nothing, so callers must check for Nothing before iterating.
            Try


                'Definiendo las variables
                '=================================================
                Dim vLista As New List(Of TRegUbicacion_PL)

                Dim vQuery As New TQuery(_Transaccion.Conexion)

                vQuery.Selected(New TField("A", "Ubicacion_Direccion_Id"))
                vQuery.Selected(New TField("A", "Socio_Id"))
                vQuery.Selected(New TField("A", "Emp_Id"))
                vQuery.Selected(New TField("A", "Ubicacion_Id"))
                vQuery.Selected(New TField("A", "Ubicacion_Nombre"))
                vQuery.Selected(New TField("A", "Ubicacion_Compania"))
                vQuery.Selected(New TField("A", "Ubicacion_Localidad"))
                vQuery.Selected(New TField("A", "Ubicacion_Num_Localidad"))
                vQuery.Selected(New TField("A", "Nivel1_Id"))
                vQuery.Selected(New TField("A", "Nivel2_Id"))
                vQuery.Selected(New TField("A", "Nivel3_Id"))
                vQuery.Selected(New TField("A", "Nivel4_Id"))
                vQuery.Selected(New TField("A", "Ubicacion_Barrio"))
                vQuery.Selected(New TField("A", "Ubicacion_Lado"))
                vQuery.Selected(New TField("A", "Ubicacion_Senas"))
                vQuery.Selected(New TField("A", "Ubicacion_Observaciones"))
                vQuery.Selected(New TField("A", "Ubicacion_Codigo_Postal"))
                vQuery.Selected(New TField("A", "Ubicacion_Principal"))
                vQuery.Selected(New TField("A", "Ubicacion_Telefono"))

                vQuery.From(New TFrom("Exp_Ubicacion", "A"))

                ' Only the company filter applies here, so addresses of all members come back.
                ' Socio_Id is read with a 0 default when NULL, the same default Record_Load uses.
                vQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))


                vQuery.OrdenBy(New TField("A", "Ubicacion_Nombre"), TipoOrden.Ascendente)

                If vQuery.Open Then
                    ' Each row becomes its own TRegUbicacion_PL. NULL text columns become empty
                    ' strings and a NULL Ubicacion_Principal becomes False, while the ids, the
                    ' Nivel columns and Ubicacion_Barrio are taken as stored.
                    For Each vRow As DataRow In vQuery.Data.Rows
                        Dim vReg As New TRegUbicacion_PL
                        vReg.Ubicacion_Direccion_Id = vRow.Item("Ubicacion_Direccion_Id")
                        ' IIf evaluates both branches before it chooses one. That causes no harm
                        ' here, because reading a column has no side effect.
                        vReg.Socio_Id = IIf(Not IsDBNull(vRow.Item("Socio_Id")), vRow.Item("Socio_Id"), 0)
                        vReg.Emp_id = vRow.Item("Emp_Id")
                        vReg.Ubicacion_Id = vRow.Item("Ubicacion_Id")
                        vReg.Ubicacion_Nombre = IIf(Not IsDBNull(vRow.Item("Ubicacion_Nombre")), vRow.Item("Ubicacion_Nombre"), "")
                        vReg.Ubicacion_Compania = IIf(Not IsDBNull(vRow.Item("Ubicacion_Compania")), vRow.Item("Ubicacion_Compania"), "")
                        vReg.Ubicacion_Localidad = IIf(Not IsDBNull(vRow.Item("Ubicacion_Localidad")), vRow.Item("Ubicacion_Localidad"), "")
                        vReg.Ubicacion_Num_Localidad = IIf(Not IsDBNull(vRow.Item("Ubicacion_Num_Localidad")), vRow.Item("Ubicacion_Num_Localidad"), "")
                        vReg.Nivel1_Id = vRow.Item("Nivel1_Id")
                        vReg.Nivel2_Id = vRow.Item("Nivel2_Id")
                        vReg.Nivel3_Id = vRow.Item("Nivel3_Id")
                        vReg.Nivel4_Id = vRow.Item("Nivel4_Id")
                        vReg.Ubicacion_Barrio = vRow.Item("Ubicacion_Barrio")
                        vReg.Ubicacion_Lado = IIf(Not IsDBNull(vRow.Item("Ubicacion_Lado")), vRow.Item("Ubicacion_Lado"), "")
                        vReg.Ubicacion_Senas = IIf(Not IsDBNull(vRow.Item("Ubicacion_Senas")), vRow.Item("Ubicacion_Senas"), "")
                        vReg.Ubicacion_Observaciones = IIf(Not IsDBNull(vRow.Item("Ubicacion_Observaciones")), vRow.Item("Ubicacion_Observaciones"), "")
                        vReg.Ubicacion_Codigo_Postal = IIf(Not IsDBNull(vRow.Item("Ubicacion_Codigo_Postal")), vRow.Item("Ubicacion_Codigo_Postal"), "")
                        vReg.Ubicacion_Principal = IIf(Not IsDBNull(vRow.Item("Ubicacion_Principal")), vRow.Item("Ubicacion_Principal"), False)
                        vReg.Ubicacion_Telefono = IIf(Not IsDBNull(vRow.Item("Ubicacion_Telefono")), vRow.Item("Ubicacion_Telefono"), "")

                        vLista.Add(vReg)
                    Next
                Else
                    ' Failures are logged under the tag "List", the same tag List and
                    ' Lista_Por_Socio use.
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "List")
                    _MsgError = vQuery.MSG_Error
                    Return Nothing
                End If

                Return vLista
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
        End Function

        Public Function Lista_Por_Socio() As List(Of TRegUbicacion_PL)
            ' Builds the same mapping as Lista but narrows it to one member of the company through
            ' Col.Socio_Id, still sorted by name. No rows gives an empty list, and a failure gives
            ' Nothing.
            Try


                'Definiendo las variables
                '=================================================
                Dim vLista As New List(Of TRegUbicacion_PL)

                Dim vQuery As New TQuery(_Transaccion.Conexion)

                vQuery.Selected(New TField("A", "Ubicacion_Direccion_Id"))
                vQuery.Selected(New TField("A", "Socio_Id"))
                vQuery.Selected(New TField("A", "Emp_Id"))
                vQuery.Selected(New TField("A", "Ubicacion_Id"))
                vQuery.Selected(New TField("A", "Ubicacion_Nombre"))
                vQuery.Selected(New TField("A", "Ubicacion_Compania"))
                vQuery.Selected(New TField("A", "Ubicacion_Localidad"))
                vQuery.Selected(New TField("A", "Ubicacion_Num_Localidad"))
                vQuery.Selected(New TField("A", "Nivel1_Id"))
                vQuery.Selected(New TField("A", "Nivel2_Id"))
                vQuery.Selected(New TField("A", "Nivel3_Id"))
                vQuery.Selected(New TField("A", "Nivel4_Id"))
                vQuery.Selected(New TField("A", "Ubicacion_Barrio"))
                vQuery.Selected(New TField("A", "Ubicacion_Lado"))
                vQuery.Selected(New TField("A", "Ubicacion_Senas"))
                vQuery.Selected(New TField("A", "Ubicacion_Observaciones"))
                vQuery.Selected(New TField("A", "Ubicacion_Codigo_Postal"))
                vQuery.Selected(New TField("A", "Ubicacion_Principal"))
                vQuery.Selected(New TField("A", "Ubicacion_Telefono"))

                vQuery.From(New TFrom("Exp_Ubicacion", "A"))

                vQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                vQuery.Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Socio_Id))


                vQuery.OrdenBy(New TField("A", "Ubicacion_Nombre"), TipoOrden.Ascendente)

                If vQuery.Open Then
                    For Each vRow As DataRow In vQuery.Data.Rows
                        Dim vReg As New TRegUbicacion_PL
                        vReg.Ubicacion_Direccion_Id = vRow.Item("Ubicacion_Direccion_Id")
                        ' Socio_Id needs no NULL guard here. The filter Socio_Id = Col.Socio_Id
                        ' cannot match a NULL column under SQL equality, so every returned row has
                        ' a value.
                        vReg.Socio_Id = vRow.Item("Socio_Id")
                        vReg.Emp_id = vRow.Item("Emp_Id")
                        vReg.Ubicacion_Id = vRow.Item("Ubicacion_Id")
                        vReg.Ubicacion_Nombre = IIf(Not IsDBNull(vRow.Item("Ubicacion_Nombre")), vRow.Item("Ubicacion_Nombre"), "")
                        vReg.Ubicacion_Compania = IIf(Not IsDBNull(vRow.Item("Ubicacion_Compania")), vRow.Item("Ubicacion_Compania"), "")
                        vReg.Ubicacion_Localidad = IIf(Not IsDBNull(vRow.Item("Ubicacion_Localidad")), vRow.Item("Ubicacion_Localidad"), "")
                        vReg.Ubicacion_Num_Localidad = IIf(Not IsDBNull(vRow.Item("Ubicacion_Num_Localidad")), vRow.Item("Ubicacion_Num_Localidad"), "")
                        vReg.Nivel1_Id = vRow.Item("Nivel1_Id")
                        vReg.Nivel2_Id = vRow.Item("Nivel2_Id")
                        vReg.Nivel3_Id = vRow.Item("Nivel3_Id")
                        vReg.Nivel4_Id = vRow.Item("Nivel4_Id")
                        vReg.Ubicacion_Barrio = vRow.Item("Ubicacion_Barrio")
                        vReg.Ubicacion_Lado = IIf(Not IsDBNull(vRow.Item("Ubicacion_Lado")), vRow.Item("Ubicacion_Lado"), "")
                        vReg.Ubicacion_Senas = IIf(Not IsDBNull(vRow.Item("Ubicacion_Senas")), vRow.Item("Ubicacion_Senas"), "")
                        vReg.Ubicacion_Observaciones = IIf(Not IsDBNull(vRow.Item("Ubicacion_Observaciones")), vRow.Item("Ubicacion_Observaciones"), "")
                        vReg.Ubicacion_Codigo_Postal = IIf(Not IsDBNull(vRow.Item("Ubicacion_Codigo_Postal")), vRow.Item("Ubicacion_Codigo_Postal"), "")
                        vReg.Ubicacion_Principal = IIf(Not IsDBNull(vRow.Item("Ubicacion_Principal")), vRow.Item("Ubicacion_Principal"), False)
                        vReg.Ubicacion_Telefono = IIf(Not IsDBNull(vRow.Item("Ubicacion_Telefono")), vRow.Item("Ubicacion_Telefono"), "")

                        vLista.Add(vReg)
                    Next
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "List")
                    _MsgError = vQuery.MSG_Error
                    Return Nothing
                End If

                Return vLista
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
        End Function

        ' Remover La Ubicación de Principal
        Public Function Remover_Ubicacion_Principal() As Boolean
            ' Sets Ubicacion_Principal to 0 on every address of the member in Col within its
            ' company, and leaves it to the caller to mark the chosen one afterwards. Unlike the
            ' CRUD methods, it only fills _MsgError and does not log through Save_Msg.
            Try
                Dim vCmd As New TUpdate(_Transaccion.Conexion())
                vCmd.Table = "Exp_Ubicacion"

                ' The flag is cleared with the number 0. Insert and Modify write Col's Boolean
                ' into the same column.
                vCmd.SetValue("Ubicacion_Principal", New TValue(0))

                'Definiendo las condiciones (Filtros)
                vCmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                vCmd.Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Socio_Id))

                If Not vCmd.Execute Then
                    _MsgError = vCmd.MSG_Error
                    Return False
                End If

                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ' Trae los nombres de los niveles desde la tabla de ubicación para poder mostrar el árbol
        Public Function Nombres_Niveles_Ubicacion(pEmp_Id As Integer, pNivel1_Id As Integer, pNivel2_Id As Integer, pNivel3_Id As Integer, pNivel4_Id As Integer) As List(Of String)
            ' Looks up the display names along the four-level hierarchy, returned as a list in the
            ' order Nivel1, Nivel2, Nivel3, Nivel4. For example, ids 1, 2, 5 and 7 give the names
            ' of level-1 row 1, its level-2 child 2, that child's level-3 row 5 and its level-4
            ' row 7. It returns Nothing when no row matches, when the query fails or on an
            ' exception, and sets no _MsgError in any of these cases.
            Try

                ' Define los Joins
                Dim vJoin1 As New TJoin(TTipoJoin.Inner, "Nivel2", "B")
                ' The company and the level-1 id are fixed on A through this first join's
                ' conditions. The later joins carry them down by equating their own Emp_Id and
                ' Nivel1_id columns with A's.
                vJoin1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                vJoin1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                vJoin1.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_id"))
                vJoin1.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(pNivel1_Id))
                vJoin1.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(pNivel2_Id))

                ' Nivel3 is tied to both A and B, so a level-3 id that exists only under a
                ' different parent does not produce a row.
                Dim vJoin2 As New TJoin(TTipoJoin.Inner, "Nivel3", "C")
                vJoin2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                vJoin2.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_id"))
                vJoin2.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_id"))
                vJoin2.Where(New TField("C", "Nivel3_id"), OperadoresFiltros.Igual, New TValue(pNivel3_Id))

                ' Nivel4 is chained to all three earlier levels in the same way, so the four ids
                ' must form one unbroken path.
                Dim vJoin3 As New TJoin(TTipoJoin.Inner, "Nivel4", "D")
                vJoin3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                vJoin3.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_id"))
                vJoin3.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_id"))
                vJoin3.Where(New TField("C", "Nivel3_id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_id"))
                vJoin3.Where(New TField("D", "Nivel4_id"), OperadoresFiltros.Igual, New TValue(pNivel4_Id))

                Dim vQuery As New TQuery(_Transaccion.Conexion)

                Dim vLstNombres As New List(Of String)

                With vQuery
                    .Selected(New TField("A", "Nivel1_Nombre"))
                    .Selected(New TField("B", "Nivel2_Nombre"))
                    .Selected(New TField("C", "Nivel3_Nombre"))
                    .Selected(New TField("D", "Nivel4_Nombre"))
                    .From(New TFrom("Nivel1", "A"))
                    .From(vJoin1)
                    .From(vJoin2)
                    .From(vJoin3)

                    If .Open Then
                        ' Only the first row is read. If any id does not exist under its parent,
                        ' the inner joins drop the row and the method returns Nothing rather than
                        ' a partial list.
                        If .RowCount > 0 Then
                            vLstNombres.Add(.Data.Rows(0).Item("Nivel1_Nombre"))
                            vLstNombres.Add(.Data.Rows(0).Item("Nivel2_Nombre"))
                            vLstNombres.Add(.Data.Rows(0).Item("Nivel3_Nombre"))
                            vLstNombres.Add(.Data.Rows(0).Item("Nivel4_Nombre"))
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If


                End With

                Return vLstNombres

            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Protected Overrides Sub Record_Load()
            ' Copies row 0 of the first table in _Data into Col, after resetting Col with
            ' Initialize. ListKey calls it only once a non-empty result has been added.
            _Cols.Initialize()
            With _Data.Tables(0).Rows(0)
                _Cols.Ubicacion_Direccion_Id = .Item("Ubicacion_Direccion_Id")
                _Cols.Emp_id = .Item("Emp_Id")
                _Cols.Ubicacion_Id = .Item("Ubicacion_Id")
                _Cols.Ubicacion_Localidad = IIf(Not IsDBNull(.Item("Ubicacion_Localidad")), .Item("Ubicacion_Localidad"), "")
                _Cols.Ubicacion_Num_Localidad = IIf(Not IsDBNull(.Item("Ubicacion_Num_Localidad")), .Item("Ubicacion_Num_Localidad"), "")
                _Cols.Nivel1_Id = .Item("Nivel1_Id")
                _Cols.Nivel2_Id = .Item("Nivel2_Id")
                _Cols.Nivel3_Id = .Item("Nivel3_Id")
                _Cols.Nivel4_Id = .Item("Nivel4_Id")
                _Cols.Ubicacion_Barrio = .Item("Ubicacion_Barrio")
                _Cols.Ubicacion_Lado = IIf(Not IsDBNull(.Item("Ubicacion_Lado")), .Item("Ubicacion_Lado"), "")
                _Cols.Ubicacion_Senas = IIf(Not IsDBNull(.Item("Ubicacion_Senas")), .Item("Ubicacion_Senas"), "")
                _Cols.Ubicacion_Observaciones = IIf(Not IsDBNull(.Item("Ubicacion_Observaciones")), .Item("Ubicacion_Observaciones"), "")
                ' Socio_Id defaults to 0 when NULL. Text fields default to an empty string and
                ' Ubicacion_Principal to False, matching the list methods.
                _Cols.Socio_Id = IIf(Not IsDBNull(.Item("Socio_Id")), .Item("Socio_Id"), 0)
                _Cols.Ubicacion_Nombre = IIf(Not IsDBNull(.Item("Ubicacion_Nombre")), .Item("Ubicacion_Nombre"), "")
                _Cols.Ubicacion_Compania = IIf(Not IsDBNull(.Item("Ubicacion_Compania")), .Item("Ubicacion_Compania"), "")
                _Cols.Ubicacion_Codigo_Postal = IIf(Not IsDBNull(.Item("Ubicacion_Codigo_Postal")), .Item("Ubicacion_Codigo_Postal"), "")
                _Cols.Ubicacion_Principal = IIf(Not IsDBNull(.Item("Ubicacion_Principal")), .Item("Ubicacion_Principal"), False)
                _Cols.Ubicacion_Telefono = IIf(Not IsDBNull(.Item("Ubicacion_Telefono")), .Item("Ubicacion_Telefono"), "")
            End With
        End Sub

        ''' <summary>
        ''' Ubicacion_Id is numbered per company: the highest value for Emp_Id plus one. If the
        ''' largest is 41, the new address gets 42. A company with no addresses makes MAX return
        ''' NULL, so numbering starts at 1. A query that fails to open throws with its error.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Dim vQuery As New TQuery(_Transaccion.Conexion)

            'Agregando las columnas solicitadas
            vQuery.Selected(New TMax(New TField("A", "Ubicacion_Id"), "Maximo"))
            vQuery.From(New TFrom("Exp_Ubicacion", "A"))
            ' The maximum is taken over the whole company, not the member, so the numbers run
            ' across all members of that company.
            vQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

            If vQuery.Open Then
                ' An aggregate with no GROUP BY returns one row even when no address matches, so
                ' Rows(0) can be read without checking the row count.
                If IsDBNull(vQuery.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    ' Maximo is the alias given to TMax above, so the value is read under that
                    ' name.
                    Return vQuery.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(vQuery.MSG_Error)
            End If
        End Function

#End Region

    End Class

#End Region

#End Region

End Namespace
