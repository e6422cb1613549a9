' Reads and writes import cost calculations and the tariff rates they use, moving data between the
' database and DataTables held in _Data. ListKey loads one calculation into tables named
' Encabezado and Detalle. A caller edits those rows, and Insert or Modify writes both back in one
' transaction. Autorizar runs Modify and then a stored procedure. Scaneo and ConsultarNauca load
' an order line and a tariff into ColsOrdenExtDet and ColsNauca, and ModificarValoresNauca writes
' a Nauca table back. The methods share the key in Col, the tables in _Data and the message in
' _MsgError, so set the key or load the tables before each call.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad

''' <summary>
''' Data access for import cost calculations. The header lives in Calculo_Encabezado and its lines
''' in Calculo_Detalle, both keyed by Emp_Id, Suc_Id and Calculo_Id. Inserts and updates take their
''' values from the Encabezado and Detalle tables in Data, while deletes and queries take the key
''' from Col. Most methods return False on failure and leave the reason in the error message instead
''' of throwing.
''' </summary>
Public Class TOrdenCalculo
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the calculation key and header values. Every query and delete here filters on its
    ''' Emp_Id, Suc_Id and Calculo_Id. Insert, Modify and Autorizar overwrite those fields from the
    ''' Encabezado row, so after such a call Col shows the last key used, not necessarily what the
    ''' caller set.
    ''' </summary>
    Private _Cols As New TRegCalculo 'Col padre Encabezado.
    ''' <summary>
    ''' Scratch record for one calculation line. Scaneo reads Articulo_id from it and writes the
    ''' equivalent code back, and ConsultarNauca reads Nauca_Id from it. No method in this class
    ''' writes it to the database.
    ''' </summary>
    Private _ColsDetalle As New TRegCalculoDetalle
    ''' <summary>
    ''' Receives the order line found by Scaneo. LlenarArtCalculoImportacion fills it from the first
    ''' row of the scan result.
    ''' </summary>
    Private _ColsExtOrdenDet As New TRegOrdenExteriorDetalle
    ''' <summary>
    ''' Receives the tariff loaded by ConsultarNauca. Modificar_Nauca also reuses it to hold each
    ''' row's Emp_Id and Nauca_Id while it builds that row's update, so after ModificarValoresNauca
    ''' it holds the key of the last row written.
    ''' </summary>
    Private _ColsNauca As New TRegNauca

    ''' <summary>
    ''' The connection is handed to TManagerTable. Every statement in this class is built on
    ''' Me._Transaccion.Conexion, which is inherited rather than declared here.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Callers set the key fields here before ListKey, List, Remove, Imprimir and ListXFechas.
    ''' After a successful Insert, Calculo_Id holds the Id just assigned. After List or ListXFechas
    ''' the record has been initialized again.
    ''' </summary>
    Public Property Col() As TRegCalculo
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegCalculo)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Callers set Articulo_id before Scaneo and Nauca_Id before ConsultarNauca. The scan replaces
    ''' Articulo_id with its equivalent code.
    ''' </summary>
    Public Property ColsDetalle() As TRegCalculoDetalle
        Get
            Return Me._ColsDetalle
        End Get
        Set(ByVal value As TRegCalculoDetalle)
            Me._ColsDetalle = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the matched order line after Scaneo returns True. When the scan finds nothing, it
    ''' keeps its previous values.
    ''' </summary>
    Public Property ColsOrdenExtDet() As TRegOrdenExteriorDetalle
        Get
            Return Me._ColsExtOrdenDet
        End Get
        Set(ByVal value As TRegOrdenExteriorDetalle)
            Me._ColsExtOrdenDet = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the tariff loaded by the last successful ConsultarNauca, or the key of the last row
    ''' written by ModificarValoresNauca.
    ''' </summary>
    Public Property ColsNauca() As TRegNauca
        Get
            Return Me._ColsNauca
        End Get
        Set(ByVal value As TRegNauca)
            Me._ColsNauca = value
        End Set
    End Property

    ''' <summary>
    ''' Writes a new calculation from the Encabezado row and the Detalle rows in _Data, which must
    ''' both exist, typically from ListKey. Returns True only after both steps succeed and the
    ''' transaction commits. On any failure the transaction is rolled back and _MsgError holds the
    ''' reason.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' Every path after this line ends either in Commit or in the RollBack of the Catch,
            ' including a failure of Commit itself.
            Me._Transaccion.BeginTransaction()

            ' The header must be inserted first. Insertar_Encabezado assigns Me._Cols.Calculo_Id
            ' through GetNext_Identity, and every detail row is written with that Id. If the two
            ' calls were swapped, the lines would go in under whatever Calculo_Id _Cols held
            ' before.
            If Not Insertar_Encabezado() Then
                Throw New Exception(Me._MsgError)
            End If

            ' Reached only with the header already written in this transaction, so a line failure
            ' here also undoes that header through the rollback.
            If Not Insertar_Detalle() Then
                Throw New Exception(Me._MsgError)
            End If

            ' Commit runs only when both helpers return True, and only then does Insert report
            ' True.
            Me._Transaccion.Commit()
            Insert = True
        Catch ex As Exception
            ' For a helper's failure the text is the one the helper already recorded with
            ' Save_Msg, so the same message is logged once by the helper and again here.
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' This is the single rollback point for a failure in either step. _MsgError keeps the
            ' message from the step that failed, carried here by the Exception thrown above.
            Me._Transaccion.RollBack()
            ' Col.Calculo_Id can still hold the Id computed for the failed attempt, because
            ' Insertar_Encabezado sets it before its insert runs.
            Insert = False
        End Try

    End Function

    ''' <summary>
    ''' Saves edits to an existing calculation from the Encabezado and Detalle tables in _Data. The
    ''' header row is updated in place and every line is replaced. Unlike Insert, Calculo_Id comes
    ''' from the row, so the row must carry the Id already stored. Returns True only after commit.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Me._Transaccion.BeginTransaction()

            ' The header update must run first. It copies Emp_Id, Suc_Id, Orden_Id and Calculo_Id
            ' from the Encabezado row into _Cols, and Modificar_Detalle deletes and reinserts
            ' lines by that key.
            If Not Modificar_Encabezado() Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Modificar_Detalle() Then
                Throw New Exception(Me._MsgError)
            End If

            ' The header update and the line replacement become visible together here. A failure
            ' in either leaves the stored calculation as it was before the call.
            Me._Transaccion.Commit()
            Modify = True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' The rollback also restores the lines that Borrar_Detalle deleted, because that
            ' delete ran inside this same transaction.
            Me._Transaccion.RollBack()
            ' When the header step got as far as reading the row, Col keeps the key copied from
            ' the Encabezado row even though Modify reports False.
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one calculation and its lines in a single transaction and returns True after commit.
    ''' On failure the transaction is rolled back and _MsgError holds the reason.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Me._Transaccion.BeginTransaction()

            ' Unlike Insert and Modify, Remove reads the key from Me._Cols, not from the
            ' Encabezado table. Emp_Id, Suc_Id and Calculo_Id must therefore be set on Col before
            ' calling. Lines are deleted before the header, so no Calculo_Detalle rows remain for
            ' a removed header.
            If Not Me.Borrar_Detalle() Then
                Me._Transaccion.RollBack()
                Throw New Exception(Me._MsgError)
            End If

            ' The header delete is built only after the lines are gone, on the same connection and
            ' inside the same transaction.
            Dim Sentencia As New TDelete(Me._Transaccion.Conexion)

            With Sentencia
                .Table = "Calculo_Encabezado"
                ' Orden_Id is not part of this filter, so the header is removed whatever order it
                ' belongs to. Modificar_Encabezado, by contrast, also matches Orden_Id.
                .Where(New TField("Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                .Where(New TField("Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))

                If Not .Execute Then
                    Me._Transaccion.RollBack()
                    Throw New Exception(Me._MsgError)
                End If

            End With

            ' Committing here makes both deletes permanent together.
            Me._Transaccion.Commit()
            Remove = True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Remove = False
        End Try
    End Function

    ''' <summary>
    ''' Loads one calculation for editing. The header goes into a table named Encabezado and,
    ''' through Llenar_Detalle, its lines go into Detalle. The key comes from Col. Returns True only
    ''' when the header is found and the lines load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

            With Sentencia
                ' The key columns are returned so the Encabezado row can later supply Emp_Id,
                ' Suc_Id, Orden_Id and Calculo_Id to Modify and Autorizar.
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Calculo_Id"))
                .Selected(New TField("A", "Orden_Id"))
                ' Prov_Id, Prov_Nombre, Orden_Consignacion and, further down, Orden_Estado are
                ' literal values, not read from any table. Every row carries 0, an empty name, 0
                ' and 1.
                .Selected(New TValue(0, "Prov_Id"))
                .Selected(New TValue("", "Prov_Nombre"))
                .Selected(New TValue(0, "Orden_Consignacion"))
                .Selected(New TField("A", "Calculo_Tipo"))
                .Selected(New TField("A", "Calculo_TC_Actual"))
                .Selected(New TField("A", "Calculo_TC_Proyectado"))
                .Selected(New TField("A", "Calculo_Por_Financiamiento"))
                .Selected(New TField("A", "Calculo_Por_Descuento"))
                .Selected(New TField("A", "Calculo_Por_Seguro"))
                .Selected(New TField("A", "Calculo_FOB"))
                .Selected(New TField("A", "Calculo_CIF"))
                .Selected(New TField("A", "Calculo_Flete_Exterior"))
                .Selected(New TField("A", "Calculo_Flete_Nacional"))
                .Selected(New TField("A", "Calculo_Comision"))
                .Selected(New TField("A", "Calculo_Gastos_Aduana"))
                .Selected(New TField("A", "Calculo_Financiamiento"))
                .Selected(New TField("A", "Calculo_Descuento"))
                .Selected(New TField("A", "Calculo_Descuento_Act"))
                .Selected(New TField("A", "Calculo_Seguro"))
                .Selected(New TField("A", "Calculo_Advalorem"))
                .Selected(New TField("A", "Calculo_Selectivo"))
                .Selected(New TField("A", "Calculo_Ley6966"))
                .Selected(New TField("A", "Calculo_Sobretasa"))
                .Selected(New TField("A", "Calculo_Ventas"))
                .Selected(New TField("A", "Calculo_Otros_Nauca"))
                .Selected(New TField("A", "Calculo_Costo_Total"))
                .Selected(New TField("A", "Calculo_Carta_Credito"))
                ' Calculo_Carta_Credito_Monto appears here but not in List, as do
                ' Calculo_Imprevisto, Calculo_Otros_Gastos, Calculo_Timbres and Calculo_Inflacion
                ' below. Insertar_Encabezado and Modificar_Encabezado read all of them, so of the
                ' header queries only this one returns every column those writes need.
                .Selected(New TField("A", "Calculo_Carta_Credito_Monto"))
                .Selected(New TField("A", "Calculo_Factura"))
                .Selected(New TField("A", "Calculo_Poliza"))
                .Selected(New TField("A", "Calculo_Estado"))
                ' Calculo_Por_MargenSobreCosto and Calculo_TC_Proy_SobreCosto are written back by
                ' both Insert and Modify, but Record_Load does not copy them to Col. They live
                ' only in the table.
                .Selected(New TField("A", "Calculo_Por_MargenSobreCosto"))
                .Selected(New TField("A", "Calculo_TC_Proy_SobreCosto"))
                .Selected(New TField("A", "Calculo_Usuario_Crea"))
                .Selected(New TField("A", "Calculo_Fecha_Crea"))
                .Selected(New TField("A", "Calculo_Usuario_Autoriza"))
                .Selected(New TField("A", "Calculo_Fecha_Autoriza"))
                .Selected(New TField("A", "Calculo_Usuario_Aplica"))
                .Selected(New TField("A", "Calculo_Fecha_Aplica"))
                .Selected(New TField("A", "Calculo_Imprevisto"))
                ' Calculo_Dist_FleteExt is loaded into the Encabezado table, but neither
                ' Insertar_Encabezado nor Modificar_Encabezado writes it back.
                .Selected(New TField("A", "Calculo_Dist_FleteExt"))
                .Selected(New TValue(1, "Orden_Estado"))
                .Selected(New TField("A", "Calculo_Otros_Gastos"))
                .Selected(New TField("A", "Calculo_Timbres"))
                .Selected(New TField("A", "Calculo_Inflacion"))

                .From(New TFrom("Calculo_Encabezado", "A", True))

                ' The header is found by the three-part key alone. Orden_Id plays no part here,
                ' unlike in List.
                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))
                ' Only calculations in state AP are loaded. A calculation in any other state reads
                ' as not found, with _Eof True and the message No hay datos.
                .Where(New TField("A", "Calculo_Estado"), , New TValue("AP"))

                'Llama al Open del Objeto TSQLQuery
                If Sentencia.Open Then
                    ' Later methods read only Rows(0) of Encabezado, so any further rows returned
                    ' here would be ignored by them.
                    If Sentencia.RowCount > 0 Then
                        Me._Eof = False
                        ' Clear runs only after rows are found, so a miss keeps the previous
                        ' tables in _Data. The header table is renamed Encabezado and
                        ' Llenar_Detalle adds Detalle; Insert, Modify and Autorizar look these
                        ' tables up by those names.
                        Me.Clear()
                        Sentencia.Data.TableName = "Encabezado"
                        Me._Data.Tables.Add(Sentencia.Data)
                        ' Llenar_Detalle filters on _Cols, which still holds the key the caller
                        ' set, so the lines belong to the same calculation as the header.
                        If Llenar_Detalle() Then
                            ListKey = True
                        Else
                            ' The Encabezado table stays in _Data even when the lines fail to
                            ' load.
                            ListKey = False
                        End If

                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        ' Col is initialized again on a miss, so set the key on it again before
                        ' another call rather than relying on the values passed before.
                        Me._Cols.Initialize()
                        ListKey = False
                    End If
                Else
                    ' A query failure leaves _Eof as it was. To tell a failure from an empty
                    ' result, callers must check the return value and _MsgError, not Eof.
                    MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "ListKey")
                    Me._MsgError = Sentencia.MSG_Error
                    ListKey = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the header that matches all four of Emp_Id, Suc_Id, Calculo_Id and Orden_Id on Col.
    ''' It returns fewer columns than ListKey and does not load the lines.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

            With Sentencia
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Calculo_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Calculo_Tipo"))
                .Selected(New TField("A", "Calculo_TC_Actual"))
                .Selected(New TField("A", "Calculo_TC_Proyectado"))
                .Selected(New TField("A", "Calculo_Por_Financiamiento"))
                .Selected(New TField("A", "Calculo_Por_Descuento"))
                .Selected(New TField("A", "Calculo_Por_Seguro"))
                .Selected(New TField("A", "Calculo_FOB"))
                .Selected(New TField("A", "Calculo_CIF"))
                .Selected(New TField("A", "Calculo_Flete_Exterior"))
                .Selected(New TField("A", "Calculo_Flete_Nacional"))
                .Selected(New TField("A", "Calculo_Comision"))
                .Selected(New TField("A", "Calculo_Gastos_Aduana"))
                .Selected(New TField("A", "Calculo_Financiamiento"))
                .Selected(New TField("A", "Calculo_Descuento"))
                .Selected(New TField("A", "Calculo_Descuento_Act"))
                .Selected(New TField("A", "Calculo_Seguro"))
                .Selected(New TField("A", "Calculo_Advalorem"))
                .Selected(New TField("A", "Calculo_Selectivo"))
                .Selected(New TField("A", "Calculo_Ley6966"))
                .Selected(New TField("A", "Calculo_Sobretasa"))
                .Selected(New TField("A", "Calculo_Ventas"))
                .Selected(New TField("A", "Calculo_Otros_Nauca"))
                .Selected(New TField("A", "Calculo_Costo_Total"))
                .Selected(New TField("A", "Calculo_Carta_Credito"))
                .Selected(New TField("A", "Calculo_Factura"))
                .Selected(New TField("A", "Calculo_Poliza"))
                .Selected(New TField("A", "Calculo_Estado"))
                .Selected(New TField("A", "Calculo_Por_MargenSobreCosto"))
                .Selected(New TField("A", "Calculo_TC_Proy_SobreCosto"))
                .Selected(New TField("A", "Calculo_Usuario_Crea"))
                .Selected(New TField("A", "Calculo_Fecha_Crea"))
                .Selected(New TField("A", "Calculo_Usuario_Autoriza"))
                .Selected(New TField("A", "Calculo_Fecha_Autoriza"))
                .Selected(New TField("A", "Calculo_Usuario_Aplica"))
                .Selected(New TField("A", "Calculo_Fecha_Aplica"))

                .From(New TFrom("Calculo_Encabezado", "A", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))
                ' Unlike ListKey, Orden_Id must also match, and no state filter is applied, so a
                ' calculation in any state is returned.
                .Where(New TField("A", "Orden_Id"), , New TValue(Me._Cols.Orden_Id))

                'Llama al Open del Objeto TSQLQuery
                If Sentencia.Open Then
                    ' List returns True even on zero rows, so callers must check Eof. _Cols is
                    ' reset after loading and does not reflect the rows returned.
                    Me._Eof = If(Sentencia.RowCount > 0, False, True)
                    ' Clear runs even when RowCount is zero, so an empty result still removes the
                    ' tables loaded earlier, Encabezado and Detalle included.
                    Me.Clear()
                    ' The table is not named Encabezado here, so this result is not the one
                    ' Insert, Modify or Autorizar look up.
                    Me._Data.Tables.Add(Sentencia.Data)
                    ' A successful query clears any earlier message, so an empty _MsgError after a
                    ' True return means the query ran, not that rows were found.
                    Me._MsgError = ""
                    Me._Cols.Initialize()
                    List = True
                Else
                    MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "List")
                    Me._MsgError = Sentencia.MSG_Error
                    List = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Lists the calculations of Col's company and branch created between two dates, optionally
    ''' filtered by Col.Estado, with a warehouse attached. Returns True even when nothing matches,
    ''' with Eof then True.
    ''' </summary>
    Public Function ListXFechas(ByVal pFechaInicial As Date, ByVal pFechaFinal As Date, ByVal pBodega_Id As Integer) As Boolean
        Try
            Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

            With Sentencia
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                ' Calculo_Id is aliased as Id and, below, Calculo_Fecha_Crea as Fecha; callers
                ' reading this result must use those names.
                .Selected(New TField("A", "Calculo_Id", "Id"))
                .Selected(New TField("A", "Orden_Id"))
                ' Bodega_Id and Bodega_Nombre come from the Bodega row chosen by pBodega_Id.
                .Selected(New TField("C", "Bodega_Id"))
                .Selected(New TField("C", "Bodega_Nombre"))
                .Selected(New TField("A", "Calculo_Tipo"))
                .Selected(New TField("A", "Calculo_TC_Actual"))
                .Selected(New TField("A", "Calculo_TC_Proyectado"))
                .Selected(New TField("A", "Calculo_Por_Financiamiento"))
                .Selected(New TField("A", "Calculo_Por_Descuento"))
                .Selected(New TField("A", "Calculo_Por_Seguro"))
                .Selected(New TField("A", "Calculo_FOB"))
                .Selected(New TField("A", "Calculo_CIF"))
                .Selected(New TField("A", "Calculo_Flete_Exterior"))
                .Selected(New TField("A", "Calculo_Flete_Nacional"))
                .Selected(New TField("A", "Calculo_Comision"))
                .Selected(New TField("A", "Calculo_Gastos_Aduana"))
                .Selected(New TField("A", "Calculo_Financiamiento"))
                .Selected(New TField("A", "Calculo_Descuento"))
                .Selected(New TField("A", "Calculo_Descuento_Act"))
                .Selected(New TField("A", "Calculo_Seguro"))
                .Selected(New TField("A", "Calculo_Advalorem"))
                .Selected(New TField("A", "Calculo_Selectivo"))
                .Selected(New TField("A", "Calculo_Ley6966"))
                .Selected(New TField("A", "Calculo_Sobretasa"))
                .Selected(New TField("A", "Calculo_Ventas"))
                .Selected(New TField("A", "Calculo_Otros_Nauca"))
                .Selected(New TField("A", "Calculo_Costo_Total"))
                .Selected(New TField("A", "Calculo_Carta_Credito"))
                .Selected(New TField("A", "Calculo_Factura"))
                .Selected(New TField("A", "Calculo_Poliza"))
                .Selected(New TField("A", "Calculo_Estado"))
                .Selected(New TField("A", "Calculo_Por_MargenSobreCosto"))
                .Selected(New TField("A", "Calculo_TC_Proy_SobreCosto"))
                .Selected(New TField("A", "Calculo_Usuario_Crea"))
                .Selected(New TField("A", "Calculo_Fecha_Crea", "Fecha"))
                .Selected(New TField("A", "Calculo_Usuario_Autoriza"))
                .Selected(New TField("A", "Calculo_Fecha_Autoriza"))
                .Selected(New TField("A", "Calculo_Usuario_Aplica"))
                .Selected(New TField("A", "Calculo_Fecha_Aplica"))

                .From(New TFrom("Calculo_Encabezado", "A", True))
                ' The two From tables are joined only by the equality conditions in the Where list
                ' below.
                .From(New TFrom("Bodega", "C", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                ' Estado TO means no filter on state; any other value is matched exactly against
                ' Calculo_Estado.
                If Me._Cols.Estado <> "TO" Then
                    .Where(New TField("A", "Calculo_Estado"), , New TValue(Me._Cols.Estado))
                End If
                ' Both bounds are inclusive. If Calculo_Fecha_Crea stores a time of day, a
                ' pFechaFinal at midnight leaves out rows created later on that final day.
                .Where(New TField("A", "Calculo_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(pFechaInicial))
                .Where(New TField("A", "Calculo_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(pFechaFinal))
                .Where(New TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), , New TField("A", "Suc_Id"))
                ' Bodega C is tied to the header only through Emp_Id and Suc_Id. No header column
                ' is compared with Bodega_Id, so pBodega_Id decides which warehouse row is
                ' attached. A warehouse Id with no row in that company and branch returns no rows
                ' at all.
                .Where(New TField("C", "Bodega_Id"), , New TValue(pBodega_Id))
                ' Newest calculations come first, by descending Calculo_Id.
                .OrdenBy("A", "Calculo_Id", TipoOrden.Descendente)

                'Llama al Open del Objeto TSQLQuery
                If Sentencia.Open Then
                    ' For example, three headers in range give RowCount 3 and Eof False. None in
                    ' range gives Eof True while the method still returns True.
                    Me._Eof = If(Sentencia.RowCount > 0, False, True)
                    Me.Clear()
                    ' After Clear this result is the only table in _Data, so callers reach it as
                    ' Tables(0).
                    Me._Data.Tables.Add(Sentencia.Data)
                    Me._MsgError = ""
                    ' Col is initialized after the query, so Estado and the key must be set again
                    ' before the next call.
                    Me._Cols.Initialize()
                    ListXFechas = True
                Else
                    ' On a query failure _Data is not cleared, and the tables loaded earlier stay
                    ' in place.
                    MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "ListXFechas")
                    Me._MsgError = Sentencia.MSG_Error
                    ListXFechas = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ListXFechas = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the print data for one calculation: one row per line, joined to branch, warehouse,
    ''' provider, article and tariff names. The key, Orden_Id, Bodega_Id and Prov_Id are read from
    ''' Col, and the result is added to _Data.
    ''' </summary>
    Public Function Imprimir() As Boolean
        Try
            Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

            With Sentencia
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("D", "Suc_Nombre"))
                .Selected(New TField("C", "Bodega_Id"))
                .Selected(New TField("E", "Bodega_Nombre"))
                .Selected(New TField("C", "Prov_Id"))
                .Selected(New TField("F", "Prov_Nombre"))
                .Selected(New TField("A", "Calculo_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Calculo_Fecha_Crea"))
                .Selected(New TField("C", "Orden_Fecha_Crea"))
                .Selected(New TField("A", "Calculo_Fecha_Autoriza"))
                .Selected(New TField("A", "Calculo_Por_Financiamiento"))
                .Selected(New TField("A", "Calculo_Por_Descuento"))
                .Selected(New TField("A", "Calculo_Por_Seguro"))
                .Selected(New TField("A", "Calculo_Seguro"))
                .Selected(New TField("A", "Calculo_Financiamiento"))
                .Selected(New TField("A", "Calculo_Descuento"))
                ' Calculo_Estado comes out under the alias Estado in the print result.
                .Selected(New TField("A", "Calculo_Estado", "Estado"))
                .Selected(New TField("A", "Calculo_Imprevisto"))
                ' Detalle_Id and the columns after it are per line, while the header columns above
                ' repeat on every row.
                .Selected(New TField("B", "Detalle_Id"))
                .Selected(New TField("B", "Articulo_id"))
                ' The article name and tariff come from G and H. The tariff is the article's
                ' Nauca_Id in Articulo, not the Nauca_Id saved on the calculation line.
                .Selected(New TField("G", "Articulo_Nombre"))
                .Selected(New TField("G", "Nauca_Id"))
                .Selected(New TField("H", "Nauca_Nombre"))
                .Selected(New TField("B", "Detalle_Cantidad"))
                .Selected(New TField("B", "Detalle_FOB"))
                .Selected(New TField("B", "Detalle_Por_Descuento"))
                .Selected(New TField("B", "Detalle_Descuento"))
                .Selected(New TField("B", "Detalle_Costo_Total"))
                .Selected(New TField("B", "Detalle_Costo_Unitario"))
                .Selected(New TField("B", "Detalle_Imprevisto"))

                ' Every table is matched by equality in the Where list, so a calculation with no
                ' lines returns no rows at all.
                .From(New TFrom("Calculo_Encabezado", "A", True))
                .From(New TFrom("Calculo_Detalle", "B", True))
                ' The order header C supplies Bodega_Id, Prov_Id and Orden_Fecha_Crea. It is
                ' matched to the calculation by Emp_Id, Suc_Id and Orden_Id.
                .From(New TFrom("Orden_Exterior_Encabezado", "C", True))
                .From(New TFrom("Sucursal", "D", True))
                .From(New TFrom("Bodega", "E", True))
                .From(New TFrom("Proveedor", "F", True))
                .From(New TFrom("Articulo", "G", True))
                .From(New TFrom("Nauca", "H", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                ' Orden_Id on Col must equal the order stored on the calculation, or no rows are
                ' returned.
                .Where(New TField("A", "Orden_Id"), , New TValue(Me._Cols.Orden_Id))
                .Where(New TField("A", "Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))

                ' Lines B are tied to the calculation by the same three-part key that
                ' Llenar_Detalle and Borrar_Detalle use.
                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), , New TField("A", "Suc_Id"))
                .Where(New TField("B", "Calculo_Id"), , New TField("A", "Calculo_Id"))

                .Where(New TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), , New TField("A", "Suc_Id"))
                .Where(New TField("C", "Orden_Id"), , New TField("A", "Orden_Id"))

                ' Sucursal D is matched by company and branch only, and supplies Suc_Nombre.
                .Where(New TField("D", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("D", "Suc_Id"), , New TField("A", "Suc_Id"))

                .Where(New TField("E", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("E", "Suc_Id"), , New TField("A", "Suc_Id"))
                ' Warehouse and provider are matched against values on Me._Cols, not against the
                ' order header C. Col.Bodega_Id and Col.Prov_Id must be set before calling, along
                ' with the key.
                .Where(New TField("E", "Bodega_Id"), , New TValue(Me._Cols.Bodega_Id))

                .Where(New TField("F", "Emp_Id"), , New TField("A", "Emp_Id"))
                ' Provider F is matched on the company and on Col.Prov_Id, not on the branch.
                .Where(New TField("F", "Prov_Id"), , New TValue(Me._Cols.Prov_Id))

                ' Each line is matched to its article, and the article to its Nauca, by equality.
                ' A line whose article or tariff row is missing drops out of the print data.
                .Where(New TField("G", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("G", "Articulo_Id"), , New TField("B", "Articulo_Id"))
                .Where(New TField("H", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("H", "Nauca_Id"), , New TField("G", "Nauca_Id"))

                'Llama al Open del Objeto TSQLQuery
                If Sentencia.Open Then
                    ' Unlike the list methods, this adds the result without clearing _Data, so
                    ' earlier tables stay alongside it.
                    Me._Data.Tables.Add(Sentencia.Data)
                    Imprimir = True
                Else
                    ' A query failure leaves _Data untouched and returns False, with the query's
                    ' message in _MsgError.
                    MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Imprimir")
                    Me._MsgError = Sentencia.MSG_Error
                    Imprimir = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Imprimir = False
        End Try
    End Function

    ''' <summary>
    ''' Authorizes the loaded calculation in three steps: it checks the order state, saves the
    ''' edited rows through Modify, then runs INV_Calculo_Impt_Autorizar. Returns True only when all
    ''' three succeed. Otherwise _MsgError holds the reason from the step that stopped.
    ''' </summary>
    Public Function Autorizar() As Boolean
        Try
            'Inicio
            Dim mRow As DataRow
            ' Expects the Encabezado table to be loaded, for example by ListKey. A missing or
            ' empty table raises here, and the Catch turns that into False.
            mRow = Me._Data.Tables("Encabezado").Rows(0)

            'Carga la llave
            Me._Cols.Emp_Id = mRow.Item("Emp_Id")
            Me._Cols.Suc_Id = mRow.Item("Suc_Id")
            ' Orden_Id must be in _Cols before Verificar_Estado_Orden, which looks up the order by
            ' Emp_Id, Suc_Id and Orden_Id.
            Me._Cols.Orden_Id = mRow.Item("Orden_Id")

            ' The order state is checked before anything is written. A received, annulled or
            ' missing order stops authorization, with _MsgError set by Verificar_Estado_Orden.
            If Verificar_Estado_Orden() Then
                ' Modify commits its own transaction before the stored procedure runs. If
                ' INV_Calculo_Impt_Autorizar then fails, the edited header and lines stay saved
                ' and only the procedure's work is missing. Modify also reloads Calculo_Id and
                ' Usuario_Autoriza from the Encabezado row into _Cols, and the procedure
                ' parameters below are read from there.
                If Modify() Then
                    ' No transaction is begun for the procedure, so its work stands or fails on
                    ' its own, apart from the save Modify already made.
                    Dim oSP As New TStoreProcedure(Me._Transaccion.Conexion)

                    With oSP
                        .SpName = "INV_Calculo_Impt_Autorizar"
                        ' The five values are added in the order Emp_Id, Suc_Id, Calculo_Id,
                        ' Orden_Id and Usuario_Autoriza, with no names given. This order is what
                        ' matches each value to the procedure's parameters.
                        .Param(New TValue(Me._Cols.Emp_Id))
                        .Param(New TValue(Me._Cols.Suc_Id))
                        .Param(New TValue(Me._Cols.Calculo_Id))
                        .Param(New TValue(Me._Cols.Orden_Id))
                        ' Usuario_Autoriza is the value the Encabezado row carried, so the caller
                        ' must set Calculo_Usuario_Autoriza on that row before calling.
                        .Param(New TValue(Me._Cols.Usuario_Autoriza))

                        If Not .Execute Then
                            MENSAJES.Save_Msg(Me, oSP.MSG_Error, "Autorizar")
                            Me._MsgError = oSP.MSG_Error
                            Autorizar = False
                            Exit Function
                        End If

                        Autorizar = True
                    End With
                Else
                    ' Modify has already logged the failure, set _MsgError and rolled back its own
                    ' transaction.
                    Autorizar = False
                    Exit Function
                End If
            Else
                ' Verificar_Estado_Orden has set _MsgError, either with the state message or with
                ' the query's error.
                Autorizar = False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Autorizar = False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the line of the order in Col (Emp_Id, Suc_Id, Orden_Id) that carries the article in
    ''' ColsDetalle.Articulo_id, after first turning that code into its equivalent. The first match
    ''' is loaded into ColsOrdenExtDet. Returns False when no line matches.
    ''' </summary>
    Public Function Scaneo() As Boolean
        Try
            ' TArticulo works on this object's connection, and Col.Emp_Id is the company used for
            ' the equivalence lookup.
            Dim ObjArticulo As New TArticulo(Me._Transaccion.Conexion)
            ' The scanned code is replaced by its equivalent article before the search.
            ' ColsDetalle.Articulo_id keeps the replaced value even when no line is found.
            Me._ColsDetalle.Articulo_id = ObjArticulo.Determina_Equivalente(Me._Cols.Emp_Id, Me._ColsDetalle.Articulo_id)

            Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

            With Sentencia
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                ' Orden_Id is returned so LlenarArtCalculoImportacion can copy the order key along
                ' with the line.
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("B", "Nauca_Id"))
                .Selected(New TField("A", "Detalle_Transito"))
                .Selected(New TField("A", "Detalle_Fecha"))
                .Selected(New TField("A", "Detalle_Bulto"))
                .Selected(New TField("A", "Detalle_Cantidad"))
                .Selected(New TField("A", "Detalle_Cancelado"))
                .Selected(New TField("A", "Detalle_Recibido"))
                .Selected(New TField("A", "Detalle_Desalmacenado"))
                .Selected(New TField("A", "Detalle_Sugerido"))
                .Selected(New TField("A", "Detalle_Bonifica"))
                .Selected(New TField("A", "Detalle_Factor_Unitario"))
                .Selected(New TField("A", "Detalle_Costo_Bruto"))
                .Selected(New TField("A", "Detalle_Porc_Descuento"))
                .Selected(New TField("A", "Detalle_Descuento"))
                .Selected(New TField("A", "Detalle_Porc_ProntoPago"))
                .Selected(New TField("A", "Detalle_ProntoPago"))
                .Selected(New TField("A", "Detalle_Costo_Neto"))
                .Selected(New TField("A", "Detalle_Porc_Impuesto"))
                .Selected(New TField("A", "Detalle_Impuesto"))
                .Selected(New TField("A", "Detalle_SubTotal_Bruto"))
                .Selected(New TField("A", "Detalle_SubTotal_Neto"))
                .Selected(New TField("A", "Detalle_Total"))
                .Selected(New TField("A", "Detalle_Estado"))
                .Selected(New TField("A", "Detalle_Costo_Neto_Dolar"))
                .Selected(New TField("A", "Detalle_Tipo_Cambio"))
                .Selected(New TField("A", "Detalle_Pedido_Esp"))
                .Selected(New TField("A", "Detalle_Cantidad_Fiscal"))
                ' Articulo_Cubicaje_Empaque is renamed Detalle_Cubicaje_Producto, the name
                ' LlenarArtCalculoImportacion reads.
                .Selected(New TField("B", "Articulo_Cubicaje_Empaque", "Detalle_Cubicaje_Producto"))
                .Selected(New TField("B", "Articulo_Decimales"))


                ' Order lines A are matched to Articulo_Info B by company and article, so a line
                ' whose article has no Articulo_Info row is not found.
                .From(New TFrom("Orden_Exterior_Detalle", "A", True))
                .From(New TFrom("Articulo_Info", "B", True))

                ' The order comes from Col, so Emp_Id, Suc_Id and Orden_Id must be set there
                ' before calling.
                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Orden_Id"), , New TValue(Me._Cols.Orden_Id))

                ' Compared with the equivalent code set above, not with the code the caller
                ' passed.
                .Where(New TField("A", "Articulo_Id"), , New TValue(Me._ColsDetalle.Articulo_id))
                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))


                'Llama al Open del Objeto TSQLQuery
                If Sentencia.Open Then
                    If Sentencia.RowCount > 0 Then
                        ' Eof is set False only on a hit. A miss leaves Eof as it was.
                        Me._Eof = False
                        ' Clear drops every table already in _Data, including a loaded Encabezado
                        ' and Detalle. The scan result then becomes Tables(0) for
                        ' LlenarArtCalculoImportacion.
                        Me.Clear()
                        Me._Data.Tables.Add(Sentencia.Data)

                        'Carga la información del Articulo dentro del Col Info,
                        'luego llena el grid con esa información. 
                        Me.LlenarArtCalculoImportacion()

                        Scaneo = True
                    Else
                        ' When the order has no line for this article, returns False without
                        ' setting _MsgError and without touching _Data.
                        Scaneo = False
                    End If

                Else
                    ' On a query failure, _Data, Eof and ColsOrdenExtDet are left as they were.
                    MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Scaneo")
                    Me._MsgError = Sentencia.MSG_Error
                    Scaneo = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Scaneo = False
        End Try
    End Function

    ''' <summary>
    ''' Loads one tariff row through TNauca.ListKeyCalculo, adds a copy to _Data and copies its
    ''' rates into ColsNauca. When ListKeyCalculo returns False, this returns False and leaves
    ''' _MsgError as it was.
    ''' </summary>
    Public Function ConsultarNauca() As Boolean
        Try
            Dim oNauca As New TNauca(Me._Transaccion.Conexion)

            'Se le envia al método el numero de nauca que se quiere coneusltar.
            oNauca.Col.Emp_Id = Me._Cols.Emp_Id
            ' The tariff looked up is ColsDetalle.Nauca_Id, for the company in Col.Emp_Id; both
            ' must be set before calling.
            oNauca.Col.Nauca_Id = Me._ColsDetalle.Nauca_Id
            ' TNauca runs its own lookup on the same connection, and its result stays in oNauca
            ' until it is copied below.
            If oNauca.ListKeyCalculo Then
                ' A DataTable can belong to only one DataSet, so a copy is added; adding oNauca's
                ' own table would throw. _Data is not cleared first.
                Me._Data.Tables.Add(oNauca.Data.Tables(0).Copy)

                ' LlenarValoresNauca reads the last table in _Data, which is the copy added just
                ' above.
                LlenarValoresNauca()

                ConsultarNauca = True
            Else
                ConsultarNauca = False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ConsultarNauca = False
        End Try
    End Function

    ''' <summary>
    ''' Writes the rates of every row in a table named Nauca in _Data back to the Nauca table,
    ''' inside one transaction. Nothing in this method creates that table, so the caller must add it
    ''' first.
    ''' </summary>
    Public Function ModificarValoresNauca() As Boolean
        Try
            'Inicio
            Me._Transaccion.BeginTransaction()

            ' Every tariff row in the Nauca table is updated in one transaction, and the first
            ' failure rolls back every earlier update. An empty Nauca table still returns True.
            If Not Modificar_Nauca() Then
                ' The exception carries the message Modificar_Nauca stored, so the Catch logs and
                ' keeps that same text.
                Throw New Exception(Me._MsgError)
            End If

            ' Committing here makes all tariff updates permanent together.
            Me._Transaccion.Commit()
            ModificarValoresNauca = True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            ModificarValoresNauca = False
        End Try
    End Function

    '**********************************************************
    ' Procedimientos Protegidos
    '**********************************************************

    ''' <summary>
    ''' Carga los datos devueltos por el proveedor de datos a la colección.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Fills Col from the first row of whatever table is first in _Data. The column names are
        ' those of Calculo_Encabezado, so Tables(0) must be a header result such as ListKey's or
        ' List's. A ListXFechas result, which renames Calculo_Id and Calculo_Fecha_Crea, does not
        ' have those names.
        Dim Registro As DataRow

        Me._Cols.Initialize()
        ' Reads the first row of Tables(0), so an empty result raises here. Fields not assigned
        ' below keep the values Initialize gave them.
        Registro = Me._Data.Tables(0).Rows(0)

        ' The key fields are assigned first, so Col holds the full key even if a later column read
        ' raises. Record_Load has no Catch, so that exception goes to the caller.
        Me._Cols.Emp_Id = Registro.Item("Emp_Id")
        Me._Cols.Suc_Id = Registro.Item("Suc_Id")
        Me._Cols.Calculo_Id = Registro.Item("Calculo_Id")
        Me._Cols.Orden_Id = Registro.Item("Orden_Id")
        Me._Cols.Fecha_Crea = Registro.Item("Calculo_Fecha_Crea")
        Me._Cols.Fecha_Autoriza = Registro.Item("Calculo_Fecha_Autoriza")
        Me._Cols.Tipo = Registro.Item("Calculo_Tipo")
        Me._Cols.TC_Actual = Registro.Item("Calculo_TC_Actual")
        Me._Cols.TC_Proyectado = Registro.Item("Calculo_TC_Proyectado")
        Me._Cols.Por_Financiamiento = Registro.Item("Calculo_Por_Financiamiento")
        Me._Cols.Por_Descuento = Registro.Item("Calculo_Por_Descuento")
        Me._Cols.Por_Seguro = Registro.Item("Calculo_Por_Seguro")
        Me._Cols.FOB = Registro.Item("Calculo_FOB")
        Me._Cols.CIF = Registro.Item("Calculo_CIF")
        Me._Cols.Flete_Exterior = Registro.Item("Calculo_Flete_Exterior")
        Me._Cols.Flete_Nacional = Registro.Item("Calculo_Flete_Nacional")
        Me._Cols.Comision = Registro.Item("Calculo_Comision")
        Me._Cols.Gastos_Aduana = Registro.Item("Calculo_Gastos_Aduana")
        Me._Cols.Financiamiento = Registro.Item("Calculo_Financiamiento")
        Me._Cols.Descuento = Registro.Item("Calculo_Descuento")
        Me._Cols.Descuento_Act = Registro.Item("Calculo_Descuento_Act")
        Me._Cols.Seguro = Registro.Item("Calculo_Seguro")
        Me._Cols.Advalorem = Registro.Item("Calculo_Advalorem")
        Me._Cols.Selectivo = Registro.Item("Calculo_Selectivo")
        Me._Cols.Ley6966 = Registro.Item("Calculo_Ley6966")
        Me._Cols.Sobretasa = Registro.Item("Calculo_Sobretasa")
        Me._Cols.Ventas = Registro.Item("Calculo_Ventas")
        Me._Cols.Otros_Nauca = Registro.Item("Calculo_Otros_Nauca")
        Me._Cols.Costo_Total = Registro.Item("Calculo_Costo_Total")
        Me._Cols.Carta_Credito = Registro.Item("Calculo_Carta_Credito")
        Me._Cols.Factura = Registro.Item("Calculo_Factura")
        Me._Cols.Poliza = Registro.Item("Calculo_Poliza")
        ' Estado is the same field ListXFechas filters on, so a later ListXFechas call would
        ' filter by this calculation's state unless Estado is set again.
        Me._Cols.Estado = Registro.Item("Calculo_Estado")
        Me._Cols.Usuario_Crea = Registro.Item("Calculo_Usuario_Crea")
        ' Carta_Credito_Monto, Imprevisto, Otros_Gastos, Timbres, Inflacion and the Aplica user
        ' and date are not copied to Col. They exist only in the table.
        Me._Cols.Usuario_Autoriza = Registro.Item("Calculo_Usuario_Autoriza")

        Registro = Nothing

    End Sub

    ''' <summary>
    ''' Busca el siguiente correlativo para una llave secuencial en la tabla.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Computes the next Calculo_Id for Col's company and branch as one more than the highest
        ' stored. A query failure throws instead of returning a value.
        Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

        With Sentencia
            ' The highest Id is read as a single row with the column named Maximo.
            .Selected(New TMax(New TField("A", "Calculo_Id"), "Maximo"))
            .From(New TFrom("Calculo_Encabezado", "A", True))
            ' The maximum is taken within one company and branch, so each branch numbers on its
            ' own. For example, a branch holding Ids 1 to 7 gets 8 even when another branch is
            ' already at 41.
            .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
            .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))

            'Hace el Open de la consulta
            If .Open Then
                ' MAX over no rows yields one row holding DBNull rather than an empty result, so
                ' Rows(0) exists in both cases.
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    GetNext_Identity = 1
                Else
                    ' For example, if the highest Calculo_Id for this company and branch is 41,
                    ' the new header gets 42. With no rows yet, MAX returns DBNull and the Id
                    ' starts at 1.
                    GetNext_Identity = .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' The exception reaches Insertar_Encabezado's Catch, which returns False so Insert
                ' rolls back.
                Throw New Exception(.MSG_Error)
            End If

        End With
    End Function

    ''' <summary>
    ''' Reads the order's state from Orden_Exterior_Encabezado by Emp_Id, Suc_Id and Orden_Id.
    ''' Returns True only when the order exists and its state is neither RE nor AN.
    ''' </summary>
    Private Function Verificar_Estado_Orden() As Boolean
        ' Reads only Orden_Estado, for the order whose key Autorizar has just placed on Col.
        Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

        With Sentencia
            .Selected(New TField("Orden_Estado"))
            ' No alias is given, so the bare field names below refer to Orden_Exterior_Encabezado.
            .From(New TFrom("Orden_Exterior_Encabezado", True))
            .Where(New TField("Emp_Id"), , New TValue(Me._Cols.Emp_Id))
            .Where(New TField("Suc_Id"), , New TValue(Me._Cols.Suc_Id))
            .Where(New TField("Orden_Id"), , New TValue(Me._Cols.Orden_Id))
            If .Open Then
                ' No row means the Orden_Id on the calculation has no header in
                ' Orden_Exterior_Encabezado for this company and branch.
                If .RowCount > 0 Then
                    ' Only RE and AN block; any other state value is accepted.
                    If .Data.Rows(0).Item("Orden_Estado") = "RE" Then
                        Me._MsgError = "La orden asociada al cálculo ya fue recibida."
                        Verificar_Estado_Orden = False
                    ElseIf .Data.Rows(0).Item("Orden_Estado") = "AN" Then
                        Me._MsgError = "La orden asociada al cálculo fue anulada."
                        Verificar_Estado_Orden = False
                    Else
                        Verificar_Estado_Orden = True
                    End If
                Else
                    Me._MsgError = "La orden no existe."
                    Verificar_Estado_Orden = False
                End If
            Else
                MENSAJES.Save_Msg(Me, .MSG_Error, "Verificar_Estado_Orden")
                Me._MsgError = .MSG_Error
                ' A query failure also returns False, so Autorizar can tell a blocked order from a
                ' failed read only through _MsgError.
                Verificar_Estado_Orden = False
            End If

        End With

    End Function


    '**********************************************************
    ' Procedimientos Privados
    '**********************************************************

    Private Function Insertar_Encabezado() As Boolean
        ' Inserts one Calculo_Encabezado row from the first row of the Encabezado table. The key
        ' comes from that row except Calculo_Id, which is newly assigned. Every other column is
        ' copied from the row as it stands.
        Dim oInsert As TInsert
        Dim mRow As DataRow

        Try
            oInsert = New TInsert(Me._Transaccion.Conexion)

            'Se valida si el Id esta nulo; es Sugerido.
            'Determinar el Id.       
            mRow = Me._Data.Tables("Encabezado").Rows(0)
            ' The key is copied into _Cols before GetNext_Identity runs, because GetNext_Identity
            ' and Insertar_Detalle read Emp_Id and Suc_Id from _Cols, not from the row.
            Me._Cols.Emp_Id = mRow.Item("Emp_Id")
            Me._Cols.Suc_Id = mRow.Item("Suc_Id")
            Me._Cols.Orden_Id = mRow.Item("Orden_Id")
            ' The Calculo_Id in the Encabezado row is ignored and a new one is computed as MAX+1
            ' within this Emp_Id and Suc_Id, inside the transaction Insert opened. The DataTable
            ' row is not updated, so callers read the new Id from Col.Calculo_Id.
            Me._Cols.Calculo_Id = Me.GetNext_Identity
            ' Factura is kept on Col as well as written below, so after Insert, Col.Factura holds
            ' the invoice just saved.
            Me._Cols.Factura = mRow.Item("Calculo_Factura")

            With oInsert
                .Table = "Calculo_Encabezado"

                ' The key columns are written from Col, so the header and the lines
                ' Insertar_Detalle writes next share exactly these values.
                .Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
                .Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
                .Into("Calculo_Id", New TValue(Me._Cols.Calculo_Id))
                .Into("Orden_Id", New TValue(Me._Cols.Orden_Id))
                .Into("Calculo_Tipo", New TValue(mRow.Item("Calculo_Tipo")))
                .Into("Calculo_TC_Actual", New TValue(mRow.Item("Calculo_TC_Actual")))
                .Into("Calculo_TC_Proyectado", New TValue(mRow.Item("Calculo_TC_Proyectado")))
                .Into("Calculo_Por_Financiamiento", New TValue(mRow.Item("Calculo_Por_Financiamiento")))
                .Into("Calculo_Por_Descuento", New TValue(mRow.Item("Calculo_Por_Descuento")))
                .Into("Calculo_Por_Seguro", New TValue(mRow.Item("Calculo_Por_Seguro")))
                .Into("Calculo_FOB", New TValue(mRow.Item("Calculo_FOB")))
                .Into("Calculo_CIF", New TValue(mRow.Item("Calculo_CIF")))
                .Into("Calculo_Flete_Exterior", New TValue(mRow.Item("Calculo_Flete_Exterior")))
                .Into("Calculo_Flete_Nacional", New TValue(mRow.Item("Calculo_Flete_Nacional")))
                .Into("Calculo_Comision", New TValue(mRow.Item("Calculo_Comision")))
                .Into("Calculo_Gastos_Aduana", New TValue(mRow.Item("Calculo_Gastos_Aduana")))
                .Into("Calculo_Financiamiento", New TValue(mRow.Item("Calculo_Financiamiento")))
                .Into("Calculo_Descuento", New TValue(mRow.Item("Calculo_Descuento")))
                .Into("Calculo_Descuento_Act", New TValue(mRow.Item("Calculo_Descuento_Act")))
                .Into("Calculo_Seguro", New TValue(mRow.Item("Calculo_Seguro")))
                .Into("Calculo_Advalorem", New TValue(mRow.Item("Calculo_Advalorem")))
                .Into("Calculo_Selectivo", New TValue(mRow.Item("Calculo_Selectivo")))
                .Into("Calculo_Ley6966", New TValue(mRow.Item("Calculo_Ley6966")))
                .Into("Calculo_Sobretasa", New TValue(mRow.Item("Calculo_Sobretasa")))
                .Into("Calculo_Ventas", New TValue(mRow.Item("Calculo_Ventas")))
                .Into("Calculo_Otros_Nauca", New TValue(mRow.Item("Calculo_Otros_Nauca")))
                .Into("Calculo_Costo_Total", New TValue(mRow.Item("Calculo_Costo_Total")))
                .Into("Calculo_Carta_Credito", New TValue(mRow.Item("Calculo_Carta_Credito")))
                .Into("Calculo_Carta_Credito_Monto", New TValue(mRow.Item("Calculo_Carta_Credito_Monto")))
                .Into("Calculo_Factura", New TValue(Me._Cols.Factura))
                .Into("Calculo_Poliza", New TValue(mRow.Item("Calculo_Poliza")))
                ' Calculo_Estado is stored as the row gives it. ListKey loads only headers in
                ' state AP, so a header inserted in another state is not found by ListKey.
                .Into("Calculo_Estado", New TValue(mRow.Item("Calculo_Estado")))
                .Into("Calculo_Por_MargenSobreCosto", New TValue(mRow.Item("Calculo_Por_MargenSobreCosto")))
                .Into("Calculo_TC_Proy_SobreCosto", New TValue(mRow.Item("Calculo_TC_Proy_SobreCosto")))
                ' The creation, authorization and application users and dates are copied from the
                ' row, not set here, so the caller fills them before Insert.
                .Into("Calculo_Usuario_Crea", New TValue(mRow.Item("Calculo_Usuario_Crea")))
                .Into("Calculo_Fecha_Crea", New TValue(mRow.Item("Calculo_Fecha_Crea")))
                .Into("Calculo_Usuario_Autoriza", New TValue(mRow.Item("Calculo_Usuario_Autoriza")))
                .Into("Calculo_Fecha_Autoriza", New TValue(mRow.Item("Calculo_Fecha_Autoriza")))
                .Into("Calculo_Usuario_Aplica", New TValue(mRow.Item("Calculo_Usuario_Aplica")))
                .Into("Calculo_Fecha_Aplica", New TValue(mRow.Item("Calculo_Fecha_Aplica")))
                .Into("Calculo_Imprevisto", New TValue(mRow.Item("Calculo_Imprevisto")))
                .Into("Calculo_Otros_Gastos", New TValue(mRow.Item("Calculo_Otros_Gastos")))
                .Into("Calculo_Timbres", New TValue(mRow.Item("Calculo_Timbres")))
                .Into("Calculo_Inflacion", New TValue(mRow.Item("Calculo_Inflacion")))

                If .Execute Then
                    Insertar_Encabezado = True
                Else
                    ' The insert's own message is logged and kept, and Insert then throws it to
                    ' trigger the rollback.
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Insertar_Encabezado")
                    Me._MsgError = .MSG_Error
                    Insertar_Encabezado = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Insertar_Encabezado = False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one Calculo_Detalle row for each row of the Detalle table, under the key on Col. An
    ''' empty Detalle table inserts nothing and returns True. A missing one makes the Rows access
    ''' raise, and the method returns False.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Dim mRow As DataRow
        Dim oInsert As TInsert
        Dim Linea As Integer

        Try
            oInsert = New TInsert(Me._Transaccion.Conexion)

            Linea = 0
            For Each mRow In Me._Data.Tables("Detalle").Rows
                Linea = Linea + 1

                With oInsert
                    .Table = "Calculo_Detalle"

                    ' The key comes from Col, not from the row, so lines loaded from one
                    ' calculation are saved under whatever key Col holds, such as the new Id that
                    ' Insert assigned.
                    .Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
                    .Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
                    .Into("Calculo_Id", New TValue(Me._Cols.Calculo_Id))
                    ' Detalle_Id is renumbered 1, 2, 3 and so on in the row order of the Detalle
                    ' table; it is not taken from the row. Modify deletes and reinserts every
                    ' line, so a line's Detalle_Id can change on each save when rows are added,
                    ' removed or reordered.
                    .Into("Detalle_Id", New TValue(Linea))
                    .Into("Articulo_id", New TValue(mRow.Item("Articulo_Id")))
                    ' Nauca_Id comes from the row. In a table loaded by Llenar_Detalle, that
                    ' column is the article's tariff taken from Articulo.
                    .Into("Nauca_Id", New TValue(mRow.Item("Nauca_Id")))
                    ' The row column read is Detalle_Fecha_Crea, and it is written to
                    ' Detalle_Fecha. Llenar_Detalle returns the column as Detalle_Fecha, so the
                    ' date must also be present in the table under Detalle_Fecha_Crea.
                    .Into("Detalle_Fecha", New TValue(mRow.Item("Detalle_Fecha_Crea")))
                    ' Detalle_Cantidad and Detalle_Cantidad_Entrada are separate columns. The unit
                    ' cost below divides by the entered quantity, not by Detalle_Cantidad.
                    .Into("Detalle_Cantidad", New TValue(mRow.Item("Detalle_Cantidad")))
                    .Into("Detalle_Cantidad_Entrada", New TValue(mRow.Item("Detalle_Cantidad_Entrada")))
                    .Into("Detalle_Cantidad_Orden", New TValue(mRow.Item("Detalle_Cantidad_Orden")))
                    .Into("Detalle_Bonos", New TValue(mRow.Item("Detalle_Bonos")))
                    .Into("Detalle_FOB", New TValue(mRow.Item("Detalle_FOB")))
                    .Into("Detalle_FOB_Unitario", New TValue(mRow.Item("Detalle_FOB_Unitario")))
                    .Into("Detalle_Flete_Exterior", New TValue(mRow.Item("Detalle_Flete_Exterior")))
                    .Into("Detalle_Flete_Nacional", New TValue(mRow.Item("Detalle_Flete_Nacional")))
                    .Into("Detalle_Comision", New TValue(mRow.Item("Detalle_Comision")))
                    .Into("Detalle_Gastos_Aduana", New TValue(mRow.Item("Detalle_Gastos_Aduana")))
                    .Into("Detalle_Seguro", New TValue(mRow.Item("Detalle_Seguro")))
                    .Into("Detalle_Descuento", New TValue(mRow.Item("Detalle_Descuento")))
                    .Into("Detalle_Financiamiento", New TValue(mRow.Item("Detalle_Financiamiento")))
                    .Into("Detalle_Advalorem", New TValue(mRow.Item("Detalle_Advalorem")))
                    .Into("Detalle_Selectivo", New TValue(mRow.Item("Detalle_Selectivo")))
                    .Into("Detalle_Ley6966", New TValue(mRow.Item("Detalle_Ley6966")))
                    .Into("Detalle_Sobretasa", New TValue(mRow.Item("Detalle_Sobretasa")))
                    .Into("Detalle_Ventas", New TValue(mRow.Item("Detalle_Ventas")))
                    .Into("Detalle_Otros_Nauca", New TValue(mRow.Item("Detalle_Otros_Nauca")))
                    .Into("Detalle_CIF", New TValue(mRow.Item("Detalle_CIF")))
                    .Into("Detalle_Costo_Total", New TValue(mRow.Item("Detalle_Costo_Total")))
                    ' Unit cost is the line's total cost divided by the entered quantity, for
                    ' example 1500 / 300 = 5. It is computed here rather than read from the row.
                    ' If the quotient throws, the Catch returns False and the caller rolls back
                    ' the whole save.
                    .Into("Detalle_Costo_Unitario", New TValue(mRow.Item("Detalle_Costo_Total") / mRow.Item("Detalle_Cantidad_Entrada")))
                    .Into("Detalle_Por_Descuento", New TValue(mRow.Item("Detalle_Por_Descuento")))
                    .Into("Detalle_Margen", New TValue(mRow.Item("Detalle_Margen")))
                    .Into("Detalle_Descuento_Act", New TValue(mRow.Item("Detalle_Descuento_Act")))
                    .Into("Detalle_Unit_Act", New TValue(mRow.Item("Detalle_Unit_Act")))
                    .Into("Detalle_Pedido_Esp", New TValue(mRow.Item("Detalle_Pedido_Esp")))
                    .Into("Detalle_Cantidad_Fiscal", New TValue(mRow.Item("Detalle_Cantidad_Fiscal")))
                    .Into("Detalle_Cantidad_Recibido", New TValue(mRow.Item("Detalle_Cantidad_Recibido")))
                    .Into("Detalle_Imprevisto", New TValue(mRow.Item("Detalle_Imprevisto")))
                    ' The row columns Detalle_Otros_Gastos_Calc, Detalle_Aforo_Calc and
                    ' Detalle_Timbres feed the database columns Detalle_Otros_Gastos_Calculado,
                    ' Detalle_Aforo_Calculado and Detalle_Otros_Timbres. The names on each side
                    ' differ.
                    .Into("Detalle_Otros_Gastos_Calculado", New TValue(mRow.Item("Detalle_Otros_Gastos_Calc")))
                    .Into("Detalle_Otros_Gastos", New TValue(mRow.Item("Detalle_Otros_Gastos")))
                    .Into("Detalle_Total_Gastos", New TValue(mRow.Item("Detalle_Total_Gastos")))
                    .Into("Detalle_Aforo_Calculado", New TValue(mRow.Item("Detalle_Aforo_Calc")))
                    .Into("Detalle_Aforo", New TValue(mRow.Item("Detalle_Aforo")))
                    .Into("Detalle_Base_Imponible", New TValue(mRow.Item("Detalle_Base_Imponible")))
                    .Into("Detalle_Impuestos", New TValue(mRow.Item("Detalle_Impuestos")))
                    .Into("Detalle_Otros_Timbres", New TValue(mRow.Item("Detalle_Timbres")))
                    .Into("Detalle_Inflacion", New TValue(mRow.Item("Detalle_Inflacion")))

                    If .Execute() Then
                        ' The one TInsert is reused for every row, so it is cleared after each
                        ' successful Execute before the next row adds its values.
                        .Clear()
                    Else
                        MENSAJES.Save_Msg(Me, .MSG_Error, "Insertar_Detalle")
                        Me._MsgError = .MSG_Error
                        ' Stops at the first failed row. Lines already inserted remain only until
                        ' the caller's RollBack.
                        Insertar_Detalle = False
                        Exit Function
                    End If

                End With
            Next

            ' Reached after every row is inserted, or at once for an empty table.
            Insertar_Detalle = True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Insertar_Detalle = False
        End Try
    End Function

    ''' <summary>
    ''' Updates the stored header identified by the key in the Encabezado row, writing every non-key
    ''' column from that row. The key is also left on Col for Modificar_Detalle and Autorizar.
    ''' </summary>
    Private Function Modificar_Encabezado() As Boolean
        Dim mRow As DataRow
        Dim oSentencia As TUpdate

        Try
            ' Only Rows(0) is read, and any extra rows in Encabezado are ignored.
            mRow = Me._Data.Tables("Encabezado").Rows(0)

            Me._Cols.Emp_Id = mRow.Item("Emp_Id")
            Me._Cols.Suc_Id = mRow.Item("Suc_Id")
            Me._Cols.Orden_Id = mRow.Item("Orden_Id")
            ' Calculo_Id is taken from the row here, whereas Insert computes a new one. A row
            ' whose Calculo_Id is not already stored updates no header.
            Me._Cols.Calculo_Id = mRow.Item("Calculo_Id")
            Me._Cols.Usuario_Autoriza = mRow.Item("Calculo_Usuario_Autoriza")

            oSentencia = New TUpdate(Me._Transaccion.Conexion)

            With oSentencia
                .Table = "Calculo_Encabezado"
                ' Every value is taken from the row as it stands, so the row must hold the full
                ' header, not only the fields that changed.
                .SetValue("Calculo_Tipo", New TValue(mRow.Item("Calculo_Tipo")))
                .SetValue("Calculo_TC_Actual", New TValue(mRow.Item("Calculo_TC_Actual")))
                .SetValue("Calculo_TC_Proyectado", New TValue(mRow.Item("Calculo_TC_Proyectado")))
                .SetValue("Calculo_Por_Financiamiento", New TValue(mRow.Item("Calculo_Por_Financiamiento")))
                .SetValue("Calculo_Por_Descuento", New TValue(mRow.Item("Calculo_Por_Descuento")))
                .SetValue("Calculo_Por_Seguro", New TValue(mRow.Item("Calculo_Por_Seguro")))
                .SetValue("Calculo_FOB", New TValue(mRow.Item("Calculo_FOB")))
                .SetValue("Calculo_CIF", New TValue(mRow.Item("Calculo_CIF")))
                .SetValue("Calculo_Flete_Exterior", New TValue(mRow.Item("Calculo_Flete_Exterior")))
                .SetValue("Calculo_Flete_Nacional", New TValue(mRow.Item("Calculo_Flete_Nacional")))
                .SetValue("Calculo_Comision", New TValue(mRow.Item("Calculo_Comision")))
                .SetValue("Calculo_Gastos_Aduana", New TValue(mRow.Item("Calculo_Gastos_Aduana")))
                .SetValue("Calculo_Financiamiento", New TValue(mRow.Item("Calculo_Financiamiento")))
                .SetValue("Calculo_Descuento", New TValue(mRow.Item("Calculo_Descuento")))
                .SetValue("Calculo_Descuento_Act", New TValue(mRow.Item("Calculo_Descuento_Act")))
                .SetValue("Calculo_Seguro", New TValue(mRow.Item("Calculo_Seguro")))
                .SetValue("Calculo_Advalorem", New TValue(mRow.Item("Calculo_Advalorem")))
                .SetValue("Calculo_Selectivo", New TValue(mRow.Item("Calculo_Selectivo")))
                .SetValue("Calculo_Ley6966", New TValue(mRow.Item("Calculo_Ley6966")))
                .SetValue("Calculo_Sobretasa", New TValue(mRow.Item("Calculo_Sobretasa")))
                .SetValue("Calculo_Ventas", New TValue(mRow.Item("Calculo_Ventas")))
                .SetValue("Calculo_Otros_Nauca", New TValue(mRow.Item("Calculo_Otros_Nauca")))
                .SetValue("Calculo_Costo_Total", New TValue(mRow.Item("Calculo_Costo_Total")))
                .SetValue("Calculo_Carta_Credito_Monto", New TValue(mRow.Item("Calculo_Carta_Credito_Monto")))
                .SetValue("Calculo_Carta_Credito", New TValue(mRow.Item("Calculo_Carta_Credito")))
                .SetValue("Calculo_Factura", New TValue(mRow.Item("Calculo_Factura")))
                .SetValue("Calculo_Poliza", New TValue(mRow.Item("Calculo_Poliza")))
                ' Writing Calculo_Estado from the row lets Modify change the state. A state other
                ' than AP then hides the calculation from ListKey.
                .SetValue("Calculo_Estado", New TValue(mRow.Item("Calculo_Estado")))
                .SetValue("Calculo_Por_MargenSobreCosto", New TValue(mRow.Item("Calculo_Por_MargenSobreCosto")))
                .SetValue("Calculo_TC_Proy_SobreCosto", New TValue(mRow.Item("Calculo_TC_Proy_SobreCosto")))
                .SetValue("Calculo_Usuario_Crea", New TValue(mRow.Item("Calculo_Usuario_Crea")))
                .SetValue("Calculo_Fecha_Crea", New TValue(mRow.Item("Calculo_Fecha_Crea")))
                .SetValue("Calculo_Usuario_Autoriza", New TValue(mRow.Item("Calculo_Usuario_Autoriza")))
                .SetValue("Calculo_Fecha_Autoriza", New TValue(mRow.Item("Calculo_Fecha_Autoriza")))
                .SetValue("Calculo_Usuario_Aplica", New TValue(mRow.Item("Calculo_Usuario_Aplica")))
                .SetValue("Calculo_Fecha_Aplica", New TValue(mRow.Item("Calculo_Fecha_Aplica")))
                .SetValue("Calculo_Imprevisto", New TValue(mRow.Item("Calculo_Imprevisto")))
                .SetValue("Calculo_Otros_Gastos", New TValue(mRow.Item("Calculo_Otros_Gastos")))
                .SetValue("Calculo_Timbres", New TValue(mRow.Item("Calculo_Timbres")))
                .SetValue("Calculo_Inflacion", New TValue(mRow.Item("Calculo_Inflacion")))

                .Where(New TField("Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                ' Orden_Id is part of the filter, so the row's Orden_Id must match the stored one.
                ' The key columns themselves are never changed by this update.
                .Where(New TField("Orden_Id"), , New TValue(Me._Cols.Orden_Id))
                .Where(New TField("Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))

                If .Execute Then
                    Modificar_Encabezado = True
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Modificar_Encabezado = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Modificar_Encabezado = False
        End Try
    End Function

    ''' <summary>
    ''' Replaces every line of the calculation keyed on Col with the rows of the Detalle table.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try
            ' Lines are replaced as a whole: every row for the calculation is deleted and the
            ' Detalle table is inserted again. Both steps run inside the transaction Modify
            ' opened, so a failed insert leaves the old lines in place after rollback.
            If Borrar_Detalle() Then
                ' The insert's result becomes this method's result, with _MsgError already set on
                ' failure.
                Modificar_Detalle = Insertar_Detalle()
            Else
                ' Borrar_Detalle has already set _MsgError on this path, and Insertar_Detalle is
                ' not run.
                Modificar_Detalle = False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Modificar_Detalle = False
        End Try
    End Function

    ''' <summary>
    ''' Writes six rate columns for each row of the Nauca table in _Data, stopping at the first
    ''' failed update.
    ''' </summary>
    Private Function Modificar_Nauca() As Boolean
        Dim oUpdate As TUpdate

        Try
            oUpdate = New TUpdate(Me._Transaccion.Conexion)
            ' Each row updates one Nauca record by Emp_Id and Nauca_Id, and only the six rate
            ' columns are written. A missing Nauca table raises here, and the Catch returns False.
            For Each mRow As DataRow In Me._Data.Tables("Nauca").Rows
                'Asigna primary keys.
                Me._ColsNauca.Emp_Id = mRow.Item("Emp_Id")
                Me._ColsNauca.Nauca_Id = mRow.Item("Nauca_Id")

                With oUpdate
                    .Table = "Nauca"

                    ' Each row must carry Nauca_Advalorem, Nauca_Ley, Nauca_Otro, Nauca_Selectivo,
                    ' Nauca_Sobretasa and Nauca_Venta. A missing column raises, and the Catch
                    ' returns False.
                    .SetValue("Nauca_Advalorem", New TValue(mRow.Item("Nauca_Advalorem")))
                    .SetValue("Nauca_Ley", New TValue(mRow.Item("Nauca_Ley")))
                    .SetValue("Nauca_Otro", New TValue(mRow.Item("Nauca_Otro")))
                    .SetValue("Nauca_Selectivo", New TValue(mRow.Item("Nauca_Selectivo")))
                    .SetValue("Nauca_Sobretasa", New TValue(mRow.Item("Nauca_Sobretasa")))
                    .SetValue("Nauca_Venta", New TValue(mRow.Item("Nauca_Venta")))

                    ' The filter reads the key back from _ColsNauca, which was just set from the
                    ' same row.
                    .Where(New TField("Emp_Id"), , New TValue(Me._ColsNauca.Emp_Id))
                    .Where(New TField("Nauca_Id"), , New TValue(Me._ColsNauca.Nauca_Id))

                    If .Execute Then
                        ' The TUpdate is reused, so it is cleared between rows.
                        .Clear()
                    Else
                        MENSAJES.Save_Msg(Me, .MSG_Error, "Modificar_Nauca")
                        Me._MsgError = .MSG_Error
                        ' Returning False lets ModificarValoresNauca roll back the rows already
                        ' updated.
                        Modificar_Nauca = False
                        Exit Function
                    End If
                End With
            Next

            Modificar_Nauca = True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Modificar_Nauca = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every Calculo_Detalle row for the key on Col. Remove uses it, and so does
    ''' Modificar_Detalle before the lines are inserted again.
    ''' </summary>
    Private Function Borrar_Detalle() As Boolean
        Dim Sentencia As TDelete

        Try
            Sentencia = New TDelete(Me._Transaccion.Conexion)

            With Sentencia
                .Table = "Calculo_Detalle"
                .Where(New TField("Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                ' Orden_Id is not in the filter, so every line under this Calculo_Id in the branch
                ' is removed.
                .Where(New TField("Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))

                If .Execute Then
                    Borrar_Detalle = True
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Borrar_Detalle")
                    Me._MsgError = .MSG_Error
                    Borrar_Detalle = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Borrar_Detalle = False
        End Try
    End Function

    ''' <summary>
    ''' Adds the lines of the calculation keyed on Col to _Data, each with its article data and the
    ''' rates saved on the line. Nothing already in _Data is cleared.
    ''' </summary>
    Private Function Llenar_Detalle() As Boolean
        Try
            Dim Q As New TQuery(Me._Transaccion.Conexion)

            With Q
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Calculo_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                ' Nauca_Id comes from the article B, not from the line, so it shows the article's
                ' tariff in Articulo rather than the Nauca_Id saved on the line.
                .Selected(New TField("B", "Nauca_Id"))
                .Selected(New TField("A", "Detalle_Fecha"))
                .Selected(New TField("A", "Detalle_Cantidad"))
                .Selected(New TField("A", "Detalle_Cantidad_Fiscal"))
                ' Detalle_Cantidad_Entrada is the divisor Insertar_Detalle uses for
                ' Detalle_Costo_Unitario. For example, 2000 total over 400 entered gives 5.
                .Selected(New TField("A", "Detalle_Cantidad_Entrada"))
                .Selected(New TField("A", "Detalle_Cantidad_Orden"))
                .Selected(New TField("A", "Detalle_Cantidad_Recibido"))
                .Selected(New TField("A", "Detalle_Bonos"))
                .Selected(New TField("A", "Detalle_FOB"))
                .Selected(New TField("A", "Detalle_Flete_Exterior"))
                .Selected(New TField("A", "Detalle_Flete_Nacional"))
                .Selected(New TField("A", "Detalle_Comision"))
                .Selected(New TField("A", "Detalle_Gastos_Aduana"))
                .Selected(New TField("A", "Detalle_Seguro"))
                .Selected(New TField("A", "Detalle_Descuento"))
                .Selected(New TField("A", "Detalle_Financiamiento"))
                .Selected(New TField("A", "Detalle_Advalorem"))
                .Selected(New TField("A", "Detalle_Selectivo"))
                .Selected(New TField("A", "Detalle_Ley6966"))
                .Selected(New TField("A", "Detalle_Sobretasa"))
                .Selected(New TField("A", "Detalle_Ventas"))
                .Selected(New TField("A", "Detalle_Otros_Nauca"))
                .Selected(New TField("A", "Detalle_CIF"))
                .Selected(New TField("A", "Detalle_Costo_Total"))
                ' Detalle_Costo_Unitario is loaded, but Insertar_Detalle does not read it. It
                ' computes the unit cost again from Detalle_Costo_Total and
                ' Detalle_Cantidad_Entrada.
                .Selected(New TField("A", "Detalle_Costo_Unitario"))
                .Selected(New TField("A", "Detalle_Por_Descuento"))
                .Selected(New TField("A", "Detalle_Margen"))
                .Selected(New TField("A", "Detalle_Descuento_Act"))
                .Selected(New TField("A", "Detalle_Unit_Act"))
                ' Articulo_Factor_Unidades is only read here. No write method in this class stores
                ' it.
                .Selected(New TField("B", "Articulo_Factor_Unidades"))
                .Selected(New TField("A", "Detalle_Pedido_Esp"))
                .Selected(New TField("A", "Detalle_Imprevisto"))
                ' Aliased as Detalle_Cubicaje_Producto, the same name Scaneo gives this column.
                .Selected(New TField("B", "Articulo_Cubicaje_Empaque", "Detalle_Cubicaje_Producto"))
                .Selected(New TField("B", "Articulo_Decimales"))
                ' The lot and expiry flags come from the article and are not written back by
                ' Insertar_Detalle.
                .Selected(New TField("B", "Articulo_Aplica_Lote"))
                .Selected(New TField("B", "Articulo_Vence"))
                .Selected(New TField("B", "Articulo_Dias_Vence"))
                .Selected(New TField("B", "Articulo_Codigo_Principal"))
                .Selected(New TField("A", "Detalle_Otros_Gastos_Calculado"))
                .Selected(New TField("A", "Detalle_Otros_Gastos"))
                .Selected(New TField("A", "Detalle_Total_Gastos"))
                .Selected(New TField("A", "Detalle_Aforo_Calculado"))
                .Selected(New TField("A", "Detalle_Aforo"))
                .Selected(New TField("A", "Detalle_Base_Imponible"))
                .Selected(New TField("A", "Detalle_Impuestos"))
                .Selected(New TField("A", "Detalle_Otros_Timbres"))
                .Selected(New TField("A", "Detalle_Inflacion"))

                'Datos de la nauca
                .Selected(New TField("A", "Nauca_Advalorem"))
                ' These rate columns come from the line A, so they hold the rates saved with the
                ' calculation, not the current rates in Nauca.
                .Selected(New TField("A", "Nauca_Ley"))
                .Selected(New TField("A", "Nauca_Otro"))
                .Selected(New TField("A", "Nauca_Selectivo"))
                .Selected(New TField("A", "Nauca_Sobretasa"))
                .Selected(New TField("A", "Nauca_Venta"))

                'Cuadro de orden de compra
                .Selected(New TField("A", "Consolidado_id"))
                ' Consolidado_id and Orden_Id are read from the line itself.
                .Selected(New TField("A", "Orden_Id"))

                ' Article B is matched by equality, so a line whose article is missing from
                ' Articulo drops out of the result.
                .From(New TFrom("Calculo_Detalle", "A", True))
                .From(New TFrom("Articulo", "B", True))

                ' No ordering is requested, so the rows come in whatever order the database
                ' returns. Insertar_Detalle numbers them in that same order.
                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))

                ' Article rows are matched within the same company as the line.
                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))

                'Llama al Open del Objeto TSQLQuery
                If .Open Then
                    ' The table is named Detalle so Insertar_Detalle can find it. Insertar_Detalle
                    ' also reads columns this query does not select, such as Detalle_FOB_Unitario,
                    ' so those must be added to the table before an Insert or Modify.
                    .Data.TableName = "Detalle"
                    ' ListKey calls this right after its Clear and the Encabezado add, so this
                    ' becomes the only Detalle table.
                    Me._Data.Tables.Add(.Data)
                    Llenar_Detalle = True
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Llenar_Detalle")
                    Me._MsgError = .MSG_Error
                    Llenar_Detalle = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Llenar_Detalle = False
        End Try
    End Function

    ''' <summary>
    ''' Loads the rows of Calculo_Fact_Agencia for the calculation keyed on Col into a table named
    ''' Fact_Agencia, added to _Data without clearing it.
    ''' </summary>
    Private Function Llenar_Factura_Agencia() As Boolean
        Try
            Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

            With Sentencia
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Calculo_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Factura_Monto"))

                .From(New TFrom("Calculo_Fact_Agencia", "A", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))

                'Llama al Open del Objeto TSQLQuery
                If .Open Then
                    ' A DataSet rejects a second table with the same name, so a repeat call
                    ' without a Clear in between raises, and the Catch returns False.
                    .Data.TableName = "Fact_Agencia"
                    Me._Data.Tables.Add(.Data)
                    Llenar_Factura_Agencia = True
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Llenar_Factura_Agencia")
                    Me._MsgError = .MSG_Error
                    Llenar_Factura_Agencia = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Llenar_Factura_Agencia = False
        End Try
    End Function

    ''' <summary>
    ''' Loads the rows of Calculo_Fact_Bodegaje for the calculation keyed on Col into a table named
    ''' Fact_Bodegaje, in the same way as the agency invoices.
    ''' </summary>
    Private Function Llenar_Factura_Bodegaje() As Boolean
        Try
            Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

            With Sentencia
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Calculo_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Factura_Monto"))

                .From(New TFrom("Calculo_Fact_Bodegaje", "A", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))

                'Llama al Open del Objeto TSQLQuery
                If .Open Then
                    ' As with Fact_Agencia, a table of this name already in _Data makes the add
                    ' raise, and the method returns False.
                    .Data.TableName = "Fact_Bodegaje"
                    Me._Data.Tables.Add(.Data)
                    Llenar_Factura_Bodegaje = True
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Llenar_Factura_Bodegaje")
                    Me._MsgError = .MSG_Error
                    Llenar_Factura_Bodegaje = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Llenar_Factura_Bodegaje = False
        End Try
    End Function

    ''' <summary>
    ''' Loads the rows of Calculo_Fact_Flete for the calculation keyed on Col into a table named
    ''' Fact_Flete, added to _Data.
    ''' </summary>
    Private Function Llenar_Factura_Flete() As Boolean
        Try
            Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

            With Sentencia
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Calculo_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Factura_Monto"))

                .From(New TFrom("Calculo_Fact_Flete", "A", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))

                'Llama al Open del Objeto TSQLQuery
                If .Open Then
                    ' Naming the table lets the caller reach it by name among the other tables in
                    ' _Data, and a duplicate name raises.
                    .Data.TableName = "Fact_Flete"
                    Me._Data.Tables.Add(.Data)
                    Llenar_Factura_Flete = True
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Llenar_Factura_Flete")
                    Me._MsgError = .MSG_Error
                    Llenar_Factura_Flete = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Llenar_Factura_Flete = False
        End Try
    End Function

    ''' <summary>
    ''' Loads the rows of Calculo_Fact_Proveedor for the calculation keyed on Col into a table named
    ''' Fact_Proveedor, added to _Data.
    ''' </summary>
    Private Function Llenar_Factura_Proveedor() As Boolean
        Try
            Dim Sentencia As New TQuery(Me._Transaccion.Conexion)

            With Sentencia
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Calculo_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Factura_Monto"))

                .From(New TFrom("Calculo_Fact_Proveedor", "A", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Calculo_Id"), , New TValue(Me._Cols.Calculo_Id))

                'Llama al Open del Objeto TSQLQuery
                If .Open Then
                    ' Each of the four invoice tables has its own name, so all four can sit in
                    ' _Data together.
                    .Data.TableName = "Fact_Proveedor"
                    Me._Data.Tables.Add(.Data)
                    Llenar_Factura_Proveedor = True
                Else
                    MENSAJES.Save_Msg(Me, .MSG_Error, "Llenar_Factura_Proveedor")
                    Me._MsgError = .MSG_Error
                    Llenar_Factura_Proveedor = False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Llenar_Factura_Proveedor = False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the scan result in Tables(0) into ColsOrdenExtDet. The column names
    ''' are those the Scaneo query returns, so a result from another query does not fit here.
    ''' </summary>
    Private Sub LlenarArtCalculoImportacion()
        Dim mRow As DataRow
        ' _ColsDetalle is initialized here while only _ColsExtOrdenDet is filled below. After a
        ' successful scan, read the article code from ColsOrdenExtDet.Articulo_Id.
        Me._ColsDetalle.Initialize()
        ' Only the first matching line is used when the article appears on several lines of the
        ' order.
        mRow = Me._Data.Tables(0).Rows(0)

        Me._ColsExtOrdenDet.Emp_Id = mRow.Item("Emp_Id")
        Me._ColsExtOrdenDet.Suc_Id = mRow.Item("Suc_Id")
        Me._ColsExtOrdenDet.Orden_Id = mRow.Item("Orden_Id")
        Me._ColsExtOrdenDet.Detalle_Id = mRow.Item("Detalle_Id")
        ' The column is named Articulo_id here while Scaneo selects Articulo_Id. DataRow lookup by
        ' name falls back to a case-insensitive match, so the two refer to the same column.
        Me._ColsExtOrdenDet.Articulo_Id = mRow.Item("Articulo_id")
        Me._ColsExtOrdenDet.Articulo_Nombre = mRow.Item("Articulo_Nombre")
        Me._ColsExtOrdenDet.Nauca_Id = mRow.Item("Nauca_Id")
        Me._ColsExtOrdenDet.Transito = mRow.Item("Detalle_Transito")
        Me._ColsExtOrdenDet.Fecha = mRow.Item("Detalle_Fecha")
        Me._ColsExtOrdenDet.Bulto = mRow.Item("Detalle_Bulto")
        Me._ColsExtOrdenDet.Cantidad = mRow.Item("Detalle_Cantidad")
        Me._ColsExtOrdenDet.Cancelado = mRow.Item("Detalle_Cancelado")
        Me._ColsExtOrdenDet.Recibido = mRow.Item("Detalle_Recibido")
        Me._ColsExtOrdenDet.Desalmacenado = mRow.Item("Detalle_Desalmacenado")
        Me._ColsExtOrdenDet.Sugerido = mRow.Item("Detalle_Sugerido")
        Me._ColsExtOrdenDet.Bonifica = mRow.Item("Detalle_Bonifica")
        Me._ColsExtOrdenDet.Factor_Unitario = mRow.Item("Detalle_Factor_Unitario")
        Me._ColsExtOrdenDet.Costo_Bruto = mRow.Item("Detalle_Costo_Bruto")
        Me._ColsExtOrdenDet.Porc_Descuento = mRow.Item("Detalle_Porc_Descuento")
        Me._ColsExtOrdenDet.Descuento = mRow.Item("Detalle_Descuento")
        Me._ColsExtOrdenDet.Porc_ProntoPago = mRow.Item("Detalle_Porc_ProntoPago")
        Me._ColsExtOrdenDet.ProntoPago = mRow.Item("Detalle_ProntoPago")
        Me._ColsExtOrdenDet.Costo_Neto = mRow.Item("Detalle_Costo_Neto")
        Me._ColsExtOrdenDet.Porc_Impuesto = mRow.Item("Detalle_Porc_Impuesto")
        Me._ColsExtOrdenDet.Impuesto = mRow.Item("Detalle_Impuesto")
        Me._ColsExtOrdenDet.SubTotal_Bruto = mRow.Item("Detalle_SubTotal_Bruto")
        Me._ColsExtOrdenDet.SubTotal_Neto = mRow.Item("Detalle_SubTotal_Neto")
        Me._ColsExtOrdenDet.Total = mRow.Item("Detalle_Total")
        Me._ColsExtOrdenDet.Estado = mRow.Item("Detalle_Estado")
        Me._ColsExtOrdenDet.Costo_Neto_Dolar = mRow.Item("Detalle_Costo_Neto_Dolar")
        Me._ColsExtOrdenDet.Tipo_Cambio = mRow.Item("Detalle_Tipo_Cambio")
        Me._ColsExtOrdenDet.Pedido_Esp = mRow.Item("Detalle_Pedido_Esp")
        ' Detalle_Cantidad_Fiscal is stored in Almacen_Fiscal.
        Me._ColsExtOrdenDet.Almacen_Fiscal = mRow.Item("Detalle_Cantidad_Fiscal")
        ' Reads the aliased Articulo_Info column under the name Scaneo gave it.
        Me._ColsExtOrdenDet.Cubicaje = mRow.Item("Detalle_Cubicaje_Producto")
        Me._ColsExtOrdenDet.Articulo_Decimales = mRow.Item("Articulo_Decimales")

        mRow = Nothing
    End Sub


    ''' <summary>
    ''' Copies the tariff row into ColsNauca. The row is the first of the last table in _Data, so
    ''' this must run right after that table is added, as ConsultarNauca does.
    ''' </summary>
    Private Sub LlenarValoresNauca()
        Me._ColsNauca.Initialize()
        Dim mRow As DataRow = Me._Data.Tables(Me._Data.Tables.Count - 1).Rows(0)

        Me._ColsNauca.Emp_Id = mRow.Item("Emp_Id")
        Me._ColsNauca.Nauca_Id = mRow.Item("Nauca_Id")
        Me._ColsNauca.Nombre = mRow.Item("Nauca_Nombre")
        Me._ColsNauca.Advalorem = mRow.Item("Nauca_Advalorem")
        ' Ley is read from a column named Nauca_Ley6946, while Modificar_Nauca writes from a row
        ' column named Nauca_Ley. The two methods expect different column sets.
        Me._ColsNauca.Ley = mRow.Item("Nauca_Ley6946")
        Me._ColsNauca.Otro = mRow.Item("Nauca_Otro")
        Me._ColsNauca.Selectivo = mRow.Item("Nauca_Selectivo")
        Me._ColsNauca.Sobretasa = mRow.Item("Nauca_Sobretasa")
        Me._ColsNauca.Venta = mRow.Item("Nauca_Venta")
        ' DAI, IDA, IFAM and Especifico are loaded into ColsNauca, but Modificar_Nauca writes only
        ' its six rate columns.
        Me._ColsNauca.DAI = mRow.Item("Nauca_DAI")
        Me._ColsNauca.IDA = mRow.Item("Nauca_IDA")
        Me._ColsNauca.IFAM = mRow.Item("Nauca_IFAM")
        Me._ColsNauca.Especifico = mRow.Item("Nauca_Especifico")
        Me._ColsNauca.Otro = mRow.Item("Nauca_Otro")
        ' Ganancia_Estimada is read from the column Nauca_Gananacia_Estimada, spelled exactly as
        ' it stands.
        Me._ColsNauca.Ganancia_Estimada = mRow.Item("Nauca_Gananacia_Estimada")
        mRow = Nothing
    End Sub

End Class
