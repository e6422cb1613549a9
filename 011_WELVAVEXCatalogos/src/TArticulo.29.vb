' Computes a GTIN-style check digit for a barcode string and leaves the weighted payload plus that
' digit in the shared field _Codigo_Validador. On a bad length or any exception, it fills
' _MsgError and returns False instead. The digits are weighted 3,1,3,… from the rightmost weighted
' digit, and the check digit is (10 − sum mod 10) mod 10. True only means a digit was computed;
' nothing is compared with any check digit already in pCodigo.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos.Catalogos
Imports Welvavex.Parametros
Imports WELVAVEX.Torverix
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TArticulo : Inherits TManagerTable

    Public Function Validar_Codigo_GTIN(pCodigo As String, pIncluyeDigitoValidador As Boolean) As Boolean

        Try

            Dim xLongCodigo As Integer = 0
            Dim xResult As Integer = 0
            Dim xAcum As Integer = 0

            ' Accepted lengths are 7, 8, 11, 12, 13 and 14.
            If pCodigo.Length < 7 Or pCodigo.Length > 14 Or pCodigo.Length = 9 Or pCodigo.Length = 10 Then
                _MsgError = "El código de barra no es válido, no cumple con las dimensiones de un GTIN."
                Return False
            End If

            ' Lengths 8, 13 and 14 always count the last digit as a check digit and drop it; 12
            ' depends on the flag. Lengths 7 and 11 are weighted in full.
            Select Case pCodigo.Length
                Case 8, 13, 14
                    xLongCodigo = pCodigo.Length - 1
                Case 12
                    If pIncluyeDigitoValidador Then
                        xLongCodigo = pCodigo.Length - 1
                    Else
                        xLongCodigo = pCodigo.Length
                    End If
                Case Else
                    xLongCodigo = pCodigo.Length
            End Select

            _Codigo_Validador = pCodigo.Substring(0, xLongCodigo)
            ' The array gets xLongCodigo+1 slots, and the last one is never used.
            Dim xByDigit(xLongCodigo) As Char
            Dim xDigit As Integer = 3 'se multiplica por 3 iniciando con la posicion más a la derecha

            xAcum = xLongCodigo
            Do While xAcum >= 1
                ' Example: with 11 weighted digits, index 10 gets 3, index 9 gets 1, and so on, so
                ' index 0 ends on 3.
                xByDigit(xAcum - 1) = xDigit.ToString
                If xDigit = 3 Then
                    xDigit = 1
                Else
                    xDigit = 3
                End If
                xAcum = xAcum - 1
            Loop

            For xAcum = 0 To xLongCodigo - 1
                ' A non-digit character makes CInt throw, so the Catch returns False.
                xResult = xResult + CInt(pCodigo(xAcum).ToString) * CInt(xByDigit(xAcum).ToString)
            Next

            xResult = xResult Mod 10
            ' Example "036000291452" with the flag set: the weighted sum is 58, 58 mod 10 = 8 and
            ' 10−8 = 2, so _Codigo_Validador becomes "036000291452".
            xResult = 10 - xResult

            ' A remainder of 0 gives 10 here, which is written as 0.
            _Codigo_Validador = _Codigo_Validador & IIf(xResult = 10, 0, xResult)

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Function Validar_Codigo_GTIN14(pCodigo As String) As Boolean

        Try

            Dim xResult As Integer = 0
            Dim xAcum As Integer = 0

            If pCodigo.Length < 13 Or pCodigo.Length > 14 Then
                _MsgError = "El código de barra no es válido, no cumple con las dimensiones de un GTIN14."
                Return False
            End If

            ' Only the first 13 characters are weighted, so a 13-character input yields a
            ' 14-character result.
            _Codigo_Validador = pCodigo.Substring(0, 13)
            Dim xByDigit(13) As Char
            Dim xDigit As Integer = 3 'se multiplica por 3 iniciando con la posicion más a la derecha

            xAcum = 13
            Do While xAcum >= 1
                xByDigit(xAcum - 1) = xDigit.ToString
                If xDigit = 3 Then
                    xDigit = 1
                Else
                    xDigit = 3
                End If
                xAcum = xAcum - 1
            Loop

            For xAcum = 0 To 12
                xResult = xResult + CInt(pCodigo(xAcum).ToString) * CInt(xByDigit(xAcum).ToString)
            Next

            xResult = xResult Mod 10
            xResult = 10 - xResult

            _Codigo_Validador = _Codigo_Validador & IIf(xResult = 10, 0, xResult)

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
