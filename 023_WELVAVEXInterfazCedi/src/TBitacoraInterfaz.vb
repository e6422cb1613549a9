Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
''' <summary>
''' Log of the documents sent to and received from the central warehouse (table
''' CEDI_Interfaz_Bitacora). Insert writes on the log's own connection (Transaccion_Bitacora), so
''' an entry stays even when the caller's transaction is rolled back; List reads on the caller's.
''' </summary>
Public Class TBitacoraInterfaz
    Inherits TManagerTable

    Protected _Cols As New TRegBitacoraInterfaz
    Public Property Col() As TRegBitacoraInterfaz
        Get
            Return _Cols
        End Get
        Set(value As TRegBitacoraInterfaz)
            _Cols = value
        End Set
    End Property

    Protected _Transaccion_Bitacora As TTransaction
    Public ReadOnly Property Transaccion_Bitacora() As TTransaction
        Get
            Return _Transaccion_Bitacora
        End Get
    End Property

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        If pConexion.TipoBD = TipoBaseDatos.ORACLE Then
            _Transaccion_Bitacora = New TTransaction(New Acceso_ORACLE(pConexion.StringDeConexion, pConexion.TipoBD))
        Else
            _Transaccion_Bitacora = New TTransaction(New Acceso_MSSQLServer(pConexion.StringDeConexion, pConexion.TipoBD))
        End If
        _Cols.Initialize()
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            Dim pInsert As New TInsert(_Transaccion_Bitacora.Conexion)
            With pInsert
                .Table = "CEDI_Interfaz_Bitacora"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                .Into("Documento_Tipo", New TValue(_Cols.Documento_Tipo))
                .Into("Documento_Id", New TValue(_Cols.Documento_Id))
                .Into("Documento_Referencia", New TValue(_Cols.Documento_Id_Referencia))
                .Into("Descripcion", New TValue(_Cols.Descripcion))
                .Into("Estado", New TValue(_Cols.Estado))
                .Into("Fecha_Actualiza", New TValue(Now))
                .Into("Usuario_Actualiza", New TValue(_Cols.Usuario_Actualiza))
                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The entries of one company, branch and warehouse whose Param.Filtro column holds
    ''' Param.Referencia; with Filtrar_x_Tipo only those of document type Param.Nombre, and with
    ''' Estado = TEstadoEntrega.Procesada only the successful ones ("EX"). True when any is found.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim pSelect As New TQuery(_Transaccion.Conexion)
            With pSelect
                .Selected(New TField("Emp_Id"))
                .Selected(New TField("Suc_Id"))
                .Selected(New TField("Bodega_Id"))
                .Selected(New TField("Documento_Tipo"))
                .Selected(New TField("Documento_Id"))
                .Selected(New TField("Documento_Referencia"))
                .Selected(New TField("Descripcion"))
                .Selected(New TField("Estado"))
                .Selected(New TField("Fecha_Actualiza"))
                .Selected(New TField("Usuario_Actualiza"))
                .From(New TFrom("CEDI_Interfaz_Bitacora", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
                .Where(New TField(Param.Filtro), OperadoresFiltros.Igual, New TValue(Param.Referencia))
                If Param.Filtrar_x_Tipo Then
                    .Where(New TField("Documento_Tipo"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
                End If
                If Param.Estado = TEstadoEntrega.Procesada Then
                    .Where(New TField("Estado"), OperadoresFiltros.Igual, New TValue(TEstadoBitacoraInterfaz.Exito))
                End If
            End With

            If pSelect.Open Then
                Clear()
                pSelect.Data.TableName = "CEDI_Interfaz_Bitacora"
                _Data.Tables.Add(pSelect.Data)
                _Eof = pSelect.RowCount <= 0
                Return Not _Eof
            Else
                Save_Msg(Me, pSelect.MSG_Error, "List")
                _MsgError = pSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class

''' <summary>Log filter values: Procesada asks for the entries of documents already processed.</summary>
Public Structure TEstadoEntrega
    Public Const Procesada As String = "1"
    Public Const Despachado As String = TCediInterfazColaEnvio.Tipo_Doc.Despacho
End Structure

Public Structure TEstadoBitacoraInterfaz
    Public Const Exito As String = "EX"
End Structure

''' <summary>Log columns the filters name.</summary>
Public Structure TCampos
    Public Const Documento_Referencia As String = "Documento_Referencia"
End Structure

''' <summary>Names of the interface tables loaded into TCediInterfaz.Data.</summary>
Public Structure TCediTabla
    Public Const CEFA_SELTAVEX_ENV_ENTREGA As String = "CEFA_SELTAVEX_ENV_ENTREGA"
End Structure

''' <summary>Desp_Estado of a dispatch the interface prepares (part 012 TDespacho).</summary>
Public Structure TEstado_CEDI
    Public Const Preparado As String = "PR"
End Structure

Public Structure TEstadoDespacho
    Public Const Preparado As String = TEstado_CEDI.Preparado
End Structure
