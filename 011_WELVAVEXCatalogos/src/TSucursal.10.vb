' Reads and maintains branch (Sucursal) data for the shared TManagerTable base, using its
' _Transaccion, _Data, _Cols, _Eof and _MsgError state. Each query method builds a TQuery on the
' transaction's connection. When the query opens, the method puts the result table into _Data.
' When it fails, it logs through Save_Msg, stores the text in _MsgError and returns False instead
' of raising. Several queries take their keys from _Cols.Emp_Id and _Cols.Suc_Id, so the caller
' must set those first. The listing methods call _Cols.Initialize after loading. The two write
' methods chain helper calls inside one BeginTransaction/Commit pair and roll back on any
' exception.
Imports System.Data, System.Data.SqlClient

Imports WELVAVEX.MENSAJES.Metodos
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Catalogos.Historico
Imports WELVAVEX.Torverix.Mensajeria.TMensajes

Partial Public Class TSucursal
    Inherits TManagerTable

#Region "Consultas"

    ''' <summary>
    ''' Lists the branches of company Param.Empresa that user Param.Id is linked to in
    ''' Seg_Sucursal_x_Usuario, together with each branch's chain. Tables are joined by
    ''' field-to-field Where conditions rather than explicit joins. Rows are sorted by company name,
    ''' then chain name, then branch name.
    ''' </summary>
    Public Function ObtenerSucursalesXCadena(ByVal Param As ParamFilter) As Boolean

        Dim Qry As New TQuery(_Transaccion.Conexion)

        Try

            With Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Emp_Nombre"))
                .Selected(New TField("B", "Cadena_Id"))
                .Selected(New TField("B", "Cadena_Nombre"))
                .Selected(New TField("C", "Suc_Id"))
                .Selected(New TField("C", "Suc_Nombre"))
                .Selected(New TField("C", "Suc_CEDI"))

                .From(New TFrom("Empresa", "A", True))
                .From(New TFrom("Cadena", "B", True))
                .From(New TFrom("Sucursal", "C", True))
                .From(New TFrom("Seg_Sucursal_x_Usuario", "D", True))

                ' Param.Empresa and Param.Id are the only outside inputs. Every other condition
                ' links the four aliases to each other.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("D", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                ' Requiring ids greater than zero drops chain and branch rows whose id is zero or
                ' negative, even when they belong to the company.
                .Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))

                'Filtros de usuario
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                ' The user-assignment table is matched on both company and branch. Leaving out
                ' either condition would pair each of the user's assignments with unrelated
                ' branches and multiply the rows.
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

                .OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
                .OrdenBy(New TField("B", "Cadena_Nombre"), TipoOrden.Ascendente)
                .OrdenBy(New TField("C", "Suc_Nombre"), TipoOrden.Ascendente)

                If .Open() Then

                    ' _Eof is taken from the query before Clear runs. An empty result still
                    ' returns True, so callers detect "no rows" through _Eof, not through the
                    ' return value.
                    _Eof = .RowCount <= 0
                    Me.Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = ""

                    _Cols.Initialize()

                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "ObtenerSucursalxCadena")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            ' Exceptions thrown while building or opening the query end here. They are logged with
            ' the exception's Source rather than the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Does the same user-filtered listing as the chain version, but walks a three-level hierarchy
    ''' Nivel1 &gt; Nivel2 &gt; Nivel3 &gt; Sucursal. Rows are sorted by company and then by each
    ''' level's name down to the branch name.
    ''' </summary>
    Public Function ObtenerSucursalesXNivel(ByVal Param As ParamFilter) As Boolean

        Dim Qry As New TQuery(_Transaccion.Conexion)

        Try

            With Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Emp_Nombre"))
                .Selected(New TField("B", "Nivel1_Id"))
                .Selected(New TField("B", "Nivel1_Nombre"))
                .Selected(New TField("C", "Nivel2_Id"))
                .Selected(New TField("C", "Nivel2_Nombre"))
                .Selected(New TField("D", "Nivel3_Id"))
                .Selected(New TField("D", "Nivel3_Nombre"))
                .Selected(New TField("E", "Suc_Id"))
                .Selected(New TField("E", "Suc_Nombre"))
                .Selected(New TField("E", "Suc_CEDI"))

                .From(New TFrom("Empresa", "A", True))
                .From(New TFrom("Nivel1", "B", True))
                .From(New TFrom("Nivel2", "C", True))
                .From(New TFrom("Nivel3", "D", True))
                .From(New TFrom("Sucursal", "E", True))
                .From(New TFrom("Seg_Sucursal_x_Usuario", "F", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                ' Each level is keyed by company plus all of its ancestor ids. A Nivel2 row
                ' therefore matches only under the Nivel1 with the same Emp_Id and Nivel1_Id.
                .Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
                .Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
                .Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
                .Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))

                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
                .Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
                ' A branch must carry the full path of level ids. For example, a branch with
                ' Nivel1_Id=2, Nivel2_Id=5, Nivel3_Id=1 appears only if a Nivel3 row (Emp_Id, 2,
                ' 5, 1) exists with Nivel3_Id > 0.
                .Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

                'Filtros de usuario
                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

                .OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
                .OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
                .OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
                .OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
                .OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

                If .Open() Then

                    _Eof = .RowCount <= 0
                    Me.Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = ""

                    _Cols.Initialize()

                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "ObtenerSucursalesXNivel")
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
#End Region

    ''' <summary>
    ''' Lists the CEDIs linked to the branch given by _Cols.Emp_Id and _Cols.Suc_Id. Sucursal_x_Cedi
    ''' stores each CEDI as Cedi_Id, and its name is looked up as a Sucursal row whose Suc_Id equals
    ''' that Cedi_Id. Output columns are renamed Id and Nombre.
    ''' </summary>
    Public Function Obtener_Cedis_X_Sucursal() As Boolean
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Try
            With Qry
                .Selected(New TField("A", "Cedi_Id", "Id"))
                .Selected(New TField("B", "Suc_Nombre", "Nombre"))

                .From(New TFrom("Sucursal_x_Cedi", "A", True))
                .From(New TFrom("Sucursal", "B", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))

                ' Unlike the listing methods, this does not reset _Cols. The table replaces
                ' whatever _Data already holds.
                If .Open Then
                    ' When no rows come back, _Data and _Eof are left as they were, the method
                    ' returns False, and nothing is logged. A missing CEDI is therefore reported
                    ' only through _MsgError.
                    If .RowCount > 0 Then
                        Clear()
                        _Data.Tables.Add(.Data)
                        Return True
                    Else
                        _MsgError = "No hay CEDIS asociados"
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "Obtener_Cedis_X_Sucursal")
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
    ''' Copies data from warehouse pBodegaOrigen_Id into branch pSucDestino_Id. pCopiarEn below 2
    ''' (negatives included) is passed straight to Copiar_Datos. Any value of 2 or more first
    ''' inserts a new warehouse from pRegBodega and copies into it in mode 1. In that case
    ''' pBodegaDestino_Id is not used, and pRegBodega is used only there.
    ''' </summary>
    Public Function Copiar_Informacion(ByVal pCopiarEn As Integer, ByVal pBodegaOrigen_Id As Integer, ByVal pSucDestino_Id As Integer, ByVal pBodegaDestino_Id As Integer, ByVal pRegBodega As TRegBodega) As Boolean
        '          pCopiarEn = 0; no crear bodegas, copiara la información a las bodegas especificadas
        '          pCopiarEn = 1; esta a punto de crear una nueva bodega a copiar informacion
        Dim bResult As Boolean
        Dim vBod As TBodega

        Try
            ' One transaction covers the optional warehouse insert and the copy. If the copy
            ' fails, the rollback also undoes the new warehouse.
            _Transaccion.BeginTransaction()

            If pCopiarEn < 2 Then
                bResult = Copiar_Datos(pCopiarEn, pBodegaOrigen_Id, pSucDestino_Id, pBodegaDestino_Id)
                ' Copiar_Datos reports failure through its return value and _MsgError. Throwing
                ' turns that into the single catch path that rolls back.
                If Not bResult Then Throw New Exception(_MsgError)
            Else
                ' The warehouse object is built on the same connection the transaction was begun
                ' on.
                vBod = New TBodega(_Transaccion.Conexion)
                vBod.Col = pRegBodega
                bResult = vBod.Insert
                If Not bResult Then Throw New Exception(vBod.MSG_Error)
                ' The destination id is read back from vBod.Col after Insert, so the copy targets
                ' the warehouse just created.
                bResult = Copiar_Datos(1, pBodegaOrigen_Id, pSucDestino_Id, vBod.Col.Bodega_Id)
                If Not bResult Then Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Here RollBack runs after logging. Guardar_Relacion_Cadena_Proveedor rolls back
            ' before logging.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists every branch of company _Cols.Emp_Id except _Cols.Suc_Id, as Id/Nombre sorted by name.
    ''' For example, with branches 1, 2, 3 and current Suc_Id 2, only 1 and 3 are returned.
    ''' </summary>
    Public Function Lista_Suc_Excluyendo_Actual() As Boolean
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Try
            With Qry
                .Selected(New TField("A", "Suc_Id", "Id"))
                .Selected(New TField("A", "Suc_Nombre", "Nombre"))

                .From(New TFrom("Sucursal", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Suc_Id))

                .OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

                If .Open Then

                    _Eof = .RowCount <= 0
                    Me.Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = ""

                    ' After this, _Cols is re-initialized. Set the company and branch keys again
                    ' before calling a method that reads them.
                    _Cols.Initialize()

                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Lista_Suc_Excluyendo_Actual")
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
    ''' Lists the chain/provider pairs recorded for one CEDI in Proveedor_Cedi_x_Cadena, with no
    ''' sort order. It returns the raw Cadena_Id and Prov_Id plus display columns Cadena and
    ''' Proveedor, each built by TConcat from an id and a name with " - " as separator.
    ''' </summary>
    Public Function Lista_Relacion_Cadena_Proveedor_CEDI() As Boolean
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Try
            With Qry
                .Selected(New TField("A", "Cadena_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TConcat("C", "Cadena_Id", "C", "Cadena_Nombre", "Cadena", " - "))
                .Selected(New TConcat("P", "Prov_Id", "P", "Prov_Nombre", "Proveedor", " - "))


                .From(New TFrom("Proveedor_Cedi_x_Cadena", "A", True))
                .From(New TFrom("Cadena", "C", True))
                .From(New TFrom("Proveedor", "P", True))


                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' The current branch id in _Cols.Suc_Id is used as the Cedi_Id, so _Cols must hold
                ' the CEDI's branch.
                .Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TField("A", "Cadena_Id"))
                .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                ' Chain and provider are both matched within the same company as the relation row.
                ' A relation whose chain or provider row is missing is left out.
                .Where(New TField("P", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))


                If .Open Then

                    _Eof = .RowCount <= 0
                    Me.Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = ""

                    _Cols.Initialize()

                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Lista_Suc_Excluyendo_Actual")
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
    ''' Replaces the current chain/provider relations with new ones by deleting first and then
    ''' adding, inside one transaction. Both helpers report failure through _MsgError, which is
    ''' rethrown so the catch can roll back.
    ''' </summary>
    Public Function Guardar_Relacion_Cadena_Proveedor() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Not Borrar_Relacion_Actual() Then
                Throw New Exception(_MsgError)
            End If

            ' If adding fails after the delete succeeded, the rollback restores the deleted
            ' relations. The delete is never committed on its own.
            If Not Agregar_Nueva_Relacion() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


End Class
