Namespace WELVAVEX.AccesoTablas
''' <summary>
''' The rest of TRegParamGenerales: the Utiliza_Marcas_Comerciales setting (Parametro_Generales,
''' "SI"), which the part 029 sales reports and part 020 read to add the commercial brand.
''' </summary>
Partial Public Class TRegParamGenerales
    Public Property Utiliza_Marcas_Comerciales As Boolean
End Class
End Namespace
