Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TPrecioArticuloImportacioncosto
    Inherits TManagerTable

    Private _Cols As TRegPrecioArticuloImportacioncosto

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegPrecioArticuloImportacioncosto
    End Sub

    Property Col() As TRegPrecioArticuloImportacioncosto
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPrecioArticuloImportacioncosto)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            Dim MySql As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            _Cols.Articulo_Importacion_id = Me.GetNext_Identity

            MySql.Table = "Precio_Articulo_Importacion_costo"

            MySql.Into("Emp_Id", New TValue(_Cols.Emp_Id))            
            MySql.Into("Articulo_Importacion_id", New TValue(_Cols.Articulo_Importacion_id))
            MySql.Into("Parametro_Fecha_Actualizacion", New TValue(Now))                  

            If MySql.Execute Then                
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "Insert")
                _MsgError = MySql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Dim MySql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            MySql.Table = "Precio_Articulo_Importacion_costo"
            
            MySql.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            MySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MySql.Where(New TField("Articulo_Importacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Importacion_id))

            If MySql.Execute Then                
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "Update")
                _MsgError = MySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim MySql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            MySql.Table = "Precio_Articulo_Importacion_costo"
            MySql.Where(New TField("Articulo_Importacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Importacion_id))

            MySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))            

            If MySql.Execute Then                
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "Remove")
                _MsgError = MySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Dim MySql As New TQuery(_Transaccion.Conexion)

            MySql.Selected(New TField("A", "Emp_Id"))            
            MySql.Selected(New TField("A", "Articulo_Importacion_id"))

            MySql.From(New TFrom("Precio_Articulo_Importacion_costo", "A", True))
            
            MySql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MySql.Where(New TField("A", "Articulo_Importacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Importacion_id))


            If MySql.Open Then
                If MySql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(MySql.Data)
                    Record_Load()
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                End If
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "ListKey")
                _MsgError = MySql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim MySql As New TQuery(_Transaccion.Conexion)
            
            MySql.Selected(New TField("A", "Emp_Id", "Emp_Id"))                             
            MySql.Selected(New TField("A", "Articulo_Importacion_id", "Articulo_Importacion_id")) 

            MySql.From(New TFrom("Precio_Articulo_Importacion_costo", "A", True))
            
            MySql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            MySql.Where(New TField("A", "Articulo_Importacion_id"), OperadoresFiltros.Igual, New TValue(Param.Id))                        

            If MySql.Open Then                
                _Eof = MySql.RowCount <= 0
                Clear()
                _Data.Tables.Add(MySql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "List")
                _MsgError = MySql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Ultimo(ByVal Param As ParamFilter) As Boolean
        Try
            Dim MySql As New TQuery(_Transaccion.Conexion)

            MySql.Selected(New TMax(New TField("A", "Articulo_Importacion_id"), "Articulo_Importacion_id"))                             

            MySql.From(New TFrom("Precio_Articulo_Importacion_costo", "A", True))

            MySql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))            

            If MySql.Open Then                
                _Eof = MySql.RowCount <= 0
                Clear()
                _Data.Tables.Add(MySql.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "List")
                _MsgError = MySql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Generar(ByVal pEmpresa As Integer, ByVal pUsuario As String) As String
        Try

            Dim MySql As New TStoreProcedure(_Transaccion.Conexion)
            Dim Tabla As New DataSet

            MySql.ResultData = True
            MySql.SpName = "Precio_Importacion_Costo"

            MySql.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            MySql.Param(New TValue(pUsuario), TTipoParamSP.Input)            

            If MySql.Execute Then
                MySql.Data.TableName = "Encabezado"
                If _Data.Tables.Contains("Encabezado") Then _Data.Tables.Remove("Encabezado")
                _Data.Tables.Add(MySql.Data)
                Return ""
            Else
                Throw New Exception(MySql.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function

    Public Function Autorizo(ByVal pEmpresa As Integer, ByVal pImportacion_id As Integer, Articulo_Id As String) As String
        Try

            Dim MySql As New TStoreProcedure(_Transaccion.Conexion)
            Dim Tabla As New DataSet

            MySql.ResultData = False
            MySql.SpName = "Precio_Importacion_Costo_Autorizo"

            MySql.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            MySql.Param(New TValue(pImportacion_id), TTipoParamSP.Input)
            MySql.Param(New TValue(Articulo_Id), TTipoParamSP.Input)

            If MySql.Execute Then
                If Not IsNothing(MySql.Data) Then
                    If Tabla.Tables.Count = 0 Then
                        MySql.Data.TableName = "Tabla"
                        Tabla.Tables.Add(MySql.Data)
                    Else
                        Tabla.Tables(0).Merge(MySql.Data.Copy)
                    End If
                End If
            Else
                Throw New Exception(MySql.MSG_Error)
            End If
            Autorizo = ""
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function

    Public Function Rechazo(ByVal pEmpresa As Integer, ByVal pImportacion_id As Integer, Articulo_Id As String) As String
        Try

            Dim MySql As New TStoreProcedure(_Transaccion.Conexion)
            Dim Tabla As New DataSet

            MySql.ResultData = False
            MySql.SpName = "Precio_Importacion_Costo_Rechazo"

            MySql.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            MySql.Param(New TValue(pImportacion_id), TTipoParamSP.Input)
            MySql.Param(New TValue(Articulo_Id), TTipoParamSP.Input)

            If MySql.Execute Then
                If Not IsNothing(MySql.Data) Then
                    If Tabla.Tables.Count = 0 Then
                        MySql.Data.TableName = "Tabla"
                        Tabla.Tables.Add(MySql.Data)
                    Else
                        Tabla.Tables(0).Merge(MySql.Data.Copy)
                    End If
                End If
            Else
                Throw New Exception(MySql.MSG_Error)
            End If
            Return ""
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Importacion_id = .Item("Articulo_Importacion_id")                                    
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim MySql As New TQuery(_Transaccion.Conexion)

        MySql.Selected(New TMax(New TField("A", "Articulo_Importacion_id"), "Maximo"))
        MySql.From(New TFrom("Precio_Articulo_Importacion_costo", "A", True))
        MySql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))                

        If MySql.Open Then
            If IsDBNull(MySql.Data.Rows(0).Item("Maximo")) Then Return 1
            Return MySql.Data.Rows(0).Item("Maximo") + 1
        Else
            Throw New Exception(MySql.MSG_Error)
        End If
    End Function

End Class

Public Class TPrecioArticuloXProveedor
    Inherits TManagerTable

    Private _Cols As TRegPrecioArticuloXProveedor

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegPrecioArticuloXProveedor
    End Sub

    Property Col() As TRegPrecioArticuloXProveedor
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPrecioArticuloXProveedor)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim MySql As New TInsert(_Transaccion.Conexion)
            MySql.Table = "Precio_Articulo_X_Proveedor"
            MySql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            MySql.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            MySql.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            MySql.Into("PAxP_Orden", New TValue(_Cols.PAxP_Orden))
            MySql.Into("Articulo_Proveedor_Fecha_Modificacion", New TValue(Now))
            If MySql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "Insert")
                _MsgError = MySql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim MySql As New TUpdate(_Transaccion.Conexion)
            MySql.Table = "Precio_Articulo_X_Proveedor"
            MySql.SetValue("PAxP_Orden", New TValue(_Cols.PAxP_Orden))
            MySql.SetValue("Articulo_Proveedor_Fecha_Modificacion", New TValue(Now))

            MySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MySql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            MySql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))            

            If Not MySql.Execute Then
                Throw New Exception(MySql.MSG_Error)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim MySql As New TDelete(_Transaccion.Conexion)
            MySql.Table = "Precio_Articulo_X_Proveedor"

            MySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MySql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))            

            If MySql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "Remove")
                _MsgError = MySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Dim MySql As New TQuery(_Transaccion.Conexion)

            MySql.Selected(New TField("A", "Emp_Id"))
            MySql.Selected(New TField("A", "Articulo_Id"))
            MySql.Selected(New TField("A", "Prov_Id"))

            MySql.From(New TFrom("Precio_Articulo_X_Proveedor", "A", True))
            
            MySql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MySql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            MySql.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))

            If MySql.Open Then
                If MySql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(MySql.Data)
                    Record_Load()
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                End If
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "ListKey")
                _MsgError = MySql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim MySql As New TQuery(_Transaccion.Conexion)
      
            MySql.Selected(New TField("A", "Prov_id", "Id"))
            MySql.Selected(New TField("B", "Prov_Nombre", "Nombre"))
            MySql.Selected(New TField("A", "PAxP_Orden", "Orden"))
            MySql.From(New TFrom("Precio_Articulo_X_Proveedor", "A", True))
            MySql.From(New TFrom("Proveedor", "B", True))
            MySql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            MySql.Where(New TField("B", "Prov_id"), OperadoresFiltros.Igual, New TField("A", "Prov_id"))
            MySql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            MySql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            MySql.OrdenBy("A", "PAxP_Orden", TipoOrden.Ascendente)

            If MySql.Open Then
                _Eof = MySql.RowCount <= 0
                Clear()
                _Data.Tables.Add(MySql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "List")
                _MsgError = MySql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Prov_Id = .Item("Prov_Id")

        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
