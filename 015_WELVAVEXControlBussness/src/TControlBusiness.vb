' Base for business classes: the constructors open one or two data-access transactions named from
' the system value, the validators check a key through the security layer over the main
' connection, and two helpers wrap a message or a wallet id in a one-row DataSet.
Imports System.Data
Public Class TControlBusiness
    Protected _MsgError As String
    Protected _Transaccion As AccesoDatos.TTransaction
    ''' <summary>
    ''' Stays Nothing when the one-argument constructor is used, so only objects built with both
    ''' systems may use it.
    ''' </summary>
    Protected _Transaccion_Lealtad As AccesoDatos.TTransaction

    Public Sub New(Sistema As AccesoDatos.GalvoVel)
        _MsgError = ""
        _Transaccion = New AccesoDatos.TTransaction(Sistema.ToString)
    End Sub

    Public Sub New(Sistema As AccesoDatos.GalvoVel, Sistema_Lealtad As AccesoDatos.GalvoVel)
        _MsgError = ""
        _Transaccion = New AccesoDatos.TTransaction(Sistema.ToString)
        _Transaccion_Lealtad = New AccesoDatos.TTransaction(Sistema_Lealtad.ToString)
    End Sub

    ''' <summary>
    ''' Both validators use the main connection, never the loyalty one.
    ''' </summary>
    Protected Function ValidarConexion(pConexion As String) As Boolean
        Dim oSeg As New Seguridad.TSegUsuario(_Transaccion.Conexion)
        Return oSeg.ValidarLlave(pConexion)
    End Function
    Protected Function ValidarConexionFija(pConexion As String) As Boolean
        Dim oSeg As New Seguridad.TSegUsuario(_Transaccion.Conexion)
        Return oSeg.Validar_Llave_Fija(pConexion)
    End Function

    Protected Function GenereDSError(pMsg As String) As DataSet
        Dim ds As New DataSet("Errores")
        ds.Tables.Add("Errores")
        ' A column added by name alone is String-typed, so the single message sits in
        ' Tables(0).Rows(0) as text.
        ds.Tables(0).Columns.Add("MensajeError")
        Dim row As DataRow
        row = ds.Tables(0).NewRow
        row("MensajeError") = pMsg
        ds.Tables(0).Rows.Add(row)
        Return ds
    End Function
    Protected Function GenereDSMonedero(pMonederoTarj_Id As String) As DataSet
        Dim ds As New DataSet("Monedero")
        ds.Tables.Add("Monedero")

        With ds.Tables(0).Columns
            .Add("MonederoTarj_Id")
            .Add("Acumulado")
        End With

        Dim row As DataRow
        row = ds.Tables(0).NewRow
        row("MonederoTarj_Id") = pMonederoTarj_Id
        ' The untyped column stores this zero as the text "0", giving the wallet a starting total
        ' of zero.
        row("Acumulado") = 0
        ds.Tables(0).Rows.Add(row)
        Return ds
    End Function
End Class
