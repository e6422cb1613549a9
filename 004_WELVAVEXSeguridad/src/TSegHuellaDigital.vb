' Matches a fingerprint against the Huella1 and Huella2 templates stored in the rows of a DataSet
' and reports the first person whose template matches. The mode is fixed at construction. With
' _Tipo 1 it captures a fresh print through CaptureFP on a device handle and compares it with
' VerifyTemplates. Any other value builds an NBioAPI instance and compares a text-encoded template
' supplied by the caller using VerifyMatch. On a match, TipoPersona decides whether Mensaje and
' Login receive the person's name and login or their identifier and id.
Imports System.Runtime.InteropServices
Imports Fingerprint.UF300

Namespace WELVAVEX.Seguridad
    Public Class TSegHuellaDigital
        Private _Tipo As Integer
        ''' <summary>
        ''' Starts as "ERROR" and keeps its last value when no row matches. A capture failure
        ''' replaces it with a fixed message, and a match replaces it with the person's name or
        ''' identifier.
        ''' </summary>
        Private _Mensaje As String = "ERROR"
        Private _Cadena As String
        Private _Resultado As Integer
        Private _Login As String

        ''' <summary>
        ''' Device handle, stored only in mode 1 and left at zero otherwise.
        ''' </summary>
        Private _HandleToInt32 As Int32

        ''' <summary>Whose fingerprints Valida_Huella compares: 0 reads Nombre/Login, others Identificador/Id.</summary>
        Public Enum TTipoControles
            Usuario = 0
            Empleado = 1
        End Enum

        Public Enum TipoMano
            izquierda = 0
            derecha = 1
        End Enum


        Private _NBioAPI As NITGEN.SDK.NBioBSP.NBioAPI
        Private _IndexSearch As NITGEN.SDK.NBioBSP.NBioAPI.IndexSearch
        Private _textFIR As NITGEN.SDK.NBioBSP.NBioAPI.Type.FIR_TEXTENCODE
        Private _textFIR2 As NITGEN.SDK.NBioBSP.NBioAPI.Type.FIR_TEXTENCODE
        Private _textFIR3 As NITGEN.SDK.NBioBSP.NBioAPI.Type.FIR_TEXTENCODE

        Public ReadOnly Property Mensaje() As String
            Get
                Return _Mensaje
            End Get
        End Property

        Public ReadOnly Property Cadena() As String
            Get
                Return _Cadena
            End Get
        End Property

        Public ReadOnly Property Resultado() As Integer
            Get
                Return _Resultado
            End Get
        End Property

        Public ReadOnly Property Login() As String
            Get
                Return _Login
            End Get
        End Property


        ''' <summary>
        ''' Only one backend is prepared. Mode 1 stores the handle and leaves _NBioAPI as Nothing,
        ''' while any other mode creates _NBioAPI and _IndexSearch and ignores the handle.
        ''' Valida_Huella branches on the same _Tipo, so each instance only reaches the backend it
        ''' built.
        ''' </summary>
        Public Sub New(ByVal pHandleToInt32 As Int32, Optional ByVal pTipo As Integer = 0)
            _Tipo = pTipo
            If _Tipo = 1 Then
                _HandleToInt32 = pHandleToInt32
            Else
                _NBioAPI = New NITGEN.SDK.NBioBSP.NBioAPI()
                _IndexSearch = New NITGEN.SDK.NBioBSP.NBioAPI.IndexSearch(_NBioAPI)
                Dim m_AuditData As New NITGEN.SDK.NBioBSP.NBioAPI.Type.FIR_PAYLOAD
            End If
        End Sub

        ''' <summary>
        ''' Scans rows in table order, tries Huella1 before Huella2 for each row, and returns True
        ''' on the first match. It returns False when nothing matches or capture fails. X1 to Y2
        ''' pass unchanged to the mode 1 device calls, and pHuella2 is read only in the other mode.
        ''' </summary>
        Public Function Valida_Huella(ByVal DtPersonas As DataSet, ByVal TipoPersona As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal pHuella2 As String) As Boolean
            Dim Cargado As Boolean = False
            If _Tipo = 1 Then
                Dim Resultado As Integer = 0
                Dim BinaryData(-1) As Byte
                Dim BinaryDataPtr As IntPtr
                Dim I As Integer
                ReDim BinaryData(384)

                'Captura Huella 
                If CaptureFP(_HandleToInt32, X1, Y1, X2, Y2, 1) <> 0 Then
                    _Mensaje = "Error de captura..."
                    Return False
                End If

                For I = 0 To DtPersonas.Tables(0).Rows.Count - 1
                    'Huella 1 
                    If Not String.IsNullOrEmpty(DtPersonas.Tables(0).Rows(I)("Huella1").ToString) Then
                        ' Stored templates are Base64 text. Decoding yields the raw bytes, and
                        ' malformed text raises a FormatException that propagates out of this
                        ' method.
                        BinaryData = Convert.FromBase64String(DtPersonas.Tables(0).Rows(I)("Huella1").ToString())
                        ' VerifyTemplates takes a pointer, so the bytes are copied one at a time
                        ' into unmanaged memory, and the block is freed right after the
                        ' comparison.
                        BinaryDataPtr = Marshal.AllocHGlobal(BinaryData.Length + 1)
                        For K As Int32 = 0 To BinaryData.Length - 1
                            Marshal.WriteByte(BinaryDataPtr, K, BinaryData(K))
                        Next
                        If BinaryData.Length > 0 Then
                            Resultado = VerifyTemplates(BinaryDataPtr, 1, 3, _HandleToInt32, X1, Y1, X2, Y2, 1)
                        End If
                        Marshal.FreeHGlobal(BinaryDataPtr)
                        Marshal.DestroyStructure(BinaryDataPtr, GetType(IntPtr))
                    End If

                    'Huella 2 
                    If Resultado = 0 Then
                        If Not String.IsNullOrEmpty(DtPersonas.Tables(0).Rows(I)("Huella2").ToString) Then
                            BinaryData = Convert.FromBase64String(DtPersonas.Tables(0).Rows(I)("Huella2").ToString())
                            BinaryDataPtr = Marshal.AllocHGlobal(BinaryData.Length + 1)
                            For K As Int32 = 0 To BinaryData.Length - 1
                                Marshal.WriteByte(BinaryDataPtr, K, BinaryData(K))
                            Next
                            If BinaryData.Length > 0 Then
                                Resultado = VerifyTemplates(BinaryDataPtr, 1, 3, _HandleToInt32, X1, Y1, X2, Y2, 1)
                            End If
                            Marshal.FreeHGlobal(BinaryDataPtr)
                            Marshal.DestroyStructure(BinaryDataPtr, GetType(IntPtr))
                        End If
                    End If
                    ' A nonzero Resultado counts as a match. With TipoPersona 0 the row's Nombre
                    ' and Login are returned, and with any other value its Identificador and Id.
                    If Resultado <> 0 Then
                        With DtPersonas.Tables(0).Rows(I)
                            If TipoPersona = 0 Then
                                _Mensaje = .Item("Nombre").ToString
                                _Login = .Item("Login").ToString
                            Else
                                _Mensaje = .Item("Identificador").ToString
                                _Login = .Item("Id").ToString
                            End If
                        End With
                        Cargado = True
                        Exit For
                    End If
                Next
            Else
                Dim NResult As UInt32 = _IndexSearch.InitEngine()
                Dim DPosC As UInt32 = 0

                _textFIR2 = New NITGEN.SDK.NBioBSP.NBioAPI.Type.FIR_TEXTENCODE()
                ' Sets the probe template to the same wide-character text encoding used for every
                ' stored template below.
                _textFIR2.IsWideChar = True
                _textFIR2.TextFIR = pHuella2

                ' DataTable.Select keeps only rows whose Huella1 or Huella2 is non-empty, so
                ' people with no enrolled template are not visited.
                Dim DataRow() As DataRow = DtPersonas.Tables(0).Select("Huella1<>''or Huella2<>''")
                For Each dr As DataRow In DataRow
                    If Not String.IsNullOrEmpty(dr.Item("Huella1").ToString) Then
                        _textFIR = New NITGEN.SDK.NBioBSP.NBioAPI.Type.FIR_TEXTENCODE
                        _textFIR.IsWideChar = True
                        _textFIR.TextFIR = dr.Item("Huella1").ToString

                        Dim isMatch As Boolean = False
                        Dim m_AuditData As New NITGEN.SDK.NBioBSP.NBioAPI.Type.FIR_PAYLOAD
                        ' Compares the caller's template with the stored one, and only isMatch
                        ' decides the outcome.
                        NResult = _NBioAPI.VerifyMatch(_textFIR2, _textFIR, isMatch, m_AuditData)

                        If isMatch Then
                            If TipoPersona = 0 Then
                                _Mensaje = dr.Item("Nombre").ToString
                                _Login = dr.Item("Login").ToString
                            Else
                                _Mensaje = dr.Item("Identificador").ToString
                                _Login = dr.Item("Id").ToString
                            End If
                            Cargado = True
                            Exit For
                        End If
                    End If

                    ' Reached only when Huella1 was empty or did not match, since a match exits
                    ' the loop first.
                    If Not String.IsNullOrEmpty(dr.Item("Huella2").ToString) Then
                        _textFIR = New NITGEN.SDK.NBioBSP.NBioAPI.Type.FIR_TEXTENCODE
                        _textFIR.IsWideChar = True
                        _textFIR.TextFIR = dr.Item("Huella2").ToString

                        Dim isMatch As Boolean = False
                        Dim m_AuditData As New NITGEN.SDK.NBioBSP.NBioAPI.Type.FIR_PAYLOAD
                        NResult = _NBioAPI.VerifyMatch(_textFIR2, _textFIR, isMatch, m_AuditData)

                        If isMatch Then
                            If TipoPersona = 0 Then
                                _Mensaje = dr.Item("Nombre").ToString
                                _Login = dr.Item("Login").ToString
                            Else
                                _Mensaje = dr.Item("Identificador").ToString
                                _Login = dr.Item("Id").ToString
                            End If
                            Cargado = True
                            Exit For
                        End If
                    End If
                Next
            End If

            Return Cargado
        End Function

    End Class
End Namespace
