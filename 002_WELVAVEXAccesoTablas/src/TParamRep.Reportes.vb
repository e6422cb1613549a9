Namespace WELVAVEX.AccesoTablas
''' <summary>
''' The rest of TParamRep: the filters the part 029 reports read beyond those in TParamRep.vb. List
''' filters are text lists like the others (TConjunto); a new instance holds Nothing, 0 or False.
''' </summary>
Partial Public Class TParamRep
    Public Property Aseguradoras As String
    Public Property Convenios As String
    Public Property TipoAlertas As String
    Public Property SubDocumentos As String
    Public Property Cedis As String
    Public Property CobroAdministrativo As Integer
    Public Property Bitacora As Integer
    ''' <summary>"SI" lists every loyalty plan (TRepFact_SaldosMonedero).</summary>
    Public Property TodosMonederos As String
    ''' <summary>0 filters claims by origin branch, 1 by destination branch (TRepInv_Reclamos).</summary>
    Public Property Enviado As Integer
    ''' <summary>"0" keeps only prices above the public maximum (TRepPrePrecioMaximoPublico).</summary>
    Public Property Precio_Maximo As String
    ''' <summary>True runs the report on the replica database (LDREPORTEREPLICA, TReporteBase).</summary>
    Public Property Consulta_BD_Replica As Boolean
End Class
End Namespace
