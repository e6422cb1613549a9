Imports System.Collections.Generic
Imports WELVAVEX.AccesoTablas
Imports System.Data

Public Class TTipo_IdentificacionFE
    Inherits TControlBusiness
    Protected _Transaccion_FE As New AccesoDatos.TTransaction(AccesoDatos.GalvoVel.bdFacturacionElectronica.ToString(), "")

    Public Sub New()
        MyBase.New(AccesoDatos.GalvoVel.bdSistema)
    End Sub

#Region " Tipo_Identificacion "
    ''' <summary>
    ''' Obtiene la informacion para un Tipo_Identificacion en consulta de tipo 'ListKEY'.
    ''' </summary>
    ''' <param name="pConexion">Cadena de conexion WELVAVEX</param>
    ''' <param name="pFormato_Id">Codigo unico del Tipo_Identificacion.</param>
    ''' <returns>Instacia de objeto TRegTipo_Identificacion</returns>
    Public Function Tipo_Identificacion_ListKey(pConexion As String, pFormato_Id As Integer) As TRegTipo_Identificacion
        Dim Result As TRegTipo_Identificacion = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim TipoDoc_FE = New FacturacionElectronica.Tipo_Identificacion_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion)
                TipoDoc_FE.Col.Tipo_Formato_id = pFormato_Id
                If TipoDoc_FE.ListKey() Then
                    Result = TipoDoc_FE.Col
                End If
            End If
        Catch Ex As Exception
            Result = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Retornaun conjunto de datos en tablas ya estructuradas con base al filtro enviado.
    ''' </summary>
    ''' <param name="pConexion">Cadena de conexion WELVAVEX</param>
    ''' <param name="pParam">Filtro de búsqueda</param>
    ''' <returns>Objeto DATASET con TABLAS estructuradas</returns>
    Public Function Tipo_Identificacion_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Result As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim TiposDoc_FE = New FacturacionElectronica.Tipo_Identificacion_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion)

                If TiposDoc_FE.List(pParam) Then
                    Result = TiposDoc_FE.Data()
                Else
                    Result = GenereDSError(TiposDoc_FE.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Retorna el conjunto de datos recuperados de la base de datos según el filtro de
    ''' envío se carga en una lista de objetos TRegTipo_Identificacion
    ''' </summary>
    ''' <param name="pConexion">Cadena de conexion WELVAVEX</param>
    ''' <param name="pParam">Filtro de búsqueda</param>
    ''' <returns>Lista de objetos TRegTipo_Identificacion</returns>
    Public Function Tipo_Identificacion_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegTipo_Identificacion)
        Dim aReturn As List(Of TRegTipo_Identificacion) = Nothing

        Try
            aReturn = (New FacturacionElectronica.Tipo_Identificacion_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion)).Lista(pParam)
        Catch Ex As Exception
            aReturn = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return aReturn
    End Function
#End Region

End Class
