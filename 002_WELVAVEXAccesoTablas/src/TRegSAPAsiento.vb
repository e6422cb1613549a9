' Models an accounting journal entry for SAP as a header and its lines. The header keys the entry
' by company, chain, branch and entry type and id, and adds date, currency, comments, references
' and the SAP entry number.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSAPAsientoEncabezado
    Property Emp_id As Integer
    Property Cadena_id As Integer
    Property Suc_id As Integer
    Property Asiento_Tipo As String
    Property Asiento_Id As Integer
    Property Fecha As DateTime
    Property Tipo_Asiento_SAP As String
    Property Comentario As String
    Property Referencia As String
    Property Referencia2 As String
    Property Referencia3 As String
    Property Moneda_id As String
    Property Numero_Asiento_SAP As Integer
    ''' <summary>
    ''' Stays Nothing until a list is assigned; each line carries an account, up to five cost
    ''' centres and separate debit and credit amounts.
    ''' </summary>
    Property Detalle As List(Of TRegSAPAsientoDetalle)
End Class

Public Class TRegSAPAsientoDetalle
    Property Cuenta As String
    Property CentroCosto As String
    Property CentroCosto2 As String
    Property CentroCosto3 As String
    Property CentroCosto4 As String
    Property CentroCosto5 As String
    Property Credito As Double
    Property Debito As Double
    Property Comentario As String
    Property Referencia As String
    Property Referencia2 As String
    Property Referencia3 As String
End Class
End Namespace
