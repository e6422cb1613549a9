' Maps rows of the Proveedor_Agencia_Ftp table onto the TManagerTable contract. Each row links a
' company, supplier and agency to an FTP entry and its URL. Callers fill Col with key values and
' then call Insert, Modify, Remove or ListKey. Each of these builds a command with the WELVAVEX
' builders on the connection of the inherited _Transaccion and runs it. ListKey copies the first
' result row back into Col through Record_Load, while List leaves its result set in _Data and
' resets Col. On failure, each method logs with Save_Msg, stores the text in _MsgError and returns
' False instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TProveedorAgenciaFtp : Inherits TManagerTable

    ''' <summary>
    ''' Current record: the key and column values the commands read, and the target that Record_Load
    ''' fills after a successful ListKey.
    ''' </summary>
    Private _Cols As New TRegProveedorAgenciaFtp

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "Manejo de Propiedades"

    ''' <summary>
    ''' Returns the same instance the commands read, so setting fields on it changes the next
    ''' Insert, Modify, Remove or ListKey; the setter swaps in a whole new record.
    ''' </summary>
    Public Property Col() As TRegProveedorAgenciaFtp
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegProveedorAgenciaFtp)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Manejo de Tablas"


    ''' <summary>
    ''' Writes all key columns and the URL from Col; the update date comes from the local clock
    ''' (Now), not from Col.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try

            Dim sqlComan As New TInsert(_Transaccion.Conexion)

            With sqlComan
                .Table = "Proveedor_Agencia_Ftp"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Prov_Id", New TValue(_Cols.Prov_Id))
                .Into("Agencia_Id", New TValue(_Cols.Agencia_Id))
                .Into("FTP_Id", New TValue(_Cols.FTP_Id))
                .Into("Agencia_FTP_URL", New TValue(_Cols.Agencia_FTP_URL))
                .Into("Agencia_FTP_Fec_Actualizacion", New TValue(Now))

                ' A False from Execute carries the builder's own message; it is both logged and
                ' kept in _MsgError so the caller can show it.
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            ' Exceptions, such as a failed connection, end in the same False result as a failed
            ' Execute, so callers only need to test the return value.
            Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Changes only the update date, set to Now; the row is located by all four key columns, so Col
    ''' must carry Emp_Id, Prov_Id, Agencia_Id and FTP_Id.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim sqlComan As New TUpdate(_Transaccion.Conexion)

            With sqlComan
                .Table = "Proveedor_Agencia_Ftp"
                .SetValue("Agencia_Fec_Actualizacion", New TValue(Now))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                .Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))
                .Where(New TField("FTP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.FTP_Id))

                If .Execute Then
                    Return True
                Else
                    ' Failures here are logged under the label "Update", not under the method
                    ' name.
                    Save_Msg(Me, .MSG_Error, "Update")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Filters on company, supplier and agency only, so every FTP row of that combination is
    ''' deleted, whatever its FTP_Id.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try

            Dim sqlComan As New TDelete(_Transaccion.Conexion)

            With sqlComan
                .Table = "Proveedor_Agencia_Ftp"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                .Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads by company, supplier and agency. If several FTP rows match, Record_Load loads only the
    ''' first one into Col. When nothing matches, it returns False with "No hay datos" and a reset
    ''' Col, so a False here can mean no data rather than an error; _Eof distinguishes the two.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim sqlComan As New TQuery(_Transaccion.Conexion)
            With sqlComan
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("A", "Agencia_Id"))
                .Selected(New TField("A", "FTP_Id"))
                .Selected(New TField("A", "Agencia_FTP_URL"))
                .Selected(New TField("A", "Agencia_Fec_Actualizacion"))
                .From(New TFrom("Proveedor_Agencia_Ftp", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                .Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        ' Record_Load reads Tables(0).Rows(0), so the query result must be the
                        ' first table in _Data when it runs.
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
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Joins Proveedor_Ftp on company and FTP id to return each FTP's name as "Url" and its id as
    ''' "CodFtp", with a constant 0 as "Id". Rows are limited to the company, supplier and agency in
    ''' Param; when TipoFiltro is TParam.Id, Param.Id further narrows the result to a single FTP.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try
            Dim sqlComan As New TQuery(_Transaccion.Conexion)
            With sqlComan
                .Selected(New TField("", "0", "Id"))
                .Selected(New TField("A", "FTP_Id", "Ftp"))
                .Selected(New TField("B", "FTP_Nombre", "Url"))
                .Selected(New TField("B", "FTP_ID", "CodFtp"))
                .From(New TFrom("Proveedor_Agencia_Ftp", "A", True))
                .From(New TFrom("Proveedor_Ftp", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Ftp_id"), OperadoresFiltros.Igual, New TField("B", "Ftp_id"))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
                .Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(Param.Agencia))

                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Ftp_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                If .Open Then
                    ' Unlike ListKey, an empty result still returns True: with RowCount 0, _Eof
                    ' becomes True and the caller gets an empty table in _Data.
                    _Eof = (.RowCount <= 0)

                    Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = ""
                    ' List does not load a current record, so Col is cleared to keep it from
                    ' holding values of an earlier ListKey.
                    _Cols.Initialize()

                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

    Public Function Obtener_Agencia_x_Sucursal() As Boolean
        Try
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Obtener_Agencia_x_Sucursal")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure with company and supplier from Col plus the origin and destination
    ''' agency ids. The parameters are added without names, so their order must match the
    ''' procedure's parameter order.
    ''' </summary>
    Public Function Actualizar_Catalogo_Agencia_Proveedor(pAgencia_Origen_Id As Integer, pAgencia_Destino_Id As Integer) As Boolean
        ' CU_Actualizar_Catalogo_Agencia_Proveedor
        Try

            Dim sp As New TStoreProcedure(_Transaccion.Conexion)
            sp.SpName = "CU_Actualizar_Catalogo_Agencia_Proveedor"

            sp.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Prov_Id), TTipoParamSP.Input)
            sp.Param(New TValue(pAgencia_Origen_Id), TTipoParamSP.Input)
            sp.Param(New TValue(pAgencia_Destino_Id), TTipoParamSP.Input)

            If sp.Execute Then
                Return True
            Else
                Save_Msg(Me, sp.MSG_Error, "Actualizar_Catalogo_Agencia_Proveedor")
                Me._MsgError = sp.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Actualizar_Catalogo_Agencia_Proveedor")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        ' Clearing first means the update date keeps its initialized value when the column is
        ' DBNull.
        _Cols.Initialize()

        ' Only the first row is read. CInt and CStr throw on DBNull in the key or URL columns;
        ' since ListKey calls this inside its Try, such a row makes ListKey return False.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Prov_Id = CInt(.Item("Prov_Id"))
            _Cols.Agencia_Id = CInt(.Item("Agencia_Id"))
            _Cols.FTP_Id = CStr(.Item("FTP_Id"))
            _Cols.Agencia_FTP_URL = CStr(.Item("Agencia_FTP_URL"))
            If Not IsDBNull(.Item("Agencia_Fec_Actualizacion")) Then _Cols.Fec_Actualizacion = CDate(.Item("Agencia_Fec_Actualizacion"))
        End With

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
