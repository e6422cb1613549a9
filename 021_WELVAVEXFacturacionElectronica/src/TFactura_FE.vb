' Lists and resets electronic invoice rows in the Factura table through the query-builder classes
' of the data-access library. Lista builds a SELECT filtered by issuer, optional document type, an
' inclusive day range, branch and a status code, then maps each row into a TRegFacturaFE. Update
' works on the record held in Col, so a caller sets Col, or its IdFactura, before calling it. Both
' methods catch every exception, log it with Save_Msg, keep its text in MSG_Error and report
' failure by returning Nothing or False instead of throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES.Metodos

Public Class TFactura_FE

    ''' <summary>
    ''' Current invoice record; Update reads only its IdFactura, and the constructor starts it as an
    ''' empty TRegFacturaFE.
    ''' </summary>
    Private _Cols As TRegFacturaFE
    Protected _Conexion As Acceso_Generico
    ''' <summary>
    ''' Text of the last caught error; it starts as "" and is not cleared by later successful calls.
    ''' </summary>
    Protected _MsgError As String
    Private _TransaccionLDCOM As TTransaction

    ''' <summary>
    ''' pConexion serves both Lista and Update, while pConexionLDCOM is wrapped in the TTransaction
    ''' kept in _TransaccionLDCOM.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico, pConexionLDCOM As Acceso_Generico)
        _Conexion = pConexion
        _TransaccionLDCOM = New WELVAVEX.AccesoDatos.TTransaction(pConexionLDCOM)

        _Cols = New TRegFacturaFE
        _MsgError = ""
    End Sub

    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get

    End Property

    Public Property Col() As TRegFacturaFE
        Get
            Return _Cols
        End Get
        Set(value As TRegFacturaFE)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing, not an empty list, when the query opens with no rows, fails to open, or
    ''' throws; MSG_Error is set only when it throws.
    ''' </summary>
    Function Lista(pEmisor As Integer, pTipoDocumento As String, pFechaInicio As Date, pFechaFinal As Date, pEstado As Integer, pSucursal As Integer) As List(Of TRegFacturaFE)
        Try
            Dim read As New TQuery(_Conexion)
            read.Selected(New TField("A", "IdFactura"))
            read.Selected(New TField("A", "IdEmisor"))
            read.Selected(New TField("A", "IdReceptor"))
            ' The NumConsecutivo, Sucursal and Caja columns given to the caller are slices of the
            ' stored consecutive number cut by TSubString, not its full value.
            read.Selected(New TSubString(New TField("A", "NumConsecutivo", "IdFactura"), 11, 10, "NumConsecutivo"))
            read.Selected(New TField("A", "NumDocumento"))
            read.Selected(New TField("A", "FechaRegistro"))
            read.Selected(New TField("A", "EstadoHacienda"))
            read.Selected(New TSubString(New TField("A", "NumConsecutivo", "Sucursal"), 0, 4, "Sucursal"))
            read.Selected(New TSubString(New TField("A", "NumConsecutivo", "Caja"), 4, 5, "Caja"))
            read.Selected(New TField("A", "TotalComprobante"))
            ' Takes the text between <DetalleMensaje> and </DetalleMensaje> in the tax authority's
            ' reply. The value 16 is the length of "<DetalleMensaje>", so the text starts just
            ' after the opening tag. The collation makes the tag search case-insensitive. An empty
            ' reply, or one without both tags in order, gives ''.
            read.Selected(New TField("case when CHARINDEX('<DetalleMensaje>', A.XmlMensajeHacienda COLLATE Latin1_General_CI_AS) > 0 AND CHARINDEX('</DetalleMensaje>', A.XmlMensajeHacienda COLLATE Latin1_General_CI_AS) >= (CHARINDEX('<DetalleMensaje>', A.XmlMensajeHacienda COLLATE Latin1_General_CI_AS) + 16) then (SUBSTRING(A.XmlMensajeHacienda, (CHARINDEX('<DetalleMensaje>', A.XmlMensajeHacienda COLLATE Latin1_General_CI_AS) + 16), (CHARINDEX('</DetalleMensaje>', A.XmlMensajeHacienda COLLATE Latin1_General_CI_AS)) - (CHARINDEX('<DetalleMensaje>', A.XmlMensajeHacienda COLLATE Latin1_General_CI_AS) + 16) )) ELSE '' END MotivoContingencia"))

            read.Where(New TField("A", "IdEmisor"), OperadoresFiltros.Igual, New TValue(pEmisor))

            ' An empty pTipoDocumento leaves the document type unfiltered.
            If pTipoDocumento <> "" Then
                read.Where(New TField("A", "TipoDocumento"), OperadoresFiltros.Igual, New TValue(pTipoDocumento))
            End If

            ' Both bounds compare yyyyMMdd text, which sorts in the same order as the dates, so
            ' the range is inclusive by whole day: a record at any hour of pFechaFinal's day still
            ' matches.
            read.Where(New TDateTOString(New TField("A", "FechaRegistro"), FormatoFechas.YYYYMMdd, "FechaRegistro"), OperadoresFiltros.MayorOIgual, New TValue(pFechaInicio.ToString("yyyyMMdd")))
            read.Where(New TDateTOString(New TField("A", "FechaRegistro"), FormatoFechas.YYYYMMdd, "FechaRegistro"), OperadoresFiltros.MenorOIgual, New TValue(pFechaFinal.ToString("yyyyMMdd")))
            ' In SQL Server, SUBSTRING from position 0 for 4 characters yields the first three, so
            ' a consecutive number starting with '001' matches pSucursal 1; a prefix that is not a
            ' number makes the conversion fail.
            read.Where(New TField("CONVERT(SMALLINT, SUBSTRING(NumConsecutivo, 0, 4))"), OperadoresFiltros.Igual, New TValue(pSucursal))
            ' Codes 4 and 5 both require Estado 4 and split it by the tax authority's verdict; any
            ' other code outside 1 to 5, such as 0, adds no status filter and returns every state.
            Select Case pEstado
                Case 1, 2, 3
                    read.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(pEstado))
                Case 4 ' aceptado
                    read.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(pEstado))
                    read.Where(New TField("A", "EstadoHacienda"), OperadoresFiltros.Igual, New TValue("ACEPTADO"))

                Case 5 ' rechazado
                    read.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue(4))
                    read.Where(New TField("A", "EstadoHacienda"), OperadoresFiltros.Igual, New TValue("RECHAZADO"))
            End Select

            read.From(New TFrom("Factura", "A", True))
            If read.Open Then
                If read.RowCount > 0 Then
                    ' Only IdReceptor and EstadoHacienda are guarded against NULL, defaulting to 0
                    ' and ""; the other columns are converted as they come.
                    Dim listaFacturas = (From A In read.Data.Rows
                                Select New TRegFacturaFE With {
                                    .IdFactura = CLng(A.Item("IdFactura")),
                                    .TotalComprobante = CDec(A.Item("TotalComprobante")),
                                    .NumDocumento = A.Item("NumDocumento"),
                                    .FechaRegistro = A.Item("FechaRegistro"),
                                    .Sucursal = A.Item("Sucursal"),
                                    .Caja = A.Item("Caja"),
                                    .MotivoContingencia = A.Item("MotivoContingencia"),
                                    .IdEmisor = CInt(A.Item("IdEmisor")),
                                    .IdReceptor = CInt(IIf(IsDBNull(A.Item("IdReceptor")), 0, A.Item("IdReceptor"))),
                                    .EstadoHacienda = CStr(IIf(IsDBNull(A.Item("EstadoHacienda")), "", A.Item("EstadoHacienda"))),
                                    .NumConsecutivo = CStr(A.Item("NumConsecutivo"))
                                }).ToList
                    Return listaFacturas
                End If
            End If

            Return Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Resets the Factura row whose idFactura equals Col.IdFactura: Estado becomes 1, IndError 0,
    ''' and the stored reply XML and EstadoHacienda become empty strings. A rejected row (Estado 4,
    ''' RECHAZADO) thus leaves Lista's code 5 filter and matches code 1 instead.
    ''' </summary>
    Function Update() As Boolean
        Try
            Dim _Update As New TUpdate(_Conexion)
            With _Update
                .Table = "Factura"
                .SetValue("Estado", New TValue(1))
                .SetValue("XMLMensajeHacienda", New TValue(""))
                .SetValue("IndError", New TValue(0))
                .SetValue("EstadoHacienda", New TValue(""))
                .Where(New TField("idFactura"), OperadoresFiltros.Igual, New TValue(_Cols.IdFactura))
                ' A failed Execute is turned into an exception so the single Catch logs it and
                ' copies the TUpdate's message into MSG_Error before returning False.
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
