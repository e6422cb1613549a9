' Reads and writes rows of the Promocion_Diaria_Sucursal table through the inherited table-manager
' base. The caller fills Col first, then calls Insert to add a row or Lista_Localizacion to read
' rows back. Both methods build their statements on the inherited _Transaccion connection. On an
' error they record the message through Save_Msg and _MsgError instead of throwing. Insert takes
' the new Promocion_Id from GetNext_Identity, and Lista_Localizacion filters on the Emp_Id and
' Promocion_Id already held in Col.
Imports WELVAVEX.AccesoTablas
Imports Filtros = WELVAVEX.AccesoDatos.OperadoresFiltros

Public Class TPromocionDiariaSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Holds the record that Insert reads from and that Lista_Localizacion uses for its filter; Col
    ''' exposes it so the caller can set Emp_Id, Sucursal_Id and Promocion_Id beforehand.
    ''' </summary>
    Private _Cols As New TRegPromocionDiariaSucursal
    Dim _Bitacora As New WELVAVEX.BITACORASQL.TBitacoraSQL

    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegPromocionDiariaSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegPromocionDiariaSucursal)
            _Cols = Value
        End Set
    End Property

    Protected Overrides Function GetNext_Identity() As Long
        
    End Function

    Public Overrides Function Insert() As Boolean
        Try

            Dim InS As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            ' Any value the caller put in Col.Promocion_Id is replaced here, and that same value
            ' is written below, so the caller can read the new key from Col after Insert.
            _Cols.Promocion_Id = CInt(GetNext_Identity())

            With InS
                .Table = "Promocion_Diaria_Sucursal"
                .Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Into("Promocion_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))
                .Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Sucursal_Id))
                ' The update timestamp comes from the local machine clock via Now(), not from the
                ' database server.
                .Into("Promocion_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now()))

                If .Execute Then
                    Return True
                Else
                    ' The execute error is logged with "Insert" as context and kept in _MsgError,
                    ' so callers only see False.
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source())
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    Public Overrides Function List(Param As AccesoTablas.ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Public Overrides Function Remove() As Boolean

    End Function

    ''' <summary>
    ''' Returns one record per row matching both Emp_Id and Promocion_Id from Col. Only
    ''' Promocion_Id, Sucursal_Id and Consecutivo are filled, so other fields keep their defaults.
    ''' Gives an empty list when nothing matches and Nothing on a query error.
    ''' </summary>
    Public Function Lista_Localizacion() As List(Of TRegPromocionDiariaSucursal)
        Try
            Dim S As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim ResultadoC As New List(Of WELVAVEX.AccesoTablas.TRegPromocionDiariaSucursal)

            With S
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Id", "Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id", "Suc_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo", "Consecutivo"))
                .From(New WELVAVEX.AccesoDatos.TFrom("Promocion_Diaria_Sucursal", "A", True))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), Filtros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Id"), Filtros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))

                If .Open Then


                    ' Columns are read by their select aliases, so "Id" here is the alias given to
                    ' Promocion_Id above.
                    ResultadoC = (From DataRow As Object In .Data.Rows
                                  Select New WELVAVEX.AccesoTablas.TRegPromocionDiariaSucursal With {
                                       .Promocion_Id = DataRow("Id"),
                                       .Sucursal_Id = DataRow("Suc_Id"),
                                       .Consecutivo = DataRow("Consecutivo")}).ToList


                Else
                    Throw New Exception(.MSG_Error)

                End If

                Return ResultadoC
            End With


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source())
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
