' Business wrappers that read the electronic-invoicing origin list and load or save one issuer's
' invoicing parameters. Each class pairs the base transaction opened for Compras with a second one
' for Facturacion_Electronica. Each method passes both connections to a table object and closes
' both in Finally, so every call ends with them closed.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.FacturacionElectronica


''' <summary>
''' TOrigenFE Lista de ORIGENES DE FE
''' </summary>
Public Class TOrigenFE
    Inherits TControlBusiness
    'Clase de acceso a datos
    Protected _Transaccion_FE As TTransaction

    Public Sub New()
        MyBase.New(GalvoVel.Compras)

        ' Second transaction named from Facturacion_Electronica; its connection goes first to the
        ' table objects, ahead of the base one.
        _Transaccion_FE = New TTransaction(GalvoVel.Facturacion_Electronica.ToString, "")

    End Sub


    Public Function Origen_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegOrigen)
        Origen_Lista = Nothing
        Try
            Origen_Lista = New TOrigen_FE(_Transaccion_FE.Conexion, _Transaccion.Conexion).Lista(pParam)

        Catch ex As Exception
            Origen_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FE.Conexion.Close()
        End Try
    End Function

End Class

Public Class TParametroFE
    Inherits TControlBusiness

    'Clase de acceso a datos
    Protected _Transaccion_FE As TTransaction

    Public Sub New()
        MyBase.New(GalvoVel.Compras)

        _Transaccion_FE = New TTransaction(GalvoVel.Facturacion_Electronica.ToString, "")

    End Sub


    Public Function Parametros_Load(ByVal pConexion As String, pEmisor As Integer) As TRegParametroFE
        Parametros_Load = Nothing
        Try

            Dim Tabla_FE As New TParametro_FE(_Transaccion_FE.Conexion, _Transaccion.Conexion)
            ' A false Load leaves the result Nothing, just as an exception does, so callers see
            ' both cases alike.
            If Tabla_FE.Load(pEmisor) Then
                Parametros_Load = Tabla_FE.Col
            End If

        Catch ex As Exception
            Parametros_Load = Nothing
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FE.Conexion.Close()
        End Try
    End Function


    Public Function Parametros_Save(ByVal pConexion As String, ByVal pDatos As TRegParametroFE, pEmisor As Integer) As String
        ' Nothing means success; otherwise the result is the table's error text, or the exception
        ' message when Save throws.
        Parametros_Save = Nothing
        Try
            Dim Tabla_FE As New TParametro_FE(_Transaccion_FE.Conexion, _Transaccion.Conexion) With {.Col = pDatos}

            If Not Tabla_FE.Save(pEmisor) Then Parametros_Save = Tabla_FE.MSG_Error

        Catch ex As Exception
            Parametros_Save = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FE.Conexion.Close()
        End Try

    End Function

End Class
