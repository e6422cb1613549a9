Namespace WELVAVEX.AccesoTablas
Public Enum ListaTipoInterfazCedi
    ''' <summary>
    ''' SQL is 0, so an unset value reads as SQL.
    ''' </summary>
    SQL
    SELTAVEX
End Enum
End Namespace
