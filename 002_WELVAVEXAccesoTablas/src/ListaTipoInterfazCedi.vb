Namespace WELVAVEX.AccesoTablas
Public Enum ListaTipoInterfazCedi
    ''' <summary>
    ''' SQL is 0, so an unset value reads as SQL.
    ''' </summary>
    SQL
    SELTAVEX
    ' Interface types part 025 compares Interfaz_Cedi_Tipo with by name.
    Email
    Base_Datos
    PROVEEDOR
    Tercero
End Enum
End Namespace
