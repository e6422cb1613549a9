' Manages rows of PV_Alerta_Articulo, which link an alert id to article ids, on the connection and
' transaction inherited from TManagerTable. Callers fill Col with Alerta_Id and Articulo_Id before
' calling Insert, Remove, Lista or the wizard, and every method reads its keys from that shared
' record. Deletions first write each removed row's id into the Bit_Tabla_Borrar log and only then
' delete. The wizard replaces an alert's article set inside one transaction: it deletes the old
' rows and logs them, then runs an INSERT ... SELECT over the articles picked by the filter.
' Failures come back as False or Nothing, with the text in _MsgError.
#Region "Imports"

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

#End Region

Public Class TPVAlertaArticulo
    Inherits TManagerTable


#Region "Atributos"


    ''' <summary>
    ''' Current record: Insert writes the new Id back here, and every query takes its Alerta_Id and
    ''' Articulo_Id from it.
    ''' </summary>
    Private _Cols As New TRegPVAlertaArticulo


    Private _Bitacora As New TBitacoraSQL


#End Region

#Region "Constructores"

    ''' <summary>
    ''' Commands below run on the inherited _Transaccion.Conexion, not on pConexion directly.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)

        MyBase.New(pConexion)

    End Sub

#End Region

#Region "Propiedades"

    Public Property Col() As WELVAVEX.AccesoTablas.TRegPVAlertaArticulo
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegPVAlertaArticulo)
            _Cols = Value
        End Set
        Get
            Return _Cols
        End Get
    End Property

#End Region

#Region "Funciones Públicas"

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    ''' <summary>
    ''' Adds one link row stamped with the client's Now, then fills _Cols.Id so the caller can find
    ''' the new row.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim com As New TInsert(_Transaccion.Conexion)
            com.Table = "PV_Alerta_Articulo"

            com.Into("PV_Alerta_Id", New TValue(_Cols.Alerta_Id))
            com.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            com.Into("PV_Alerta_Articulo_Fec_Actualizacion", New TValue(Now))


            If com.Execute() Then

                ' @@IDENTITY returns the last identity this connection generated, so it is read
                ' right after the insert to fill _Cols.Id. If this read fails, Insert returns
                ' False with the reason in _MsgError.
                Dim ssql As New TQuery(_Transaccion.Conexion)
                ssql.Selected(New TField("@@IDENTITY"))

                If ssql.Open Then
                    ' Row 0, column 0 holds the one selected value; if @@IDENTITY came back NULL,
                    ' CInt would throw and the Catch below would return False.
                    _Cols.Id = CInt(ssql.Data.Rows(0).Item(0))

                Else
                    Save_Msg(Me, ssql.MSG_Error, "Insert")
                    _MsgError = ssql.MSG_Error
                    Return False
                End If

                Return True
            Else
                Save_Msg(Me, com.MSG_Error, "Insert")
                _MsgError = com.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Unlike the other error paths, this one passes ex.Source rather than the method name
            ' as the location.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    ''' <summary>
    ''' Deletes every row that matches both Alerta_Id and Articulo_Id from Col, after logging each
    ''' match, so the log gets one entry per deleted row. If nothing matches, nothing is logged, yet
    ''' the DELETE still runs and returns True.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try

            Dim BIt As New TBitTablaBorrar(_Transaccion.Conexion)

            Dim ssql As New TQuery(_Transaccion.Conexion)
            ssql.Selected(New TField("PV_Alerta_Articulo_Id"))
            ssql.From(New TFrom("PV_Alerta_Articulo", "A", True))
            ssql.Where(New TField("A", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Alerta_Id))
            ssql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If ssql.Open Then
                'Bitacora
                For Each registro As DataRow In ssql.Data.Rows
                    ' One BIt instance is reused, and its Col fields are overwritten for each row
                    ' before its Insert.
                    BIt.Col.Tabla_Nombre = "PV_Alerta_Articulo"
                    BIt.Col.Consecutivo = CLng(registro("PV_Alerta_Articulo_Id"))
                    ' A log failure jumps to the Catch, so the DELETE never runs; entries already
                    ' logged stay unless an outer transaction rolls back.
                    If Not BIt.Insert Then Throw New Exception(BIt.MSG_Error)
                Next
            Else
                Throw New Exception(ssql.MSG_Error)
            End If


            Dim com As New TDelete(_Transaccion.Conexion)
            com.Table = "PV_Alerta_Articulo"

            com.Where(New TField("PV_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Alerta_Id))
            com.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If com.Execute() Then

                Return True
            Else
                Save_Msg(Me, com.MSG_Error, "Remove")
                _MsgError = com.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the articles linked to Col.Alerta_Id, without Id. The list is empty when there are
    ''' no links and Nothing on failure, so callers must check for both.
    ''' </summary>
    Public Function Lista() As List(Of TRegPVAlertaArticulo)

        Try
            Dim resultado As New List(Of TRegPVAlertaArticulo)

            Dim ssql As New TQuery(_Transaccion.Conexion)
            ssql.Selected(New TField("A", "PV_Alerta_Id"))
            ssql.Selected(New TField("A", "Articulo_Id"))
            ssql.From(New TFrom("PV_Alerta_Articulo", "A", True))
            ssql.Where(New TField("PV_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Alerta_Id))

            If ssql.Open Then
                ' Alerta_Id is read as Integer, but Articulo_Id is read as text with CStr.
                resultado = (From A In ssql.Data.Rows
                        Select New TRegPVAlertaArticulo With {.Alerta_Id = CInt(A("PV_Alerta_Id")), .Articulo_Id = CStr(A("Articulo_Id"))}).ToList
            Else
                Throw New Exception(ssql.MSG_Error)
            End If


            Return resultado

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

#End Region

    '    Definir Wizard

    Public Function Ejecutar_Articulos_Wizard(ByVal pParam As ParamFilter, ByVal pDatos As List(Of TRegPVAlertaArticulo)) As Boolean

        ' Delete and insert share one transaction, so if either step fails, RollBack undoes both
        ' and the alert keeps its earlier articles.
        Try

            _Transaccion.BeginTransaction()

            ' Deletion must come first to clear the alert's old links before new ones go in. It
            ' keys on _Cols.Alerta_Id, while the insert uses pParam.Alerta, so both must name the
            ' same alert for this to be a replacement.
            If Not Delete_Articulos_Wizard() Then Throw New Exception(_MsgError)

            If Not Insert_Articulos_Wizard(pParam) Then Throw New Exception(_MsgError)

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Private Function Delete_Articulos_Wizard() As Boolean
        Try
            ' A TInsert with a From clause becomes INSERT ... SELECT, copying every
            ' PV_Alerta_Articulo_Id of the alert into Bit_Tabla_Borrar in a single statement.
            Dim ssql As New TInsert(_Transaccion.Conexion)
            ssql.Table = "Bit_Tabla_Borrar"
            ssql.Into("Tabla_Nombre", New TValue("PV_Alerta_Articulo"))
            ssql.Into("Consecutivo", New TField("PV_Alerta_Articulo_Id"))
            ssql.Into("Tabla_Fec_Borra", New TValue(Now))

            ssql.From(New TFrom("PV_Alerta_Articulo", True))
            ssql.Where(New TField("PV_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Alerta_Id))

            If Not ssql.Execute Then
                Throw New Exception(ssql.MSG_Error)
            End If

            ' Runs after the log insert, so the ids are still there to be selected.
            Dim sDelete As New TDelete(_Transaccion.Conexion)
            sDelete.Table = "PV_Alerta_Articulo"
            sDelete.Where(New TField("PV_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Alerta_Id))

            If Not sDelete.Execute Then
                Throw New Exception(sDelete.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            ' No Save_Msg here; the message reaches Ejecutar_Articulos_Wizard through _MsgError
            ' and is logged there.
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    Private Function Insert_Articulos_Wizard(ByVal pParam As ParamFilter) As Boolean
        Dim retorno As Boolean = True

        Try

            Dim ssql As New TQuery(_Transaccion.Conexion)
            If pParam.Proveedores <> "Todos" Then
                ' Con filtro por Proveedor

                ssql.Distinct = True
                ssql.Selected(New TField("A", "Articulo_Id", "Id"))
                ssql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                ssql.Selected(New TField("A", "Articulo_Servicio_externo", "Servicio_externo"))

                ssql.From(New TFrom("Articulo_Info", "A", True))
                ssql.From(New TFrom("Articulo_X_Proveedor", "B", True))

                ssql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                If pParam.Casas <> "Todas" Then ssql.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(pParam.Casas))
                If pParam.Marcas <> "Todas" Then ssql.Where(New TField("A", "Marca_Id"), OperadoresFiltros.En, New TConjunto(pParam.Marcas))
                If pParam.Categorias <> "Todas" Then
                    ' Subcategorias is applied only when Categorias is restricted; otherwise its
                    ' value is ignored.
                    ssql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(pParam.Categorias))
                    ssql.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.En, New TConjunto(pParam.Subcategorias))
                End If

                ssql.Where(New TField("B", "Prov_Id"), OperadoresFiltros.En, New TConjunto(pParam.Proveedores))
                ssql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                ssql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                ' Article ids go through TConjuntoString, matching the text type Lista reads them
                ' as, while the other sets use TConjunto.
                If pParam.Articulos <> "Todos" Then ssql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(pParam.Articulos))
            Else
                ' Sin filtro por Proveedor

                ssql.Selected(New TField("A", "Articulo_Id", "Id"))
                ssql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                ssql.Selected(New TField("A", "Articulo_Servicio_externo", "Servicio_externo"))

                ' Without a provider filter only the Articulo table is read, so no join rows
                ' repeat and Distinct is not set.
                ssql.From(New TFrom("Articulo", "A", True))

                ssql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                If pParam.Casas <> "Todas" Then ssql.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(pParam.Casas))
                If pParam.Marcas <> "Todas" Then ssql.Where(New TField("A", "Marca_Id"), OperadoresFiltros.En, New TConjunto(pParam.Marcas))
                If pParam.Categorias <> "Todas" Then
                    ssql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(pParam.Categorias))
                    ssql.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.En, New TConjunto(pParam.Subcategorias))
                End If

                If pParam.Articulos <> "Todos" Then ssql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(pParam.Articulos))
            End If


            Dim sInsert As New TInsert(_Transaccion.Conexion)
            sInsert.Table = "PV_Alerta_Articulo"

            ' The article query becomes the derived table tmp. Each of its rows becomes one link
            ' with tmp.Id as Articulo_Id, and Nombre and Servicio_externo are not copied. Unlike
            ' Insert, no update date is written.
            sInsert.From(New TFrom(ssql, "tmp"))
            sInsert.Into("PV_Alerta_Id", New TValue(pParam.Alerta))
            sInsert.Into("Articulo_Id", New TField("tmp", "Id"))

            If sInsert.Execute Then
                ' After success the command is cleared, and retorno keeps its initial True.
                sInsert.Clear()
            Else
                Save_Msg(Me, sInsert.MSG_Error, "Insertar_Articulos")
                _MsgError = sInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            retorno = False
        End Try

        Return retorno

    End Function

    ''' <summary>
    ''' Returns True when Col.Alerta_Id already links pArticulo_Id. A failed query also returns
    ''' False, so only _MsgError tells "absent" from "error".
    ''' </summary>
    Private Function ExisteArticulo(ByVal pArticulo_Id As String) As Boolean
        Dim retorno As Boolean = False

        Try

            Dim ssql As New TQuery(_Transaccion.Conexion)
            ssql.Selected(New TField("A", "PV_Alerta_Articulo_Id"))
            ssql.From(New TFrom("PV_Alerta_Articulo", "A", True))
            ssql.Where(New TField("A", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Alerta_Id))
            ssql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            If ssql.Open Then
                retorno = (ssql.RowCount > 0)
            Else
                Save_Msg(Me, ssql.MSG_Error, "Existe Articulo")
                _MsgError = ssql.MSG_Error
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' Builds one record per row returned by TDescuento.Consultar_Articulos_Por_Asociar, each
    ''' tagged with Col.Alerta_Id and the row's Id as text.
    ''' </summary>
    Private Function Insert_Todos_Articulos_Wizard(ByVal pParam As ParamFilter) As Boolean
        Dim retorno As Boolean = True

        Try

            Dim lista As New List(Of TRegPVAlertaArticulo)
            Dim sDevolucion As New TDescuento(_Transaccion.Conexion)
            If sDevolucion.Consultar_Articulos_Por_Asociar(pParam) Then
                ' A Nothing DataSet, a DataSet with no tables and an empty first table all raise
                ' the same "no articles" message.
                If Not IsNothing(sDevolucion.Data) AndAlso sDevolucion.Data.Tables.Count > 0 AndAlso sDevolucion.Data.Tables(0).Rows.Count > 0 Then
                    lista = (From A In sDevolucion.Data.Tables(0).Rows
                            Select New TRegPVAlertaArticulo With {
                                           .Alerta_Id = _Cols.Alerta_Id,
                                           .Articulo_Id = CStr(A("Id"))}).ToList
                Else
                    Throw New Exception("No hay artículos para insertar.")
                End If
            Else
                Throw New Exception(sDevolucion.MSG_Error)
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            retorno = False
        End Try

        Return retorno
    End Function

End Class
